Imports ApUtilsNet9

''' <summary>
''' A command's OnCreate builds its ApConfig, which finds the framework extension in the host and
''' loads the configuration file from the application folder.
''' </summary>
Public Class ConfigTests

    Private Const ConfigXml As String =
        "<ROOT>" &
        "<Default><ApSettings><LOGFILE>NOLOG</LOGFILE></ApSettings></Default>" &
        "<HydroConfig><ApSettings><HelpFileName>ApN.chm</HelpFileName><WEBDEBUG>0</WEBDEBUG></ApSettings></HydroConfig>" &
        "</ROOT>"

    Public Sub New()
        IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(ApConfig).Assembly.Location), ApNConfig.XML_CONFIG), ConfigXml)
    End Sub

    <Fact>
    Public Sub CommandCreationLoadsConfigurationThroughFrameworkExtension()
        Dim host As ArcMapHost.Host = TestHost.Host
        host.Run("ApUtilsNet9.ApNResetTargets")

        Assert.Same(host.Application, ApConfig.apProgMgr.pApp)
        Assert.Equal("HydroConfig", ApConfig.configNodeName(ApNConfig.XML_CONFIG))
        Assert.Equal("ApN.chm", ApConfig.helpFileName)
        Assert.Equal(New Object() {"Default", "HydroConfig"}, ApConfig.GetApplicationNames().ToArray())
    End Sub

    <Fact>
    Public Sub Meter2OtherUnitGivesUnitsPerMeter()
        Dim cfg As New ApNConfig(TestHost.Host.Application, False)
        Assert.Equal(1000, cfg.Meter2OtherUnit(ApConfig.OtherUnit.Millimeter))
        Assert.Equal(0.001, cfg.Meter2OtherUnit(ApConfig.OtherUnit.Kilometer))
        Assert.Equal(1 / ApConfig.MetersPerAcreD, cfg.Meter2OtherUnit(ApConfig.OtherUnit.AcreD), 6)
    End Sub

End Class
