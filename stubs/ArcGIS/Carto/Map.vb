' Stand-in for the host's ESRI.ArcGIS.Carto map: a named list of layers and standalone tables,
' its own view (plain state) and its graphics.
Namespace ESRI.ArcGIS.Carto

    Partial Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property Valid As Boolean
    End Interface

    Partial Public Interface IMap
        Property Name As String
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        Sub AddLayer(ByVal Layer As ILayer)
        Sub DeleteLayer(ByVal Layer As ILayer)
        Sub ClearSelection()
    End Interface

    Partial Public Class MapsClass
        Implements IMaps

        Private ReadOnly m_maps As New List(Of IMap)

        Public Sub New(ByVal maps As IEnumerable(Of IMap))
            m_maps.AddRange(maps)
        End Sub

        Public ReadOnly Property Count As Integer Implements IMaps.Count
            Get
                Return m_maps.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal index As Integer) As IMap Implements IMaps.Item
            Get
                Return m_maps(index)
            End Get
        End Property
    End Class

    Partial Public Class MapClass
        Implements IMap, IStandaloneTableCollection, IActiveView, ISelectionEvents, IGraphicsContainer

        Private ReadOnly m_layers As New List(Of ILayer)

        Public Property Name As String = "Layers" Implements IMap.Name

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_layers(index)
            End Get
        End Property

        Public Sub AddLayer(ByVal Layer As ILayer) Implements IMap.AddLayer
            m_layers.Insert(0, Layer)
        End Sub

        Public Sub DeleteLayer(ByVal Layer As ILayer) Implements IMap.DeleteLayer
            m_layers.Remove(Layer)
        End Sub

        ''' <summary>Clears the selection of every feature layer.</summary>
        Public Sub ClearSelection() Implements IMap.ClearSelection
            For Each l As ILayer In AllLayers(Me)
                If TypeOf l Is IFeatureSelection Then CType(l, IFeatureSelection).Clear()
            Next
        End Sub

        Private ReadOnly m_tables As New List(Of IStandaloneTable)

        Public ReadOnly Property StandaloneTableCount As Integer Implements IStandaloneTableCollection.StandaloneTableCount
            Get
                Return m_tables.Count
            End Get
        End Property

        Public ReadOnly Property StandaloneTable(ByVal index As Integer) As IStandaloneTable Implements IStandaloneTableCollection.StandaloneTable
            Get
                Return m_tables(index)
            End Get
        End Property

        Public Sub AddStandaloneTable(ByVal table As IStandaloneTable) Implements IStandaloneTableCollection.AddStandaloneTable
            m_tables.Add(table)
        End Sub

        ' The map as its own view: plain state, a refresh draws nothing.
        Public Property Extent As ESRI.ArcGIS.Geometry.IEnvelope Implements IActiveView.Extent

        Public ReadOnly Property FocusMap As IMap Implements IActiveView.FocusMap
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property GraphicsContainer As IGraphicsContainer Implements IActiveView.GraphicsContainer
            Get
                Return Me
            End Get
        End Property

        Public Sub Refresh() Implements IActiveView.Refresh
        End Sub

        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As ESRI.ArcGIS.Geometry.IEnvelope) Implements IActiveView.PartialRefresh
        End Sub

        ''' <summary>
        ''' In this stub the call does nothing. In ArcObjects the map passes the call on as its
        ''' selection-changed event to every listener.
        ''' </summary>
        Public Sub SelectionChanged() Implements ISelectionEvents.SelectionChanged
        End Sub

        ' The map's own graphics are those of its basic graphics layer.
        Private ReadOnly m_basicGraphics As New CompositeGraphicsLayerClass()

        Public Function NextElement() As IElement Implements IGraphicsContainer.Next
            Return m_basicGraphics.NextElement()
        End Function

        Public Sub ResetElements() Implements IGraphicsContainer.Reset
            m_basicGraphics.ResetElements()
        End Sub

        Public Sub AddElement(ByVal element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            m_basicGraphics.AddElement(element, zorder)
        End Sub

        Public Sub DeleteElement(ByVal element As IElement) Implements IGraphicsContainer.DeleteElement
            m_basicGraphics.DeleteElement(element)
        End Sub

        Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
            m_basicGraphics.DeleteAllElements()
        End Sub
    End Class

End Namespace
