' Stand-in for the host's map contracts (ESRI.ArcGIS.Carto) as the groundwater part calls them:
' layers, standalone tables, views, graphics, identify, renderers and data graphs.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    <Flags>
    Public Enum esriViewDrawPhase
        esriViewNone = 0
        esriViewBackground = 1
        esriViewGeography = 2
        esriViewGeoSelection = 4
        esriViewGraphics = 8
        esriViewGraphicSelection = 16
        esriViewForeground = 32
    End Enum

    Partial Public Interface IMap
        ReadOnly Property BasicGraphicsLayer As IGraphicsLayer
        Property MapScale As Double
        Property SpatialReference As ISpatialReference
        Sub SelectByShape(ByVal shape As IGeometry, ByVal env As ISelectionEnvironment, ByVal justOne As Boolean)
    End Interface

    Partial Public Interface IActiveView
        ReadOnly Property ScreenDisplay As IScreenDisplay
        Function HitTestMap(ByVal location As IPoint) As IMap
        Sub ContentsChanged()
    End Interface

    Partial Public Interface IPageLayout
    End Interface

    Partial Public Interface ISelectionEnvironment
        Property SearchTolerance As Integer
    End Interface

    Partial Public Interface IFeatureLayer
        Property Selectable As Boolean
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
    End Interface

    Partial Public Interface IGeoFeatureLayer
        Property RendererPropertyPageClassID As UID
    End Interface

    Partial Public Interface IFeatureLayerDefinition
        Property DefinitionExpression As String
    End Interface

    Partial Public Interface ITableCollection
        ReadOnly Property TableCount As Integer
        ReadOnly Property Table(ByVal index As Integer) As ITable
    End Interface

    Partial Public Interface IRasterLayer
        ReadOnly Property RowCount As Integer
        ReadOnly Property ColumnCount As Integer
    End Interface

    Partial Public Interface IGraphicsLayer
    End Interface

    Partial Public Interface ICompositeGraphicsLayer
        Function AddLayer(ByVal Name As String, ByVal ext As Object) As IGraphicsLayer
        Sub DeleteLayer(ByVal Name As String)
        Function FindLayer(ByVal Name As String) As IGraphicsLayer
    End Interface

    Partial Public Interface IGraphicsLayerScale
        Property ReferenceScale As Double
    End Interface

    Partial Public Interface ILineElement
        Property Symbol As ILineSymbol
    End Interface

    Partial Public Interface IMarkerElement
        Property Symbol As IMarkerSymbol
    End Interface

    Partial Public Interface IIdentifyObj
        Sub Flash(ByVal display As IScreenDisplay)
    End Interface

    Partial Public Interface IRowIdentifyObject
        ReadOnly Property Row As IRow
    End Interface

    Partial Public Interface ILookupSymbol
        Function LookupSymbol(ByVal firstPass As Boolean, ByVal feature As IFeature) As ISymbol
    End Interface

    Partial Public Interface IUniqueValueRenderer
        Property FieldType(ByVal index As Integer) As Boolean
        Property DefaultSymbol As ISymbol
        Property UseDefaultSymbol As Boolean
        Property ColorScheme As String
        ReadOnly Property ValueCount As Integer
        ReadOnly Property Value(ByVal index As Integer) As String
        Property Symbol(ByVal uniqueValue As String) As ISymbol
        Property Label(ByVal uniqueValue As String) As String
        Sub AddValue(ByVal value As String, ByVal heading As String, ByVal symbol As ISymbol)
    End Interface

    Partial Public Interface IRendererPropertyPage
        ReadOnly Property ClassID As UID
    End Interface

    Partial Public Interface IBasicDocument
    End Interface

    Partial Public Interface IDocumentDefaultSymbols
        ReadOnly Property MarkerSymbol As IMarkerSymbol
    End Interface

    Partial Public Interface IDataGraphBase
        Property Name As String
        Property UseSelectedSet As Boolean
    End Interface

    Partial Public Interface IDataGraphCollection
        ReadOnly Property DataGraphCount As Integer
        ReadOnly Property DataGraph(ByVal index As Integer) As IDataGraphBase
        Sub AddDataGraph(ByVal dataGraph As IDataGraphBase)
    End Interface

    Partial Public Interface IDataGraphTGeneralProperties
        Property Title As String
    End Interface

    Partial Public Interface IDataGraphTLegendProperties
        Property Title As String
    End Interface

    Partial Public Interface IDataGraphTAxisProperties
        Property Title As String
        Property Logarithmic As Boolean
    End Interface

    Partial Public Interface IDataGraphT
        Inherits IDataGraphBase
        ReadOnly Property GeneralProperties As IDataGraphTGeneralProperties
        ReadOnly Property LegendProperties As IDataGraphTLegendProperties
        ReadOnly Property AxisProperties(ByVal index As Integer) As IDataGraphTAxisProperties
        Sub LoadTemplate(ByVal fileName As String)
        Function AddSeries(ByVal seriesType As String) As ISeriesProperties
        Sub Update(ByVal trackCancel As ITrackCancel)
    End Interface

    Partial Public Interface ISeriesProperties
        Property Name As String
        Property SourceData As Object
        Property WhereClause As String
        Property InLegend As Boolean
        Property ColorType As ESRI.ArcGIS.CartoUI.esriGraphColorType
        Property CustomColor As Integer
        Sub SetField(ByVal index As Integer, ByVal fieldName As String)
    End Interface

    Partial Public Interface IDataSortSeriesProperties
        Sub AddSortingField(ByVal fieldName As String, ByVal ascending As Boolean, ByRef index As Integer)
    End Interface

    Partial Public Interface IDataGraphWindow2
        Property DataGraphBase As IDataGraphBase
        Property Application As Object
        Sub Show(ByVal visible As Boolean)
    End Interface

End Namespace

Namespace ESRI.ArcGIS.CartoUI

    Public Enum esriGraphColorType
        esriGraphColorTypeMatch = 0
        esriGraphColorTypeCustom = 1
        esriGraphColorTypeCustomAll = 2
    End Enum

End Namespace
