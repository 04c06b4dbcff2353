Imports System.IO

''' <summary>Export To Excel: the configured layer's selected features (all when none is
''' selected) go to the cells of the configured workbook, saved under the document's xlsFiles
''' folder.</summary>
Public Class ExportToExcelTests

    Private ReadOnly m_folder As String = NewFolder()

    Public Sub New()
        Dim T As String = vbTab
        WriteFile(Path.Combine(m_folder, "hydro.gdb", "Catchment.tab"),
                  "!features polygon",
                  "OBJECTID:oid" & T & "Shape:geometry" & T & "HydroID:integer" & T & "Name:string(20)" & T & "AreaSqKm:double",
                  "1" & T & "POLYGON ((0 0, 10 0, 10 10, 0 10, 0 0))" & T & "101" & T & "Upper" & T & "1.234",
                  "2" & T & "POLYGON ((10 0, 20 0, 20 10, 10 10, 10 0))" & T & "102" & T & "Middle" & T & "2.5",
                  "3" & T & "POLYGON ((20 0, 30 0, 30 10, 20 10, 20 0))" & T & "103" & T & "Lower" & T & "0.75")
        WriteFile(Path.Combine(m_folder, "Basin.mxd"), "layer hydro.gdb/Catchment")
        ConfigDocument.Reload()
    End Sub

    ''' <summary>The lines of the one workbook the export saved.</summary>
    Private Function SavedWorkbook() As String()
        Dim files As String() = Directory.GetFiles(Path.Combine(m_folder, "xlsFiles"), "ApNExport_*.txt")
        Assert.Single(files)
        Return File.ReadAllLines(files(0))
    End Function

    <Fact>
    Public Sub SelectedFeaturesGoToTheConfiguredCells()
        OpenDocument(Path.Combine(m_folder, "Basin.mxd"), "Catchment", "HydroID >= 102")
        Dim seen As List(Of String) = Run("ApUtilsNet9.ApNExportToExcel", {})

        Assert.Empty(seen)
        Dim T As String = vbTab
        Assert.Equal({"[Export]",
                      "Layer" & T & "Catchment" & T & "Features" & T & "2",
                      "Hydro ID" & T & "Name" & T & "Area (km2)" & T,
                      "102" & T & "Middle" & T & "2.50" & T,
                      "103" & T & "Lower" & T & "0.75" & T}, SavedWorkbook())
    End Sub

    <Fact>
    Public Sub WithoutSelectionEveryFeatureIsExported()
        OpenDocument(Path.Combine(m_folder, "Basin.mxd"))
        Run("ApUtilsNet9.ApNExportToExcel", {})

        Dim lines As String() = SavedWorkbook()
        Assert.Equal("Layer" & vbTab & "Catchment" & vbTab & "Features" & vbTab & "3", lines(1))
        Assert.Equal({"101", "102", "103"}, lines.Skip(3).Select(Function(l) l.Split(ControlChars.Tab)(0)).ToArray())
    End Sub

End Class
