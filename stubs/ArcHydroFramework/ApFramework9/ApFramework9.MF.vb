' Stand-in for ApFramework9 as the MODFLOW tools call it besides the common members: the
' library's default interfaces and the calls the C# tools make without ByRef.
Namespace ApFramework9

    ''' <summary>The program manager's default interface.</summary>
    Partial Public Interface _ApProgWorkMgr
        Function LoadXml(ByRef sFileName As String) As String
    End Interface

    ''' <summary>The XML manager's default interface.</summary>
    Partial Public Interface _ApXmlMgr
        Sub SaveNode2File(ByRef fileName As String, ByRef nodeName As String)
    End Interface

    Partial Public Class ApProgWorkMgr
        Implements _ApProgWorkMgr

        Private Function LoadXmlOfInterface(ByRef sFileName As String) As String Implements _ApProgWorkMgr.LoadXml
            Return LoadXml(sFileName)
        End Function
    End Class

    Partial Public Class ApXmlMgr
        Implements _ApXmlMgr

        Private Sub SaveNode2FileOfInterface(ByRef fileName As String, ByRef nodeName As String) Implements _ApXmlMgr.SaveNode2File
            SaveNode2File(fileName, nodeName)
        End Sub
    End Class

    ' A C# caller of the COM library may leave out ByRef on these calls; the overloads below take
    ' those calls (Object keeps VB callers on the ByRef form).
    Partial Public Class ApLayers
        Public Sub Add(ByVal layer As ApLayer, ByVal key As Object)
            Dim sKey As String = If(key Is Nothing, Nothing, CStr(key))
            Add(layer, sKey)
        End Sub

        Public Function GetApLayerByTagName(ByVal tagName As Object) As ApLayer
            Dim sTag As String = CStr(tagName)
            Return GetApLayerByTagName(sTag)
        End Function
    End Class

    Partial Public Class ApFields
        Public Sub Add(ByVal field As ApField, ByVal key As Object)
            Dim sKey As String = If(key Is Nothing, Nothing, CStr(key))
            Add(field, sKey)
        End Sub
    End Class

End Namespace
