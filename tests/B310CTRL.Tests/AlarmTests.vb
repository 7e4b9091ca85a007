Imports System.Xml

<Collection("B310")>
Public Class AlarmTests

    Private Shared Function AlarmItems(iLoop As Integer) As Dictionary(Of String, String)
        Dim oDoc As New XmlDocument()
        If Not File.Exists(RunDir & "AlarmLog.xml") Then Return Nothing
        oDoc.LoadXml(Ctl().AlarmLog)
        For Each oAlm As XmlElement In oDoc.DocumentElement.ChildNodes
            Dim d As New Dictionary(Of String, String)
            For Each oItm As XmlElement In oAlm.ChildNodes
                d(oItm.GetAttribute("key")) = oItm.GetAttribute("value")
            Next
            If d("LoopNumber") = CStr(iLoop) Then Return d
        Next
        Return Nothing
    End Function

    ' An absolute-high alarm of a loop in AlarmLog.xml, its acknowledgement, return to normal and purge.
    <Fact>
    Public Sub AbsoluteAlarmIsLoggedAcknowledgedClearedAndPurged()
        Dim oLp = SetupLoop(26, "LoopType", "11", "InputType", "7", "InputModule", "5", "InputDevice", "1",
                            "CalSpanGain", "0.1", "FilterGain", "1", "FilterBand", "0", "SetpointHighLimit", "100", "Setpoint", "20",
                            "ABSEnable", "True", "ABSLow", "0", "ABSHigh", "50", "ControlMode", "1", "Active", "True")
        Dim oMod = Ctl().HdwModules(5)
        SetInputWord(oMod, 2, 700)             ' PV 70, above ABSHigh 50
        Ctl().PauseControlThread = False
        Assert.True(WaitFor(Function() AlarmItems(26) IsNot Nothing, 10000))
        Dim d = AlarmItems(26)
        Assert.Equal(clsB310Loop.AlarmSource.AL_ABSHI, oLp.AlarmStatus)
        Assert.Equal("ABS High", d("AlarmType"))
        Assert.Equal("70", d("AlarmValue"))
        Assert.Equal("none", d("AckTimestamp"))
        Assert.Equal("none", d("NormalTimestamp"))
        oLp.AckAlarm = True
        Assert.NotEqual("none", AlarmItems(26)("AckTimestamp"))
        SetInputWord(oMod, 2, 300)             ' PV 30: back to normal
        Assert.True(WaitFor(Function() AlarmItems(26)("NormalTimestamp") <> "none", 10000))
        Assert.Equal(clsB310Loop.AlarmSource.AL_NONE, oLp.AlarmStatus)
        Ctl().PurgeAlarms()
        Assert.Null(AlarmItems(26))
        oLp.ChangeConfigItem("Active", "False")
    End Sub

    ' A level probe that reads dry in dry alarm mode sounds the buzzer (channel 12 of module 4) on each
    ' pass until the alarm is acknowledged. Module 2 is not on the bus here, so every probe reads dry.
    <Theory>
    <InlineData(2)>
    <InlineData(3)>
    Public Sub DryLevelProbeSoundsTheBuzzerUntilAcknowledged(iProbe As Integer)
        Dim oBuzzer = Ctl().HdwModules(4)
        Dim Buzzer As Func(Of Integer) = Function() oBuzzer.Outputs(50) + 256 * oBuzzer.Outputs(51)
        CallByName(Ctl(), "Level" & iProbe & "Audible", CallType.Let, True)
        CallByName(Ctl(), "Level" & iProbe & "AlarmMode", CallType.Let, "AlarmDry")
        Ctl().PauseControlThread = False
        Try
            Assert.True(WaitFor(Function() AlarmItems(31 + iProbe) IsNot Nothing, 10000))
            Dim lPass As Long = Ctl().ControlPassCount
            Assert.True(WaitFor(Function() Ctl().ControlPassCount >= lPass + 3, 10000))
            Assert.Equal(2000, Buzzer())
            CallByName(Ctl(), "Level" & iProbe & "AckAlarm", CallType.Let, True)
            Assert.True(WaitFor(Function() Buzzer() = 0, 10000))
        Finally
            CallByName(Ctl(), "Level" & iProbe & "AlarmMode", CallType.Let, "Off")
            CallByName(Ctl(), "Level" & iProbe & "Audible", CallType.Let, False)
        End Try
    End Sub

    ' The alarm log file across a restart: an active alarm read back is not logged twice; a corrupt
    ' file is replaced by a log holding one cleared "File Corrupt" alarm (number 41), which keeps its type;
    ' a cut-off file does not keep the log from being saved.
    <Fact>
    Public Sub AlarmLogFileAcrossRestartAndWhenCorrupt()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "b310ctrl_alm_" & Process.GetCurrentProcess().Id) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(sDir)
        Try
            Dim oLog As New clsAlarmLog(sDir & "AlarmLog.xml", sDir, Ctl())
            Assert.True(oLog.CheckForNewAlarm(3, clsB310Loop.AlarmSource.AL_DEVHI, 12))
            Assert.False(oLog.CheckForNewAlarm(3, clsB310Loop.AlarmSource.AL_DEVHI, 13))
            Dim oAgain As New clsAlarmLog(sDir & "AlarmLog.xml", sDir, Ctl())
            oAgain.ReadFromFile()
            Assert.False(oAgain.CheckForNewAlarm(3, clsB310Loop.AlarmSource.AL_DEVHI, 14))
            Assert.True(oAgain.CheckForNewAlarm(3, clsB310Loop.AlarmSource.AL_DEVLO, 1))

            File.WriteAllText(sDir & "AlarmLog.xml", "not xml")
            Dim oFresh As New clsAlarmLog(sDir & "AlarmLog.xml", sDir, Ctl())
            Dim sText As String = File.ReadAllText(sDir & "AlarmLog.xml")
            Assert.Contains("<ALARM0>", sText)
            Assert.DoesNotContain("<ALARM1>", sText)
            Assert.Contains("key=""LoopNumber"" value=""41""", sText)
            Assert.Contains("value=""File Corrupt""", sText)
            Assert.DoesNotContain("key=""NormalTimestamp"" value=""none""", sText)
            ' read back after a restart, the alarm keeps its type when the log is written again
            Dim oRead As New clsAlarmLog(sDir & "AlarmLog.xml", sDir, Ctl())
            oRead.ReadFromFile()
            oRead.AcknowledgeAlarm(41)
            Assert.Contains("value=""File Corrupt""", File.ReadAllText(sDir & "AlarmLog.xml"))
            ' a file cut off after its first item cannot be read back, but the log can still be saved
            File.WriteAllText(sDir & "AlarmLog.xml", "<?xml version=""1.0""?><BF315_ALARMS><ALARM0><item key=""LoopNumber"" value=""5"" />")
            Dim oCut As New clsAlarmLog(sDir & "AlarmLog.xml", sDir, Ctl())
            Assert.ThrowsAny(Of Xml.XmlException)(Sub() oCut.ReadFromFile())
            Assert.True(oCut.CheckForNewAlarm(6, clsB310Loop.AlarmSource.AL_ABSHI, 1))
            Assert.Contains("key=""LoopNumber"" value=""6""", File.ReadAllText(sDir & "AlarmLog.xml"))
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub

End Class
