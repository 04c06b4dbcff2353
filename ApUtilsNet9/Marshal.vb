''' <summary>
''' COM release for the host's objects: a real COM object is released as before; any other
''' object (a .NET object, as every object of the stand-in host is) holds no COM reference and is
''' left alone. Named Marshal so that it takes the place of the imported
''' System.Runtime.InteropServices.Marshal in this project.
''' </summary>
Friend Module Marshal
    Public Function ReleaseComObject(ByVal o As Object) As Integer
        If o IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(o) Then
            Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End If
        Return 0
    End Function
End Module
