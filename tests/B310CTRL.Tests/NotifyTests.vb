Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<Collection("B310")>
Public Class NotifyTests

    ' The event log file: header, prefixes, the filter level and the file target.
    <Fact>
    Public Sub EventLogWritesFilteredEventsToItsFile()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "b310ctrl_evlog_" & Process.GetCurrentProcess().Id & ".log")
        Dim oOld As clsQUAVOVEXEventLogger = ActivityLog.Logger
        Try
            Dim oLog As New clsQUAVOVEXEventLogger(sFile, "Test log ")
            Assert.Same(oLog, ActivityLog.Logger)                 ' the library logs through the newest logger
            oLog.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "first")
            oLog.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "hidden")      ' above the ERR filter
            oLog.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.SERVER_EVENT_LOG, "elsewhere")
            oLog.FilterLevel = clsQUAVOVEXEventLogger.LogType.INFO
            oLog.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.ALL, "second")
            Dim asLines() As String = File.ReadAllLines(sFile)
            Assert.Equal(3, asLines.Length)
            Assert.StartsWith("Test log ", asLines(0))
            Assert.StartsWith("ERROR: ", asLines(1)) : Assert.EndsWith("  first", asLines(1))
            Assert.StartsWith("INFO: ", asLines(2)) : Assert.EndsWith("  second", asLines(2))
        Finally
            ActivityLog.Logger = oOld
            File.Delete(sFile)
        End Try
    End Sub

    ' A new alarm of a loop with notification on goes out as e-mail to the configured SMTP server.
    <Fact>
    Public Sub NewAlarmIsMailedToTheSmtpServer()
        Dim oSrv As New TcpListener(IPAddress.Loopback, 0)
        oSrv.Start()
        Dim sMail As String = Nothing
        Dim oThr As New Thread(Sub()
                                   Using oCl = oSrv.AcceptTcpClient(), oS = oCl.GetStream(), oRd As New StreamReader(oS), oW As New StreamWriter(oS)
                                       oW.AutoFlush = True : oW.NewLine = vbCrLf
                                       oW.WriteLine("220 test SMTP")
                                       Dim sb As New Text.StringBuilder, bData As Boolean = False
                                       Do
                                           Dim s As String = oRd.ReadLine()
                                           If s Is Nothing Then Exit Do
                                           If bData Then
                                               If s = "." Then bData = False : sMail = sb.ToString() : oW.WriteLine("250 queued") Else sb.AppendLine(s)
                                           ElseIf s.StartsWith("DATA") Then
                                               bData = True : oW.WriteLine("354 go on")
                                           ElseIf s.StartsWith("QUIT") Then
                                               oW.WriteLine("221 bye") : Exit Do
                                           Else
                                               sb.AppendLine(s) : oW.WriteLine("250 ok")
                                           End If
                                       Loop
                                   End Using
                               End Sub)
        oThr.IsBackground = True
        oThr.Start()
        Dim oC = Ctl()
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.EMSVR, "127.0.0.1")
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.EMPORT, CType(oSrv.LocalEndpoint, IPEndPoint).Port)
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.EMUSER, "unit")
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.EMPW, ChrW(&HE9))
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.EMSNDR, "unit7@example.test")
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.EMLST, "operator@example.test, ")
        Dim oLp = SetupLoop(29, "LoopType", "11", "AliasName", "Vessel Pressure", "InputType", "7", "InputModule", "5", "InputDevice", "3",
                            "CalSpanGain", "0.1", "FilterGain", "1", "FilterBand", "0", "SetpointHighLimit", "100", "Setpoint", "20",
                            "ABSEnable", "True", "ABSLow", "10", "ABSHigh", "90", "NotifyEnabled", "True", "ControlMode", "1", "Active", "True")
        SetInputWord(oC.HdwModules(5), 6, 50)   ' PV 5, below ABSLow 10
        oC.PauseControlThread = False
        Try
            Assert.True(WaitFor(Function() sMail IsNot Nothing, 15000))
            Assert.Contains("RCPT TO:<operator@example.test>", sMail)
            Assert.Contains("Absolute Low Alarm", sMail)
            Assert.Contains("Parameter Name: Vessel Pressure", sMail)
        Finally
            oLp.ChangeConfigItem("Active", "False")
            oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.EMSVR, "")
            oSrv.Stop()
        End Try
    End Sub

    ' The AutoCal state machine steps through its phases on the control passes and gives the
    ' saved gas loop setpoints back when the run ends.
    <Fact>
    Public Sub AutoCalRunsItsPhasesAndRestoresSetpoints()
        Dim oC = Ctl()
        Dim oGas = SetupLoop(15, "LoopType", "5", "SetpointHighLimit", "100", "Setpoint", "30")
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.ACLPNUM, 30)
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.ACPOLMINS, 0)
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.AC100MD, "Atmospheric")
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.ACZEROMD, "Air")
        oC.PauseControlThread = False
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.ACSTATE, clsB310Controller.CalState.CAL_POLARIZE)
        ' polarize (no time), stability (not in the vessel), zero (not N2: offsets 0), then the span wait
        Assert.True(WaitFor(Function() oC.AutoCalState = clsB310Controller.CalState.CAL_100WAIT, 10000), CStr(oC.AutoCalState))
        Assert.True(WaitFor(Function() oC.AutoCalAllStable = 5, 3000), CStr(oC.AutoCalAllStable))
        oGas.SetPoint = 80
        oC.ChangeCtrlConfigItem(clsB310Controller.ItemType.ACSTATE, clsB310Controller.CalState.CAL_IDLE)
        Assert.True(WaitFor(Function() oGas.SetPoint = 30.0F, 5000), CStr(oGas.SetPoint))
        Assert.True(WaitFor(Function() oC.AutoCalAllStable = 0, 3000))
    End Sub

    ' The span phase takes the span of every D/O slot: a failing slot 0 (D/O span too small, or D/G
    ' reading still at zero) is marked 13 and slot 1 still gets its new gain.
    <Fact>
    Public Sub AutoCalSpanGoesOnPastAFailingSlot()
        Dim BF As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim oCal As New clsAutoCalCtrl(Ctl())
        GetType(clsAutoCalCtrl).GetField("DOLoops", BF).SetValue(oCal, New Integer() {2, 3, -1, -1})
        Dim oGood = SetupLoop(3, "LoopType", "4", "InputOffset", "5000", "ZeroStandard", "0", "Active", "False")
        GetType(clsB310Loop).GetField("miRawInput", BF).SetValue(oGood, 30000)
        For Each sType As String In {"4", "20"}
            SetupLoop(2, "LoopType", sType, "InputModule", "1", "InputDevice", "4", "InputOffset", "0", "Active", "False")
            GetType(clsAutoCalCtrl).GetField("calFail", BF).SetValue(oCal, New Integer(3) {})
            oGood.CalSpanGain = 1
            Friendly(oCal, "do100PointCal")
            Assert.Equal({13, 0, 0, 0}, CType(GetType(clsAutoCalCtrl).GetField("calFail", BF).GetValue(oCal), Integer()))
            Assert.Equal(0.004F, oGood.CalSpanGain, 6)      ' 100 / (30000 - 5000)
        Next
    End Sub

End Class
