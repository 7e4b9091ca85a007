' Displays and edits one pump loop of a clsBF315Unit: its setpoint, process value, limits, output,
' totalizer and calibration values, and its type, rotation, on/off mode and assignment. It also
' runs the pump's 100 percent calibration and its optional second-point calibration. The
' constructor binds the control to BF315Unit.Loops(LpNum) and localizes the labels. The Loaded
' handler tags the buttons, fills them from the loop, refreshes the values and then starts a 500
' ms timer whose Timer_Tick calls PumpUpdate. Click handlers write straight into moLoop, and the
' timer redraws from it. A calibration run is coordinated across btnStart_Click or
' btnStart2_Click, Timer_Tick and PumpUpdate through the shared fields isCalibrating,
' isCalibrating2, calDisplayDelay, iCalTimeout, iRunCal and mdCalStartDate.
Imports System.Exception
Imports System.Resources
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class UCPumpGauge
    ''' <summary>
    ''' Holds this control's own strings, built in the constructor from the "R320.UCPumpGauge"
    ''' resources in the assembly that holds MainWindow; strings shared with other screens are read
    ''' through LocRM instead.
    ''' </summary>
    Public _pumpGaugeResources As ResourceManager
    ''' <summary>
    ''' Refresh timer. It is created in the constructor but started only in the Loaded handler,
    ''' after FillControls and a first PumpUpdate, and it is stopped on unload.
    ''' </summary>
    Private dpTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Mode codes passed to ModeHandler and compared with moLoop.ControlMode in FillControls; only
    ''' OFF and MANUAL change the loop in ModeHandler.
    ''' </summary>
    Private Const OFF As Integer = 0, PRIME As Integer = 8, MANUAL As Integer = 2, IAUTO As Integer = 1, IRMV As Integer = 16
    Private Const NONE As Integer = 0, ACID As Integer = 1, BASE As Integer = 2, FOAM As Integer = 4, NUTRIENT As Integer = 8, HARVEST As Integer = 16
    ''' <summary>
    ''' Defaults that radMethod_Click writes when two-point calibration is switched on for a loop
    ''' with no span gain: a run at 20 percent output for 450 seconds, which the runtime box shows
    ''' as 7.5 min (450 / 60).
    ''' </summary>
    Private Const DEFONMODESCALE As Single = 20.0!
    Private Const DEFAGITBOOSTINC As Single = 450.0!
    Private m_Active As Boolean = False
    Private TimerFlag As Boolean
    ''' <summary>
    ''' Calibration timing sentinel: 255 means no run is being timed. Timer_Tick sets it to 0 once a
    ''' started run's display delay expires, and PumpUpdate moves the progress bar and checks for a
    ''' finished run only while it differs from 255.
    ''' </summary>
    Private iRunCal As Integer = 255
    ''' <summary>
    ''' Start of the timed run. It is reset when the display delay expires, so the bar counts from
    ''' the moment it becomes visible and not from the click.
    ''' </summary>
    Private mdCalStartDate As Date
    ''' <summary>
    ''' Taken once in the constructor from BF315Unit.Loops(LpNum); some handlers reach the same loop
    ''' through BF315Unit.Loops(LpNum) instead.
    ''' </summary>
    Private moLoop As clsBF315Loop
    Private mo315Unit As clsBF315Unit
    ''' <summary>
    ''' isCalibrating marks a 100 percent run started by btnStart and isCalibrating2 a second-point
    ''' run started by btnStart2. They lock the type and rotation buttons and select which finish
    ''' branch PumpUpdate tests.
    ''' </summary>
    Private isCalibrating As Boolean = False
    Private isCalibrating2 As Boolean = False
    ''' <summary>
    ''' Ticks left before a started run's progress bar appears. Each start sets it to 5, so with the
    ''' 500 ms timer the bar shows and timing begins on the fifth tick, about 2.5 s later; 0 means
    ''' nothing is pending.
    ''' </summary>
    Private calDisplayDelay As Integer = 0
    Private calRemoveDelay As Integer = 0
    ''' <summary>
    ''' Refreshes during which PumpUpdate leaves the rotation buttons as a click set them. The
    ''' rotation handlers set it to 10, about five seconds of ticks.
    ''' </summary>
    Private pumpDirDelay As Integer = 0
    ''' <summary>
    ''' While above zero, each PumpUpdate call only counts it down and refreshes nothing.
    ''' </summary>
    Private updateDelay As Integer = 0
    Private pump2ptDone As Integer = 0
    ''' <summary>
    ''' Copy of the loop type that radMethod_Click reads to refuse two-point calibration on
    ''' fixed-speed pumps; the type buttons keep it current.
    ''' </summary>
    Private CurPumpLoopType As Single = 0.0!
    ''' <summary>
    ''' Off and On button states saved when a calibration run starts and put back when that run is
    ''' aborted.
    ''' </summary>
    Public tmpBtnOffState As Boolean
    Public tmpBtnManualState As Boolean
    ''' <summary>
    ''' Index into BF315Unit.Loops; FillControls fills the screen only for values 0 through 31.
    ''' </summary>
    Private LpNum As Integer
    Private iTime1 As Integer = 0
    ''' <summary>
    ''' Ticks that must pass after a calibration start before PumpUpdate may declare the run
    ''' finished. Each start sets it to 6 and Timer_Tick lowers it by one per tick down to 0, so the
    ''' end is tested no sooner than about three seconds after the click.
    ''' </summary>
    Private iCalTimeout = 6
    ''' <summary>
    ''' Set on the first edit of the run percent (and, below, the runtime) in this control, so the
    ''' Org value saved then is not replaced by later edits before RestorPumpData uses it.
    ''' </summary>
    Private isOrgPctSaved As Boolean = False
    Private isOrgRunTmSaved As Boolean = False

    ''' <summary>
    ''' Values written to the loop's CalibrationMode: CAL_100 while only the full-output point
    ''' applies, CAL_2ND_PT when the second point is also in use.
    ''' </summary>
    Public Enum CALMODE
        CAL_100 = 0
        CAL_2ND_PT = 1
    End Enum
    ''' <summary>
    ''' Assignment codes stored in moLoop.PumpAssign and placed in the Tag of the assignment
    ''' buttons; AsgnHandler maps each code to a control mode and a button.
    ''' </summary>
    Public Enum PumpAsgn
        ASGN_NONE = 0
        ASGN_ACID = 1
        ASGN_BASE = 2
        ASGN_FOAM = 3
        ASGN_LV2HRV = 4
        ASGN_LV2ADD = 5
        ASGN_LV3HRV = 6
        ASGN_LV3ADD = 7
        ASGN_VOLHRV = 8
        ASGN_VOLADD = 9
        ASGN_CASC = 10
    End Enum

    Public Property BF315Unit As clsBF315Unit
        Get
            Return mo315Unit
        End Get
        Set(ByVal value As clsBF315Unit)
            mo315Unit = value
        End Set
    End Property

    'Initialize object to global variables, fill in limits
    Public Sub New(ByVal unit As clsBF315Unit, ByVal LoopNumber As Integer)
        ' InitializeComponent runs first so the named controls exist before radMethod and Localize
        ' touch them.
        Me.InitializeComponent()
        _pumpGaugeResources = New ResourceManager("R320.UCPumpGauge", GetType(MainWindow).Assembly)
        LpNum = LoopNumber
        BF315Unit = unit                                      'Set the local loop to passed hosting control.
        ' moLoop must be set before Localize runs, because Localize reads moLoop.LpNumber to
        ' decide which controls to hide.
        moLoop = BF315Unit.Loops(LpNum)
        CurPumpLoopType = moLoop.LoopType
        ' A stored span gain means a second point was calibrated before, so the two-point option
        ' starts checked and PumpUpdate shows its controls.
        If moLoop.CalSpanGain > 0.0! Then radMethod.IsChecked = True
        Localize()
        dpTimer = New System.Windows.Threading.DispatcherTimer
        dpTimer.Interval = TimeSpan.FromMilliseconds(500)
        ' Timer_Tick takes no parameters; Visual Basic's relaxed delegate conversion lets it
        ' handle the Tick event.
        AddHandler dpTimer.Tick, AddressOf Timer_Tick
    End Sub

    'Update pump status when timer runs
    Private Sub Timer_Tick()
        ' Each tick first refreshes the screen, then counts down any pending display delay, then
        ' lowers iCalTimeout.
        Try
            PumpUpdate()                                'Read bf315 and set gauge data
            ' When the delay reaches 1, timing of the 100 percent run begins. The bar runs from 0
            ' to 182 while PumpUpdate caps its value at 180 seconds, so it never quite fills.
            If isCalibrating And calDisplayDelay = 1 Then
                iRunCal = 0                                 'Start calibration timer
                mdCalStartDate = Date.Now
                pbrProgress.Value = 0
                pbrProgress.Minimum = 0
                pbrProgress.Maximum = 180 + 2
                pbrProgress.Visibility = Windows.Visibility.Visible
                calDisplayDelay = 0
            ElseIf isCalibrating And calDisplayDelay > 1 Then
                calDisplayDelay -= 1
            End If
            ' A second-point run uses the same delay counter. Its bar maximum is the runtime plus
            ' 2, for example 450 s gives 452, and the 100 percent button stays disabled for the
            ' run.
            If isCalibrating2 And calDisplayDelay = 1 Then
                btnStart.IsEnabled = False ' disable the 100pct cal button
                iRunCal = 0                                 'Start calibration timer
                mdCalStartDate = Date.Now
                pbrProgress.Value = 0
                pbrProgress.Minimum = 0
                pbrProgress.Maximum = moLoop.AgitBoostInc + 2
                pbrProgress.Visibility = Windows.Visibility.Visible
                calDisplayDelay = 0
            ElseIf isCalibrating2 And calDisplayDelay > 1 Then
                calDisplayDelay -= 1
            End If

            ' Stops at 0; PumpUpdate's finish checks require exactly 0.
            If iCalTimeout > 0 Then iCalTimeout -= 1

        Catch ex As Exception
            ' An error is shown and logged, and the timer keeps running, so the next tick tries
            ' again.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "ERROR:Pump-Timer")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    'Set labels to local language
    Private Sub Localize()
        Try
            ' Labels come from two sources: LocRM for shared strings and _pumpGaugeResources for
            ' this control's own strings.
            txtControl.Text = LocRM.GetString("sControl")
            txtType.Text = _pumpGaugeResources.GetString("sType")         'Type:
            txtMode.Text = _pumpGaugeResources.GetString("sMode")           'Mode:
            txtRot.Text = LocRM.GetString("sRotation")          'Rot:
            btnFixed.Content = _pumpGaugeResources.GetString("sFixed")
            btnVar.Content = _pumpGaugeResources.GetString("sVar")
            btnoff.Content = _pumpGaugeResources.GetString("sOff")           'OFF
            btnManual.Content = _pumpGaugeResources.GetString("sOn")         'ON
            btnPrime.Content = _pumpGaugeResources.GetString("sPrime")       'PRIME
            lblSP.Text = _pumpGaugeResources.GetString("sSETPOINT")
            lblPwm.Text = _pumpGaugeResources.GetString("sPERIOD")
            lblLimits.Text = _pumpGaugeResources.GetString("sLIMITS")                'PUMP LIMITS
            ' The two ends of the output scale drawn under rectPumpBar; only the left one is
            ' localized.
            lblPump100.Text = _pumpGaugeResources.GetString("sOutput") & "  0 %"  'OUTPUT    0%
            lblPumpP100.Text = " 100 %"                                'OUTPUT
            lblPumpLoLim.Text = LocRM.GetString("sGM_LO")          'LO
            lblPumpHiLim.Text = LocRM.GetString("sGM_HI")         'HI
            lblPumpPV.Text = LocRM.GetString("sGM_PV")         'PV
            lblPumpOut.Text = LocRM.GetString("sGM_OUTPUT")    'OUT
            txtAssgn.Text = LocRM.GetString("ASGN")        'ASSIGN
            btnNone.Content = LocRM.GetString("NONE")

            lblVol2.Text = _pumpGaugeResources.GetString("sVolAdd")       'ADD
            lblVol3.Text = _pumpGaugeResources.GetString("sVolAdd")       'ADD
            lblVolScale1.Text = _pumpGaugeResources.GetString("sVolAdd")       'ADD

            lblHarLvl2.Text = _pumpGaugeResources.GetString("sHarv")       'HARV
            lblHarLvl3.Text = _pumpGaugeResources.GetString("sHarv")       'HARV
            lblHarScl1.Text = _pumpGaugeResources.GetString("sHarv")       'HARV

            lblLvl2.Text = _pumpGaugeResources.GetString("sLvl2")         'LVL2
            lblLvl3.Text = _pumpGaugeResources.GetString("sLvl3")         'LVL3
            lblHLvl2.Text = _pumpGaugeResources.GetString("sLvl2")         'LVL2
            lblHLvl3.Text = _pumpGaugeResources.GetString("sLvl3")         'LVL3
            lblScale1.Text = _pumpGaugeResources.GetString("sScl1")         'SCL1
            lblHScl1.Text = _pumpGaugeResources.GetString("sScl1")         'SCL1
            lblCsd.Text = _pumpGaugeResources.GetString("sCSCD")       'CSCD
            lblBCscd.Text = _pumpGaugeResources.GetString("sCSCD")       'CSCD
            lblAcid.Text = LocRM.GetString("ACID")          'ACID
            lblBaseCscd.Text = LocRM.GetString("BASE")
            lblAFLvl1.Text = _pumpGaugeResources.GetString("sLvl1")         'LVL1
            lblAntiFoam.Text = _pumpGaugeResources.GetString("sAF")           'ANTIFOAM
            txtCal.Text = LocRM.GetString("CALB2")           'CALIBRATION
            btnStart.Content = LocRM.GetString("START")
            lblTotalizer.Text = _pumpGaugeResources.GetString("sTot")         'TOTAL
            lblCalVal.Text = _pumpGaugeResources.GetString("sCalVal")              'CalVal
            lblActualCalValue.Text = _pumpGaugeResources.GetString("sAcFlow")
            ' The bar stays hidden until a run's display delay expires in Timer_Tick.
            pbrProgress.Visibility = Windows.Visibility.Hidden       ' hide calibration prog bar.
            ' Loops numbered 10 and 11 get a reduced panel: the fixed-speed, period and two-point
            ' controls are hidden, the Type label is moved and another calibration title is used.
            ' PumpUpdate also keeps the second-point buttons hidden for these loops.
            If moLoop.LpNumber = 10 Or moLoop.LpNumber = 11 Then
                btnFixed.Visibility = Windows.Visibility.Hidden
                btnPeriod.Visibility = Windows.Visibility.Hidden
                txtType.Margin = New Thickness(440, 19, 0, 0)
                btnOffset3.Visibility = Windows.Visibility.Hidden
                radMethod.Visibility = Windows.Visibility.Hidden
                btnSlope.Visibility = Windows.Visibility.Hidden
                btnKnee.Visibility = Windows.Visibility.Hidden
                L1.Visibility = Windows.Visibility.Hidden
                L2.Visibility = Windows.Visibility.Hidden
                txtCal.Text = LocRM.GetString("CALB1")
            End If
        Catch ex As Exception
            ' The popup depends on the debugMsg_Popup setting, while the event log entry is always
            ' written with this method's name.
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    'When this window is loaded do this
    Private Sub UCPumpGauge_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If EvLogger IsNot Nothing Then
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "UCPumpGauge_Loaded")                    'Log this event
        End If
        ' Each assignment button carries its PumpAsgn code in Tag, and the click handlers pass
        ' sender.Tag to AsgnHandler, so the tags must be set before any click.
        btnAcid.Tag = PumpAsgn.ASGN_ACID
        btnBase.Tag = PumpAsgn.ASGN_BASE
        btnAntiFoam.Tag = PumpAsgn.ASGN_FOAM
        btnHarLvl2.Tag = PumpAsgn.ASGN_LV2HRV
        btnVolLvl2.Tag = PumpAsgn.ASGN_LV2ADD
        btnHarLvl3.Tag = PumpAsgn.ASGN_LV3HRV
        btnVolLvl3.Tag = PumpAsgn.ASGN_LV3ADD
        btnHarScl1.Tag = PumpAsgn.ASGN_VOLHRV
        btnVolScale1.Tag = PumpAsgn.ASGN_VOLADD
        btnNone.Tag = PumpAsgn.ASGN_NONE
        ' Order matters: fill the controls from the loop, refresh the values, then start the
        ' timer, so the first tick finds the screen already set.
        FillControls()                                      'Set user controls per programmed pump settings
        PumpUpdate()                                        'Read bf315 and set gauge data
        m_Active = True
        dpTimer.Start()
    End Sub

    'Retrieve loop data via Global variable that is pased during initialization, set screen control states
    Private Sub FillControls()
        Try
            ' For an index outside 0 through 31 the controls keep their designed state.
            If LpNum >= 0 And LpNum < 32 Then
                ' A fixed- or variable-speed pump marked acid or base whose cascade is not enabled
                ' from PHCasc has its assignment reset to none, so acid or base is only shown for
                ' a pump that really follows the pH cascade.
                If (moLoop.LoopType = clsBF315Loop.LpType.LT_FS_PUMP Or moLoop.LoopType = clsBF315Loop.LpType.LT_VSPUMP) AndAlso _
                        (moLoop.PumpAssign = PumpAsgn.ASGN_ACID Or moLoop.PumpAssign = PumpAsgn.ASGN_BASE) AndAlso _
                            (moLoop.CascadeFrom <> clsBF315Unit.PHCasc Or Not moLoop.CascadeEnable) Then Me.moLoop.PumpAssign = PumpAsgn.ASGN_NONE
                ' Primary True is drawn as clockwise and False as anticlockwise; PumpUpdate and
                ' the rotation handlers use the same mapping.
                If moLoop.Primary Then                                    'Rotates clockwise if flags says so
                    btnRotClk.IsChecked = True
                    btnRotClk.Content = Me.FindResource("btnRotClkOn")
                    btnRotAClk.IsChecked = False
                    btnRotAClk.Content = Me.FindResource("btnRotAClkOff")
                Else
                    btnRotClk.IsChecked = False
                    btnRotClk.Content = Me.FindResource("btnRotClkOff")
                    btnRotAClk.IsChecked = True
                    btnRotAClk.Content = Me.FindResource("btnRotAClkOn")
                End If
                btnPrime.Tag = moLoop.LpNumber
                iTime1 = 0
                'Cal
                txtCalVal.Text = AutoFormat(moLoop.PumpCalFlowRate.ToString(System.Globalization.CultureInfo.InvariantCulture))

                'Type
                If moLoop.LoopType = clsBF315Loop.LpType.LT_VSPUMP Then
                    btnVar.IsChecked = True
                    btnPeriod.Visibility = Windows.Visibility.Hidden                   'Don't show period selection
                    btnFixed.IsChecked = False
                Else
                    btnFixed.IsChecked = True
                    btnPeriod.Visibility = Windows.Visibility.Visible                  'Show period selection
                    btnVar.IsChecked = False
                End If
                ' This first Select only picks captions. When the supervisory shutdown flag is
                ' set, the Off button in OFF mode, or the On button in any other mode, shows the
                ' shutdown text.
                Select Case moLoop.ControlMode                      'Set off/IRMV/FOOD butt0n text
                    Case OFF
                        If moLoop.SupvShutDown Then
                            btnoff.Content = LocRM.GetString("sShDn")
                        Else
                            btnoff.Content = _pumpGaugeResources.GetString("sOff")
                        End If
                    Case Else
                        If moLoop.SupvShutDown Then
                            btnManual.Content = LocRM.GetString("sShDn")
                        Else
                            btnManual.Content = _pumpGaugeResources.GetString("sOn")
                        End If
                End Select

                'Mode
                Select Case moLoop.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF                       'OFF
                        btnoff.IsChecked = True
                        btnManual.IsChecked = False
                        ' With no cascade source (-1), AsgnHandler(ASGN_NONE) runs, which writes
                        ' to the loop as well as the screen.
                        If moLoop.CascadeFrom = -1 Then   ' added 10/10/2014
                            AsgnHandler(PumpAsgn.ASGN_NONE)
                        End If
                        btnAcid.IsChecked = False
                        btnBase.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_MANUAL         'ON
                        btnoff.IsChecked = False
                        ' For a manual pump cascaded from PHCasc, acid or base is chosen from the
                        ' profile's direction. CalcCascadeSP is evaluated at inputs -100 and 100
                        ' within the loop's limits, and a larger value at 100 selects base,
                        ' otherwise acid. PumpAssign is rewritten to match.
                        If moLoop.CascadeEnable Then
                            btnManual.IsChecked = True
                            If moLoop.CascadeFrom = clsBF315Unit.PHCasc Then
                                Dim lsp As Single = CalcCascadeSP(moLoop.CascadeProfile, -100, moLoop.SPLowLimit, moLoop.SPHighLimit)
                                Dim nsp As Single = CalcCascadeSP(moLoop.CascadeProfile, 100, moLoop.SPLowLimit, moLoop.SPHighLimit)
                                If nsp > lsp Then
                                    btnBase.IsChecked = True
                                    moLoop.PumpAssign = PumpAsgn.ASGN_BASE
                                    lblCsd1.Foreground = Me.FindResource("mBlue")
                                    btnCsd.Source = imgCscOn.Source
                                    btnManual.IsChecked = True
                                Else
                                    btnAcid.IsChecked = True
                                    moLoop.PumpAssign = PumpAsgn.ASGN_ACID
                                    lblCsd1.Foreground = Me.FindResource("mBlue")
                                    btnCsd.Source = imgCscOn.Source
                                    btnManual.IsChecked = True
                                End If
                            Else
                                lblCsd1.Foreground = Me.FindResource("mBlue")
                                btnCsd.Source = imgCscOn.Source
                                AsgnHandler(PumpAsgn.ASGN_CASC)
                            End If
                        Else
                            ' Manual without a cascade is shown as assignment None.
                            btnManual.IsChecked = True
                            btnNone.IsChecked = True
                        End If
                    Case clsBF315Loop.ContMode.CM_FOAM
                        btnAntiFoam.IsChecked = True
                        btnManual.IsChecked = True
                    Case clsBF315Loop.ContMode.CM_WET_ON
                        btnHarLvl2.IsChecked = True
                        btnManual.IsChecked = True
                    Case clsBF315Loop.ContMode.CM_LVL2_DRY
                        btnVolLvl2.IsChecked = True
                        btnManual.IsChecked = True
                    Case clsBF315Loop.ContMode.CM_LVL3_WET
                        btnHarLvl3.IsChecked = True
                        btnManual.IsChecked = True
                    Case clsBF315Loop.ContMode.CM_WET_OFF
                        btnVolLvl3.IsChecked = True
                        btnManual.IsChecked = True
                    Case clsBF315Loop.ContMode.CM_VOLHRV
                        btnHarScl1.IsChecked = True
                        btnManual.IsChecked = True
                    Case clsBF315Loop.ContMode.CM_VOLADD
                        btnVolScale1.IsChecked = True
                        btnManual.IsChecked = True
                    ' An unrecognised mode only shows a message; no mode or assignment button is
                    ' checked.
                    Case Else
                        MsgBox("Fail pump mode ")
                End Select
                If moLoop.LoopType = clsBF315Loop.LpType.LT_VSPUMP Then btnPeriod.Visibility = Windows.Visibility.Hidden        'No period for var pump
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "ERROR-FillControls")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Called from the Loaded handler and on every tick. It redraws the values and locks from
    ''' moLoop, advances the calibration progress and, when a run ends, asks for the measured volume
    ''' and stores the new calibration.
    ''' </summary>
    Public Sub PumpUpdate()
        Dim i As Integer
        Try
            If updateDelay > 0 Then
                updateDelay -= 1
            Else
                i = 0
                ' The setpoint and PV use the loop's own decimal places; for example DecimalPlaces
                ' 2 gives "F2". The PV unit text is looked up in LocRM under the upper-cased unit
                ' name.
                txtSP.Text = moLoop.SetPoint.ToString("F" & moLoop.DecimalPlaces)
                txtPV.Text = moLoop.CurrValue.ToString("F" & moLoop.DecimalPlaces) + " " + LocRM.GetString(moLoop.Units.ToUpper)
                txtPumpLoLim.Text = moLoop.SPLowLimit.ToString("F1")
                txtPumpHiLim.Text = moLoop.SPHighLimit.ToString("F1")
                txtPumpOut.Text = moLoop.OutPercent.ToString("F1") + " %"
                ' The bar is 2 px wide at 0 percent and 401 px at 100 percent; 50 percent gives
                ' 201.5.
                rectPumpBar.Width = 2 + (moLoop.OutPercent * 3.99)      'Resize the output gauge based on % output

                txtCalVal.Text = moLoop.PumpCalFlowRate.ToString("F1")
                ' The mL/min figure multiplies PumpCalFlowRate by 6000 (60 × 100), so 0.005 shows
                ' as 30.0 mL/min. This is the inverse of the division by 18000 used when a 100
                ' percent run finishes.
                txtActualCalValue.Text = (moLoop.PumpCalFlowRate * 60 * 100).ToString("F1") & " mL/min"
                ' The totalizer text is frozen during a 100 percent run.
                If Not isCalibrating Then txtTotalizer.Text = moLoop.PumpTotalFlowRate.ToString("F0") & " mL"
                ' PWMPeriod is held in milliseconds and shown in seconds, so 5000 shows as 5.
                txtPwm.Text = moLoop.PWMPeriod / 1000

                ' During either run, only the currently selected type and rotation buttons stay
                ' enabled, so neither can be changed mid-run. Otherwise every tick re-enables all
                ' the controls that the start handlers disabled.
                If isCalibrating Or isCalibrating2 Then                 'If pump being calibrated disable type change
                    If btnFixed.IsChecked = True Then
                        btnVar.IsEnabled = False
                    Else
                        btnFixed.IsEnabled = False
                    End If
                    If btnRotClk.IsChecked = True Then
                        btnRotAClk.IsEnabled = False
                    Else
                        btnRotClk.IsEnabled = False
                    End If
                Else
                    btnRotClk.IsEnabled = True
                    btnRotAClk.IsEnabled = True
                    btnFixed.IsEnabled = True
                    btnVar.IsEnabled = True
                    btnCalPct2.IsEnabled = True
                    btnCalRunTm2.IsEnabled = True
                    btnoff.IsEnabled = True
                    btnManual.IsEnabled = True
                    btnPrime.IsEnabled = True
                    btnSP.IsEnabled = True
                    radMethod.IsEnabled = True
                    btnRstTot.IsEnabled = True
                End If
                ' Loops 10 and 11 never offer a second point, and their OnModeScale is forced back
                ' to 0 on each refresh.
                If LpNum = 10 Or LpNum = 11 Then
                    btnStart2.IsChecked = False
                    btnCalPct2.IsChecked = False
                    btnCalRunTm2.IsChecked = False
                    btnStart2.Visibility = Windows.Visibility.Hidden
                    btnCalPct2.Visibility = Windows.Visibility.Hidden
                    btnCalRunTm2.Visibility = Windows.Visibility.Hidden
                    If moLoop.OnModeScale <> 0 Then moLoop.OnModeScale = 0
                Else
                    ' Second-point controls appear only when two-point is chosen and the pump is
                    ' not fixed speed. The percent and runtime buttons are unchecked on every
                    ' refresh.
                    If radMethod.IsChecked = False Or moLoop.LoopType = clsBF315Loop.LpType.LT_FS_PUMP Then
                        btnStart2.IsChecked = False
                        btnCalPct2.IsChecked = False
                        btnCalRunTm2.IsChecked = False
                        btnStart2.Visibility = Windows.Visibility.Hidden
                        btnCalPct2.Visibility = Windows.Visibility.Hidden
                        btnCalRunTm2.Visibility = Windows.Visibility.Hidden
                        btnSlope.Visibility = Windows.Visibility.Hidden
                        btnKnee.Visibility = Windows.Visibility.Hidden
                    Else
                        btnCalPct2.IsChecked = False
                        btnCalRunTm2.IsChecked = False
                        btnStart2.Visibility = Windows.Visibility.Visible
                        btnCalPct2.Visibility = Windows.Visibility.Visible
                        btnCalRunTm2.Visibility = Windows.Visibility.Visible
                        btnSlope.Visibility = Windows.Visibility.Visible
                        btnKnee.Visibility = Windows.Visibility.Visible
                        ' Percent and runtime are redrawn only while no 100 percent run is active;
                        ' the runtime is stored in seconds, so 450 shows as "7.5 min".
                        If btnStart.IsChecked = False Then
                            txtCalPct2.Text = Format(moLoop.OnModeScale, "0.0") & " %"
                            txtCalRunTm2.Text = Format(BF315Unit.Loops(LpNum).AgitBoostInc / 60, "0.0") & " min"
                        End If
                        ' Slope and knee are blanked while a second-point run is in progress.
                        If isCalibrating2 Then
                            txtSlope.Text = ""
                            txtKnee.Text = ""
                        Else
                            ' Knee is CalSpanGain × 60 in mL/min. Slope is the full-output mL/min
                            ' minus the knee, divided by (100 − percent). For example,
                            ' PumpCalFlowRate 0.005 (30 mL/min), CalSpanGain 1/6 (10 mL/min) and
                            ' OnModeScale 20 give (30 − 10) / 80 = 0.25, shown in E3 form. If the
                            ' calculation throws, the previous slope text stays.
                            If moLoop.CalSpanGain > 0 Then
                                Try
                                    Dim slop As Single = ((100 * moLoop.PumpCalFlowRate * 60) - (moLoop.CalSpanGain * 60)) / (100 - moLoop.OnModeScale)
                                    txtSlope.Text = Format(slop, "E3")
                                Catch ex As Exception
                                End Try
                                txtKnee.Text = Format(moLoop.CalSpanGain * 60, "0.0 mL/min")
                            Else
                                txtSlope.Text = ""
                                txtKnee.Text = ""
                            End If
                        End If
                    End If
                End If

                'Calibrate Home Screen only
                If iRunCal <> 255 Then
                    ' Only while a run is timed: the elapsed whole seconds since the start are
                    ' capped at 180 for a 100 percent run, or at the runtime for a second-point
                    ' run, and drawn on the bar. Off and On are shown unchecked while the pump
                    ' runs.
                    Dim xSng As Single = DateDiff(DateInterval.Second, mdCalStartDate, Date.Now)           'Check time of running calibration
                    If isCalibrating Then
                        If xSng > 180 Then xSng = 180
                    Else
                        If isCalibrating2 AndAlso xSng > moLoop.AgitBoostInc Then xSng = moLoop.AgitBoostInc
                    End If
                    If xSng > 0 Then xSng = xSng
                    pbrProgress.Value = xSng                                                            'Set progress bar 
                    btnPrime.IsChecked = True
                    btnoff.IsChecked = False
                    btnManual.IsChecked = False
                    ' A 100 percent run finishes when the loop reports CalibratePump False and
                    ' iCalTimeout has reached 0. An abort through btnStart sets iRunCal to 255
                    ' first, so it never enters this branch.
                    If isCalibrating And Not BF315Unit.Loops(LpNum).CalibratePump And iCalTimeout = 0 Then        'End calibration
                        isCalibrating = False
                        iRunCal = 255
                        ' StopPrime clears Prime, CalibratePump and Amp0To20 and redraws through
                        ' FillControls before the measured volume is requested.
                        StopPrime()
                        pbrProgress.Value = 0                                                           'Clear progress bar
                        pbrProgress.Visibility = Windows.Visibility.Hidden       ' hide calibration prog bar.
                        Dim w As WinNum = New WinNum(btnActualCalValue, False, False)
                        ' If the operator cancels the number dialog, the calibration values stay
                        ' as they were.
                        If w.ShowDialog() Then
                            ' Loops 6 through 8 can share one calibration.
                            If (moLoop.LpNumber >= 6 And moLoop.LpNumber <= 8) Then              ' if Vol/scale amp pumps then sync all 3 pumps.
                                ' The volume entered over the 180-second full-output run is
                                ' converted to the stored rate: 90 entered gives 90 / 18000 =
                                ' 0.005, shown as 30.0 mL/min, and a high limit of 90 / 3 = 30.
                                Dim calV As Single = w.ReturnValue / 18000 ' PerMinToPerSecnd
                                Dim Spdval As Single = w.ReturnValue / 3
                                ' Single point: the operator is asked whether to copy the result
                                ' to all three. OK writes the rate and limit to loops 6, 7 and 8;
                                ' Cancel writes only this loop and clears its total.
                                If radMethod.IsChecked = False Then       ' Single point
                                    Dim SyncAll3 As MessageBoxResult = MsgBox(LocRM.GetString("sPumpCnfm"), WinPopupMsg.MessageType.OKCancel)
                                    If SyncAll3 = MessageBoxResult.OK Then    ' sync all 3 amp pumps.
                                        For i = 6 To 8 Step 1   ' sync all 3 amp pumps.
                                            BF315Unit.Loops(i).PumpCalFlowRate = calV
                                            BF315Unit.Loops(i).SPHighLimit = Spdval
                                        Next
                                    Else  ' sync only current pump.
                                        moLoop.PumpCalFlowRate = calV
                                        moLoop.SPHighLimit = Spdval
                                        moLoop.PumpTotalFlowRate = 0
                                    End If
                                Else ' don't sync, 2 pt.
                                    moLoop.PumpCalFlowRate = calV
                                    moLoop.SPHighLimit = Spdval
                                    moLoop.PumpTotalFlowRate = 0
                                End If
                            ElseIf (moLoop.LpNumber >= 10 And moLoop.LpNumber <= 11 And BF315Unit.Loops(10).LoopType _
                                    <> clsBF315Loop.LpType.LT_NONE And (BF315Unit.Loops(11).LoopType <> clsBF315Loop.LpType.LT_NONE)) Then
                                moLoop.PumpCalFlowRate = w.ReturnValue / 18000 ' PerMinToPerSecnd
                                moLoop.SPHighLimit = w.ReturnValue / 3
                                moLoop.PumpTotalFlowRate = 0
                            Else
                                ' Every other loop gets the same conversion for just this pump.
                                moLoop.PumpCalFlowRate = w.ReturnValue / 18000 ' PerMinToPerSecnd
                                moLoop.SPHighLimit = w.ReturnValue / 3
                                moLoop.PumpTotalFlowRate = 0
                            End If
                        End If
                        ' btnStart switched the mode to CAL_100, so a loop with two-point chosen
                        ' is put back to CAL_2ND_PT. The setpoint is then clamped to the new high
                        ' limit, for example 40 with a limit of 30 becomes 30.
                        btnStart2.IsEnabled = True
                        btnStart.Content = LocRM.GetString("START")
                        btnStart.IsChecked = False
                        If radMethod.IsChecked = True Then BF315Unit.Loops(LpNum).CalibrationMode = CALMODE.CAL_2ND_PT
                        If moLoop.SetPoint > moLoop.SPHighLimit Then moLoop.SetPoint = moLoop.SPHighLimit
                    ElseIf isCalibrating2 And Not BF315Unit.Loops(LpNum).Amp0To20 And iCalTimeout = 0 Then        'End calibration
                        isCalibrating2 = False
                        iRunCal = 255
                        StopPrime()
                        pbrProgress.Value = 0                                                           'Clear progress bar
                        pbrProgress.Visibility = Windows.Visibility.Hidden       ' hide calibration prog bar.
                        Dim w As WinNum = New WinNum(btnActualCalValue, False, False)
                        If w.ShowDialog() Then
                            If (moLoop.LpNumber >= 6 And moLoop.LpNumber <= 8) Then              ' if Vol/scale amp pumps then sync all 3 pumps.
                                ' CalSpanGain is the entered volume divided by the runtime in
                                ' seconds: 75 mL over 450 s gives 0.1667, shown as a 10.0 mL/min
                                ' knee. Choosing OK copies this loop's whole two-point set to
                                ' loops 6, 7 and 8 and zeroes their totals.
                                Dim SyncAll3 As MessageBoxResult = MsgBox(LocRM.GetString("sPumpCnfm"), WinPopupMsg.MessageType.OKCancel)
                                If SyncAll3 = MessageBoxResult.OK Then    ' sync all 3 amp pumps.
                                    Dim calV As Single = w.ReturnValue / moLoop.AgitBoostInc    'PerMinToPerSecnd
                                    Dim calv2 As Single = CType(moLoop.PumpCalFlowRate, Single)
                                    Dim Spdval As Single = moLoop.SPHighLimit
                                    For i = 6 To 8 Step 1   ' sync all 3 amp pumps.
                                        BF315Unit.Loops(i).CalSpanGain = calV
                                        BF315Unit.Loops(i).CalibrationMode = moLoop.CalibrationMode
                                        BF315Unit.Loops(i).OnModeScale = moLoop.OnModeScale
                                        BF315Unit.Loops(i).AgitBoostInc = moLoop.AgitBoostInc
                                        BF315Unit.Loops(i).PumpCalFlowRate = moLoop.PumpCalFlowRate
                                        BF315Unit.Loops(i).SPHighLimit = moLoop.SPHighLimit
                                        BF315Unit.Loops(i).PumpTotalFlowRate = 0
                                    Next
                                Else  ' sync only current pump.
                                    moLoop.CalSpanGain = w.ReturnValue / moLoop.AgitBoostInc  'PerMinToPerSecnd
                                    moLoop.PumpTotalFlowRate = 0
                                End If
                            Else ' don't sync, 2 pt.
                                moLoop.CalSpanGain = w.ReturnValue / moLoop.AgitBoostInc   'PerMinToPerSecnd
                                moLoop.PumpTotalFlowRate = 0
                            End If
                            ' A confirmed second-point run commits its percent and runtime, so
                            ' RestorPumpData keeps them from now on.
                            moLoop.OrgAgitBoostInc = moLoop.AgitBoostInc
                            moLoop.OrgOnModeScale = moLoop.OnModeScale
                        End If
                        ' Re-enables the 100 percent button and resets the second-point button.
                        btnStart.IsEnabled = True
                        btnStart2.IsChecked = False
                        btnStart2.Content = LocRM.GetString("START")
                    End If
                End If
                ' The prime button follows the loop's Prime flag on every refresh, overriding the
                ' checked state set in the calibration block above.
                If moLoop.Prime = False Then
                    btnPrime.IsChecked = False
                Else
                    btnPrime.IsChecked = True
                End If

                ' The rotation buttons are redrawn from Primary unless a rotation click happened
                ' within the last 10 refreshes.
                If pumpDirDelay < 1 Then                                'Update Pump Direction for pump control
                    If moLoop.Primary Then                             'Rotates clockwise if flags says so
                        btnRotClk.IsChecked = True
                        btnRotClk.Content = Me.FindResource("btnRotClkOn")
                        btnRotAClk.IsChecked = False
                        btnRotAClk.Content = Me.FindResource("btnRotAClkOff")
                    Else
                        btnRotClk.IsChecked = False
                        btnRotClk.Content = Me.FindResource("btnRotClkOff")
                        btnRotAClk.IsChecked = True
                        btnRotAClk.Content = Me.FindResource("btnRotAClkOn")
                    End If
                Else
                    pumpDirDelay -= 1
                End If

                ' In OFF mode the On button is never left checked.
                If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then btnManual.IsChecked = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-Update")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    'Start priming the pump
    Private Sub StartPrime()
        ' PumpUpdate keeps btnPrime in step with moLoop.Prime afterwards.
        Try
            btnPrime.IsChecked = True              'Display prime button
            moLoop.Prime = True                    'Set prime flag in dll
            btnoff.IsChecked = False                                'clear off button
            btnManual.IsChecked = False                             'clear IRMV button
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-StartPrime1")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    'Turn prime pump off
    Private Sub StopPrime()
        ' Besides priming, this clears the flags of both calibration runs. It runs when the prime
        ' button is released, when either run finishes and on unload, and its call to FillControls
        ' can also rewrite the loop's assignment under the acid/base rule there.
        Try
            btnPrime.IsChecked = False
            moLoop.Prime = False           'Clear prime flag in dll
            moLoop.CalibratePump = False
            moLoop.Amp0To20 = False
            FillControls()                                          'Reset screen controls
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-StopPrime1")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' All three mode buttons are cleared first, then the chosen mode is applied. The Off and On
    ''' handlers pass their button's Tag, so each Tag must hold one of the mode constants.
    ''' </summary>
    Private Sub ModeHandler(ByVal Mode As Integer)
        Try
            btnoff.IsChecked = False
            btnPrime.IsChecked = False
            btnManual.IsChecked = False
            Select Case Mode
                ' In OFF, a pump with no cascade source has its assignment reset to none, and the
                ' acid and base buttons are unchecked.
                Case OFF
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF   'Mode off
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF   'Mode off
                    btnoff.IsChecked = True
                    btnManual.IsChecked = False                         'clear IRMV button
                    If moLoop.CascadeFrom = -1 Then   ' added 10/06/2010
                        AsgnHandler(PumpAsgn.ASGN_NONE)
                    End If
                    btnAcid.IsChecked = False
                    btnBase.IsChecked = False
                ' In MANUAL, a pH-cascaded pump gets the same acid-or-base decision as
                ' FillControls; any other cascade only lights the indicator, and no cascade resets
                ' the assignment to none.
                Case MANUAL
                    btnoff.IsChecked = False                                'clear off button
                    btnManual.IsChecked = True
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_MANUAL 'ionoff was Manual
                    If moLoop.CascadeFrom = -1 Then   ' added 10/10/2014
                        AsgnHandler(PumpAsgn.ASGN_NONE)
                    ElseIf moLoop.CascadeFrom = clsBF315Unit.PHCasc Then
                        Dim lsp As Single = CalcCascadeSP(moLoop.CascadeProfile, -100, moLoop.SPLowLimit, moLoop.SPHighLimit)
                        Dim nsp As Single = CalcCascadeSP(moLoop.CascadeProfile, 100, moLoop.SPLowLimit, moLoop.SPHighLimit)
                        If nsp > lsp Then
                            btnBase.IsChecked = True
                            moLoop.PumpAssign = PumpAsgn.ASGN_BASE
                            lblCsd1.Foreground = Me.FindResource("mBlue")
                            btnCsd.Source = imgCscOn.Source
                        Else
                            btnAcid.IsChecked = True
                            moLoop.PumpAssign = PumpAsgn.ASGN_ACID
                            lblCsd1.Foreground = Me.FindResource("mBlue")
                            btnCsd.Source = imgCscOn.Source
                        End If
                    Else
                        lblCsd1.Foreground = Me.FindResource("mBlue")
                        btnCsd.Source = imgCscOn.Source
                    End If
                    btnManual.IsChecked = True
                ' IRMV and PRIME leave the loop's mode unchanged, with all three mode buttons left
                ' cleared above.
                Case IRMV
                    Dim x As Integer = moLoop.LpNumber
                Case PRIME


                ' Any other code only shows a message.
                Case Else
                    MsgBox("Fail Case aa " & Mode)
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "ERROR-Mode1 Button")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    Private Sub btnoff_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnoff.Click
        'Mode
        ModeHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag)
    End Sub

    ''' <summary>
    ''' On is refused until a 100 percent calibration exists, and, when two-point is chosen, until
    ''' the second point has been calibrated. The button is unchecked so it does not look on.
    ''' </summary>
    Private Sub btnManual_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnManual.Click
        'Mode
        If moLoop.PumpCalFlowRate = 0 Then
            MsgBox("Please Calibrate Pump")
            btnManual.IsChecked = False
        ElseIf radMethod.IsChecked = True And moLoop.CalSpanGain = 0 Then
            MsgBox("Please Calibrate Pump 2nd Point")
            btnManual.IsChecked = False
        Else
            ModeHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag)
        End If
    End Sub

    ''' <summary>
    ''' Priming lasts while the button is held: press starts it, and release or touch leaving stops
    ''' it. Marking the preview events handled keeps the button from also treating the press as its
    ''' own click.
    ''' </summary>
    Private Sub btnPrime_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles btnPrime.PreviewMouseDown
        Try
            StartPrime()
            e.Handled = True
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-cmdPrime1Down")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    Private Sub btnPrime_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles btnPrime.PreviewMouseUp
        Try
            StopPrime()
            e.Handled = True
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-cmdPrime1Up")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The dialog is limited to the loop's low and high limits; the button shows pressed while it
    ''' is open.
    ''' </summary>
    Private Sub btnSP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSP.Click
        Try
            btnSP.IsChecked = True
            Dim W As WinNum = New WinNum(sender, False, False)
            W.SetExistingValue("Setpoint", txtSP.Text)
            W.SetLimits(moLoop.SPLowLimit, moLoop.SPHighLimit)
            If W.ShowDialog() Then
                ' The text is written at once; the next refresh rewrites it from the loop.
                txtSP.Text = W.ReturnValue
                moLoop.SetPoint = W.ReturnValue
            End If
            btnSP.IsChecked = False
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-LblSetptClick")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The period is entered in seconds; changePWM converts and clamps it.
    ''' </summary>
    Private Sub btnPeriod_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPeriod.Click
        btnPeriod.IsChecked = True
        Dim strHeader As String
        Dim W As WinNum = New WinNum(sender, False, False)
        strHeader = LocRM.GetString("PWM")
        W.SetExistingValue(strHeader, txtPwm.Text)
        If W.ShowDialog() Then
            txtPwm.Text = W.ReturnValue
            changePWM(txtPwm, W.ReturnValue, moLoop)
        End If
        btnPeriod.IsChecked = False
    End Sub
    'May need to add code to allow the setting of fixed period pumps.
    Private Sub changePWM(ByVal m_control As TextBlock, ByVal val As String, ByVal bfloop As clsBF315Loop)
        Dim newValue As Double = CDbl(val) * 1000.0
        If bfloop.LoopType = clsBF315Loop.LpType.LT_FS_PUMP Then
            If newValue < 5000.0 Then
                newValue = 5000.0
                m_control.Text = "5"
            ElseIf newValue > 30000.0 Then
                newValue = 30000.0
                m_control.Text = "30"
            End If
        Else   'variable speed pump
            If newValue < 1000.0 Then
                newValue = 1000.0
                m_control.Text = "1"
            ElseIf newValue > 30000.0 Then
                newValue = 30000.0
                m_control.Text = "30"
            End If
        End If

        ' CInt rounds to the nearest whole millisecond, so 12.3456 s is stored as 12346.
        bfloop.PWMPeriod = CInt(newValue)
    End Sub

    ''' <summary>
    ''' The low limit is stored as entered; no limits are passed to this dialog.
    ''' </summary>
    Private Sub btnPumpLoLim_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPumpLoLim.Click
        Try
            Dim W As WinNum = New WinNum(sender, False, False)
            W.SetExistingValue("Setpoint", txtPumpLoLim.Text)
            If W.ShowDialog() Then
                txtPumpLoLim.Text = W.ReturnValue
                moLoop.SPLowLimit = W.ReturnValue
            End If
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-LblSetptLowLimitClick")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The high limit also caps the setpoint dialog and sets the cascade profile height (25 percent
    ''' of it) the next time acid or base is assigned.
    ''' </summary>
    Private Sub btnPumpHiLim_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPumpHiLim.Click
        Try
            Dim W As WinNum = New WinNum(sender, False, False)
            W.SetExistingValue("Setpoint", txtPumpHiLim.Text)
            If W.ShowDialog() Then
                txtPumpHiLim.Text = W.ReturnValue
                moLoop.SPHighLimit = W.ReturnValue
            End If
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-LblSetHignLimitClick")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Single writer of a pump's assignment. With no calibration, any choice other than none is
    ''' refused and False is returned with nothing changed. Otherwise every assignment button and
    ''' the cascade indicator are cleared, PumpAssign, the cascade fields and ControlMode are
    ''' written, one button is checked, and Off/On are synced. Callers uncheck their button on
    ''' False.
    ''' </summary>
    Private Function AsgnHandler(ByVal iAsgn As PumpAsgn) As Boolean
        Try
            If (moLoop.PumpCalFlowRate = 0 And iAsgn <> PumpAsgn.ASGN_NONE) Then
                MsgBox("Please Calibrate Pump")
                Return False
            End If

            lblCsd1.Foreground = Me.FindResource("mLightText")
            btnCsd.Source = imgCscOff.Source

            btnNone.IsChecked = False
            btnVolLvl2.IsChecked = False
            btnVolLvl3.IsChecked = False
            btnVolScale1.IsChecked = False
            btnAcid.IsChecked = False
            btnAntiFoam.IsChecked = False
            btnHarLvl2.IsChecked = False
            btnHarLvl3.IsChecked = False
            btnHarScl1.IsChecked = False
            btnBase.IsChecked = False

            Select Case iAsgn
                ' None removes the cascade and turns the pump to manual unless it is OFF.
                ' CascadeEnable was just cleared, so only ProfileEnabled can light the indicator
                ' here.
                Case PumpAsgn.ASGN_NONE
                    moLoop.PumpAssign = PumpAsgn.ASGN_NONE
                    btnNone.IsChecked = True
                    moLoop.CascadeFrom = -1
                    moLoop.CascadeEnable = False
                    If moLoop.ControlMode <> clsBF315Loop.ContMode.CM_OFF Then moLoop.ControlMode = clsBF315Loop.ContMode.CM_MANUAL
                    If moLoop.CascadeEnable Or moLoop.ProfileEnabled Then
                        lblCsd1.Foreground = Me.FindResource("mBlue")
                        btnCsd.Source = imgCscOn.Source
                    Else
                        lblCsd1.Foreground = Me.FindResource("mLightText")
                        btnCsd.Source = imgCscOff.Source
                    End If
                ' Acid cascades from PHCasc with a two-point profile whose height is 25 percent of
                ' the high limit: a limit of 30 gives "-50.0|7.5;0.0|0;". ControlMode is forced to
                ' manual, so assigning acid turns the pump on.
                Case PumpAsgn.ASGN_ACID
                    moLoop.CascadeFrom = clsBF315Unit.PHCasc
                    moLoop.CascadeEnable = True
                    Dim s As String = (0.25 * moLoop.SPHighLimit).ToString("F1")
                    moLoop.CascadeProfile = "-50.0|" & s & ";" & "0.0|0;"
                    moLoop.PumpAssign = PumpAsgn.ASGN_ACID
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_MANUAL
                    lblCsd1.Foreground = Me.FindResource("mBlue")
                    btnCsd.Source = imgCscOn.Source
                    btnManual.IsChecked = True
                    btnAcid.IsChecked = True
                Case PumpAsgn.ASGN_BASE
                    ' Base mirrors acid on the positive side: a limit of 30 gives
                    ' "0.0|0;50.0|7.5;".
                    moLoop.CascadeFrom = clsBF315Unit.PHCasc
                    moLoop.CascadeEnable = True
                    Dim s As String = (0.25 * moLoop.SPHighLimit).ToString("F1")
                    moLoop.CascadeProfile = "0.0|0;" & "50.0|" & s & ";"
                    moLoop.PumpAssign = PumpAsgn.ASGN_BASE
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_MANUAL
                    lblCsd1.Foreground = Me.FindResource("mBlue")
                    btnCsd.Source = imgCscOn.Source
                    btnManual.IsChecked = True
                    btnBase.IsChecked = True
                ' Each remaining assignment drops the cascade and sets its own ControlMode, which
                ' FillControls maps back to the same button.
                Case PumpAsgn.ASGN_FOAM
                    moLoop.PumpAssign = PumpAsgn.ASGN_FOAM
                    moLoop.CascadeFrom = -1
                    moLoop.CascadeEnable = False
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_FOAM
                    btnAntiFoam.IsChecked = True
                    btnManual.IsChecked = True
                Case PumpAsgn.ASGN_LV2HRV
                    moLoop.PumpAssign = PumpAsgn.ASGN_LV2HRV
                    moLoop.CascadeFrom = -1
                    moLoop.CascadeEnable = False
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_WET_ON
                    btnHarLvl2.IsChecked = True
                    btnManual.IsChecked = True
                Case PumpAsgn.ASGN_LV2ADD
                    moLoop.PumpAssign = PumpAsgn.ASGN_LV2ADD
                    moLoop.CascadeFrom = -1
                    moLoop.CascadeEnable = False
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_LVL2_DRY
                    btnVolLvl2.IsChecked = True
                    btnManual.IsChecked = True
                Case PumpAsgn.ASGN_LV3HRV
                    moLoop.PumpAssign = PumpAsgn.ASGN_LV3HRV
                    moLoop.CascadeFrom = -1
                    moLoop.CascadeEnable = False
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_LVL3_WET
                    btnHarLvl3.IsChecked = True
                    btnManual.IsChecked = True
                Case PumpAsgn.ASGN_LV3ADD
                    moLoop.PumpAssign = PumpAsgn.ASGN_LV3ADD
                    moLoop.CascadeFrom = -1
                    moLoop.CascadeEnable = False
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_WET_OFF
                    btnVolLvl3.IsChecked = True
                    btnManual.IsChecked = True
                Case PumpAsgn.ASGN_VOLHRV
                    moLoop.PumpAssign = PumpAsgn.ASGN_VOLHRV
                    moLoop.CascadeFrom = -1
                    moLoop.CascadeEnable = False
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_VOLHRV
                    btnHarScl1.IsChecked = True
                    btnManual.IsChecked = True
                Case PumpAsgn.ASGN_VOLADD
                    moLoop.PumpAssign = PumpAsgn.ASGN_VOLADD
                    moLoop.CascadeFrom = -1
                    moLoop.CascadeEnable = False
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_VOLADD
                    btnVolScale1.IsChecked = True
                    btnManual.IsChecked = True
                ' A generic cascade keeps the current CascadeFrom and only enables it. None is
                ' checked because this assignment has no button of its own.
                Case PumpAsgn.ASGN_CASC
                    moLoop.CascadeEnable = True
                    moLoop.PumpAssign = PumpAsgn.ASGN_CASC
                    moLoop.ControlMode = clsBF315Loop.ContMode.CM_MANUAL
                    lblCsd1.Foreground = Me.FindResource("mBlue")
                    btnCsd.Source = imgCscOn.Source
                    btnManual.IsChecked = True
                    btnNone.IsChecked = True
                Case Else
                    MsgBox("Bad Pump Assign Selection")
            End Select

            ' Off and On are finally synced to ControlMode, whatever case ran above.
            If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then
                btnoff.IsChecked = True
                btnManual.IsChecked = False
            Else
                btnoff.IsChecked = False
                btnManual.IsChecked = True
            End If
            Return True
        Catch ex As Exception
            ' On an error, False is returned, so the calling button is unchecked.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "ERROR-AsgnHandler")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
            Return False
        End Try
    End Function

    Private Sub btnVolLvl2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVolLvl2.Click
        ' Each assignment button sends its Tag code to AsgnHandler and unchecks itself if the
        ' assignment is refused.
        If Not AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag) Then
            btnVolLvl2.IsChecked = False
        End If
    End Sub

    Private Sub btnVolLvl3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVolLvl3.Click
        If Not AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag) Then
            btnVolLvl3.IsChecked = False
        End If
    End Sub

    Private Sub btnVolScale1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVolScale1.Click
        If Not AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag) Then
            btnVolScale1.IsChecked = False
        End If
    End Sub

    Private Sub btnAcid_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAcid.Click
        ' A set cascade source (above 0) is confirmed before being overwritten; cancelling
        ' unchecks the button. A source of -1 means no cascade.
        If moLoop.CascadeFrom > 0 Then
            If MsgBox("Current cascade will be over written", WinPopupMsg.MessageType.OKCancel) <> MessageBoxResult.OK Then
                btnAcid.IsChecked = False
                Exit Sub
            End If
        End If
        If Not AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag) Then
            btnAcid.IsChecked = False
        End If
    End Sub

    Private Sub btnAntiFoam_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAntiFoam.Click
        If Not AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag) Then
            btnAntiFoam.IsChecked = False
        End If
    End Sub

    Private Sub btnHarLvl2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHarLvl2.Click
        If Not AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag) Then
            btnHarLvl2.IsChecked = False
        End If
    End Sub

    Private Sub btnHarLvl3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHarLvl3.Click
        If Not AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag) Then
            btnHarLvl3.IsChecked = False
        End If
    End Sub

    Private Sub btnHarScl1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHarScl1.Click
        If Not AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag) Then
            btnHarScl1.IsChecked = False
        End If
    End Sub

    Private Sub btnBase_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBase.Click
        ' Same confirmation as acid before the cascade is replaced.
        If moLoop.CascadeFrom > 0 Then
            If MsgBox("Current cascade will be over written", WinPopupMsg.MessageType.OKCancel) <> MessageBoxResult.OK Then
                btnBase.IsChecked = False
                Exit Sub
            End If
        End If
        If Not AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag) Then
            btnBase.IsChecked = False
        End If
    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStart.Click
        ' Checked starts a 100 percent run. The current mode is saved in TmpCalibrationMode, then
        ' CAL_100 and CalibratePump are set, the other controls are locked, the display delay and
        ' timeout counters are armed, and the Off/On states are saved.
        If btnStart.IsChecked = True Then
            moLoop.TmpCalibrationMode = moLoop.CalibrationMode
            BF315Unit.Loops(LpNum).CalibrationMode = CALMODE.CAL_100
            BF315Unit.Loops(LpNum).CalibratePump = True
            btnStart.Content = _pumpGaugeResources.GetString("sAbort")
            btnCalPct2.IsEnabled = False
            btnCalRunTm2.IsEnabled = False
            btnoff.IsEnabled = False
            btnManual.IsEnabled = False
            btnPrime.IsEnabled = False
            btnSP.IsEnabled = False
            radMethod.IsEnabled = False
            btnStart2.IsEnabled = False
            btnRstTot.IsEnabled = False
            mdCalStartDate = Date.Now
            ' The bar maximum is 182 for the 180-second run, matching Timer_Tick.
            pbrProgress.Maximum = 180 + 2
            isCalibrating = True
            calDisplayDelay = 5
            iCalTimeout = 6
            tmpBtnManualState = btnManual.IsChecked
            tmpBtnOffState = btnoff.IsChecked
        Else
            ' Unchecked aborts: CalibratePump is cleared and iRunCal is set to 255, so PumpUpdate
            ' neither moves the bar nor opens the finish dialog.
            BF315Unit.Loops(LpNum).CalibratePump = False
            btnStart.Content = LocRM.GetString("START")
            btnStart2.IsEnabled = True
            iRunCal = 255
            pbrProgress.Value = 0
            pbrProgress.Visibility = Windows.Visibility.Hidden
            btnoff.IsEnabled = True
            btnManual.IsEnabled = True
            btnPrime.IsEnabled = True
            btnSP.IsEnabled = True
            radMethod.IsEnabled = True
            btnRstTot.IsEnabled = True

            If moLoop.ControlMode > 0 Then
                btnStart.IsChecked = (moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF)
            Else
                btnStart.IsChecked = (moLoop.ControlMode = -1)
            End If
            ' The saved Off/On states and the saved calibration mode are put back.
            isCalibrating = False
            calDisplayDelay = 5
            btnManual.IsChecked = tmpBtnManualState
            btnoff.IsChecked = tmpBtnOffState
            moLoop.CalibrationMode = moLoop.TmpCalibrationMode
        End If
    End Sub

    Private Sub btnVar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVar.Click
        ' The type can only change while the pump is OFF; otherwise the toggle is redrawn from the
        ' loop type and a message is shown.
        If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then
            'Type
            moLoop.LoopType = clsBF315Loop.LpType.LT_VSPUMP
            btnFixed.IsChecked = False
            btnPeriod.Visibility = Windows.Visibility.Hidden
        Else
            If moLoop.LoopType = clsBF315Loop.LpType.LT_VSPUMP Then
                btnVar.IsChecked = True
            Else
                btnVar.IsChecked = False
            End If
            MsgBox(LocRM.GetString("sMsgType"), WinPopupMsg.MessageType.OK)
        End If
        CurPumpLoopType = moLoop.LoopType
    End Sub

    Private Sub btnFixed_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFixed.Click
        ' Fixed speed is refused while two-point calibration is chosen.
        If radMethod.IsChecked = True Then
            btnFixed.IsChecked = False
            MsgBox("2-Point calibration is not available for fixed speed pumps.")
        Else
            If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then
                moLoop.LoopType = clsBF315Loop.LpType.LT_FS_PUMP
                btnVar.IsChecked = False
                btnPeriod.Visibility = Windows.Visibility.Visible
            Else
                If moLoop.LoopType = clsBF315Loop.LpType.LT_FS_PUMP Then
                    btnFixed.IsChecked = True
                Else
                    btnFixed.IsChecked = False
                End If
                MsgBox(LocRM.GetString("sMsgType"), WinPopupMsg.MessageType.OK)
            End If
            CurPumpLoopType = moLoop.LoopType
        End If
    End Sub

    Private Sub btnRotClk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRotClk.Click
        ' The direction can only change while the pump is OFF. Clicking the direction already set
        ' just keeps it checked. Either way, pumpDirDelay holds the drawing for ten refreshes.
        If moLoop.Primary = False Then
            If moLoop.ControlMode <> clsBF315Loop.ContMode.CM_OFF Then
                If moLoop.Primary Then                             'Rotates clockwise if flags says so
                    btnRotClk.IsChecked = True
                    btnRotClk.Content = Me.FindResource("btnRotClkOn")
                    btnRotAClk.IsChecked = False
                    btnRotAClk.Content = Me.FindResource("btnRotAClkOff")
                Else
                    btnRotClk.IsChecked = False
                    btnRotClk.Content = Me.FindResource("btnRotClkOff")
                    btnRotAClk.IsChecked = True
                    btnRotAClk.Content = Me.FindResource("btnRotAClkOn")
                End If
                MsgBox(LocRM.GetString("sSetOff"), WinPopupMsg.MessageType.OK)
            Else
                moLoop.Primary = True
                btnRotClk.IsChecked = True
                btnRotClk.Content = Me.FindResource("btnRotClkOn")
                btnRotAClk.IsChecked = False
                btnRotAClk.Content = Me.FindResource("btnRotAClkOff")
            End If
        Else
            btnRotClk.IsChecked = True
            btnRotClk.Content = Me.FindResource("btnRotClkOn")
        End If
        pumpDirDelay = 10
    End Sub

    Private Sub btnRotAClk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRotAClk.Click
        ' Mirror of btnRotClk_Click for anticlockwise.
        If moLoop.Primary Then
            If moLoop.ControlMode <> clsBF315Loop.ContMode.CM_OFF Then
                If moLoop.Primary Then                             'Rotates clockwise if flags says so
                    btnRotClk.IsChecked = True
                    btnRotClk.Content = Me.FindResource("btnRotClkOn")
                    btnRotAClk.IsChecked = False
                    btnRotAClk.Content = Me.FindResource("btnRotAClkOff")
                Else
                    btnRotClk.IsChecked = False
                    btnRotClk.Content = Me.FindResource("btnRotClkOff")
                    btnRotAClk.IsChecked = True
                    btnRotAClk.Content = Me.FindResource("btnRotAClkOn")
                End If
                MsgBox(LocRM.GetString("sSetOff"), WinPopupMsg.MessageType.OK)
            Else
                moLoop.Primary = False
                btnRotClk.IsChecked = False
                btnRotClk.Content = Me.FindResource("btnRotClkOff")
                btnRotAClk.IsChecked = True
                btnRotAClk.Content = Me.FindResource("btnRotAClkOn")
            End If
        Else
            btnRotAClk.IsChecked = True
            btnRotAClk.Content = Me.FindResource("btnRotAClkOn")
        End If
        pumpDirDelay = 10
    End Sub

    Private Sub btnRstTot_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstTot.Click
        ' The button is shown pressed while the confirmation is open; only OK zeroes the loop's
        ' total.
        btnRstTot.IsChecked = True                              'Reset button to depressed image
        btnRstTot.Content = Me.FindResource("btnResetOn")        'Reset button to depressed image
        Dim R As MessageBoxResult
        R = MsgBox(LocRM.GetString("sResetTot"), WinPopupMsg.MessageType.OKCancel)
        If R = MessageBoxResult.OK Then                             'Look for ok response
            moLoop.PumpTotalFlowRate = 0                        'Clear totalizer
        End If
        btnRstTot.Content = Me.FindResource("btnResetOff")       'Reset button to exposed image
        btnRstTot.IsChecked = False                             'Reset button
    End Sub

    Private Sub UCPumpGauge_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' On leaving, any running calibration is announced, then StopPrime clears Prime,
        ' CalibratePump and Amp0To20, the timer stops, and RestorPumpData puts back unconfirmed
        ' second-point edits.
        If isCalibrating Or isCalibrating2 Then MsgBox(LocRM.GetString("scalstop"))
        'Turn prime pump off when leaving the loop
        StopPrime()                                 'end prime if it is active
        dpTimer.Stop()
        RestorPumpData()
    End Sub

    Private Sub btnNone_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNone.Click
        ' Setting the assignment to none requires confirmation; cancelling unchecks the button.
        If MsgBox(LocRM.GetString("sPumpAssign"), WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
            AsgnHandler(DirectCast(sender, System.Windows.Controls.Primitives.ToggleButton).Tag)
        Else
            btnNone.IsChecked = False
        End If
    End Sub

    'new code 10/18/2017  handles where user drags mouse off the button while still pressed
    Private Sub btnPrime_TouchLeave(ByVal sender As System.Object, ByVal e As System.Windows.Input.TouchEventArgs) Handles btnPrime.TouchLeave
        ' Ends priming if the touch leaves the button while pressed, so the pump does not keep
        ' priming without a release.
        Try
            StopPrime()
            e.Handled = True
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-cmdPrime1Up")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The run percent is limited to 10 through 50 and is stored in OnModeScale.
    ''' </summary>
    Private Sub btnCalPct2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalPct2.Click
        Try
            btnCalPct2.IsChecked = True
            ' The value before the first edit is saved so RestorPumpData can put it back when the panel
            ' unloads or a second-point run is aborted. Only a completed second-point run commits
            ' the new value, and a saved 0 is never restored.
            If Not isOrgPctSaved Then moLoop.OrgOnModeScale = moLoop.OnModeScale
            isOrgPctSaved = True
            Dim r As MessageBoxResult = MsgBox("Changing this parameter will require" & vbCrLf & "a re-calibration.", WinPopupMsg.MessageType.OKCancel)
            If r = MessageBoxResult.OK Then
                Dim W As WinNum = New WinNum(sender, False, False)
                W.SetExistingValue("2nd Point Cal Run Pct", txtCalPct2.Text)
                W.SetLimits(10, 50)
                If W.ShowDialog() Then
                    moLoop.OnModeScale = W.ReturnValue
                End If
                btnCalPct2.IsChecked = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-CalPct2Click")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
            btnCalPct2.IsChecked = False
        End Try
    End Sub

    Private Sub btnCalRunTm2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalRunTm2.Click
        Try
            btnCalRunTm2.IsChecked = True
            ' The runtime's original is saved the same way. It is entered in minutes, 3 through
            ' 50, and stored in seconds, so 5 becomes 300.
            If Not isOrgRunTmSaved Then moLoop.OrgAgitBoostInc = BF315Unit.Loops(LpNum).AgitBoostInc
            isOrgRunTmSaved = True
            Dim r As MessageBoxResult = MsgBox("Changing this parameter will require" & vbCrLf & "a re-calibration.", WinPopupMsg.MessageType.OKCancel)
            If r = MessageBoxResult.OK Then
                Dim W As WinNum = New WinNum(sender, False, False)
                W.SetExistingValue("2nd Pt Cal Runtime", txtCalRunTm2.Text)
                W.SetLimits(3, 50)
                If W.ShowDialog() Then
                    moLoop.AgitBoostInc = W.ReturnValue * 60
                End If
                btnCalRunTm2.IsChecked = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, MsgBoxStyle.Critical, "ERROR:Pump-CalRunTm2Click")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
            btnCalRunTm2.IsChecked = False
        End Try
    End Sub

    Private Sub btnStart2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStart2.Click
        ' Checked starts a second-point run with CAL_2ND_PT and Amp0To20 set; the bar maximum is
        ' the runtime plus 2.
        If btnStart2.IsChecked = True Then
            BF315Unit.Loops(LpNum).CalibrationMode = CALMODE.CAL_2ND_PT
            BF315Unit.Loops(LpNum).Amp0To20 = True
            btnStart2.Content = _pumpGaugeResources.GetString("sAbort")
            btnCalPct2.IsEnabled = False
            btnCalRunTm2.IsEnabled = False
            btnoff.IsEnabled = False
            btnManual.IsEnabled = False
            btnPrime.IsEnabled = False
            btnSP.IsEnabled = False
            radMethod.IsEnabled = False
            btnStart.IsEnabled = False
            btnRstTot.IsEnabled = False
            mdCalStartDate = Date.Now
            pbrProgress.Maximum = moLoop.AgitBoostInc + 2
            isCalibrating2 = True
            calDisplayDelay = 5
            iCalTimeout = 6
            tmpBtnManualState = btnManual.IsChecked
            tmpBtnOffState = btnoff.IsChecked
        Else
            ' An abort restores the saved percent and runtime. If no span gain exists, the loop
            ' falls back to single point with percent and runtime cleared, and radMethod is
            ' unchecked.
            RestorPumpData()
            BF315Unit.Loops(LpNum).Amp0To20 = False

            If BF315Unit.Loops(LpNum).CalSpanGain = 0 Then
                BF315Unit.Loops(LpNum).CalibrationMode = CALMODE.CAL_100
                BF315Unit.Loops(LpNum).OnModeScale = 0
                BF315Unit.Loops(LpNum).AgitBoostInc = 0
                radMethod.IsChecked = False
            End If
            btnStart2.Content = LocRM.GetString("START")
            btnStart.IsEnabled = True
            btnCalPct2.IsEnabled = True
            btnCalRunTm2.IsEnabled = True
            btnSP.IsEnabled = True
            iRunCal = 255
            pbrProgress.Value = 0
            pbrProgress.Visibility = Windows.Visibility.Hidden
            btnoff.IsEnabled = True
            btnManual.IsEnabled = True
            btnPrime.IsEnabled = True
            radMethod.IsEnabled = True
            btnRstTot.IsEnabled = True
            isCalibrating2 = False
            calDisplayDelay = 5
            btnManual.IsChecked = tmpBtnManualState
            btnoff.IsChecked = tmpBtnOffState
        End If
    End Sub

    Private Sub radMethod_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles radMethod.Click
        ' Checking requires a variable-speed type and an existing 100 percent calibration. A loop
        ' without a span gain gets the default percent and runtime.
        If radMethod.IsChecked = True Then
            If Me.CurPumpLoopType = clsBF315Loop.LpType.LT_FS_PUMP Then
                radMethod.IsChecked = False
                MsgBox("2-Point calibration is only available on variable speed pumps.")
            ElseIf moLoop.PumpCalFlowRate = 0 Then      'Pump not be 100% calibrated
                radMethod.IsChecked = False
                MsgBox("Please Calibrate Pump at 100% Point")
            Else
                btnStart2.Visibility = Windows.Visibility.Visible      'Show calibrate @ spcl speed button
                btnCalPct2.Visibility = Windows.Visibility.Visible      'Show spcl speed % button
                btnCalRunTm2.Visibility = Windows.Visibility.Visible      'Show spcl speed runtime button
                btnSlope.Visibility = Windows.Visibility.Visible      'Show slope
                btnKnee.Visibility = Windows.Visibility.Visible      'Show knee
                btnStart2.IsChecked = False
                btnCalPct2.IsEnabled = True
                btnCalRunTm2.IsEnabled = True

                If BF315Unit.Loops(LpNum).CalSpanGain = 0 Then ' default for 2-pt cal if not calibrated on this loop
                    BF315Unit.Loops(LpNum).AgitBoostInc = DEFAGITBOOSTINC
                    BF315Unit.Loops(LpNum).OnModeScale = DEFONMODESCALE
                End If
            End If
        Else
            ' Unchecking wipes all second-point data from the loop, returns it to CAL_100 and
            ' clears PublicData.CalTwoPtState.
            btnStart2.IsChecked = False
            btnCalPct2.IsChecked = False
            btnCalRunTm2.IsChecked = False

            btnStart2.Visibility = Windows.Visibility.Hidden      'Hide calibrate @ spcl speed button
            btnCalPct2.Visibility = Windows.Visibility.Hidden      'Hide spcl speed % button
            btnCalRunTm2.Visibility = Windows.Visibility.Hidden      'Hide spcl speed runtime button
            btnSlope.Visibility = Windows.Visibility.Hidden      'Hide slope
            btnKnee.Visibility = Windows.Visibility.Hidden      'Hide knee
            BF315Unit.Loops(LpNum).CalSpanGain = 0
            BF315Unit.Loops(LpNum).OnModeScale = 0
            BF315Unit.Loops(LpNum).AgitBoostInc = 0
            BF315Unit.Loops(LpNum).Amp0To20 = False
            BF315Unit.Loops(LpNum).CalibrationMode = CALMODE.CAL_100
            PublicData.CalTwoPtState = False
        End If
    End Sub
    ''' <summary>
    ''' Saved Org values above 0 are restored; 0 means nothing was saved. The mode then follows the
    ''' span gain, and without one the percent and runtime are cleared. It runs on unload and when a
    ''' second-point run is aborted.
    ''' </summary>
    Public Sub RestorPumpData()
        If moLoop.OrgOnModeScale > 0.0! Then
            moLoop.OnModeScale = moLoop.OrgOnModeScale
        End If
        If moLoop.OrgAgitBoostInc > 0.0! Then
            moLoop.AgitBoostInc = moLoop.OrgAgitBoostInc
        End If
        If moLoop.CalSpanGain > 0.0! Then
            moLoop.CalibrationMode = CALMODE.CAL_2ND_PT
        Else
            moLoop.CalibrationMode = CALMODE.CAL_100
            moLoop.OnModeScale = 0
            moLoop.AgitBoostInc = 0
        End If
    End Sub


End Class
