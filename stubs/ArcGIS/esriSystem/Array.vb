' Stand-in for the host's ESRI.ArcGIS.esriSystem Array coclass: an ordered list of objects.
Namespace ESRI.ArcGIS.esriSystem

    Partial Public Interface IArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(ByVal index As Integer) As Object
        Sub Add(ByVal unk As Object)
        Sub Insert(ByVal index As Integer, ByVal unk As Object)
        Sub RemoveAll()
    End Interface

    Partial Public Class Array
        Implements IArray

        Protected ReadOnly Items As New List(Of Object)

        Public ReadOnly Property Count As Integer Implements IArray.Count
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Element(ByVal index As Integer) As Object Implements IArray.Element
            Get
                Return Items(index)
            End Get
        End Property

        Public Sub Add(ByVal unk As Object) Implements IArray.Add
            Items.Add(unk)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal unk As Object) Implements IArray.Insert
            Items.Insert(index, unk)
        End Sub

        Public Sub RemoveAll() Implements IArray.RemoveAll
            Items.Clear()
        End Sub
    End Class

    Partial Public Class ArrayClass
        Inherits Array
    End Class

End Namespace
