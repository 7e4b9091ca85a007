' Maintenance panel that shows and edits the unit's vessel, sensor, gas flow, pump, software and
' recipe settings. The constructor builds a stopped 100 ms DispatcherTimer and raises the unit's
' hardware, unit and loop configuration request flags. Loaded reads the firmware revision and the
' loop states, localizes every caption and starts the timer. Each tick counts down several tick
' counters. When a counter runs out and the unit's request flags all read False, the matching
' panel is refreshed from the unit and the flags are raised again, which repeats the poll cycle.
' Per-field edit flags stop these refreshes from overwriting a value the user is changing.
Imports System.IO
Imports System.Resources
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Partial Public Class MaintenancePanel
    Inherits UserControl

    ''' <summary>
    ''' Holds five entries, indexes 0 through 4, because a VB array bound is the upper index.
    ''' </summary>
    Private ReadOnly TMFCIndex(4) As Integer
    ''' <summary>
    ''' Countdown in 100 ms ticks. At zero the hardware panel is refreshed; while hardware or unit
    ''' configuration is still requested, the countdown is retried on the next tick.
    ''' </summary>
    Private _hdwRefreshTimer As Integer = 0
    ''' <summary>
    ''' Countdown in ticks to the next system tab refresh. RefreshSystemTab resets it to 50, so
    ''' refreshes come about every 5 seconds, plus any wait for pending requests.
    ''' </summary>
    Private RefSysTmr As Integer = 0
    Private DateTimeEditFlag As Boolean = False
    ''' <summary>
    ''' Counts ticks up to 50, so date/time, recipes and diagnostics refresh about every 5 seconds.
    ''' </summary>
    Private TimerTickCount As Integer = 0
    Private RecipeEditFlag As Boolean = False
    ''' <summary>
    ''' When maintenance mode ends while the service tab is checked, the tick handler releases this
    ''' panel's overrides, removes it from MainGrid and clears this field.
    ''' </summary>
    Private _servicePanel As AnalogIoPanel = Nothing
    ''' <summary>
    ''' Each tick lowers it by one while it is above zero.
    ''' </summary>
    Private CfgWriteDelay As Integer = 0
    ''' <summary>
    ''' Kept in a field so the same handler instance backs Tmr1 for the life of the control.
    ''' </summary>
    Private ReadOnly TmrCallback As EventHandler
    Private ReadOnly Tmr1 As DispatcherTimer
    ''' <summary>
    ''' The four sensor selections start at -2. Loaded replaces each one with its loop's type, or
    ''' with LT_NONE when that loop is inactive.
    ''' </summary>
    Private Sens1Sel As clsBF315Loop.LpType = (-2)
    Private Sens2Sel As clsBF315Loop.LpType = (-2)
    Private Sens3Sel As clsBF315Loop.LpType = (-2)
    Private Sens4Sel As clsBF315Loop.LpType = (-2)
    ''' <summary>
    ''' While one of these edit flags is True, the matching refresh routine leaves that field's text
    ''' alone, so a value being chosen is not overwritten by the poll.
    ''' </summary>
    Private bVesselEdit As Boolean = False
    Private bVesselChg As Boolean = False
    Private bExtP1Edit As Boolean = False
    Private bExtP2Edit As Boolean = False
    Private bP4Edit As Boolean = False
    Private TMFCCfgState As Integer = 0
    ''' <summary>
    ''' Tick countdown to the next TMFC configuration step. DoTMFCCfgStep runs on the tick that
    ''' takes it from 1 to 0.
    ''' </summary>
    Private _tmfcConfigRequest As Integer = 0
    Private _bf315Unit As clsBF315Unit
    Private mbDupSens As Boolean = False
    Private mbDirty As Boolean = False
    Private mbVolEdit As Boolean = False
    Private mbFirstSensRef As Boolean = True
    Private mbFirstGasFRef As Boolean = True
    Private mbUpdateIP As Boolean = True
    Private mbDiagDirty As Boolean = False

    ''' <summary>
    ''' Setting the unit here raises none of its request flags; the constructor and Loaded raise
    ''' them.
    ''' </summary>
    Public Property BF315Unit As clsBF315Unit
        Get
            Return _bf315Unit
        End Get
        Set(value As clsBF315Unit)
            _bf315Unit = value
        End Set
    End Property
    Private exePath As String = My.Application.Info.DirectoryPath
    Private actPath As String = "D:\Active"
    Private iFirmwareRev As Int16 = 0
    ''' <summary>
    ''' Loaded overwrites Sens1Type and Sens3Type only when loops 2 and 4 are active. Otherwise they
    ''' keep their earlier value.
    ''' </summary>
    Private Sens1Type As clsBF315Loop.InType = (-2)
    Private Sens3Type As clsBF315Loop.InType = (-2)
    Private DebugDiagnosticsTimers As Boolean = True
    Private PMwDec As Boolean = False
    Private msSelOptItem As String = "" ' user File Name
    Private miSelOptIndex As Integer = -1
    Private curKey As String = ""
    Private AvaliableOptions As New List(Of String)
    Private Pump1OnTime As Integer = 11
    Private Pump2OnTime As Integer = 12
    Private Pump3OnTime As Integer = 13
    Private Pump4OnTime As Integer = 14
    Dim list As New List(Of String)
    Private clsItems As New ArrayList

    ''' <summary>
    ''' Order matters here. The firmware revision is read before LocalizeText, which chooses the
    ''' pump 1 text from it. The request flags are raised before the timer starts, so the first
    ''' system refresh waits for fresh configuration.
    ''' </summary>
    Private Sub UCSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' oStatus is created on the first load only and is reused afterwards.
        If oStatus Is Nothing Then oStatus = New DiagnosticsStatus
        mnuP1Opt3.Visibility = Visibility.Visible
        iFirmwareRev = GetFirmwareVer()
        ' Firmware revision 2 or lower hides the third pump 1 option; revision 3 and up shows it.
        If iFirmwareRev <= 2 Then mnuP1Opt3.Visibility = Visibility.Hidden
        imgSavSet.Source = imgSavOff.Source
        _bf315Unit.RequestHdwCfg = True
        _bf315Unit.RequestUnitCfg = True
        _bf315Unit.RequestLoopCfg = True
        btnLang.Visibility = Visibility.Hidden
        btnCal.Visibility = Visibility.Hidden
        lblLang.Visibility = Visibility.Hidden
        rectLang.Visibility = Visibility.Hidden
        ' Set to one tick, so the first refresh check comes about 100 ms after the timer starts.
        RefSysTmr = 1
        Tmr1.Start()
        btnUtility.Visibility = Visibility.Hidden
        btnCanSet.Visibility = Visibility.Hidden
        btnISM1.Visibility = Visibility.Hidden
        btnISM2.Visibility = Visibility.Hidden
        btnISM3.Visibility = Visibility.Hidden
        btnISM4.Visibility = Visibility.Hidden
        ' Both assignments after Then belong to the Then branch, so Sens1Type changes only for an
        ' active loop. Sensors 1 through 4 map to loops 2 through 5.
        If _bf315Unit.Loops(2).Active Then Sens1Sel = _bf315Unit.Loops(2).LoopType : Sens1Type = _bf315Unit.Loops(2).InputType Else Sens1Sel = clsBF315Loop.LpType.LT_NONE
        If _bf315Unit.Loops(3).Active Then Sens2Sel = _bf315Unit.Loops(3).LoopType Else Sens2Sel = clsBF315Loop.LpType.LT_NONE
        If _bf315Unit.Loops(4).Active Then Sens3Sel = _bf315Unit.Loops(4).LoopType : Sens3Type = _bf315Unit.Loops(4).InputType Else Sens3Sel = clsBF315Loop.LpType.LT_NONE
        If _bf315Unit.Loops(5).Active Then Sens4Sel = _bf315Unit.Loops(5).LoopType Else Sens4Sel = clsBF315Loop.LpType.LT_NONE
        tabService.Visibility = Visibility.Hidden
        ' The widths keep the tab row about the same total: four tabs at 254 give 1016, and five
        ' tabs at 203 give 1015 once the diagnostic tab is shown.
        If PublicData.Brooklyn = False Then
            tabSystem.Width = 254
            tabRecipe.Width = 254
            tabSoftware.Width = 254
            tabHardware.Width = 254
            tabDiagnostic.Visibility = Visibility.Hidden
            Sensor1Ph1Item.Visibility = Visibility.Hidden
            Sensor3Ph1Item.Visibility = Visibility.Hidden
        Else
            tabSystem.Width = 203
            tabRecipe.Width = 203
            tabSoftware.Width = 203
            tabHardware.Width = 203
            tabDiagnostic.Width = 203
            tabDiagnostic.Visibility = Visibility.Visible
            Sensor1Ph1Item.Visibility = Visibility.Visible
            Sensor3Ph1Item.Visibility = Visibility.Visible
        End If
        lstRefresh.SelectionMode = SelectionMode.Multiple 'This property won't let it be set in the xaml or UCSetup.xml file.

        LocalizeText()
        ShowSystemTab()
        ' A nonzero maintenance timer puts the panel straight into maintenance mode on load.
        If PublicData.MaintModeTimer > 0 Then SetMaintMode() Else ResetMaintMode()
        ' Cleared after the setup calls so the panel opens unmodified, whatever those calls set.
        ' The first-refresh flags are raised again for this load.
        mbDirty = False
        mbUpdateIP = True
        mbFirstGasFRef = True
        mbFirstSensRef = True

    End Sub
    ''' <summary>
    ''' Called when RefSysTmr runs out and no configuration request is pending. It re-arms the
    ''' countdown to 50 ticks, which is 5 seconds at the 100 ms interval.
    ''' </summary>
    Private Sub RefreshSystemTab()
        ' Vessel fields are skipped during a vessel edit so the user's pending choice survives the
        ' refresh.
        If bVesselEdit = False Then RefreshVessel()
        RefreshGasFlow()
        RefreshSensors()
        RefreshExtPumps()
        RefSysTmr = 50
    End Sub

    ''' <summary>
    ''' The unit must not be Nothing, because its request flags are set at once and Loaded reads its
    ''' loops without a check.
    ''' </summary>
    Public Sub New(ByVal Unit As clsBF315Unit)
        ' The call to InitializeComponent is inserted here by the designer.
        InitializeComponent()
        _bf315Unit = Unit
        _bf315Unit.RequestHdwCfg = True
        _bf315Unit.RequestUnitCfg = True
        _bf315Unit.RequestLoopCfg = True

        TmrCallback = New EventHandler(AddressOf Tmr_Tick)
        ' Ticks every 100 ms on this control's dispatcher, so Tmr_Tick runs on the UI thread and
        ' can touch controls directly.
        Tmr1 = New DispatcherTimer(TimeSpan.FromSeconds(0.1), DispatcherPriority.Normal, TmrCallback, Me.Dispatcher)
        ' This DispatcherTimer constructor starts the timer, so it is stopped here and started
        ' only in Loaded.
        Tmr1.Stop()
        lblWait.Visibility = Visibility.Hidden
        ' The custom key button appears only when BF320Options.txt is in the application
        ' directory. The check is made once, at construction.
        If File.Exists(My.Application.Info.DirectoryPath & "\BF320Options.txt") Then
            btnCustomKey.Visibility = Visibility.Visible
        Else
            btnCustomKey.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' While the service tab is checked, the handler only watches for the end of maintenance mode.
    ''' All countdowns and periodic refreshes run only when the service tab is not checked.
    ''' </summary>
    Private Sub Tmr_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If (tabService.IsChecked) Then
            If PublicData.MaintModeTimer = 0 Then
                ' Exit if maintenance mode stops
                If _servicePanel IsNot Nothing Then
                    ' Overrides are released before the panel is dropped, so overrides set through
                    ' the service panel end with maintenance mode.
                    _servicePanel.ReleaseServiceOverrides()
                    If MainGrid.Children.Contains(_servicePanel) Then MainGrid.Children.Remove(_servicePanel)
                    _servicePanel = Nothing
                End If
                ResetMaintMode()
                ' Returns the user to the system tab with only its panel showing.
                tabSystem.IsChecked = True
                tabSoftware.IsChecked = False
                tabRecipe.IsChecked = False
                tabHardware.IsChecked = False
                tabService.IsChecked = False

                pnlSystem.Visibility = Visibility.Visible
                pnlSoftware.Visibility = Visibility.Hidden
                pnlHardware.Visibility = Visibility.Hidden
                pnlRecipe.Visibility = Visibility.Hidden
            End If
        Else
            If _tmfcConfigRequest > 0 Then
                _tmfcConfigRequest -= 1
                ' The value is decremented first, so a value of 3 runs the step on the third tick,
                ' about 300 ms later.
                If _tmfcConfigRequest = 0 Then
                    DoTMFCCfgStep()
                End If
            End If
            If _hdwRefreshTimer > 0 Then
                _hdwRefreshTimer -= 1
                If _hdwRefreshTimer = 0 Then
                    lblWait.Visibility = Visibility.Hidden
                    ' In a single-line If, the colon-joined statements after Else both belong to
                    ' Else. While hardware or unit configuration is pending, the countdown becomes
                    ' 1 to retry next tick; otherwise both flags are raised again. RefreshHardware
                    ' below runs in either case.
                    If (_bf315Unit.RequestHdwCfg Or _bf315Unit.RequestUnitCfg) Then _hdwRefreshTimer = 1 Else _bf315Unit.RequestHdwCfg = True : _bf315Unit.RequestUnitCfg = True
                    RefreshHardware()
                End If
            End If
            If RefSysTmr > 0 Then
                RefSysTmr -= 1
                If RefSysTmr = 0 Then
                    ' Waits while any of the three requests is still set. For example, with
                    ' RefSysTmr at 50 the first check comes after 5 s, then once per tick until
                    ' all three flags read False.
                    If (_bf315Unit.RequestHdwCfg Or _bf315Unit.RequestUnitCfg Or _bf315Unit.RequestLoopCfg) Then
                        RefSysTmr = 1
                    Else
                        RefreshSystemTab()
                        ' Raising the flags after the refresh starts the next request cycle, so
                        ' the next system refresh again waits until all three are cleared.
                        _bf315Unit.RequestHdwCfg = True
                        _bf315Unit.RequestUnitCfg = True
                        _bf315Unit.RequestLoopCfg = True
                    End If
                End If
            End If
            If CfgWriteDelay > 0 Then CfgWriteDelay -= 1
            TimerTickCount += 1
            ' At 50 ticks, about 5 seconds, the slower refreshes run and the counter restarts from
            ' zero.
            If TimerTickCount >= 50 Then
                TimerTickCount = 0
                ' And evaluates both sides. The date/time and recipe refreshes are skipped while
                ' their edit flags are set.
                If Not DateTimeEditFlag And tabSoftware.Visibility = Visibility.Visible Then RefreshdateTime()
                If Not RecipeEditFlag And tabRecipe.Visibility = Visibility.Visible Then RefreshRecipes()
                RefreshDiagnostics()
            End If
            If mbDiagDirty Then
                mbDiagDirty = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets every caption from PublicData.LocRM, then picks the pump 1 text from loop settings and
    ''' the firmware revision, so iFirmwareRev must already be read.
    ''' </summary>
    Private Sub LocalizeText()
        mnuAutoClavable.Header = PublicData.LocRM.GetString("aAutoCl")
        mnuSingleUse.Header = PublicData.LocRM.GetString("sSngUse")

        Dim Vol As Single = 1.0
        ' "F1" gives one decimal, so 1.0 shows as "1.0" before the localized liters word. "F0"
        ' below shows 10.0 as "10".
        Size25LItem.Header = Vol.ToString("F1") & " " & PublicData.LocRM.GetString("Liters")
        Vol = 3.0
        Size5LItem.Header = Vol.ToString("F1") & " " & PublicData.LocRM.GetString("Liters")
        Vol = 5.0
        Size7LItem.Header = Vol.ToString("F1") & " " & PublicData.LocRM.GetString("Liters")
        Vol = 10.0
        Size10LItem.Header = Vol.ToString("F0") & " " & PublicData.LocRM.GetString("Liters")
        Vol = 10.0
        ' These size labels are fixed text, not localized. Size10LItem's liter caption set above
        ' is replaced a few lines down by "10c/14c".
        Size1LItem.Header = "1c"
        Size1FItem.Header = "1f"
        Size5PItem.Header = "3c/5c/5p"
        mnu5Micro.Header = "3c/5c/5p"
        Size10LItem.Header = "10c/14c"
        mnu10Micro.Header = "10c/14c Micro"
        Size40LItem.Header = "50c"
        Size10FItem.Header = "10f"
        Size3FItem.Header = "3f"
        Size3HtItem.Header = "3c High Temp"
        Size10HtItem.Header = "10c High Temp"
        mnuDirect.Header = PublicData.LocRM.GetString("sDir")
        mnuMagnetic.Header = PublicData.LocRM.GetString("sMag")
        mnuJacketed.Header = PublicData.LocRM.GetString("sJck")
        mnuSSDish.Header = PublicData.LocRM.GetString("sDish")
        mnuHeatBlanket.Header = PublicData.LocRM.GetString("sHB")
        lblVesselType.Text = PublicData.LocRM.GetString("TYPE")
        lblVesselSize.Text = PublicData.LocRM.GetString("SIZE")
        lblDriveType.Text = PublicData.LocRM.GetString("DRIVE")
        lblTempControl.Text = PublicData.LocRM.GetString("TEMPC")
        lblVessel.Text = PublicData.LocRM.GetString("sVes")
        ' Both resource strings are upper-cased and joined with a single space.
        lblVolume.Text = UCase(PublicData.LocRM.GetString("sDispVolume")) & " " & UCase(PublicData.LocRM.GetString("sLoop"))

        lblExP1.Text = PublicData.LocRM.GetString("sExtP1")
        lblExP2.Text = PublicData.LocRM.GetString("sExtP2")
        lblExP1Asgn.Text = PublicData.LocRM.GetString("ACTIVE")
        lblExP2Asgn.Text = PublicData.LocRM.GetString("ACTIVE")

        lblPmp4.Text = PublicData.LocRM.GetString("sDispPump4")
        lblPump4.Text = PublicData.LocRM.GetString("ACTIVE")
        mnuEx1No.Header = PublicData.LocRM.GetString("sNo")
        mnuEx1Yes.Header = PublicData.LocRM.GetString("sYes")
        mnuEx2No.Header = PublicData.LocRM.GetString("sNo")
        mnuEx2Yes.Header = PublicData.LocRM.GetString("sYes")
        mnuP4No.Header = PublicData.LocRM.GetString("sNo")
        mnuP4Yes.Header = PublicData.LocRM.GetString("sYes")

        mnuVolNo.Header = PublicData.LocRM.GetString("sNo")
        mnuVolYes.Header = PublicData.LocRM.GetString("sYes")
        lblPump1.Text = PublicData.LocRM.GetString("ACTIVE")
        lblPmp1.Text = PublicData.LocRM.GetString("slblPump1")
        mnuP1Opt1.Header = PublicData.LocRM.GetString("sMnuP0480-1125")
        mnuP1Opt2.Header = PublicData.LocRM.GetString("sMnuP0480-1124")
        mnuP1Opt3.Header = PublicData.LocRM.GetString("sMnu1390801400")
        lblOvlyRng.Text = PublicData.LocRM.GetString("sOvlRng") & "  SLPM"
        lblOvlyTMFC.Text = PublicData.LocRM.GetString("sOvl")
        lblRange.Text = PublicData.LocRM.GetString("sRng") & "    SLPM"
        lblTMFCs.Text = PublicData.LocRM.GetString("sTMFC")
        mnu1TMFC.Header = PublicData.LocRM.GetString("s1TMFC")
        mnu3TMFC.Header = PublicData.LocRM.GetString("s3TMFC")
        mnu4TMFC.Header = PublicData.LocRM.GetString("s4TMFC")

        tabSystem.Content = PublicData.LocRM.GetString("sSystem")
        tabSoftware.Content = PublicData.LocRM.GetString("sSW")
        tabRecipe.Content = PublicData.LocRM.GetString("sRecipe")
        tabDiagnostic.Content = PublicData.LocRM.GetString("sdDiagnostic")
        tabHardware.Content = PublicData.LocRM.GetString("sHDW")
        lblLang.Text = PublicData.LocRM.GetString("sLang")
        txtLang.Text = PublicData.LocRM.GetString("sEnglish")
        mnuEng.Header = PublicData.LocRM.GetString("sEnglish")
        mnuFr.Header = PublicData.LocRM.GetString("sFrench")
        mnuGer.Header = PublicData.LocRM.GetString("sGerman")
        mnuChi.Header = PublicData.LocRM.GetString("sChinese")
        mnuSpa.Header = PublicData.LocRM.GetString("sSpanish")
        mnuIta.Header = PublicData.LocRM.GetString("sItalian")
        lblDate.Text = PublicData.LocRM.GetString("sDate")
        lblTime.Text = PublicData.LocRM.GetString("sTm")
        mnuJan.Header = PublicData.LocRM.GetString("sJan")
        mnuFeb.Header = PublicData.LocRM.GetString("sFeb")
        mnuMar.Header = PublicData.LocRM.GetString("sMar")
        mnuApr.Header = PublicData.LocRM.GetString("sApr")
        mnuMay.Header = PublicData.LocRM.GetString("sMay")
        mnuJun.Header = PublicData.LocRM.GetString("sJun")
        mnuJul.Header = PublicData.LocRM.GetString("sJul")
        mnuAug.Header = PublicData.LocRM.GetString("sAug")
        mnuSep.Header = PublicData.LocRM.GetString("sSep")
        mnuOct.Header = PublicData.LocRM.GetString("sOct")
        mnuNov.Header = PublicData.LocRM.GetString("sNov")
        mnuDec.Header = PublicData.LocRM.GetString("sDec")

        txtCal.Text = PublicData.LocRM.GetString("sCalTouch")
        lblUpdates.Text = PublicData.LocRM.GetString("sUpds")
        txtUpdate.Text = PublicData.LocRM.GetString("sUpd")
        txtMaint.Text = PublicData.LocRM.GetString("sMaint")
        lblVersion.Text = PublicData.LocRM.GetString("sSW")

        lblSensor1.Text = PublicData.LocRM.GetString("TYPE")
        lblSensor2.Text = PublicData.LocRM.GetString("TYPE")
        lblSensor3.Text = PublicData.LocRM.GetString("TYPE")
        lblSensor4.Text = PublicData.LocRM.GetString("TYPE")
        lblOptpH.Text = PublicData.LocRM.GetString("ACTIVE")
        lblISM1A.Text = PublicData.LocRM.GetString("sISM")
        lblISM2A.Text = PublicData.LocRM.GetString("sISM")
        lblISM3A.Text = PublicData.LocRM.GetString("sISM")
        lblISM4A.Text = PublicData.LocRM.GetString("sISM")
        lblISM1B.Text = PublicData.LocRM.GetString("sSN")
        lblISM2B.Text = PublicData.LocRM.GetString("sSN")
        lblISM3B.Text = PublicData.LocRM.GetString("sSN")
        lblISM4B.Text = PublicData.LocRM.GetString("sSN")
        lblSens1.Text = PublicData.LocRM.GetString("sSensor") & " 1"
        lblSens2.Text = PublicData.LocRM.GetString("sSensor") & " 2"
        lblSens3.Text = PublicData.LocRM.GetString("sSensor") & " 3"
        lblSens4.Text = PublicData.LocRM.GetString("sSensor") & " 4"
        Sensor1PhAItem.Header = PublicData.LocRM.GetString("sDispPHS") & " " & PublicData.LocRM.GetString("sAnalog")
        Sensor1PhDItem.Header = PublicData.LocRM.GetString("sDispPHS") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor1RedoxAItem.Header = PublicData.LocRM.GetString("sDispRedox") & " " & PublicData.LocRM.GetString("sAnalog")
        Sensor1RedoxDItem.Header = PublicData.LocRM.GetString("sDispRedox") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor1DoDItem.Header = PublicData.LocRM.GetString("sDispsDO") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor1Co2DItem.Header = "pCO2 " & PublicData.LocRM.GetString("sDigital")
        Sensor1OdoItem.Header = PublicData.LocRM.GetString("sOptical") & " " & PublicData.LocRM.GetString("DO")

        Sensor2DoAItem.Header = PublicData.LocRM.GetString("sDispsDO") & " " & PublicData.LocRM.GetString("sAnalog")
        Sensor2PhDItem.Header = PublicData.LocRM.GetString("sDispPHS") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor2RedoxDItem.Header = PublicData.LocRM.GetString("sDispRedox") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor2DoDItem.Header = PublicData.LocRM.GetString("sDispsDO") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor2Co2DItem.Header = "pCO2 " & PublicData.LocRM.GetString("sDigital")
        Sensor2OdoItem.Header = PublicData.LocRM.GetString("sOptical") & " " & PublicData.LocRM.GetString("DO")

        Sensor3PhAItem.Header = PublicData.LocRM.GetString("sDispPHS") & " " & PublicData.LocRM.GetString("sAnalog")
        Sensor3PhDItem.Header = PublicData.LocRM.GetString("sDispPHS") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor3RedoxAItem.Header = PublicData.LocRM.GetString("sDispRedox") & " " & PublicData.LocRM.GetString("sAnalog")
        Sensor3RedoxDItem.Header = PublicData.LocRM.GetString("sDispRedox") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor3DoDItem.Header = PublicData.LocRM.GetString("sDispsDO") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor3Co2DItem.Header = "pCO2 " & PublicData.LocRM.GetString("sDigital")
        Sensor3OdoItem.Header = PublicData.LocRM.GetString("sOptical") & " " & PublicData.LocRM.GetString("DO")

        Sensor4DoAItem.Header = PublicData.LocRM.GetString("sDispsDO") & " " & PublicData.LocRM.GetString("sAnalog")
        Sensor4PhDItem.Header = PublicData.LocRM.GetString("sDispPHS") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor4RedoxDItem.Header = PublicData.LocRM.GetString("sDispRedox") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor4DoDItem.Header = PublicData.LocRM.GetString("sDispsDO") & " " & PublicData.LocRM.GetString("sDigital")
        Sensor4Co2DItem.Header = "pCO2 " & PublicData.LocRM.GetString("sDigital")
        Sensor4OdoItem.Header = PublicData.LocRM.GetString("sOptical") & " " & PublicData.LocRM.GetString("DO")

        ' Chr(10) splits the label into two lines; the second line ends with the unit number.
        lblRcpUnit.Text = PublicData.LocRM.GetString("sRecipes") & Chr(10) & PublicData.LocRM.GetString("UNM") & " " & _bf315Unit.UnitNum
        lblActRcp.Text = PublicData.LocRM.GetString("sARcp")
        lblUSB.Text = PublicData.LocRM.GetString("sRecipes") & Chr(10) & PublicData.LocRM.GetString("sUSB")
        txtSave.Text = PublicData.LocRM.GetString("SAV")
        txtSaveAs.Text = PublicData.LocRM.GetString("SVAS")
        txtCopy.Text = PublicData.LocRM.GetString("sCpyUSB")
        txtLoad.Text = PublicData.LocRM.GetString("LD")
        txtLoadDef.Text = PublicData.LocRM.GetString("DEF")
        txtDelete.Text = PublicData.LocRM.GetString("DEL")
        btnLoadDef.Visibility = Visibility.Hidden
        lblPreMaintHrs.Text = PublicData.LocRM.GetString("sDays")
        lblRunTime1Hrs.Text = PublicData.LocRM.GetString("sDays")
        lblMaintInt1Hrs.Text = PublicData.LocRM.GetString("HRS")
        lblMaintInt2Hrs.Text = PublicData.LocRM.GetString("HRS")
        lblRunTime2Hrs.Text = PublicData.LocRM.GetString("HRS") ' 10/19/2022 add hrs to Prevent Maintenance setting
        lblRunTime3Hrs.Text = PublicData.LocRM.GetString("HRS") '10/19/2022 add hrs to Prevent Maintenance setting
        lblPump1Units.Text = PublicData.LocRM.GetString("HRS")
        lblPump2Units.Text = PublicData.LocRM.GetString("HRS")
        lblPump3Units.Text = PublicData.LocRM.GetString("HRS")
        lblPump4Units.Text = PublicData.LocRM.GetString("HRS")

        ' When loop 7's AgitBoostStart is above zero, loop 6's value 1, 2 or 3 selects one of
        ' three pump 1 labels, and any other value leaves the text unchanged. For example, cs1 = 1
        ' and cs = 2 gives the second label.
        Dim cs As Integer = _bf315Unit.Loops(6).AgitBoostStart
        Dim cs1 As Integer = _bf315Unit.Loops(7).AgitBoostStart
        If cs1 > 0 Then
            If cs = 1 Then
                txtPump1.Text = PublicData.LocRM.GetString("sP0480-1125")
            ElseIf cs = 2 Then
                txtPump1.Text = PublicData.LocRM.GetString("sP0480-1124")
            ElseIf cs = 3 Then
                txtPump1.Text = PublicData.LocRM.GetString("s1390801400")
            End If
        Else
            ' When loop 7's value is zero or below, firmware above revision 2 gets the third label
            ' and older firmware gets the first.
            If iFirmwareRev > 2 Then
                txtPump1.Text = PublicData.LocRM.GetString("s1390801400") 'Only use this for firmware > 2 
            Else
                txtPump1.Text = PublicData.LocRM.GetString("sP0480-1125")
            End If
        End If
        ChkAutoNotification.IsChecked = _bf315Unit.EnablePMNotify
    End Sub
    ''' <summary>
    ''' Fills the external pump 1, external pump 2 and pump 4 fields from the Active state of loops
    ''' 10, 11 and 9. The text comes from the Yes/No menu headers, so it matches the localized menu.
    ''' </summary>
    Private Sub RefreshExtPumps()
        ' External Pumps
        If bExtP1Edit = False Then
            If _bf315Unit.Loops(10).Active Then txtExP1Asgn.Text = mnuEx1Yes.Header Else txtExP1Asgn.Text = mnuEx1No.Header
        End If
        If bExtP2Edit = False Then
            If _bf315Unit.Loops(11).Active Then txtExP2Asgn.Text = mnuEx2Yes.Header Else txtExP2Asgn.Text = mnuEx2No.Header
        End If

        ' MaintModeTimer is converted to Boolean, so any nonzero value counts as maintenance mode,
        ' and then the pump 4 text is not refreshed.
        If PublicData.MaintModeTimer Then
            btnPump4.IsEnabled = True 'Enabled in maint mode
        Else
            btnPump4.IsEnabled = True
            If bP4Edit = False Then
                If _bf315Unit.Loops(9).Active Then txtPump4.Text = mnuP4Yes.Header Else txtPump4.Text = mnuP4No.Header
            End If
        End If
    End Sub
    ''' <summary>
    ''' Maps the unit's vessel, drive and temperature control strings to localized text and stores
    ''' an index in each button's Tag. Any unmatched string falls to the last branch with index 0.
    ''' </summary>
    Private Sub RefreshVessel()

        'Vessel Type
        If _bf315Unit.VesselType = "Single-Use" Then
            txtVesselType.Text = PublicData.LocRM.GetString("sSngUse")
            btnVesselType.Tag = 1
        Else
            txtVesselType.Text = PublicData.LocRM.GetString("aAutoCl")
            btnVesselType.Tag = 0
        End If

        If _bf315Unit.DriveType = "Magnetic" Then
            txtDriveType.Text = PublicData.LocRM.GetString("sMag")
            btnDrive.Tag = 1
        Else
            txtDriveType.Text = PublicData.LocRM.GetString("sDir")
            btnDrive.Tag = 0
        End If

        'Motor Type
        txtMotorType.Text = _bf315Unit.DriveMotor

        'Temp Control
        If _bf315Unit.TempControl = "Heat Blanket" Then
            txtTempControl.Text = PublicData.LocRM.GetString("sHB")
            btnTempControl.Tag = 1
        ElseIf _bf315Unit.TempControl = "SS Dish" Then
            txtTempControl.Text = PublicData.LocRM.GetString("sDish")
            btnTempControl.Tag = 2
        Else
            txtTempControl.Text = PublicData.LocRM.GetString("sJck")
            btnTempControl.Tag = 0
        End If

        ' At size 10.5, the high-temperature 10 item is tagged 1 for a heat blanket and 0
        ' otherwise. VesselTypeChanged then runs with the updated tags.
        VSize = _bf315Unit.VesselSize
        If VSize = 10.5 Then
            If _bf315Unit.TempControl = "Heat Blanket" Then
                Size10HtItem.Tag = 1
            Else
                Size10HtItem.Tag = 0
            End If
        End If
        VesselTypeChanged()
    End Sub

End Class
