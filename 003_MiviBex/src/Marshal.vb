''' <summary>
''' Takes the place of System.Runtime.InteropServices.Marshal for this namespace: the host's
''' objects may be plain .NET objects, which are not released; COM objects are passed on.
''' </summary>
Friend NotInheritable Class Marshal
    Private Sub New()
    End Sub

    Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
        If o IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(o) Then
            Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        End If
        Return 0
    End Function
End Class
