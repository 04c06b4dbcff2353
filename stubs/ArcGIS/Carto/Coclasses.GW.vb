' Stand-in for the host's map coclasses that the groundwater part creates (ESRI.ArcGIS.Carto,
' CartoUI, Controls, Analyst3D, Geoprocessing): elements, renderers, data graphs and their
' windows, the hook helper, the tool command helper; plain state, nothing is drawn.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Partial Public Class LineElementClass
        Implements ILineElement, IElement
        Public Property Symbol As ILineSymbol Implements ILineElement.Symbol
        Public Property Geometry As IGeometry Implements IElement.Geometry
    End Class

    Partial Public Class MarkerElementClass
        Implements IMarkerElement, IElement
        Public Property Symbol As IMarkerSymbol Implements IMarkerElement.Symbol
        Public Property Geometry As IGeometry Implements IElement.Geometry
    End Class

    ''' <summary>A renderer by unique values: a label and symbol per value.</summary>
    Partial Public Class UniqueValueRenderer
        Private ReadOnly m_fieldTypes As New Dictionary(Of Integer, Boolean)
        Private ReadOnly m_values As New List(Of String)
        Private ReadOnly m_symbols As New Dictionary(Of String, ISymbol)
        Private ReadOnly m_labels As New Dictionary(Of String, String)

        Public Property DefaultSymbol As ISymbol Implements IUniqueValueRenderer.DefaultSymbol
        Public Property UseDefaultSymbol As Boolean Implements IUniqueValueRenderer.UseDefaultSymbol
        Public Property ColorScheme As String = "" Implements IUniqueValueRenderer.ColorScheme

        Public Property FieldType(ByVal index As Integer) As Boolean Implements IUniqueValueRenderer.FieldType
            Get
                Return m_fieldTypes.ContainsKey(index) AndAlso m_fieldTypes(index)
            End Get
            Set(ByVal v As Boolean)
                m_fieldTypes(index) = v
            End Set
        End Property

        Public ReadOnly Property ValueCount As Integer Implements IUniqueValueRenderer.ValueCount
            Get
                Return m_values.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal index As Integer) As String Implements IUniqueValueRenderer.Value
            Get
                Return m_values(index)
            End Get
        End Property

        Public Property Symbol(ByVal uniqueValue As String) As ISymbol Implements IUniqueValueRenderer.Symbol
            Get
                Return If(m_symbols.ContainsKey(uniqueValue), m_symbols(uniqueValue), Nothing)
            End Get
            Set(ByVal v As ISymbol)
                m_symbols(uniqueValue) = v
            End Set
        End Property

        Public Property Label(ByVal uniqueValue As String) As String Implements IUniqueValueRenderer.Label
            Get
                Return If(m_labels.ContainsKey(uniqueValue), m_labels(uniqueValue), uniqueValue)
            End Get
            Set(ByVal v As String)
                m_labels(uniqueValue) = v
            End Set
        End Property

        ''' <summary>
        ''' The heading argument is ignored here, while the ArcObjects renderer files the value
        ''' under that heading.
        ''' </summary>
        Public Sub AddValue(ByVal value As String, ByVal heading As String, ByVal symbol As ISymbol) Implements IUniqueValueRenderer.AddValue
            If Not m_values.Contains(value) Then m_values.Add(value)
            m_symbols(value) = symbol
        End Sub
    End Class

    ''' <summary>A data graph as plain state: its titles, axes, template file and series; an
    ''' update reads nothing and draws nothing.</summary>
    Partial Public Class DataGraphTClass
        Implements IDataGraphT
        Private ReadOnly m_axes As New Dictionary(Of Integer, DataGraphTitles)
        Public ReadOnly Series As New List(Of SeriesPropertiesClass)
        Public Property TemplateFile As String = ""
        Public Property UpdateCount As Integer
        Public Property Name As String = "" Implements IDataGraphBase.Name
        Public Property UseSelectedSet As Boolean Implements IDataGraphBase.UseSelectedSet
        Public ReadOnly Property GeneralProperties As IDataGraphTGeneralProperties = New DataGraphTitles() Implements IDataGraphT.GeneralProperties
        Public ReadOnly Property LegendProperties As IDataGraphTLegendProperties = New DataGraphTitles() Implements IDataGraphT.LegendProperties
        Public ReadOnly Property AxisProperties(ByVal index As Integer) As IDataGraphTAxisProperties Implements IDataGraphT.AxisProperties
            Get
                If Not m_axes.ContainsKey(index) Then m_axes(index) = New DataGraphTitles()
                Return m_axes(index)
            End Get
        End Property
        Public Sub LoadTemplate(ByVal fileName As String) Implements IDataGraphT.LoadTemplate
            If Not IO.File.Exists(fileName.Replace("\"c, IO.Path.DirectorySeparatorChar)) Then Throw New IO.FileNotFoundException("no graph template", fileName)
            ' Once the file exists, only its name is recorded and no settings are read from it,
            ' whereas the ArcObjects graph takes its properties from the template it loads.
            TemplateFile = fileName
        End Sub
        Public Function AddSeries(ByVal seriesType As String) As ISeriesProperties Implements IDataGraphT.AddSeries
            Dim ser As New SeriesPropertiesClass() With {.SeriesType = seriesType}
            Series.Add(ser)
            Return ser
        End Function
        Public Sub Update(ByVal trackCancel As ITrackCancel) Implements IDataGraphT.Update
            ' trackCancel is not read; the only effect is one more in the count of calls.
            UpdateCount += 1
        End Sub
    End Class

    ''' <summary>The titles of a graph, its legend or one of its axes.</summary>
    Partial Public Class DataGraphTitles
        Implements IDataGraphTGeneralProperties, IDataGraphTLegendProperties, IDataGraphTAxisProperties
        Public Property Title As String = "" Implements IDataGraphTGeneralProperties.Title, IDataGraphTLegendProperties.Title, IDataGraphTAxisProperties.Title
        Public Property Logarithmic As Boolean Implements IDataGraphTAxisProperties.Logarithmic
    End Class

    ''' <summary>A series of a graph: its source table, where clause, fields and sorting.</summary>
    Partial Public Class SeriesPropertiesClass
        Implements ISeriesProperties, IDataSortSeriesProperties
        Public Property SeriesType As String = ""
        Public ReadOnly Fields As New Dictionary(Of Integer, String)
        Public ReadOnly SortFields As New List(Of KeyValuePair(Of String, Boolean))
        Public Property Name As String = "" Implements ISeriesProperties.Name
        Public Property SourceData As Object Implements ISeriesProperties.SourceData
        Public Property WhereClause As String = "" Implements ISeriesProperties.WhereClause
        Public Property InLegend As Boolean Implements ISeriesProperties.InLegend
        Public Property ColorType As ESRI.ArcGIS.CartoUI.esriGraphColorType Implements ISeriesProperties.ColorType
        Public Property CustomColor As Integer Implements ISeriesProperties.CustomColor
        Public Sub SetField(ByVal index As Integer, ByVal fieldName As String) Implements ISeriesProperties.SetField
            Fields(index) = fieldName
        End Sub
        Public Sub AddSortingField(ByVal fieldName As String, ByVal ascending As Boolean, ByRef index As Integer) Implements IDataSortSeriesProperties.AddSortingField
            SortFields.Add(New KeyValuePair(Of String, Boolean)(fieldName, ascending))
            index = SortFields.Count - 1
        End Sub
    End Class

    ''' <summary>A graph's window: shown, it is one of the application's data windows.</summary>
    Partial Public Class DataGraphWindowClass
        Implements IDataGraphWindow2
        Public Property DataGraphBase As IDataGraphBase Implements IDataGraphWindow2.DataGraphBase
        Public Property Application As Object Implements IDataGraphWindow2.Application
        Public Property Visible As Boolean
        Public Sub Show(ByVal visible As Boolean) Implements IDataGraphWindow2.Show
            Me.Visible = visible
            Dim windows As ESRI.ArcGIS.Framework.IApplicationWindows = TryCast(Application, ESRI.ArcGIS.Framework.IApplicationWindows)
            If windows Is Nothing Then Return
            If visible AndAlso Not windows.DataWindows.Find(Me) Then windows.DataWindows.Add(Me)
            If Not visible Then windows.DataWindows.Remove(Me)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.CartoUI

    Partial Public Class UniqueValuePropertyPageClass
        Implements ESRI.ArcGIS.Carto.IRendererPropertyPage
        Public ReadOnly Property ClassID As UID Implements ESRI.ArcGIS.Carto.IRendererPropertyPage.ClassID
            Get
                Return New UIDClass() With {.Value = "esriCartoUI.UniqueValuePropertyPage"}
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.Controls

    ''' <summary>Finds the active view and focus map of the hook it is given.</summary>
    Partial Public Class HookHelperClass
        Implements IHookHelper
        Public Property Hook As Object Implements IHookHelper.Hook
        Public ReadOnly Property ActiveView As ESRI.ArcGIS.Carto.IActiveView Implements IHookHelper.ActiveView
            Get
                ' Only an application hook whose document is a map document yields a view here;
                ' the ArcObjects hook helper also accepts controls such as the map or page layout
                ' control as its hook.
                Dim app As ESRI.ArcGIS.Framework.IApplication = TryCast(Hook, ESRI.ArcGIS.Framework.IApplication)
                If app IsNot Nothing AndAlso TypeOf app.Document Is ESRI.ArcGIS.ArcMapUI.IMxDocument Then Return CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).ActiveView
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property FocusMap As ESRI.ArcGIS.Carto.IMap Implements IHookHelper.FocusMap
            Get
                Dim app As ESRI.ArcGIS.Framework.IApplication = TryCast(Hook, ESRI.ArcGIS.Framework.IApplication)
                If app IsNot Nothing AndAlso TypeOf app.Document Is ESRI.ArcGIS.ArcMapUI.IMxDocument Then Return CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
                Return Nothing
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.Analyst3D

    ''' <summary>Builds a multipatch from Z points set by index: one part of the first patch's
    ''' type holding the points in index order (the list grows to the highest index set).</summary>
    Partial Public Class GeneralMultiPatchCreatorClass
        Implements IGeneralMultiPatchCreator
        Private ReadOnly m_points As New List(Of WKSPointZ)
        Private ReadOnly m_types As New Dictionary(Of Integer, esriPatchType)
        ''' <summary>
        ''' Only numPoints is used, to fill the list with points at 0,0,0; the part count and the M,
        ''' ID and texture arguments are ignored, whereas the ArcObjects creator lays out that many
        ''' parts.
        ''' </summary>
        Public Sub Init(ByVal numPoints As Integer, ByVal numParts As Integer, ByVal hasZs As Boolean, ByVal hasMs As Boolean, ByVal hasIDs As Boolean, ByVal numTextureCoordinates As Integer, ByVal textureMappingStrategy As Object) Implements IGeneralMultiPatchCreator.Init
            m_points.Clear()
            m_types.Clear()
            For i As Integer = 1 To numPoints
                m_points.Add(New WKSPointZ())
            Next
        End Sub
        Public Sub SetPatchType(ByVal patchIndex As Integer, ByVal patchType As esriPatchType) Implements IGeneralMultiPatchCreator.SetPatchType
            m_types(patchIndex) = patchType
        End Sub
        Public Sub SetWKSPointZ(ByVal pointIndex As Integer, ByRef point As WKSPointZ) Implements IGeneralMultiPatchCreator.SetWKSPointZ
            Do While m_points.Count <= pointIndex
                m_points.Add(New WKSPointZ())
            Loop
            m_points(pointIndex) = point
        End Sub
        ''' <summary>Point IDs are not kept.</summary>
        Public Sub SetID(ByVal pointIndex As Integer, ByVal id As Integer) Implements IGeneralMultiPatchCreator.SetID
        End Sub
        Public Function CreateMultiPatch() As IGeometry Implements IGeneralMultiPatchCreator.CreateMultiPatch
            Dim type As esriPatchType = If(m_types.ContainsKey(0), m_types(0), esriPatchType.esriPatchTypeRing)
            Dim part As IPointCollection
            ' Any other type set for patch 0, such as a triangle fan or triangles, is built as a
            ' ring here, while ArcObjects builds the part type that was set.
            If type = esriPatchType.esriPatchTypeTriangleStrip Then part = New TriangleStripClass() Else part = New RingClass()
            CType(part, IZAware).ZAware = True
            For Each w As WKSPointZ In m_points
                Dim p As New PointClass()
                p.PutCoords(w.X, w.Y)
                CType(p, IZAware).ZAware = True
                p.Z = w.Z
                part.AddPoint(p)
            Next
            Dim mp As New MultiPatchClass()
            CType(mp, IGeometryCollection).AddGeometry(CType(part, IGeometry))
            Return mp
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    ''' <summary>Opens a tool's dialog: the host shows the tool it was given.</summary>
    Partial Public Class GPToolCommandHelperClass
        Implements IGPToolCommandHelper
        ''' <summary>Set by the host program: shows a tool's dialog (with the values set on its
        ''' parameters) and runs it when the user presses OK.</summary>
        Public Shared Property ShowDialog As Action(Of IGPTool)
        Public Property Tool As IGPTool
        Public Sub SetTool(ByVal tool As IGPTool) Implements IGPToolCommandHelper.SetTool
            Me.Tool = tool
        End Sub
        Public Sub Invoke(ByVal parameters As IArray) Implements IGPToolCommandHelper.Invoke
            If ShowDialog Is Nothing Then Throw New InvalidOperationException("no host shows tool dialogs")
            ShowDialog.Invoke(Tool)
        End Sub
    End Class

    ''' <summary>The geoprocessing dispatch object: its environment manager.</summary>
    Partial Public Class GpDispatchClass
        Implements IGPComHelper
        Private Shared ReadOnly s_environments As New GPEnvironmentManagerClass()
        Public ReadOnly Property EnvironmentManager As IGPEnvironmentManager Implements IGPComHelper.EnvironmentManager
            Get
                Return s_environments
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Partial Public Class FeatureLayer
        Public Property Selectable As Boolean = True Implements IFeatureLayer.Selectable
        Public Property RendererPropertyPageClassID As UID Implements IGeoFeatureLayer.RendererPropertyPageClassID

        Public Function Search(ByVal QueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter, ByVal Recycling As Boolean) As ESRI.ArcGIS.Geodatabase.IFeatureCursor Implements IFeatureLayer.Search
            Return FeatureClass.Search(WithDefinition(QueryFilter), Recycling)
        End Function
    End Class

    ''' <summary>The raster's rows and columns, from its properties.</summary>
    Partial Public Class RasterLayer
        Public ReadOnly Property RowCount As Integer Implements IRasterLayer.RowCount
            Get
                Return CType(Raster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps).Height
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer Implements IRasterLayer.ColumnCount
            Get
                Return CType(Raster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps).Width
            End Get
        End Property
    End Class

    ''' <summary>The map as its own view: its screen display; a hit anywhere is in the map.</summary>
    Partial Public Class MapClass
        Private ReadOnly m_screenDisplay As New AppDisplayClass()

        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return m_screenDisplay
            End Get
        End Property

        Public Function HitTestMap(ByVal location As IPoint) As IMap Implements IActiveView.HitTestMap
            Return Me
        End Function

        ''' <summary>
        ''' Empty here: in ArcObjects this raises the view's contents-changed event for its
        ''' listeners.
        ''' </summary>
        Public Sub ContentsChanged() Implements IActiveView.ContentsChanged
        End Sub
    End Class

End Namespace
