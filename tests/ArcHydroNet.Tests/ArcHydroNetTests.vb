Imports System.IO

''' <summary>
''' The ArcHydroNet commands run from the host on data and documents the test writes: Export to
''' DSS, Populate DrainArea, and the two commands that stop at the refused Spatial Analyst licence.
''' </summary>
Public Class ArcHydroNetTests

    ''' <summary>
    ''' Builds the closed ring of an axis-aligned rectangle; for example, Box(0, 0, 100, 100) is a
    ''' 100 by 100 square of area 10000, which the drain-area sums rely on.
    ''' </summary>
    Private Shared Function Box(ByVal x0 As Integer, ByVal y0 As Integer, ByVal x1 As Integer, ByVal y1 As Integer) As String
        Return String.Format("POLYGON (({0} {1}, {0} {3}, {2} {3}, {2} {1}, {0} {1}))", x0, y0, x1, y1)
    End Function

    ''' <summary>Features J1, J2 and J3 with precipitation series (J1 also a streamflow value) in
    ''' TimeSeries.gdb, and an empty DSS catalog.</summary>
    Private Shared Function WriteTimeSeries() As String
        ' Cells are written with "|" between them.
        Dim folder As String = NewFolder("dss")
        WriteFile(folder, "TimeSeries.gdb/TSLAYER.tab",
                  "!features point",
                  "OBJECTID:oid|Shape:geometry|HydroID:integer|Name:string(20)",
                  "1|POINT (10 10)|11|J1",
                  "2|POINT (20 20)|12|J2",
                  "3|POINT (30 30)|13|J3")
        ' TSTypeID 2 is incremental hourly precipitation in inches; these fields give the C, E and
        ' F parts, the units and the types of each catalog row.
        WriteFile(folder, "TimeSeries.gdb/TSTYPEINFO.tab",
                  "OBJECTID:oid|TSTypeID:integer|Variable:string(30)|Units:string(10)|IsRegular:integer|TSInterval:string(10)|DataType:string(20)|Origin:string(20)",
                  "1|1|Streamflow|cfs|1|1 Hour|Instantaneous|Recorded",
                  "2|2|Precipitation|in|1|1 Hour|Incremental|Recorded")
        ' J1's precipitation rows are out of time order (15:00, 13:00, 14:00) so that the sorting
        ' of the export shows; J1's streamflow row and J3's row are not exported in the first
        ' test.
        WriteFile(folder, "TimeSeries.gdb/TSTABLE.tab",
                  "OBJECTID:oid|FeatureID:integer|TSTypeID:integer|TSDateTime:date|TSValue:double",
                  "1|11|2|2020-03-05 15:00:00|12.5",
                  "2|11|2|2020-03-05 13:00:00|10",
                  "3|11|2|2020-03-05 14:00:00|11.25",
                  "4|12|2|2020-03-05 14:00:00|7",
                  "5|12|2|2020-03-05 13:00:00|6",
                  "6|11|1|2020-03-05 12:00:00|0.4",
                  "7|13|2|2020-03-05 13:00:00|3")
        ' The catalog has only a header, and each export appends one row per exported feature.
        WriteFile(folder, "TimeSeries.gdb/DSSTSCATALOG.tab",
                  "OBJECTID:oid|FeatureID:string(20)|DSSTSID:string(10)|PathName:string(120)|DSSFile:string(60)|A_Part:string(30)|B_Part:string(30)|C_Part:string(30)|D_Part:string(30)|E_Part:string(30)|F_Part:string(30)|sUnits:string(10)|sType:string(20)|sDType:string(20)|sBTime:string(10)")
        ' The series, type and catalog tables are added to the document as tables beside the point
        ' layer.
        WriteFile(folder, "Basin.mxd", "layer TimeSeries.gdb/TSLAYER", "table TimeSeries.gdb/TSTABLE",
                  "table TimeSeries.gdb/TSTYPEINFO", "table TimeSeries.gdb/DSSTSCATALOG")
        Return folder
    End Function

    <Fact>
    Public Sub ExportToDSSWritesTheCatalogTheSeriesInTimeOrderAndTheGageFileOncePerPathName()
        Dim folder As String = WriteTimeSeries()
        ' J1 and J2 selected; the dialog (type 2, a file of its own), then the message of the end
        Dim args As String() = {"--doc", "Basin.mxd", "--select", "TSLAYER", "HydroID <= 12", "--fill", "cboTSType=2: Precipitation",
                                "--fill", "txtDSSFile=" & Path.Combine(folder, "Rain.dss"), "--answer", "OK", "--answer", "OK", "run", "ArcHydroNet.DSSExport"}
        ' Run gives the host's exit code and its output.
        Dim result = Run(folder, args)
        Assert.True(result.Code = 0, result.Output)
        Assert.Contains("Export to DSS successfully completed.", result.Output)

        Dim catalog = ReadRows(Path.Combine(folder, "TimeSeries.gdb", "DSSTSCATALOG.tab"))
        ' Only the selected J1 and J2 are exported, in that order, and FeatureID holds their
        ' HydroIDs.
        Assert.Equal({"11", "12"}, catalog.Select(Function(r) r("FeatureID")).ToArray())
        ' A path name is /A/B/C/D/E/F/: the file name without its extension, the feature name, the
        ' variable, the date, the interval without its space, and the origin, all in upper case.
        Assert.Equal({"/RAIN/J1/PRECIPITATION/05MAR2020/1HOUR/RECORDED/", "/RAIN/J2/PRECIPITATION/05MAR2020/1HOUR/RECORDED/"},
                     catalog.Select(Function(r) r("PathName")).ToArray())
        Dim first = catalog(0)
        ' Incremental precipitation becomes DSS type PER-CUM, and sBTime is 1300, the earliest
        ' time of J1's series rather than the time of its first row.
        Assert.Equal({"Rain", "J1", "Precipitation", "05MAR2020", "1HOUR", "Recorded", "in", "Incremental", "PER-CUM", "1300", "Rain.dss", "2"},
                     {"A_Part", "B_Part", "C_Part", "D_Part", "E_Part", "F_Part", "sUnits", "sType", "sDType", "sBTime", "DSSFile", "DSSTSID"}.Select(Function(f) first(f)).ToArray())

        Dim dss = File.ReadAllLines(Path.Combine(folder, "Rain.dss"))
        ' Each series is written in time order, so J1's rows give 10, 11.25 and 12.5 at 1300, 1400
        ' and 1500, and each series ends with END.
        Assert.Equal({"/RAIN/J1/PRECIPITATION/05MAR2020/1HOUR/RECORDED/", "Units: in", "Type: PER-CUM",
                      "05MAR2020 1300 10", "05MAR2020 1400 11.25", "05MAR2020 1500 12.5", "END",
                      "/RAIN/J2/PRECIPITATION/05MAR2020/1HOUR/RECORDED/", "Units: in", "Type: PER-CUM",
                      "05MAR2020 1300 6", "05MAR2020 1400 7", "END"}, dss)
        Dim gage As String = File.ReadAllText(Path.Combine(folder, "Rain.gage"))
        ' The gage file beside the DSS file gets one Gage entry per exported feature, along with
        ' the path name of its series.
        Assert.Equal({"Gage: J1", "Gage: J2"}, File.ReadAllLines(Path.Combine(folder, "Rain.gage")).Where(Function(l) l.StartsWith("Gage:")).ToArray())
        Assert.Contains("DSS Pathname: /RAIN/J2/PRECIPITATION/05MAR2020/1HOUR/RECORDED/", gage)

        ' a second export appends its rows to the catalog; the files hold each path name once
        result = Run(folder, args)
        Assert.True(result.Code = 0, result.Output)
        ' The second run adds two more catalog rows, making four, but leaves both files as they
        ' were because their path names are already there.
        Assert.Equal(4, ReadRows(Path.Combine(folder, "TimeSeries.gdb", "DSSTSCATALOG.tab")).Count)
        Assert.Equal(dss, File.ReadAllLines(Path.Combine(folder, "Rain.dss")))
        Assert.Equal(gage, File.ReadAllText(Path.Combine(folder, "Rain.gage")))
    End Sub

    <Fact>
    Public Sub ExportToDSSTrimsAnUpperCaseExtensionFromTheAPartAndKeepsTheFileName()
        Dim folder As String = WriteTimeSeries()
        ' The file Flow.DSS gives the A part Flow, with the upper-case extension trimmed, while
        ' DSSFile keeps the name as given.
        Dim result = Run(folder, "--doc", "Basin.mxd", "--select", "TSLAYER", "HydroID = 11", "--fill", "cboTSType=2: Precipitation",
                         "--fill", "txtDSSFile=" & Path.Combine(folder, "Flow.DSS"), "--answer", "OK", "--answer", "OK", "run", "ArcHydroNet.DSSExport")
        Assert.True(result.Code = 0, result.Output)
        Dim row = ReadRows(Path.Combine(folder, "TimeSeries.gdb", "DSSTSCATALOG.tab")).Single()
        Assert.Equal({"Flow", "Flow.DSS", "/FLOW/J1/PRECIPITATION/05MAR2020/1HOUR/RECORDED/"}, {row("A_Part"), row("DSSFile"), row("PathName")})
    End Sub

    <Fact>
    Public Sub ExportToDSSWithoutAFileAsksForOneAndWritesNothing()
        Dim folder As String = WriteTimeSeries()
        ' OK with the file emptied, the message, then Cancel
        Dim result = Run(folder, "--doc", "Basin.mxd", "--fill", "txtDSSFile=", "--answer", "OK", "--answer", "OK", "--answer", "Cancel",
                         "run", "ArcHydroNet.DSSExport")
        ' OK with the file emptied brings up "Specify the DSS file.", whose OK returns to the
        ' dialog, and Cancel then ends the command.
        Assert.True(result.Code = 0, result.Output)
        Assert.Contains("Specify the DSS file.", result.Output)
        ' Nothing is appended to the catalog and no .dss or .gage file is made.
        Assert.Empty(ReadRows(Path.Combine(folder, "TimeSeries.gdb", "DSSTSCATALOG.tab")))
        Assert.Empty(Directory.GetFiles(folder, "*.dss").Concat(Directory.GetFiles(folder, "*.gage")))
    End Sub

    ''' <summary>Two drainage lines draining catchments 101 (100 x 100) and 102 (100 x 200), whose
    ''' adjoint catchments (GridID 5 and 6) are 100 x 300 and 100 x 500; a third line as given.</summary>
    Private Shared Function WriteDrainage(ByVal thirdDrainID As String) As String
        Dim folder As String = NewFolder("drainarea")
        ' DrainID points each line at a catchment HydroID, and DrainArea starts empty.
        WriteFile(folder, "Hydro.gdb/DrainageLine.tab",
                  "!features polyline",
                  "OBJECTID:oid|Shape:geometry|HydroID:integer|DrainID:integer|DrainArea:double",
                  "1|LINESTRING (50 0, 50 100)|1|101|",
                  "2|LINESTRING (150 0, 150 200)|2|102|",
                  "3|LINESTRING (250 0, 250 50)|3|" & thirdDrainID & "|")
        ' Catchment 101 covers 10000 and catchment 102 covers 20000; GridID ties each to its
        ' adjoint catchment.
        WriteFile(folder, "Hydro.gdb/Catchment.tab",
                  "!features polygon",
                  "OBJECTID:oid|Shape:geometry|HydroID:integer|GridID:integer",
                  "1|" & Box(0, 0, 100, 100) & "|101|5",
                  "2|" & Box(100, 0, 200, 200) & "|102|6")
        ' Adjoint catchment 5 covers 100 x 300 = 30000, and adjoint catchment 6 covers 100 x 500 =
        ' 50000.
        WriteFile(folder, "Hydro.gdb/AdjointCatchment.tab",
                  "!features polygon",
                  "OBJECTID:oid|Shape:geometry|GridID:integer",
                  "1|" & Box(0, 100, 100, 400) & "|5",
                  "2|" & Box(100, 200, 200, 700) & "|6")
        WriteFile(folder, "drain.mxd", "layer Hydro.gdb/DrainageLine", "layer Hydro.gdb/Catchment", "layer Hydro.gdb/AdjointCatchment")
        Return folder
    End Function

    Private Shared Function DrainAreas(ByVal folder As String) As String()
        Return ReadRows(Path.Combine(folder, "Hydro.gdb", "DrainageLine.tab")).Select(Function(r) r("DrainArea")).ToArray()
    End Function

    <Fact>
    Public Sub PopulateDrainAreaStoresCatchmentPlusAdjointCatchmentArea()
        Dim folder As String = WriteDrainage("")
        ' The selection leaves out the third line, whose DrainID is empty here.
        Dim result = Run(folder, "--doc", "drain.mxd", "--select", "DrainageLine", "DrainID IS NOT NULL", "--answer", "OK",
                         "run", "ArcHydroNet.PopulateDrainAreaforDL")
        Assert.True(result.Code = 0, result.Output)
        Assert.Contains("Populate DrainArea for Drainage Line successfully completed.", result.Output)
        ' DrainArea is the catchment area plus the adjoint catchment area: 10000 + 30000 = 40000
        ' and 20000 + 50000 = 70000, while the unselected line stays empty.
        Assert.Equal({"40000", "70000", ""}, DrainAreas(folder))
    End Sub

    <Theory>
    <InlineData("", "DrainID is not assigned to the drainage feature!")>
    <InlineData("999", "There is no catchment with HydroID 999!")>
    Public Sub PopulateDrainAreaStopsAtALineWithoutItsCatchmentAndWritesNothing(ByVal drainID As String, ByVal message As String)
        ' With no selection every line is processed, so the third line's empty or unknown DrainID
        ' is reached.
        Dim folder As String = WriteDrainage(drainID)
        ' no selection: the question whether to process every line, then the message
        Dim result = Run(folder, "--doc", "drain.mxd", "--answer", "OK", "--answer", "OK", "run", "ArcHydroNet.PopulateDrainAreaforDL")
        Assert.True(result.Code = 0, result.Output)
        Assert.Contains(message, result.Output)
        ' The faulty third line stops the command, and even the two valid lines get no DrainArea.
        Assert.Equal({"", "", ""}, DrainAreas(folder))
    End Sub

    <Theory>
    <InlineData("ArcHydroNet.AgreeSlopeBurn")>
    <InlineData("ArcHydroNet.MultiPointsDelineation")>
    Public Sub SpatialAnalystCommandsStopAtTheRefusedLicenceAndWriteNothing(ByVal progID As String)
        Dim folder As String = NewFolder("licence")
        ' A 2 by 2 ASCII grid with 10-unit cells, written as the DEM, flow direction and stream
        ' grids.
        Dim grid As String() = {"ncols 2", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 10", "NODATA_value -9999", "1 2", "4 8"}
        WriteFile(folder, "DEM.asc", grid)
        WriteFile(folder, "FlowDirGrid.asc", grid)
        WriteFile(folder, "StreamGrid.asc", grid)
        WriteFile(folder, "Hydro.gdb/Stream.tab", "!features polyline", "OBJECTID:oid|Shape:geometry|FromElev:double|ToElev:double",
                  "1|LINESTRING (5 15, 15 5)|8|1")
        WriteFile(folder, "Hydro.gdb/PointSource.tab", "!features point", "OBJECTID:oid|Shape:geometry|Name:string(25)|DESCRIPTION:string(25)|SrcType:integer|SnapOn:integer",
                  "1|POINT (15 5)|Outlet|outlet|0|0")
        WriteFile(folder, "Hydro.gdb/Watershed.tab", "!features polygon", "OBJECTID:oid|Shape:geometry|HydroID:integer")
        WriteFile(folder, "Hydro.gdb/WatershedPoint.tab", "!features point", "OBJECTID:oid|Shape:geometry|HydroID:integer|DrainID:integer|Name:string(25)|DESCRIPTION:string(25)|SrcType:integer|OnRiver:integer")
        WriteFile(folder, "licence.mxd", "layer Hydro.gdb/Stream", "layer Hydro.gdb/PointSource", "layer Hydro.gdb/Watershed",
                  "layer Hydro.gdb/WatershedPoint", "layer DEM.asc", "layer FlowDirGrid.asc", "layer StreamGrid.asc")
        ' Records every file's path and content, so they can be compared after the run to show
        ' that nothing changed.
        Dim before = Directory.GetFiles(folder, "*", SearchOption.AllDirectories).OrderBy(Function(f) f).Select(Function(f) f & ":" & File.ReadAllText(f)).ToArray()

        ' The single OK closes the licence message.
        Dim result = Run(folder, "--doc", "licence.mxd", "--answer", "OK", "run", progID)
        Assert.True(result.Code = 0, result.Output)
        Assert.Contains("Spatial Analyst", result.Output)
        Assert.Equal(before, Directory.GetFiles(folder, "*", SearchOption.AllDirectories).OrderBy(Function(f) f).Select(Function(f) f & ":" & File.ReadAllText(f)).ToArray())
    End Sub

End Class
