''' <summary>The ApUtilsNet9 toolbar as the host lists it after registering the parts.</summary>
Public Class ToolbarTests

    <Fact>
    Public Sub ToolbarListsAdditionalUtilitiesMenuWithItsCommands()
        Dim host As ArcMapHost.Host = TestHost.Host
        ' Bars gives the host's listing, indented by nesting; the menu and its six entries follow
        ' directly after the toolbar line.
        Dim lines As List(Of String) = host.Bars()
        Dim i As Integer = lines.IndexOf("toolbar ""ApUtilsNet9"" (ApUtilsNet9.ApNToolBar)")
        Assert.True(i >= 0, String.Join(vbLf, lines))
        ' An item whose class the host cannot find is listed as MISSING, and the last two commands
        ' are listed with the host's "|" prefix.
        Assert.Equal(New String() {
            "  menu ""Additional Utilities"" (ApUtilsNet9.ApNMenu)",
            "    command ""Configure Function Parameters"" (ApUtilsNet9.ApNFunctionConfig)",
            "    command ""Export To Excel"" (ApUtilsNet9.ApNExportToExcel)",
            "    ArcMapExportXMLGUI9.ClsArcMapExchange: MISSING",
            "    | command ""Reset Target Locations"" (ApUtilsNet9.ApNResetTargets)",
            "    | command ""CreateIDTable"" (ApUtilsNet9.ApCreateIDTable)"}, lines.Skip(i + 1).Take(6).ToArray())
    End Sub

    <Fact>
    Public Sub CreateIDTableIsRegisteredAsMapCommand()
        Dim host As ArcMapHost.Host = TestHost.Host
        ' Registered gives the types the host registered in the MxCommands category.
        Assert.Contains(GetType(ApUtilsNet9.ApCreateIDTable), ArcMapHost.Host.Registered("MxCommands"))
    End Sub

End Class
