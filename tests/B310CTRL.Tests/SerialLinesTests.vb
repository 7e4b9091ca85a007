Imports System.Reflection

''' <summary>
''' The device stand-in (stubs/devices/start.sh) at the far end of socat pty pairs COM1 (module bus),
''' COM2 (TMFC line), COM24 (ASCII instrument) and COM25 (Modbus RTU instrument) in a run folder of
''' its own; a second control bus opens them there, as 001 does in its run folder. The test host runs
''' with the pty shim preloaded (obj/test.runsettings).
''' </summary>
Public Class DeviceRun
    Implements IDisposable
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "b310ctrl_dev_" & Process.GetCurrentProcess().Id) & Path.DirectorySeparatorChar
    Public ReadOnly Bus As clsB310ControlBus
    Private ReadOnly msOldDir As String = Environment.CurrentDirectory

    Public Const Settings As String = "busport 1" & vbLf & "tmfcport 2" & vbLf &
        "module 00 Base Power     03.00" & vbLf & "in 00 4 w 0" & vbLf &
        "module 20 Base Level   1.00" & vbLf & "in 20 0 w 1" & vbLf &
        "module 50 Main Analog  1.00" & vbLf & "in 50 0 w 2048" & vbLf &
        "tmfc 4 name=SPARGE1 flow=1.5 temp=25 range=20 qfactor=1 model=8 id=1001 rev=1.2.0.0" & vbLf &
        "ascii 24 ""R\r"" ""\r+12.30\r""" & vbLf &
        "modbus 25 1" & vbLf & "hreg 25 100 f 12.5" & vbLf

    Public Sub New()
        Ctl()       ' the shared controller first: its Modbus TCP server holds port 502
        Directory.CreateDirectory(Dir)
        File.WriteAllText(Dir & "devices.txt", Settings)
        Dim sStart As String = Path.Combine(RepoDir(), "stubs/devices/start.sh")
        Dim oP As Process = Process.Start(New ProcessStartInfo("sh", """" & sStart & """ """ & Dir & """") With {.UseShellExecute = False})
        oP.WaitForExit(120000)
        Environment.CurrentDirectory = Dir          ' the controller opens "COMn" in its working folder
        Bus = New clsB310ControlBus(1, 38400, Dir, "", False, 2)
        ' this controller's own server would take 502 by turns with the shared one, and its Dispose leaves it running
        CType(GetType(clsB310Controller).GetField("moTCPModbus", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Bus.Controller), IDisposable).Dispose()
        ' valve setpoints go to the TMFCs one minute after start-up
        GetType(clsB310ControlBus).GetField("mdStartUpTime", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Bus, DateTime.Now.AddMinutes(-2))
    End Sub

    Public Function StateOf(sKey As String) As String
        If Not File.Exists(Dir & "devices.state") Then Return Nothing
        For Each sLine As String In File.ReadAllLines(Dir & "devices.state")
            If sLine.StartsWith(sKey & " = ") Then Return sLine.Substring(sKey.Length + 3)
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Bus.Dispose()
        Environment.CurrentDirectory = msOldDir
        For Each sPid As String In File.ReadAllLines(Dir & "devices.pids")
            Try
                Process.GetProcessById(CInt(sPid)).Kill()
            Catch ex As Exception
            End Try
        Next
        Threading.Thread.Sleep(200)
        Directory.Delete(Dir, True)
    End Sub
End Class

<Collection("B310")>
Public Class SerialLinesTests
    Implements IClassFixture(Of DeviceRun)
    Private ReadOnly D As DeviceRun

    Public Sub New(oRun As DeviceRun)
        D = oRun
    End Sub

    ' The poll thread reads module info and inputs of each module present and sends its outputs.
    <Fact>
    Public Sub ModuleBusPollReadsInfoAndInputsAndSendsOutputs()
        Dim oC = D.Bus.Controller
        Assert.True(WaitFor(Function() oC.HdwModules(5).Active AndAlso oC.HdwModules(5).AnalogIn(0) = 2048, 10000))
        Assert.Equal("Base Power     03.00", oC.HdwModules(0).ModInfo)
        Assert.Equal(44, oC.HdwModules(0).Outputs.Length)        ' firmware 03 grows the output buffer
        Assert.True(oC.HdwModules(2).Active)
        Assert.Equal(0, oC.HdwModules(2).DigitalIn(0))           ' a level probe reads wet (1) while its input word is 0
        Assert.Equal(1, oC.HdwModules(2).DigitalIn(1))
        Assert.False(oC.HdwModules(4).Active)                    ' not present: no reply
        ' a PV changed at the device reaches the module
        File.WriteAllText(D.Dir & "devices.txt", DeviceRun.Settings.Replace("in 50 0 w 2048", "in 50 0 w 3000"))
        Assert.True(WaitFor(Function() oC.HdwModules(5).AnalogIn(0) = 3000, 10000))
        ' an output set on a module goes out on the bus: SPWM 5 of the base module is words 8 (period) and 9 (width)
        oC.HdwModules(0).SetSPWM(5, 2000, 1000)
        Assert.True(WaitFor(Function() D.StateOf("outw 00") IsNot Nothing AndAlso D.StateOf("outw 00").Split(" "c).Skip(8).Take(2).SequenceEqual({"2000", "1000"}), 10000), D.StateOf("outw 00"))
    End Sub

    ' Discovery of the TMFCs on the TMFC line, polling their flow and writing their setpoints, on the shipped
    ' factory defaults: their controller items and gas-flow loop, the TMFC type handed on as 001 does. Then
    ' a TMFC moved to the new hardware and back, as 001's TMFCAsgn items ask.
    <Fact>
    Public Sub TmfcDiscoveryPollSetpointAndReassignment()
        Dim oC = D.Bus.Controller
        Dim oDef As New Xml.XmlDocument()
        oDef.Load(Path.Combine(RepoDir(), "001_BF315SVR/data/C/NBSCTL/Locked/BF315CTRLCONFIG.DEF"))
        For Each oItem As Xml.XmlElement In oDef.SelectNodes("//CONTROLLER_CONFIG/item")
            oC.CtrlConfig(oItem.GetAttribute("key")) = oItem.GetAttribute("value")
        Next
        D.Bus.TMFCType = oC.CtrlConfig("TMFCType")
        For i As Integer = 10 To 14
            oC.HdwModules(i).TMFCType = oC.CtrlConfig("TMFCType")
        Next
        Dim kv As New List(Of String)
        For Each oItem As Xml.XmlElement In oDef.SelectNodes("//LOOP_CONFIG13/item")
            kv.AddRange({oItem.GetAttribute("key"), oItem.GetAttribute("value")})
        Next
        Assert.True(WaitFor(Function() oC.SpargeConfig = "1TMFC", 30000), oC.SpargeConfig)
        Assert.True(oC.HdwModules(10).Active)
        Assert.False(oC.HdwModules(11).Active)
        Assert.Equal(1, oC.NumTMFCs)
        Assert.Equal(20.0F, oC.TMFCRange)
        ' in manual the loop's output is its setpoint; the TMFC gets it, and the flow 1.5 reads 15 raw, PV 15 * 0.001 * OnModeScale 10
        Dim oLp = SetupLoop(oC.Loops(13), kv.Concat({"ControlMode", "2", "Setpoint", "0.75"}).ToArray())
        oC.PauseControlThread = False
        Assert.True(WaitFor(Function() D.StateOf("tmfc 4 sp") = "0.75", 10000), D.StateOf("tmfc 4 sp"))
        Assert.True(WaitFor(Function() oLp.RawInput = 15, 10000), CStr(oLp.RawInput))
        Assert.Equal(0.15F, oLp.CurrValue, 4)
        ' the TMFC at 4 goes to the new hardware (address 0) and back; each move ends the reconfiguration
        D.Bus.AssignDigitalTMFC(8, 10)
        Assert.True(WaitFor(Function() Not D.Bus.ReConfigBusy AndAlso D.StateOf("tmfc 4 addr") = "0", 10000), D.StateOf("tmfc 4 addr"))
        D.Bus.AssignDigitalTMFC(0, 10)
        Assert.True(WaitFor(Function() Not D.Bus.ReConfigBusy AndAlso D.StateOf("tmfc 4 addr") = "4", 10000), D.StateOf("tmfc 4 addr"))
        ' a move back marks the new TMFC inactive, whichever module it goes to
        Friendly(D.Bus.NewHardware.HdwModules(10), "SetActive", True)
        D.Bus.AssignDigitalTMFC(0, 11)
        Assert.True(WaitFor(Function() Not D.Bus.ReConfigBusy, 10000))
        Assert.False(D.Bus.NewHardware.HdwModules(10).Active)
    End Sub

    ' A serial loop reads its PV from the instrument that the shipped DCF file (ASCII) describes.
    <Fact>
    Public Sub SerialLoopReadsItsInstrumentThroughTheDcfFile()
        Dim sDcf As String = D.Dir & "C/NBSCTL/SerialCfg/M1297-1210.DCF"
        Directory.CreateDirectory(Path.GetDirectoryName(sDcf))
        File.Copy(Path.Combine(RepoDir(), "002_B310CTRL/SerialCfg/M1297-1210.DCF"), sDcf)
        Dim oC = D.Bus.Controller
        Dim oLp = SetupLoop(oC.Loops(30), "LoopType", "7", "InputType", "8", "InputDevice", "1", "FilterGain", "1", "FilterBand", "0",
                            "SetpointHighLimit", "100", "ControlMode", "0", "Active", "True")
        oC.PauseControlThread = False
        Try
            Assert.True(WaitFor(Function() oLp.CurrValue = 12.3F, 15000), CStr(oLp.CurrValue))
            Assert.Equal(0, oLp.SerialDriverStatus)
        Finally
            oLp.ChangeConfigItem("Active", "False")
            oLp.CloseSerialPortDriver()
        End Try
    End Sub

    ' An ASCII instrument (no RcvLength) whose port no longer opens: each pass counts a failure until
    ' the fault shows and PV goes to 0; its last reply is not read again.
    <Fact>
    Public Sub AsciiPortThatStopsOpeningCountsFailures()
        Dim oA As New clsSerialDevice(Path.Combine(RepoDir(), "002_B310CTRL/SerialCfg/M1297-1210.DCF"), 0, 24)
        Try
            Assert.True(WaitFor(Function() oA.PV = 12.3F AndAlso oA.Status = 0, 10000), CStr(oA.PV))
            File.Move(D.Dir & "COM24", D.Dir & "COM24.off")
            Dim bFault As Boolean = WaitFor(Function() oA.Status = 1 AndAlso oA.PV = 0, 15000)
            File.Move(D.Dir & "COM24.off", D.Dir & "COM24")
            Assert.True(bFault, CStr(oA.PV))
        Finally
            oA.CloseDevice()
        End Try
    End Sub

    ' A Modbus RTU instrument described by a DCF file: FLOAT read (FC03) and command (FC10).
    <Fact>
    Public Sub ModbusInstrumentFromDcfFile()
        File.WriteAllText(D.Dir & "modbus.dcf", String.Join(vbCrLf, "[Comm Parameters]", "CommSettings=9600,8,1,N", "CharSpace=0",
            "[Driver]", "DriverID=T2", "Protocol=Modbus", "DeviceAddress=1",
            "[Param1]", "ReqAddress=7", "[Param0]", "ReqString=R", "ReqAddress=100", "ReqDataType=FLOAT", "CmdString=W", "CmdAddress=200", "CmdDataType=FLOAT",
            "Timeout=500", "UpdateInterval=1"))
        Dim oM As New clsSerialDevice(D.Dir & "modbus.dcf", 0, 25)
        Try
            Assert.Equal("Modbus", oM.SSType)
            Assert.True(WaitFor(Function() oM.PV = 12.5F, 10000), CStr(oM.PV))
            ' both words of -37.7 (C216 CCCD) have their top bit set
            oM.SendCmd(-37.7F)
            Assert.True(WaitFor(Function() D.StateOf("com 25 reg 200") = "49686 52429 (float -37.7)", 10000), D.StateOf("com 25 reg 200"))
        Finally
            oM.CloseDevice()
        End Try
        ' a LONG command whose low word is above 32767
        File.WriteAllText(D.Dir & "modbus.dcf", File.ReadAllText(D.Dir & "modbus.dcf").Replace("CmdDataType=FLOAT", "CmdDataType=LONG"))
        oM = New clsSerialDevice(D.Dir & "modbus.dcf", 0, 25)
        Try
            oM.SendCmd(40000)
            Assert.True(WaitFor(Function() D.StateOf("com 25 reg 200") IsNot Nothing AndAlso D.StateOf("com 25 reg 200").StartsWith("0 40000 "), 10000), D.StateOf("com 25 reg 200"))
        Finally
            oM.CloseDevice()
        End Try
        ' a file without a protocol opens no port
        File.WriteAllText(D.Dir & "bad.dcf", "[Comm Parameters]" & vbCrLf & "CommSettings=9600,8,1,N" & vbCrLf & "[Param0]" & vbCrLf & "ReqString=""R""")
        Dim oB As New clsSerialDevice(D.Dir & "bad.dcf", 0, 25)
        Assert.Equal(1, oB.Status)
        oB.CloseDevice()
    End Sub

    ' The CharSpace of the Comm section holds whichever line comes after it.
    <Fact>
    Public Sub CharSpaceLineFollowedByOtherCommLines()
        File.WriteAllText(D.Dir & "space.dcf", String.Join(vbCrLf, "[Comm Parameters]", "CharSpace=0", "CommSettings=9600,8,1,N",
            "[Driver]", "DriverID=T2", "Protocol=ASCII", "[Param0]", "ReqString=R", "Timeout=500", "UpdateInterval=1"))
        Dim oS As New clsSerialDevice(D.Dir & "space.dcf", 0, 0)
        Assert.Equal(0, oS.CharSpace)
        oS.CloseDevice()
    End Sub

    ' A LONG read (FC03, two registers, high word first) of a negative value reaches PV.
    <Fact>
    Public Sub ModbusLongReadOfANegativeValue()
        File.WriteAllText(D.Dir & "devices.txt", DeviceRun.Settings & "hreg 25 102 l -70000" & vbLf)
        File.WriteAllText(D.Dir & "long.dcf", String.Join(vbCrLf, "[Comm Parameters]", "CommSettings=9600,8,1,N", "CharSpace=0",
            "[Driver]", "DriverID=T2", "Protocol=Modbus", "DeviceAddress=1",
            "[Param0]", "ReqString=R", "ReqAddress=102", "ReqDataType=LONG", "Timeout=500", "UpdateInterval=1"))
        Dim oM As New clsSerialDevice(D.Dir & "long.dcf", 0, 25)
        Try
            Assert.True(WaitFor(Function() oM.PV = -70000.0F, 10000), CStr(oM.PV))
        Finally
            oM.CloseDevice()
        End Try
    End Sub

    ' A Modbus instrument that fails long enough to show the fault clears it with its next good reply.
    <Fact>
    Public Sub ModbusFaultClearsOnTheNextGoodReply()
        File.WriteAllText(D.Dir & "again.dcf", String.Join(vbCrLf, "[Comm Parameters]", "CommSettings=9600,8,1,N", "CharSpace=0",
            "[Driver]", "DriverID=T2", "Protocol=Modbus", "DeviceAddress=1",
            "[Param0]", "ReqString=R", "ReqAddress=100", "ReqDataType=FLOAT", "Timeout=500", "UpdateInterval=1"))
        Dim oM As New clsSerialDevice(D.Dir & "again.dcf", 0, 25)
        Try
            Assert.True(WaitFor(Function() oM.PV = 12.5F, 10000), CStr(oM.PV))
            File.Move(D.Dir & "COM25", D.Dir & "COM25.off")
            Dim bFault As Boolean = WaitFor(Function() oM.Status = 1, 15000)
            File.Move(D.Dir & "COM25.off", D.Dir & "COM25")
            Assert.True(bFault)
            Assert.True(WaitFor(Function() oM.Status = 0, 10000))
        Finally
            oM.CloseDevice()
        End Try
    End Sub

End Class
