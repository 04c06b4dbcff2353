Imports System.IO

''' <summary>Export To Excel, run from the host: the configured layer's selected features (all
''' when none is selected) go to the cells of a copy of the configured workbook, left open in
''' Excel for the user (the host shows it when it ends); the copy saved under the document's
''' xlsFiles folder holds the template only.</summary>
Public Class ExportToExcelTests

    ''' <summary>
    ''' Each instance gets its own folder, because RunHost starts the host in it and the export
    ''' makes an xlsFiles folder there.
    ''' </summary>
    Private ReadOnly m_folder As String = NewFolder()

    Public Sub New()
        Dim T As String = vbTab
        ' Three catchments with HydroID 101 to 103; the selection HydroID >= 102 picks only Middle
        ' and Lower.
        WriteFile(Path.Combine(m_folder, "hydro.gdb", "Catchment.tab"),
                  "!features polygon",
                  "OBJECTID:oid" & T & "Shape:geometry" & T & "HydroID:integer" & T & "Name:string(20)" & T & "AreaSqKm:double",
                  "1" & T & "POLYGON ((0 0, 10 0, 10 10, 0 10, 0 0))" & T & "101" & T & "Upper" & T & "1.234",
                  "2" & T & "POLYGON ((10 0, 20 0, 20 10, 10 10, 10 0))" & T & "102" & T & "Middle" & T & "2.5",
                  "3" & T & "POLYGON ((20 0, 30 0, 30 10, 20 10, 20 0))" & T & "103" & T & "Lower" & T & "0.75")
        ' Stream data is exported only once the Streams configuration has been chosen, in the last
        ' test.
        WriteFile(Path.Combine(m_folder, "hydro.gdb", "Stream.tab"),
                  "!features polyline",
                  "OBJECTID:oid" & T & "Shape:geometry" & T & "HydroID:integer" & T & "LengthKm:double",
                  "1" & T & "LINESTRING (0 0, 10 10)" & T & "201" & T & "14.14",
                  "2" & T & "LINESTRING (10 10, 20 10)" & T & "202" & T & "10")
        ' Stream is listed before Catchment, so the Catchment exports in the first two tests
        ' follow the configured layer name rather than the first layer.
        WriteFile(Path.Combine(m_folder, "Basin.mxd"), "layer hydro.gdb/Stream", "layer hydro.gdb/Catchment")
    End Sub

    ''' <summary>The sheets of each workbook the host showed open when it ended.</summary>
    Private Shared Function ShownWorkbooks(ByVal output As String) As List(Of String())
        Dim books As New List(Of String())
        Dim lines As String() = output.Split({vbLf}, StringSplitOptions.None)
        For i As Integer = 0 To lines.Length - 1
            If lines(i).StartsWith("Excel workbook ") Then
                ' A workbook's sheet lines run from its "Excel workbook" line up to the next blank
                ' line or the next workbook line.
                books.Add(lines.Skip(i + 1).TakeWhile(Function(l) l <> "" AndAlso Not l.StartsWith("Excel workbook ")).ToArray())
            End If
        Next
        Return books
    End Function

    <Fact>
    Public Sub SelectedFeaturesGoToTheWorkbookLeftOpenAndTheSavedCopyHoldsTheTemplate()
        ' The shown workbook holds the data: Area is written with two decimals (2.5 becomes 2.50)
        ' and each data row ends with an empty cell.
        Dim output As String = RunHost(m_folder, "--doc", "Basin.mxd", "--select", "Catchment", "HydroID >= 102", "run", "ApUtilsNet9.ApNExportToExcel")

        Dim T As String = vbTab
        Assert.Equal({"[Export]",
                      "Layer" & T & "Catchment" & T & "Features" & T & "2",
                      "Hydro ID" & T & "Name" & T & "Area (km2)" & T,
                      "102" & T & "Middle" & T & "2.50" & T,
                      "103" & T & "Lower" & T & "0.75" & T}, Assert.Single(ShownWorkbooks(output)))
        ' Assert.Single also checks that the export saved exactly one copy under xlsFiles.
        Dim saved As String = Assert.Single(Directory.GetFiles(Path.Combine(m_folder, "xlsFiles"), "ApNExport_*.txt"))
        ' The saved copy keeps the template's labels with empty layer-name and count cells,
        ' because the data went only to the workbook left open.
        Assert.Equal({"[Export]", "Layer" & T & T & "Features"}, File.ReadAllLines(saved))
    End Sub

    <Fact>
    Public Sub WithoutSelectionEveryFeatureIsExported()
        ' Without --select all three features go out, so the count cell reads 3 and the rows from
        ' index 3 on hold HydroIDs 101 to 103.
        Dim lines As String() = Assert.Single(ShownWorkbooks(RunHost(m_folder, "--doc", "Basin.mxd", "run", "ApUtilsNet9.ApNExportToExcel")))

        Assert.Equal("Layer" & vbTab & "Catchment" & vbTab & "Features" & vbTab & "3", lines(1))
        Assert.Equal({"101", "102", "103"}, lines.Skip(3).Select(Function(l) l.Split(ControlChars.Tab)(0)).ToArray())
    End Sub

    <Fact>
    Public Sub ConfigurationChosenEarlierInTheSessionDecidesWhatIsExported()
        ' Fills and answers are used in the order the dialogs open: the first ApNFunctionConfig
        ' run picks Streams at Application level and confirms with Yes, and the second picks
        ' Catchments.
        Dim output As String = RunHost(m_folder, "--doc", "Basin.mxd",
                                       "--fill", "cboConfigs=Streams", "--fill", "cboLevels=Application", "--answer", "OK", "--answer", "Yes",
                                       "--fill", "cboConfigs=Catchments", "--fill", "cboLevels=Application", "--answer", "OK", "--answer", "Yes",
                                       "run", "ApUtilsNet9.ApNFunctionConfig", "run", "ApUtilsNet9.ApNExportToExcel",
                                       "run", "ApUtilsNet9.ApNFunctionConfig", "run", "ApUtilsNet9.ApNExportToExcel")

        Dim books As List(Of String()) = ShownWorkbooks(output)
        ' Each export run shows one workbook.
        Assert.Equal(2, books.Count)
        ' Streams: a field a row, a stream a column.
        Dim T As String = vbTab
        ' Streams put one field per row and one stream per column (FLDASROW 1), with lengths at
        ' one decimal, so 14.14 becomes 14.1 and 10 becomes 10.0.
        Assert.Equal({"Hydro ID" & T & "201" & T & "202", "Length (km)" & T & "14.1" & T & "10.0"}, books(0).Skip(3).ToArray())
        ' Catchments put one field per column, here Hydro ID and Name, so the header row is
        ' already at index 2.
        Assert.Equal({"Hydro ID" & T & "Name" & T, "101" & T & "Upper" & T, "102" & T & "Middle" & T, "103" & T & "Lower" & T}, books(1).Skip(2).ToArray())
    End Sub

End Class
