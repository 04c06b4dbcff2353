''' <summary>
''' The ArcHydroNet commands as the host finds them: registered as ArcMap commands (all but
''' Export to DSS, which has no registration function), created by ProgID and started with the
''' host's application, which sets their captions.
''' </summary>
Public Class HostTests

    <Fact>
    Public Sub CommandsRegisterAndStartWithTheApplication()
        Dim host As New Host()
        Dim registered = Host.Registered("MxCommands")
        Assert.Contains(GetType(ArcHydroNet.AgreeSlopeBurn), registered)
        Assert.Contains(GetType(ArcHydroNet.MultiPointsDelineation), registered)
        Assert.Contains(GetType(ArcHydroNet.PopulateDrainAreaforDL), registered)
        Assert.DoesNotContain(GetType(ArcHydroNet.DSSExport), registered)

        Dim bars = host.Application.Document.CommandBars
        Assert.Equal("Burn Stream Slope", bars.Find("ArcHydroNet.AgreeSlopeBurn").Caption)
        Assert.Equal("Export to DSS", bars.Find("ArcHydroNet.DSSExport").Caption)
        Assert.Equal("Delineate from Multiple Inlets and Outlets", bars.Find("ArcHydroNet.MultiPointsDelineation").Caption)
        Assert.Equal("Populate DrainArea for Drainage Line", bars.Find("ArcHydroNet.PopulateDrainAreaforDL").Caption)
    End Sub

End Class
