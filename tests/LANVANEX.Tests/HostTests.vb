''' <summary>
''' The LANVANEX tools as the host finds them: registered as ArcMap commands, created by ProgID
''' and started with the host's application.
''' </summary>
Public Class HostTests

    <Fact>
    Public Sub HEPToolsRegisterAndStartWithTheApplication()
        Dim host As New Host()
        Dim registered = Host.Registered("MxCommands")
        Assert.Contains(GetType(LANVANEX.CreateHEPBridge), registered)
        Assert.Contains(GetType(LANVANEX.CreateHEP), registered)

        Dim item = host.Application.Document.CommandBars.Find("LANVANEX.CreateHEPBridge")
        Assert.Equal("Create HEP Bridge Type", item.Caption)
        ' OnCreate made the HEP list that the tool's tooltip and clicks follow
        Assert.NotNull(LANVANEX.ApConfigLANVANEX.FRM_HELPLIST)
    End Sub

End Class
