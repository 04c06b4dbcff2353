' Stand-in for the host's layer contracts and layer coclasses (ESRI.ArcGIS.Carto): feature,
' raster and group layers, selections, renderers and labels as plain state.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

    Public Enum esriSelectionResultEnum
        esriSelectionResultNew = 0
        esriSelectionResultAdd = 1
        esriSelectionResultSubtract = 2
        esriSelectionResultAnd = 3
        esriSelectionResultXOR = 4
    End Enum

    Partial Public Interface IStandaloneTable
        Property Name As String
        Property Table As ITable
    End Interface

    Partial Public Interface IStandaloneTableCollection
        ReadOnly Property StandaloneTableCount As Integer
        ReadOnly Property StandaloneTable(ByVal index As Integer) As IStandaloneTable
        Sub AddStandaloneTable(ByVal table As IStandaloneTable)
    End Interface

    Partial Public Interface IMaps
        ReadOnly Property Count As Integer
        ReadOnly Property Item(ByVal index As Integer) As IMap
    End Interface

    Partial Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Partial Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
        Property AnnotationProperties As IAnnotateLayerPropertiesCollection
        Property DisplayAnnotation As Boolean
        Property DisplayField As String
    End Interface

    Partial Public Interface IFeatureSelection
        Property SelectionSet As ISelectionSet
        Property SelectionColor As IColor
        Sub Clear()
        Sub SelectFeatures(ByVal filter As IQueryFilter, ByVal method As esriSelectionResultEnum, ByVal justOne As Boolean)
    End Interface

    Partial Public Interface IRasterLayer
        Inherits ILayer
        ReadOnly Property Raster As IRaster
        Sub CreateFromDataset(ByVal rasterDataset As IRasterDataset)
        Sub CreateFromRaster(ByVal raster As IRaster)
        Property Renderer As IRasterRenderer
    End Interface

    Partial Public Interface IRasterRenderer
    End Interface

    Partial Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Partial Public Interface IGroupLayer
        Inherits ILayer
        Property Expanded As Boolean
        Sub Add(ByVal layer As ILayer)
        Sub Clear()
    End Interface

    Partial Public Interface ILegendInfo
        ReadOnly Property LegendGroup(ByVal index As Integer) As ILegendGroup
    End Interface

    Partial Public Interface ILegendGroup
        Property Visible As Boolean
        Property Heading As String
    End Interface

    Partial Public Interface IFeatureRenderer
    End Interface

    Partial Public Interface IUniqueValueRenderer
        Property FieldCount As Integer
        Property Field(ByVal index As Integer) As String
    End Interface

    Partial Public Interface IAnnotateLayerProperties
        Property [Class] As String
        Property WhereClause As String
    End Interface

    Partial Public Interface IAnnotateLayerPropertiesCollection
        ReadOnly Property Count As Integer
        ''' <summary>
        ''' The placed and unplaced elements are typed Object in this stub, while ArcObjects types
        ''' both as IElementCollection.
        ''' </summary>
        Sub QueryItem(ByVal index As Integer, ByRef item As IAnnotateLayerProperties, ByRef placedElements As Object, ByRef unplacedElements As Object)
    End Interface

    Partial Public Interface ILabelEngineLayerProperties
        Property Expression As String
        ''' <summary>
        ''' The symbol is typed Object in this stub, while ArcObjects types it as ITextSymbol.
        ''' </summary>
        Property Symbol As Object
    End Interface

    Partial Public Interface IActiveView
        Property Extent As IEnvelope
        ReadOnly Property FocusMap As IMap
        ReadOnly Property GraphicsContainer As IGraphicsContainer
        Sub Refresh()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
    End Interface

    Partial Public Interface ISelectionEvents
        Sub SelectionChanged()
    End Interface

    Partial Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    Partial Public Interface IElementProperties
        Property Name As String
    End Interface

    Partial Public Interface IGraphicsContainer
        Function [Next]() As IElement
        Sub Reset()
        Sub AddElement(ByVal element As IElement, ByVal zorder As Integer)
        Sub DeleteElement(ByVal element As IElement)
        Sub DeleteAllElements()
    End Interface

    Partial Public Interface IBasicGeoprocessor
        Function Dissolve(ByVal inputTable As ITable, ByVal useSelected As Boolean, ByVal dissolveField As String, ByVal summaryFields As String, ByVal outputName As IDatasetName) As ITable
    End Interface

End Namespace
