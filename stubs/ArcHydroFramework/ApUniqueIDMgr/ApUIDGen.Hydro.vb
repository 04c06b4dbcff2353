' Stand-in for the ApUniqueIDMgr library (outside library of the same family): the members the
' drainage parts call beside those ApUniqueIDMgrExt uses.
Imports ESRI.ArcGIS.Geodatabase

Namespace ApUniqueIDMgr

    Partial Public Interface IApUIDGen
        Sub GetUniqueIDs(ByVal sDatasetName As String, ByVal pClass As Object, ByVal nCount As Integer, ByRef ids() As Double, ByVal sIDName As String, ByVal sDBConn As String, ByVal sDBFactory As String)
    End Interface

    Partial Public Class ApUIDGen

        ''' <summary>The next nCount IDs of sIDName from the counter table of the class's
        ''' workspace, in order.</summary>
        Public Sub GetUniqueIDs(ByVal sDatasetName As String, ByVal pClass As Object, ByVal nCount As Integer, ByRef ids() As Double, ByVal sIDName As String, ByVal sDBConn As String, ByVal sDBFactory As String) Implements IApUIDGen.GetUniqueIDs
            Dim nLast As Integer = GetNextID(CType(pClass, IDataset).Workspace, sIDName, nCount)
            ReDim ids(nCount - 1)
            For i As Integer = 0 To nCount - 1
                ids(i) = nLast - nCount + 1 + i
            Next
        End Sub
    End Class

End Namespace
