Imports LANVANEX

''' <summary>
''' The LANVANEX tools as the host finds them: registered as ArcMap commands, created by ProgID
''' and started with the host's application, which loads ArcHydroTools.xml.
''' </summary>
Public Class HostTests

    Private Const ConfigXml As String =
        "<ROOT>" &
        "<Default><ApSettings><LOGFILE>NOLOG</LOGFILE></ApSettings></Default>" &
        "<ArcHydro><ApSettings><ApFunctions><ApFunction Name=""HEPDataEntry""><HEPTypes>" &
        "<HEPType Name=""BRIDGE DECK"" Selection=""HydroJunction"" SubElementTable=""BRIDGE_DECK""/>" &
        "<HEPType Name=""WEIR"" Selection=""None"" SubElementTable=""None""/>" &
        "</HEPTypes></ApFunction></ApFunctions></ApSettings></ArcHydro>" &
        "</ROOT>"

    Public Sub New()
        IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ApUtilsNet9.ApConfig).Assembly.Location), ApConfigLANVANEX.XML_CONFIG), ConfigXml)
    End Sub

    <Fact>
    Public Sub HEPToolsStartWithTheConfiguredHEPTypes()
        Dim host As New Host()
        Dim registered = Host.Registered("MxCommands")
        Assert.Contains(GetType(CreateHEPBridge), registered)
        Assert.Contains(GetType(CreateHEP), registered)

        Dim bridge = host.Application.Document.CommandBars.Find("LANVANEX.CreateHEPBridge")
        Assert.Equal("Create HEP Bridge Type", bridge.Caption)
        ' OnCreate made the HEP list from HEPDataEntry/HEPTypes; the tools follow its choice
        Dim list = CType(ApConfigLANVANEX.FRM_HELPLIST.Controls("cboHEP"), Windows.Forms.ComboBox)
        Assert.Equal(New Object() {"BRIDGE DECK", "WEIR"}, list.Items.Cast(Of Object)().ToArray())
        Dim bridgeTool = CType(bridge, ESRI.ArcGIS.ArcMapUI.CommandItemClass).Command
        Assert.StartsWith("For BRIDGE DECK, right click", bridgeTool.Tooltip)

        list.SelectedIndex = 1
        Dim hepTool = CType(host.Application.Document.CommandBars.Find("LANVANEX.CreateHEP"), ESRI.ArcGIS.ArcMapUI.CommandItemClass).Command
        Assert.Equal("Click on a point to create WEIR", hepTool.Tooltip)
    End Sub

End Class
