' Stand-in for the desktop host's application, document, map, status bar and command bars: the
' members the groundwater part calls, held as plain state (the host draws nothing).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ArcMapUI

    Partial Public Class MxApplicationClass
        Private ReadOnly m_selectionEnvironment As New SelectionEnvironmentClass()

        Public ReadOnly Property SelectionEnvironment As ISelectionEnvironment Implements IMxApplication.SelectionEnvironment
            Get
                Return m_selectionEnvironment
            End Get
        End Property
    End Class

    Partial Public Class SelectionEnvironmentClass
        Implements ISelectionEnvironment
        Public Property SearchTolerance As Integer = 3 Implements ISelectionEnvironment.SearchTolerance
    End Class

    Partial Public Class MxDocumentClass
        Implements IDocumentDefaultSymbols

        ''' <summary>The document's default marker symbol: a black circle.</summary>
        Public ReadOnly Property MarkerSymbol As IMarkerSymbol Implements IDocumentDefaultSymbols.MarkerSymbol
            Get
                Return New SimpleMarkerSymbolClass() With {.Color = New RgbColorClass()}
            End Get
        End Property

        ''' <summary>The item chosen in the table of contents: a layer, a set of layers or Nothing.</summary>
        Public Property SelectedItem As Object Implements IMxDocument.SelectedItem
        Public Property SearchTolerancePixels As Integer = 3 Implements IMxDocument.SearchTolerancePixels
        Public Property PageLayout As IPageLayout Implements IMxDocument.PageLayout

        Public ReadOnly Property SelectedLayer As ILayer Implements IMxDocument.SelectedLayer
            Get
                Return TryCast(SelectedItem, ILayer)
            End Get
        End Property
    End Class

    Partial Public Class StatusBarClass
        Public Sub ShowProgressBar(ByVal message As String, ByVal min As Integer, ByVal max As Integer, ByVal stepValue As Integer, ByVal onePanel As Boolean) Implements IStatusBar.ShowProgressBar
            m_progressBar.Message = message
            m_progressBar.MinRange = min
            m_progressBar.MaxRange = max
            m_progressBar.StepValue = stepValue
            m_progressBar.Position = min
            m_progressBar.Show()
        End Sub

        Public Sub StepProgressBar() Implements IStatusBar.StepProgressBar
            m_progressBar.Step()
        End Sub

        Public Sub HideProgressBar() Implements IStatusBar.HideProgressBar
            m_progressBar.Hide()
        End Sub
    End Class

    Partial Public Class CommandItemClass
        Private ReadOnly Property CommandObject As ICommand Implements ICommandItem.Command
            Get
                Return Command
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Partial Public Class MapClass
        ''' <summary>
        ''' MapScale only holds the value set here; in ArcMap, setting the map scale changes the
        ''' extent the map displays.
        ''' </summary>
        Public Property MapScale As Double Implements IMap.MapScale
        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference

        Public ReadOnly Property BasicGraphicsLayer As IGraphicsLayer Implements IMap.BasicGraphicsLayer
            Get
                Return m_basicGraphics
            End Get
        End Property

        ''' <summary>Selects the features of every selectable feature layer (group layers opened
        ''' up) that the shape intersects, as a new selection; with justOne, the first feature found
        ''' in the top-most layer that has one.</summary>
        Public Sub SelectByShape(ByVal shape As IGeometry, ByVal env As ISelectionEnvironment, ByVal justOne As Boolean) Implements IMap.SelectByShape
            Dim found As Boolean = False
            For Each l As ILayer In AllLayers(Me)
                Dim fl As FeatureLayer = TryCast(l, FeatureLayer)
                If fl Is Nothing OrElse Not fl.Selectable OrElse fl.FeatureClass Is Nothing Then Continue For
                If justOne AndAlso found Then
                    fl.Clear()
                    Continue For
                End If
                Dim filter As New ESRI.ArcGIS.Geodatabase.SpatialFilter() With {.Geometry = shape, .GeometryField = fl.FeatureClass.ShapeFieldName, .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects}
                ' Every pass makes a new selection for its layer and never reads env, so the
                ' selection environment's combination method has no effect here, unlike ArcMap,
                ' where SelectByShape combines the result with the current selection by that
                ' method.
                fl.SelectFeatures(filter, esriSelectionResultEnum.esriSelectionResultNew, justOne)
                If fl.SelectionSet IsNot Nothing AndAlso fl.SelectionSet.Count > 0 Then found = True
            Next
        End Sub

        ''' <summary>The layers of a map with the layers inside group layers, top first.</summary>
        Public Shared Function AllLayers(ByVal map As IMap) As List(Of ILayer)
            Dim list As New List(Of ILayer)
            For i As Integer = 0 To map.LayerCount - 1
                AddLayers(map.Layer(i), list)
            Next
            Return list
        End Function

        Private Shared Sub AddLayers(ByVal layer As ILayer, ByVal list As List(Of ILayer))
            list.Add(layer)
            Dim composite As ICompositeLayer = TryCast(layer, ICompositeLayer)
            If composite Is Nothing Then Return
            For i As Integer = 0 To composite.Count - 1
                AddLayers(composite.Layer(i), list)
            Next
        End Sub
    End Class

End Namespace
