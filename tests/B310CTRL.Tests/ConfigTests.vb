<Collection("B310")>
Public Class ConfigTests

    ' Loop configuration items, factory defaults, controller configuration items.
    <Fact>
    Public Sub LoopAndControllerConfigItemsAndFactoryDefaults()
        Dim oLp = SetupLoop(27, "LoopType", "11", "PGain", "7", "IGain", "1", "NormConst", "50", "SetpointHighLimit", "80",
                            "LoopOnTime1Enabled", "False", "TotalFlow", "1234.5")
        Assert.Equal(1234.5, oLp.PumpTotalFlowRate)
        Assert.True(oLp.ChangeConfigItem("PGain", "3"))
        Assert.Equal(3.0F, oLp.PGain)
        Assert.False(oLp.ChangeConfigItem("NoSuchItem", "3"))
        Assert.False(oLp.LoopConfig.ContainsKey("NoSuchItem"))
        ' a setter stores the value under the name that InitConfig and ChangeConfigItem read back
        oLp.LoopOnTime1Enable = True
        oLp.InitConfig()
        Assert.True(oLp.LoopOnTime1Enable)
        ' factory defaults: keys Item-Loop-Vessel-Drive-Temp-Size-Range, XX matches any
        Ctl().FactoryDefaults("PG-AUXANALOG-XX-XX-XX-XX-XX") = "2.5"
        Ctl().FactoryDefaults("NC-AUXANALOG-XX-XX-XX-XX-XX") = "20"
        oLp.SetFactoryDefaults()
        Assert.Equal(2.5F, oLp.PGain)
        Assert.Equal(0.0F, oLp.IGain)                  ' no key: PID gains default to 0
        Assert.Equal(20.0F, oLp.NormConst)
        Assert.Equal(10000.0F, oLp.SPHighLimit)        ' no key: an aux analog loop's high limit is 10000
        Assert.Equal("2.5", oLp.LoopConfig("PGain"))
        ' controller items are applied and mirrored into the configuration that 001 saves
        Ctl().ChangeCtrlConfigItem(clsB310Controller.ItemType.VSIZE, "7.5")
        Assert.Equal(7.5F, Ctl().VesselSize)
        Assert.Equal(CStr(7.5F), Ctl().CtrlConfig("VesselSize"))
        Ctl().ChangeCtrlConfigItem(clsB310Controller.ItemType.TMFC1SN, "SN-0001")
        Ctl().ChangeCtrlConfigItem(clsB310Controller.ItemType.TMFC2SN, "SN-0002")
        Assert.Equal("SN-0001", Ctl().CtrlConfig("TMFC1SerialNum"))
        Assert.Equal("SN-0002", Ctl().CtrlConfig("TMFC2SerialNum"))
        Ctl().ChangeCtrlConfigItem(clsB310Controller.ItemType.GMIX, 3)
        Assert.Equal(3, Ctl().GasMixMode)
        Assert.Equal("3", Ctl().CtrlConfig("GasMixMode"))
        Ctl().ChangeCtrlConfigItem(clsB310Controller.ItemType.GMIX, 0)
    End Sub

    ' Calibration zero and span of a loop from the raw module input.
    <Fact>
    Public Sub CalibrationZeroAndSpan()
        Dim oLp = SetupLoop(28, "LoopType", "11", "InputType", "7", "InputModule", "5", "InputDevice", "2",
                            "CalSpanGain", "1", "ZeroStandard", "0", "InputOffset", "0", "FilterGain", "1", "FilterBand", "0",
                            "SetpointHighLimit", "1000", "ControlMode", "1", "EnableCalibration", "True", "Active", "True")
        Dim oMod = Ctl().HdwModules(5)
        Ctl().PauseControlThread = False
        SetInputWord(oMod, 4, 1000)
        Assert.True(WaitFor(Function() oLp.RawInput = 1000))
        oLp.SetZero(0)
        Assert.Equal(1000, oLp.InputOffset)
        SetInputWord(oMod, 4, 3000)
        Assert.True(WaitFor(Function() oLp.RawInput = 3000))
        oLp.SetSpan(100)
        Assert.Equal(0.05F, oLp.CalSpanGain, 5)
        Assert.True(WaitFor(Function() Math.Abs(oLp.CurrValue - 100.0F) < 0.01))
        ' with calibration disabled neither changes
        oLp.EnableCalibration = False
        oLp.SetZero(5)
        Assert.Equal(1000, oLp.InputOffset)
        oLp.ChangeConfigItem("Active", "False")
    End Sub

End Class
