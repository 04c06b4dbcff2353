Imports ApUtilsNet9

''' <summary>The unit conversions of the ApConfig base class.</summary>
Public Class ConfigTests

    <Fact>
    Public Sub Meter2OtherUnitGivesUnitsPerMeter()
        Dim cfg As New ApNConfig(TestHost.Host.Application, False)
        ' Meter2OtherUnit returns how many of the unit make one meter: 1000 millimeters, or 0.001
        ' kilometers.
        Assert.Equal(1000, cfg.Meter2OtherUnit(ApConfig.OtherUnit.Millimeter))
        Assert.Equal(0.001, cfg.Meter2OtherUnit(ApConfig.OtherUnit.Kilometer))
        ' Compared after rounding to six decimal places, since the reciprocal of MetersPerAcreD is
        ' a floating-point value that need not match exactly.
        Assert.Equal(1 / ApConfig.MetersPerAcreD, cfg.Meter2OtherUnit(ApConfig.OtherUnit.AcreD), 6)
    End Sub

End Class
