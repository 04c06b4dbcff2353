Imports System.IO

''' <summary>Reset Target Locations: the list dialog asks which application;
''' the chosen application's (or every one's) locations and those of each map become the default
''' location.</summary>
Public Class ResetTargetsTests

    Public Sub New()
        Dim folder As String = NewFolder()
        WriteFile(Path.Combine(folder, "Basin.mxd"), "# a map without layers")
        OpenDocument(Path.Combine(folder, "Basin.mxd"))
        ' Reload restores the applications that TheOnlyApplicationIsReset removes from the shared
        ' document.
        ConfigDocument.Reload()
    End Sub

    Private Shared Function Locations(ByVal settings As String) As String()
        ' The vector, raster and time-series locations of one ApSettings node, in that order; a
        ' missing node gives Nothing.
        Return {ConfigDocument.Text(settings & "/VectorLocation"), ConfigDocument.Text(settings & "/RasterLocation"), ConfigDocument.Text(settings & "/TimeSeriesLocation")}
    End Function

    <Fact>
    Public Sub ChosenApplicationAndItsMapAreReset()
        ' The first OK accepts the choice list, and the second closes the message that follows.
        Dim seen As List(Of String) = Run("ApUtilsNet9.ApNResetTargets", {"OK", "OK"}, "lstChoices=StreamRouting")

        Assert.Contains(seen, Function(d) d.Contains("Target Locations for StreamRouting have been reset."))
        Assert.Equal({"DefaultLocation", "DefaultLocation", "DefaultLocation"}, Locations("ROOT/StreamRouting/ApSettings"))
        Assert.Equal({"DefaultLocation", "DefaultLocation", "DefaultLocation"}, Locations("ROOT/StreamRouting/MapViews/Basin/ApSettings"))
        ' Only the chosen application is reset: HydroConfig keeps its shipped HydroData paths.
        Assert.Equal({"HydroData\Vector", "HydroData\Raster", "HydroData\TimeSeries"}, Locations("ROOT/HydroConfig/ApSettings"))
    End Sub

    <Fact>
    Public Sub TheOnlyApplicationIsReset()
        ' Removing the other two applications leaves HydroConfig as the only one offered in the
        ' list.
        For Each app As String In {"StreamRouting", "FloodForecast"}
            Dim node As MSXML2.IXMLDOMNode = ConfigDocument.Node("ROOT/" & app)
            node.parentNode.removeChild(node)
        Next
        Dim seen As List(Of String) = Run("ApUtilsNet9.ApNResetTargets", {"OK", "OK"}, "lstChoices=HydroConfig")

        Assert.Contains(seen, Function(d) d.Contains("Target Locations for HydroConfig have been reset."))
        Assert.Equal({"DefaultLocation", "DefaultLocation", "DefaultLocation"}, Locations("ROOT/HydroConfig/ApSettings"))
    End Sub

    <Fact>
    Public Sub AllApplicationsResetsEveryApplication()
        Run("ApUtilsNet9.ApNResetTargets", {"OK", "OK"}, "lstChoices=All Applications")

        ' All Applications resets both the application settings and the Basin map settings of each
        ' of the three applications.
        For Each app As String In {"HydroConfig", "StreamRouting", "FloodForecast"}
            Assert.Equal({"DefaultLocation", "DefaultLocation", "DefaultLocation"}, Locations("ROOT/" & app & "/ApSettings"))
            Assert.Equal({"DefaultLocation", "DefaultLocation", "DefaultLocation"}, Locations("ROOT/" & app & "/MapViews/Basin/ApSettings"))
        Next
    End Sub

End Class
