Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Extends ApConfig for the MiviBex commands: the shared dialogs and the SQL templates that the
''' study area intersect runs, kept in the table EPASQLString of the schema database.
''' </summary>
Public Class ApConfigIXDEZO
    Inherits ApConfig

    Public Const XML_CONFIG As String = "ArcHydroTools.xml"

    Public Const K_ApCatName As String = "MiviBex"

    ''' <summary>
    ''' The table of SQL templates: one row per template, its key in QueryName and its text in
    ''' SQLString.
    ''' </summary>
    Public Const TB_SQLSTRING As String = "EPASQLString"
    Public Const FN_QUERYNAME As String = "QueryName"
    Public Const FN_SQLSTRING As String = "SQLString"

    ''' <summary>
    ''' Shared dialogs: Nothing until a command builds one, and set back to Nothing when it is
    ''' cancelled or used.
    ''' </summary>
    Public Shared frmConnection As frmConnection
    Public Shared frmSelectSources As frmSelectSources

    Private Shared m_sqlQueryTable As ITable

    Sub New(Optional ByVal App As ESRI.ArcGIS.Framework.IApplication = Nothing, Optional ByVal bCreateLog As Boolean = False, Optional ByVal LogFileHd As String = "ApN")
        MyBase.New(App, XML_CONFIG, bCreateLog, LogFileHd)
        If Not App Is Nothing Then m_App = App
    End Sub

    ''' <summary>
    ''' The EPASQLString table of the schema database named by the MiviBex setting
    ''' SchemaDatabaseLocation, opened on first use; Nothing when it cannot be opened.
    ''' </summary>
    Public Shared ReadOnly Property SQLQueryTable() As ITable
        Get
            If m_sqlQueryTable Is Nothing Then
                Try
                    Dim sLocation As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MiviBex", _
                                                                                  ApConfig.K_SchemaDatabaseLocation)
                    Dim pWorkspace As IWorkspace = ApConfig.apProgMgr.pUtils.OpenAccessWorkSpace(sLocation, 0)
                    m_sqlQueryTable = ApConfig.OpenTableByName(pWorkspace, TB_SQLSTRING)
                Catch ex As Exception
                    m_sqlQueryTable = Nothing
                End Try
            End If
            Return m_sqlQueryTable
        End Get
    End Property

    ''' <summary>
    ''' The SQL template stored under the key (case ignored), or "" when the table is missing or
    ''' holds no such key.
    ''' </summary>
    Public Shared Function GetSQLQuery(ByVal pTable As ITable, ByVal sQueryName As String) As String
        If pTable Is Nothing Then Return ""
        Dim nName As Integer = pTable.FindField(FN_QUERYNAME)
        Dim nSQL As Integer = pTable.FindField(FN_SQLSTRING)
        If nName < 0 OrElse nSQL < 0 Then Return ""
        Dim pCursor As ICursor = pTable.Search(Nothing, False)
        Try
            Dim pRow As IRow = pCursor.NextRow
            While Not pRow Is Nothing
                If StrComp("" & pRow.Value(nName), sQueryName, CompareMethod.Text) = 0 Then Return "" & pRow.Value(nSQL)
                pRow = pCursor.NextRow
            End While
        Finally
            Marshal.ReleaseComObject(pCursor)
        End Try
        Return ""
    End Function

End Class
