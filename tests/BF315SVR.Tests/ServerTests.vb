Imports System.Reflection

''' <summary>The jobs of the server, through its OPC items as a client reaches them.</summary>
<Collection("Server")>
Public Class ServerTests
    Private ReadOnly S As ServerRun

    Public Sub New(oRun As ServerRun)
        S = oRun
    End Sub

    Private Function CfgFile() As String
        Return File.ReadAllText(S.ActiveFile("CtrlConfig.Cfg"))
    End Function

    ' A loop's PV, SP, mode and output; SP and mode written as a client writes them.
    <Fact>
    Public Sub LoopValuesAreReadAndWrittenThroughTheProvider()
        Dim oPV As clsOPCItemValue = S.Opc.ReadItem("BF315.Loop2.PV")   ' Temp: the RTD of the analog module
        Assert.Equal(clsOPCProvider.S_OK, oPV.Result)
        Assert.Equal(192S, oPV.Quality)
        Assert.IsType(Of Single)(oPV.Value)
        Assert.Equal("Temp", S.Read("BF315.Loop2.Name"))

        S.Write("BF315.Loop2.SP", 41.5)
        S.Write("BF315.Loop2.Mode", 1)
        Assert.Equal(41.5!, CSng(S.Read("BF315.Loop2.SP")))
        Assert.Equal(1, CInt(S.Read("BF315.Loop2.Mode")))
        ' in AUTO the control pass drives the heater output (the PV is far below the SP) once the jacket has primed (29 passes)
        Assert.True(ServerRun.WaitFor(Function() CSng(S.Read("BF315.Loop2.OU")) > 0, 40000))
        ' the change reaches CtrlConfig.Cfg with the delayed write
        Assert.True(ServerRun.WaitFor(Function() CfgFile().Contains("<item key=""Setpoint"" value=""41.5"" />"), 15000))

        Assert.Equal(clsOPCProvider.OPC_E_BADRIGHTS, S.Opc.WriteItem("BF315.Loop2.PV", 1))
        Assert.Equal(clsOPCProvider.OPC_E_UNKNOWNITEMID, S.Opc.ReadItem("BF315.Loop99.PV").Result)
        S.Write("BF315.Loop2.Mode", 0)
    End Sub

    ' Unit and loop configuration items are applied and persisted; the whole file is read and replaced.
    <Fact>
    Public Sub ConfigurationItemsArePersistedAndTheFileIsReplaced()
        S.Write("BF315.VesselSize", 7.5)
        S.Write("BF315.Loop2.LpConfig.PGain", "12.5")
        Assert.Equal(7.5!, CSng(S.Read("BF315.VesselSize")))
        Assert.Equal("12.5", S.Read("BF315.Loop2.LpConfig.PGain"))
        Assert.True(ServerRun.WaitFor(Function() CfgFile().Contains("<item key=""VesselSize"" value=""7.5"" />") AndAlso
                                                 CfgFile().Contains("<item key=""PGain"" value=""12.5"" />"), 15000))

        Dim sCfg As String = CStr(S.Read("BF315.ConfigFile"))
        Assert.Contains("<BF315_CONFIG>", sCfg)
        Assert.Contains("<LOOP_CONFIG31>", sCfg)
        S.Write("BF315.ConfigFile", sCfg.Replace("<item key=""VesselSize"" value=""7.5"" />", "<item key=""VesselSize"" value=""3"" />"))
        Assert.Equal(3.0!, CSng(S.Read("BF315.VesselSize")))
        Assert.Contains("<item key=""VesselSize"" value=""3"" />", CfgFile())
    End Sub

    ' A config write that cannot open its temp file gives up, and later writes still go through.
    <Fact>
    Public Sub ConfigWriteThatCannotOpenItsTempFileLeavesLaterWritesFree()
        Dim sTmp As String = S.ActiveFile("CtrlConfig.tmp")
        Directory.CreateDirectory(sTmp)
        Dim oWriter As New Thread(Sub()
                                      Try
                                          Call New BF315SVR.QUAVOVEXController.clsXmlConfig(ServerRun.G("WRITEDRIVE") & "Active\CtrlConfig.Cfg").WriteConfig()
                                      Catch ex As Exception
                                      End Try
                                  End Sub)
        oWriter.Start()
        oWriter.Join()
        Directory.Delete(sTmp)
        S.Write("BF315.VesselSize", 6.5)
        Assert.Equal(6.5!, CSng(S.Read("BF315.VesselSize")))
    End Sub

    ' Save the configuration as a recipe, list, load and delete it.
    <Fact>
    Public Sub RecipesAreSavedListedLoadedAndDeleted()
        S.Write("BF315.Loop3.SP", 6.8)
        S.Write("BF315.SaveRecipeFile", "Batch7")
        Assert.True(File.Exists(S.ActiveFile("Batch7.rcp")))
        Assert.Equal("Batch7|", S.Read("BF315.RecipeList"))
        Assert.Equal("Batch7", S.Read("BF315.ActiveRecipeFile"))

        S.Write("BF315.Loop3.SP", 7.2)
        Assert.True(ServerRun.WaitFor(Function() CfgFile().Contains("value=""7.2"""), 15000))
        S.Write("BF315.ActiveRecipeFile", "Batch7")
        Assert.Equal(6.8!, CSng(S.Read("BF315.Loop3.SP")))

        S.Write("BF315.StoredRecipeFile", "Batch7|<Delete Recipe/>")
        Assert.False(File.Exists(S.ActiveFile("Batch7.rcp")))
        Assert.Equal("", S.Read("BF315.RecipeList"))
    End Sub

    ' The PV/SP history of a loop over a window at an interval.
    <Fact>
    Public Sub DataLogGivesTheHistoryOverAWindow()
        S.Write("BF315.Loop2.SP", 37)
        Assert.True(ServerRun.WaitFor(Function() CInt(S.Read("BF315.DLogSampleRate")) = 5))
        Dim dEnd As Date = Date.Now
        S.Write("BF315.DLogReadStart", dEnd.AddSeconds(-60))
        S.Write("BF315.DLogReadEnd", dEnd)
        S.Write("BF315.DLogReadInterval", 5)
        Dim aSP() As Single = Nothing
        Assert.True(ServerRun.WaitFor(Function()
                                          aSP = CType(S.Read("BF315.Loop2.SPDataLog"), Single())
                                          Return aSP.Count(Function(v) v = 37.0!) >= 1
                                      End Function, 15000))
        ' one slot per 5 s from the start to the end of the window; slots without a sample are marked
        Assert.Equal(13, aSP.Length)
        Assert.True(aSP(0) > 1.0E+12)
        Dim aPV() As Single = CType(S.Read("BF315.Loop2.PVDataLog"), Single())
        Assert.Equal(13, aPV.Length)
        Assert.Contains(aPV, Function(v) v < 1.0E+12)
    End Sub

    ' Module diagnostics, output overrides and percentages, sensor calibration items and a commit.
    <Fact>
    Public Sub HardwareDiagnosticsOverridesAndCalibrationItems()
        Assert.Equal("Base Power", S.Read("BF315.HdwMod1.Name"))
        Assert.Equal(True, S.Read("BF315.HdwMod1.Active"))
        Assert.True(CLng(S.Read("BF315.HdwMod1.GoodCount")) > 0)

        S.Write("BF315.HdwMod4.OutOvr.Dev2", 5000)
        Assert.Equal(5000L, CLng(S.Read("BF315.HdwMod4.OutOvr.Dev2")))
        S.Write("BF315.HdwMod4.OutOvr.Dev2", &H100000000L)
        ' the last output of the digital I/O module: period 10000, width 5000
        S.Write("BF315.HdwMod5.OutOvr.Dev16", 10000L * &H10000L + 5000L)
        Assert.Equal(50.0!, CSng(S.Read("BF315.HdwMod5.OutPct.Dev16")))
        S.Write("BF315.HdwMod5.OutOvr.Dev16", &H100000000L)

        S.Write("BF315.HdwMod2.Sensor1CalStart", True)
        Assert.Equal(True, S.Read("BF315.HdwMod2.Sensor1CalStart"))
        S.Write("BF315.HdwMod2.Sensor1CalParam2", 1.25)
        Assert.Equal(1.25, CDbl(S.Read("BF315.HdwMod2.Sensor1CalParam2")), 3)
        S.Write("BF315.HdwMod2.Sensor1CalStart", False)
        ' an OptoDO calibration committed is no longer in progress
        S.Write("BF315.HdwMod10.Sensor1CalStart", True)
        S.Write("BF315.HdwMod10.Sensor1CalDate", New Date(2024, 5, 1, 10, 30, 0))
        S.Write("BF315.HdwMod10.Sensor1CalParam0", 1.25)
        S.Write("BF315.HdwMod10.Sensor1CalCommit", True)
        Assert.Equal(False, S.Read("BF315.HdwMod10.Sensor1CalStart"))
        ' and so is a Presens calibration (module 9)
        S.Write("BF315.HdwMod9.Sensor1CalStart", True)
        S.Write("BF315.HdwMod9.Sensor1CalCommit", True)
        Assert.Equal(False, S.Read("BF315.HdwMod9.Sensor1CalStart"))
    End Sub

    ' The timer pass totals a running pump, and writes TestData.csv rows.
    <Fact>
    Public Sub TimerTotalsFlowAndWritesTestData()
        S.Write("BF315.Loop7.LpConfig.CalFlowRate", "0.1")     ' Pump1
        S.Write("BF315.Loop7.SP", 3)
        S.Write("BF315.Loop7.Mode", 2)
        Assert.True(ServerRun.WaitFor(Function() CDbl(S.Read("BF315.Loop7.TotalFlow")) > 0, 15000))
        S.Write("BF315.Loop7.Mode", 0)

        ' the 6000th tick (ten minutes at 100 ms) writes the rows gathered every 300th
        S.SetFormField("miTimerTickCount", 5999)
        S.OnForm("Timer1_Tick", Nothing, EventArgs.Empty)
        Dim asLines() As String = File.ReadAllLines(S.ActiveFile("TestData.csv"))
        Assert.StartsWith("Timestamp,Agitation_PV,Agitation_SP,Agitation_OU,Temp_PV", asLines(0))
        Assert.EndsWith("CircTemp", asLines(0))
        Assert.Equal(asLines(0).Split(","c).Length, asLines(asLines.Length - 1).Split(","c).Length)
    End Sub

    ' The watchdog recycles the application pool of the XML-DA web service
    ' (the state of the IIS stand-in); its GetStatus follows a minute later.
    <Fact>
    Public Sub WatchdogRecyclesTheApplicationPool()
        Assert.True(ServerRun.WaitFor(Function()
                                          Dim oDoc As New Xml.XmlDocument()
                                          oDoc.Load(S.Dir & "iis-state.xml")
                                          Return CInt(oDoc.SelectSingleNode("/iis/applicationPool[@name='DefaultAppPool']/@recycleCount").Value) >= 1
                                      End Function, 30000))
    End Sub

    ' The reboot item reaches the Windows shutdown call (stand-in record), the factory reset clears the configuration.
    <Fact>
    Public Sub RebootAndFactoryResetItemsReachTheirEnd()
        Dim sLog As String = S.Dir & "ExitWindowsEx.log"
        Dim iBefore As Integer = If(File.Exists(sLog), File.ReadAllLines(sLog).Length, 0)
        S.Write("BF315.Reboot", True)
        Assert.True(ServerRun.WaitFor(Function() File.Exists(sLog) AndAlso File.ReadAllLines(sLog).Length > iBefore))
        Assert.Contains("flags=6", File.ReadAllLines(sLog).Last())

        S.Write("BF315.UnitFactDefault", 1)
        Assert.True(ServerRun.WaitFor(Function() Not File.Exists(S.ActiveFile("CtrlConfig.Cfg"))))
        Assert.Equal("1", File.ReadAllText(S.ActiveFile("FactoryReset.txt")))
        Assert.Equal(2, CInt(S.Read("BF315.UnitFactDefault")))
        ' the next start copies the factory file in again
        File.Copy(S.Dir & "C/NBSCTL/Locked/BF315CTRLCONFIG.DEF", S.ActiveFile("CtrlConfig.Cfg"))
    End Sub

    ' The unit number is shifted out to the LED driver, most significant bit first.
    <Fact>
    Public Sub UnitNumberIsShiftedOutToTheLed()
        Dim sLog As String = S.Dir & "susi.log"
        Dim iFrom As Integer = File.ReadAllLines(sLog).Length
        S.Write("BF315.UnitNumber", 3)
        Assert.Equal(3, CInt(S.Read("BF315.UnitNumber")))
        ' "pin level" lines: data on pin 2, clocked in on the rising edge of pin 3, latched by pin 4;
        ' the last byte latched is the one that shows
        Dim asLines() As String = Nothing
        Assert.True(ServerRun.WaitFor(Function()
                                          asLines = File.ReadAllLines(sLog).Skip(iFrom).ToArray()
                                          Return asLines.Count(Function(l) l = "4 1") >= 2
                                      End Function))
        Dim iLatch As Integer = Array.LastIndexOf(asLines, "4 1")
        Dim iByte As Integer = 0, iData As Integer = 0, iBits As Integer = 0
        For i As Integer = Array.LastIndexOf(asLines, "4 1", iLatch - 1) + 1 To iLatch
            Dim a() As String = asLines(i).Split(" "c)
            If a(0) = "2" Then iData = CInt(a(1))
            If a(0) = "3" AndAlso a(1) = "1" Then iByte = iByte * 2 + iData : iBits += 1
        Next
        Assert.Equal(8, iBits)
        Assert.Equal(&H4F, iByte)      ' segments of the digit 3, decimal point off
        S.Write("BF315.UnitNumber", 1)
    End Sub
End Class
