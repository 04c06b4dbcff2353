' Stand-in for the host's ESRI.ArcGIS.Carto map: a named list of layers.
Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property Valid As Boolean
    End Interface

    Public Interface IMap
        Property Name As String
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        Sub AddLayer(ByVal Layer As ILayer)
    End Interface

    Public Class MapClass
        Implements IMap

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
    End Class

End Namespace
