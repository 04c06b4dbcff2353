' Stand-in for the host's graphics layers and element properties (ESRI.ArcGIS.Carto): elements
' are kept as plain state, in the order they were added, with their names; nothing is drawn.
Namespace ESRI.ArcGIS.Carto

    ''' <summary>A graphics layer: a list of elements walked with Reset / Next.</summary>
    Partial Public Class GraphicsSubLayer
        Implements IGraphicsLayer, IGraphicsContainer, IGraphicsLayerScale

        Private ReadOnly m_elements As New List(Of IElement)
        Private m_pos As Integer

        Public Property Name As String = ""
        Public Property ReferenceScale As Double Implements IGraphicsLayerScale.ReferenceScale

        ''' <summary>The elements, in the order they were added.</summary>
        Public ReadOnly Property Elements As IList(Of IElement)
            Get
                Return m_elements.AsReadOnly()
            End Get
        End Property

        Public Function NextElement() As IElement Implements IGraphicsContainer.Next
            If m_pos >= m_elements.Count Then Return Nothing
            m_pos += 1
            Return m_elements(m_pos - 1)
        End Function

        Public Sub ResetElements() Implements IGraphicsContainer.Reset
            m_pos = 0
        End Sub

        Public Sub AddElement(ByVal element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            m_elements.Add(element)
        End Sub

        Public Sub DeleteElement(ByVal element As IElement) Implements IGraphicsContainer.DeleteElement
            Dim n As Integer = m_elements.IndexOf(element)
            If n >= 0 Then
                m_elements.RemoveAt(n)
                If n < m_pos Then m_pos -= 1
            End If
        End Sub

        Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
            m_elements.Clear()
            m_pos = 0
        End Sub
    End Class

    ''' <summary>The map's basic graphics layer: its own elements and named graphics sub-layers.</summary>
    Partial Public Class CompositeGraphicsLayerClass
        Inherits GraphicsSubLayer
        Implements ICompositeGraphicsLayer

        Private ReadOnly m_layers As New List(Of GraphicsSubLayer)

        ''' <summary>The named sub-layers, in the order they were added.</summary>
        Public ReadOnly Property Layers As IList(Of GraphicsSubLayer)
            Get
                Return m_layers.AsReadOnly()
            End Get
        End Property

        Public Function AddLayer(ByVal Name As String, ByVal ext As Object) As IGraphicsLayer Implements ICompositeGraphicsLayer.AddLayer
            Dim layer As New GraphicsSubLayer() With {.Name = Name}
            m_layers.Add(layer)
            Return layer
        End Function

        Public Sub DeleteLayer(ByVal Name As String) Implements ICompositeGraphicsLayer.DeleteLayer
            m_layers.RemoveAll(Function(l) String.Equals(l.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Sub

        ''' <summary>The sub-layer of that name, or Nothing.</summary>
        Public Function FindLayer(ByVal Name As String) As IGraphicsLayer Implements ICompositeGraphicsLayer.FindLayer
            Return m_layers.FirstOrDefault(Function(l) String.Equals(l.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Partial Public Class LineElementClass
        Implements IElementProperties
        Public Property Name As String = "" Implements IElementProperties.Name
    End Class

    Partial Public Class MarkerElementClass
        Implements IElementProperties
        Public Property Name As String = "" Implements IElementProperties.Name
    End Class

End Namespace
