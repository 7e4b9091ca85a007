Imports System.IO
Imports System.Threading
Imports System.Xml

''' <summary>
''' Jobs of the GUI's windows and panels from the clsBF315Unit call they end in: the call the
''' window makes, then what reaches the unit's items through the XML-DA service (see UnitService).
''' </summary>
<Collection("R320 unit")>
Public Class UnitJobsTests
    Private ReadOnly mSvc As UnitService

    Public Sub New(ByVal svc As UnitService)
        mSvc = svc
        svc.WaitConnected()
        Assert.True(svc.Unit.Connected, svc.Log)
    End Sub

    <Fact>
    Public Sub AllStopTurnsEveryLoopOff()
        ' MainWindow.BtnAllStop_Checked: every loop of the selected unit to CM_OFF.
        For i As Integer = 0 To 31
            mSvc.Unit.Loops(i).ControlMode = clsBF315Loop.ContMode.CM_OFF
        Next
        For i As Integer = 1 To 32
            Dim v As Object = mSvc.WaitWritten("BF315.Loop" & i & ".Mode")
            Assert.True(v IsNot Nothing, "Loop" & i & " not written: " & mSvc.Log)
            Assert.Equal(CInt(clsBF315Loop.ContMode.CM_OFF), CInt(v))
        Next
    End Sub

    <Fact>
    Public Sub AnAlarmStaysUpUntilItIsAcknowledged()
        ' MainWindow.Check_Alarms opens WinAlarmIndicator for a loop whose AlarmStatus is not
        ' AL_NONE and whose AckAlarm is False; its ACK button sets AckAlarm.
        mSvc.SetValue("BF315.Loop3.AckAlarm", False)
        mSvc.SetValue("BF315.Loop3.AlarmStatus", CInt(clsBF315Loop.AlarmSource.AL_ABSHI))
        Dim lp As clsBF315Loop = mSvc.Unit.Loops(2)
        Dim t As Date = Date.Now.AddSeconds(20)
        Do Until lp.AlarmStatus = clsBF315Loop.AlarmSource.AL_ABSHI Or Date.Now > t
            Thread.Sleep(200)
        Loop
        Assert.Equal(clsBF315Loop.AlarmSource.AL_ABSHI, lp.AlarmStatus)
        Assert.False(lp.AckAlarm)

        lp.AckAlarm = True
        Assert.Equal(True, CBool(mSvc.WaitWritten("BF315.Loop3.AckAlarm")))
    End Sub

    <Fact>
    Public Sub SavingTheSystemConfigurationRewritesTheUnitsFile()
        ' MaintenancePanel.BuildConfigFile reads the unit's file (its FACTORY_DEFAULTS block is
        ' carried over) and ends in WriteConfigFile with the new text.
        Assert.Contains("<CONTROLLER_CONFIG>", mSvc.Unit.ReadConfigFile())
        Dim cfg As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & "<BF315_CONFIG>" &
            New clsControlCfgBuilder().ToXmlString() & "</BF315_CONFIG>"
        mSvc.Unit.WriteConfigFile(cfg)
        ' XML carries line ends as LF.
        Assert.Equal(cfg.Replace(vbCr, ""), CStr(mSvc.WaitWritten("BF315.ConfigFile")))
    End Sub

    <Fact>
    Public Sub ANormalizationConstantOfZeroReachesTheUnitAsItsFloor()
        ' UCLoopGauge.btnNorm_Click takes 0 to 999; the unit divides the loop error by the constant.
        mSvc.Unit.Loops(1).NormConst = 0
        Assert.Equal(0.000001F, CSng(mSvc.WaitWritten("BF315.Loop2.LpConfig.NormConst")))
    End Sub

    <Fact>
    Public Sub ServiceScreenOverridesAndReleasesAnOutput()
        ' AnalogIoPanel (btnFix1_Click, ReleaseP1Override): pump 1 is output 2 of module 0.
        mSvc.Unit.HdwModOutOverride(0, 2) = 655360000
        Assert.Equal(655360000L, CLng(mSvc.WaitWritten("BF315.HdwMod1.OutOvr.Dev3")))
        SyncLock mSvc.Table.Values
            mSvc.Table.Written.Clear()
        End SyncLock
        mSvc.Unit.HdwModOutOverride(0, 2) = &H100000000
        Assert.Equal(&H100000000L, CLng(mSvc.WaitWritten("BF315.HdwMod1.OutOvr.Dev3")))
    End Sub

    <Fact>
    Public Sub GroupAssignmentIsSavedInTheOrderTheStartReadsIt()
        ' SettingsPanel (btnDone, unit buttons) saves with SaveDisplayAssgn; MainWindow.New reads the
        ' children of each Unit by position: 0 UnitName, 1 AliasName, 2 MacAddress, 3 the address the
        ' unit is created with, 4 GroupNumber.
        Dim dir As String = Path.Combine(mSvc.Dir, "drive") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir & "Active")
        Dim oldDrive As String = PublicData.WRITEDRIVE
        PublicData.WRITEDRIVE = dir
        PublicData.ServerUnits.Clear()
        Try
            mSvc.Unit.UnitName = "Unit 3"
            mSvc.Unit.AliasName = "BF320-3"
            mSvc.Unit.GroupNumber = 3
            PublicData.ServerUnits.Add(3, mSvc.Unit)
            PublicData.SaveDisplayAssgn()

            Dim doc As New XmlDocument
            doc.LoadXml(File.ReadAllText(dir & "Active\ClientConfig.xml"))
            Dim units As XmlNodeList = doc.SelectNodes("/Unit_Table/Unit")
            Assert.Equal(1, units.Count)
            Assert.Equal("3", units(0).Attributes.GetNamedItem("id").Value)
            Assert.Equal("Unit 3", units(0).ChildNodes.Item(0).InnerText)
            Assert.Equal("BF320-3", units(0).ChildNodes.Item(1).InnerText)
            Assert.Equal(mSvc.UnitAddress, units(0).ChildNodes.Item(3).InnerText)
            Assert.Equal("3", units(0).ChildNodes.Item(4).InnerText)
        Finally
            PublicData.ServerUnits.Clear()
            PublicData.WRITEDRIVE = oldDrive
        End Try
    End Sub
End Class

''' <summary>
''' The language chosen in the maintenance panel (saved with its settings) is the one
''' MainWindow.LocalizeForm applies at the next start.
''' </summary>
Public Class LanguageTests
    Implements IDisposable

    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "r320lang" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar

    Public Sub New()
        Directory.CreateDirectory(mDir & "Active")
        PublicData.WRITEDRIVE = mDir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mDir, True)
    End Sub

    <Fact>
    Public Sub TheSavedLanguageIsReadAtTheNextStart()
        ' Nothing saved yet: English, and the variant switch (PublicData.Brooklyn) off.
        Assert.Equal(PublicData.LanguageSelection.English, New PublicData.IniSettings().Language)
        Assert.False(New PublicData.IniSettings().Brooklyn)
        ' The switch is a line written by hand; saving the language keeps it.
        File.WriteAllText(mDir & "Active\R320.ini", "Brooklyn=1" & vbCrLf)
        PublicData.MainIni.Language = PublicData.LanguageSelection.German
        Assert.Equal(PublicData.LanguageSelection.German, New PublicData.IniSettings().Language)
        Assert.True(New PublicData.IniSettings().Brooklyn)
    End Sub
End Class
