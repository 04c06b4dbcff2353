Imports System.IO
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Writes the time series listed in the DSS catalog table to a DSS file, and the HEC-HMS gage
''' file that points at them. The records are written in text form, one block per DSS path name:
''' the path name, units, data type, then one "ddMMMyyyy HHmm value" line per value in time
''' order, closed by END.
''' </summary>
Public Class clsWriteHMSDSS

    ''' <summary>
    ''' Writes each path name of the catalog rows whose DSSFile is this file's name once, from its
    ''' latest row: the values of TSTABLE with the row's FeatureID and TSTypeID (= DSSTSID).
    ''' Returns False, after telling the user, when the tables cannot be read or the file cannot
    ''' be written.
    ''' </summary>
    Public Function WriteDSS(ByVal sDSSFile As String, ByVal pTSTable As ITable, ByVal pCatalog As ITable) As Boolean
        Try
            Dim sName As String = ParseFileName(sDSSFile)
            Dim nFeature As Integer = pTSTable.FindField(ApConfigHydro.FN_FEATUREID)
            Dim nType As Integer = pTSTable.FindField(ApConfigHydro.FN_TSTYPEID)
            Dim nTime As Integer = pTSTable.FindField(ApConfigHydro.FN_TSDATETIME)
            Dim nValue As Integer = pTSTable.FindField(ApConfigHydro.FN_TSVALUE)

            ' the series of each FeatureID and TSTypeID, in time order
            Dim series As New Dictionary(Of String, SortedList(Of Date, Object))
            Dim pCursor As ICursor = pTSTable.Search(Nothing, False)
            Dim pRow As IRow = pCursor.NextRow
            While Not pRow Is Nothing
                If IsDate(pRow.Value(nTime)) Then
                    Dim sKey As String = Trim("" & pRow.Value(nFeature)) & "|" & Val("" & pRow.Value(nType))
                    If Not series.ContainsKey(sKey) Then series(sKey) = New SortedList(Of Date, Object)
                    series(sKey)(CDate(pRow.Value(nTime))) = pRow.Value(nValue)
                End If
                pRow = pCursor.NextRow
            End While
            Marshal.ReleaseComObject(pCursor)

            Dim latest As Dictionary(Of String, Integer) = LatestRows(pCatalog, sName)
            Using writer As New StreamWriter(sDSSFile, False)
                pCursor = pCatalog.Search(Nothing, False)
                pRow = pCursor.NextRow
                While Not pRow Is Nothing
                    If latest.ContainsValue(pRow.OID) Then
                        Dim sKey As String = CatalogValue(pRow, ApConfigHydro.FN_FEATUREID) & "|" & Val(CatalogValue(pRow, ApConfigHydro.FN_DSSTSID))
                        writer.WriteLine(CatalogValue(pRow, ApConfigHydro.FN_PATHNAME))
                        writer.WriteLine("Units: " & CatalogValue(pRow, ApConfigHydro.FN_SUNITS))
                        writer.WriteLine("Type: " & CatalogValue(pRow, ApConfigHydro.FN_SDTYPE))
                        If series.ContainsKey(sKey) Then
                            For Each pair As KeyValuePair(Of Date, Object) In series(sKey)
                                Dim sValue As String = If(IsDBNull(pair.Value), "", Convert.ToString(pair.Value, Globalization.CultureInfo.InvariantCulture))
                                writer.WriteLine(pair.Key.ToString("ddMMMyyyy HHmm", Globalization.CultureInfo.InvariantCulture).ToUpper & " " & sValue)
                            Next
                        End If
                        writer.WriteLine("END")
                    End If
                    pRow = pCursor.NextRow
                End While
                Marshal.ReleaseComObject(pCursor)
            End Using
            Return True
        Catch ex As Exception
            MsgBox("Could not write the DSS file " & sDSSFile & ": " & ex.Message, MsgBoxStyle.Information, "Export to DSS")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the HEC-HMS gage file (the DSS file's name with the extension .gage) with one gage
    ''' per path name of this DSS file, from its latest catalog row: its B part as the gage name,
    ''' C part as the gage type, units, the DSS file and path name, and the given start and end
    ''' times.
    ''' </summary>
    Public Sub GenerateGageFile(ByVal apLayers As ApFramework9.ApLayers, ByVal sDSSFile As String, ByVal sStartDate As String, ByVal sEndDate As String)
        Try
            Dim sName As String = ParseFileName(sDSSFile)
            Dim pCatalog As ITable = apLayers.GetApLayerByTagName(ApConfigHydro.LN_DSSTSCATALOG).pTable
            Using writer As New StreamWriter(Path.ChangeExtension(sDSSFile, ".gage"), False)
                writer.WriteLine("Gage Manager: " & Path.GetFileNameWithoutExtension(sName))
                writer.WriteLine("End:")
                Dim latest As Dictionary(Of String, Integer) = LatestRows(pCatalog, sName)
                Dim pCursor As ICursor = pCatalog.Search(Nothing, False)
                Dim pRow As IRow = pCursor.NextRow
                While Not pRow Is Nothing
                    If latest.ContainsValue(pRow.OID) Then
                        writer.WriteLine()
                        writer.WriteLine("Gage: " & CatalogValue(pRow, ApConfigHydro.FN_B_PART))
                        writer.WriteLine("     Gage Type: " & CatalogValue(pRow, ApConfigHydro.FN_C_PART))
                        writer.WriteLine("     Units: " & CatalogValue(pRow, ApConfigHydro.FN_SUNITS))
                        writer.WriteLine("     Data Source Type: External DSS")
                        writer.WriteLine("     DSS File Name: " & sName)
                        writer.WriteLine("     DSS Pathname: " & CatalogValue(pRow, ApConfigHydro.FN_PATHNAME))
                        writer.WriteLine("     Start Time: " & sStartDate)
                        writer.WriteLine("     End Time: " & sEndDate)
                        writer.WriteLine("End:")
                    End If
                    pRow = pCursor.NextRow
                End While
                Marshal.ReleaseComObject(pCursor)
            End Using
        Catch ex As Exception
            MsgBox("Could not write the gage file for " & sDSSFile & ": " & ex.Message, MsgBoxStyle.Information, "Export to DSS")
        End Try
    End Sub

    ''' <summary>
    ''' The OID of the latest catalog row of each path name of this DSS file: the file holds one
    ''' record per path name, and each export appends its rows to the catalog.
    ''' </summary>
    Private Shared Function LatestRows(ByVal pCatalog As ITable, ByVal sName As String) As Dictionary(Of String, Integer)
        Dim latest As New Dictionary(Of String, Integer)
        Dim pCursor As ICursor = pCatalog.Search(Nothing, False)
        Dim pRow As IRow = pCursor.NextRow
        While Not pRow Is Nothing
            If StrComp(CatalogValue(pRow, ApConfigHydro.FN_DSSFILE), sName, CompareMethod.Text) = 0 Then latest(CatalogValue(pRow, ApConfigHydro.FN_PATHNAME)) = pRow.OID
            pRow = pCursor.NextRow
        End While
        Marshal.ReleaseComObject(pCursor)
        Return latest
    End Function

    Private Shared Function CatalogValue(ByVal pRow As IRow, ByVal sField As String) As String
        Dim nField As Integer = pRow.Fields.FindField(sField)
        If nField < 0 Then Return ""
        Return Trim("" & pRow.Value(nField))
    End Function

End Class
