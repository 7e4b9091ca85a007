' Shows and edits one control loop of a clsBF315Unit: setpoint, setpoint limits, gains, deadband,
' decimal places, output action, rotation direction and sensor details. The constructor picks the
' loop from the unit's Loops by index, localizes the labels and decides which gain and option
' controls suit the loop type. A 500 ms DispatcherTimer is started on Loaded and stopped on
' Unloaded, and it calls Loop_Update to copy the loop's current state into the controls. The click
' handlers write directly to the loop object, and for pH, DO and reactor-mode changes also to
' sibling loops 0 to 31 of the same unit. Some handlers call AddDelay so the periodic refresh
' pauses for six ticks, and loop add/delete work is handed to WinAddLoop and reported to the owner
' through ChildEvnt.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports R320.clsBF315Unit

Public Class UCLoopGauge
    Inherits UserControl

    ''' <summary>
    ''' Resource manager for this control's own strings ("R320.UCLoopGauge"). Generic labels such as
    ''' LO, HI, PV and the shutdown text come from PublicData.LocRM instead.
    ''' </summary>
    Public locLG As System.Resources.ResourceManager

    ''' <summary>
    ''' Drives the periodic refresh. It is created in the constructor but only started by the Loaded
    ''' handler, so no Loop_Update runs before the control's elements exist in the visual tree.
    ''' </summary>
    Dim dpTimer As DispatcherTimer
    ''' <summary>
    ''' The single loop this gauge shows. Every handler reads and writes this object, and the timer
    ''' re-reads it, so changes made elsewhere in the unit appear on the next tick.
    ''' </summary>
    Dim moLoop As clsBF315Loop
    ''' <summary>
    ''' Backing field for BF315Unit. Several methods use the field directly (limit defaults, probe
    ''' lookups) and others use the property, so both always refer to the same unit.
    ''' </summary>
    Dim mo315Unit As clsBF315Unit

    ''' <summary>
    ''' Raised with the owning unit after the WinAddLoop dialog returns False for an auxiliary loop
    ''' numbered 24 to 31. This lets the host rebuild its loop views.
    ''' </summary>
    Public Event ChildEvnt(unit As clsBF315Unit)

    ''' <summary>
    ''' Number of timer ticks still to skip before Loop_Update runs again. AddDelay sets it to 6,
    ''' and Timer_Tick counts it down by one per tick.
    ''' </summary>
    Dim TimerDelay As Integer

    ''' <summary>
    ''' The unit is stored before the loop is looked up, because the lookup goes through the
    ''' BF315Unit property. The loop must be set before Localize, which branches on its type.
    ''' LoopNumber must be a valid index into unit.Loops.
    ''' </summary>
    Public Sub New(unit As clsBF315Unit, LoopNumber As Integer)
        MyBase.New

        InitializeComponent()

        ' Looks up the base name in the assembly that holds MainWindow, which is also this
        ' control's assembly. A missing key makes GetString return Nothing, which shows as an
        ' empty label.
        locLG = New System.Resources.ResourceManager("R320.UCLoopGauge", GetType(MainWindow).Assembly)

        BF315Unit = unit
        moLoop = BF315Unit.Loops(LoopNumber)

        ' Localize runs once, so the visibility choices it makes from LoopType, InputType,
        ' OutputTypeA and MaintModeTimer are fixed for the control's life. The exceptions are the
        ' ones Loop_Update and UpdateSensorHealth revisit on each tick.
        Localize()

        ' The tick fires every 500 ms on the UI thread, so Loop_Update can touch the controls
        ' without marshalling.
        dpTimer = New DispatcherTimer
        dpTimer.Interval = TimeSpan.FromMilliseconds(500)
        AddHandler dpTimer.Tick, AddressOf Timer_Tick

    End Sub

    Public Property BF315Unit() As clsBF315Unit
        Get
            Return mo315Unit
        End Get

        Set(value As clsBF315Unit)
            mo315Unit = value
        End Set
    End Property


    ''' <summary>
    ''' Either consumes one tick of the post-edit delay or refreshes the display. Any exception is
    ''' shown in a popup and written to the event log file if a logger exists, so a failing refresh
    ''' does not stop the timer.
    ''' </summary>
    Private Sub Timer_Tick()
        Try
            ' Example: after AddDelay, TimerDelay is 6. Ticks one to six lower it to 0 and return,
            ' and the seventh tick calls Loop_Update, which is about 3 seconds after the click.
            If TimerDelay > 0 Then
                TimerDelay -= 1
                Exit Sub
            End If

            Loop_Update()
        Catch ex As Exception
            PublicData.MsgBox(ex.Message, WinPopupMsg.MessageType.OK, "ERROR:LoopGauge-Timer")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Sets all static texts and decides, from the loop's type, input type and output type, which
    ''' gain, decimal and output-range controls are shown or enabled. The later If blocks
    ''' deliberately override the earlier ones, so their order matters.
    ''' </summary>
    Private Sub Localize()
        Try
            txtMode.Text = locLG.GetString("sMode")
            txtControl.Text = locLG.GetString("sControl")
            btnoff.Content = locLG.GetString("sOff")
            btnManual.Content = locLG.GetString("sManual")
            btnOn.Content = locLG.GetString("sOn")
            lblSP.Text = locLG.GetString("sSETPOINT")
            lblLimits.Text = locLG.GetString("sLIMITS")
            lbl100.Text = locLG.GetString("sOutput") & "  0 %"
            lblP100.Text = " 100 %"

            lblLoLim.Text = PublicData.LocRM.GetString("sGM_LO")
            lblHiLim.Text = PublicData.LocRM.GetString("sGM_HI")
            lblPV.Text = PublicData.LocRM.GetString("sGM_PV")
            lblOut.Text = PublicData.LocRM.GetString("sGM_OUTPUT")

            ' gains
            txtGains.Text = locLG.GetString("sGains")
            lblProp.Text = locLG.GetString("sProp")
            lblIntegral.Text = locLG.GetString("sIntegral")
            txtDec.Text = locLG.GetString("sDecimal")
            txtDeadband.Text = locLG.GetString("sDeadband")

            txtOutMode.Text = locLG.GetString("sOutmode")

            lblSensHealth.Text = locLG.GetString("sSensHealth")
            lblHModel.Text = locLG.GetString("sHModel")
            lblHSerial.Text = locLG.GetString("sHSerial")

            ' Output range cannot be changed for these loop types. The If below adds the three pH
            ' types to the same rule.
            Select Case moLoop.LoopType
                Case clsBF315Loop.LpType.LT_AUXOUT, clsBF315Loop.LpType.LT_GAS, clsBF315Loop.LpType.LT_DGC2, clsBF315Loop.LpType.LT_SERIAL
                    btnOutputRange.IsEnabled = False
            End Select

            If moLoop.LoopType = clsBF315Loop.LpType.LT_DGPH Or moLoop.LoopType = clsBF315Loop.LpType.LT_PH Or moLoop.LoopType = clsBF315Loop.LpType.LT_SSPH Then
                btnOutputRange.IsEnabled = False
            End If

            ' VB's And binds tighter than Or, and the parentheses keep the IT_NONE/OT_SPWM test as
            ' one term. This branch and the next turn btnDelLoop into the USET button.
            ' btnDelLoop_Click tests the same conditions to decide whether it opens WinAddLoop.
            If moLoop.LoopType = clsBF315Loop.LpType.LT_AUXOUT Or moLoop.LoopType = clsBF315Loop.LpType.LT_VSPUMP Or (moLoop.InputType = clsBF315Loop.InType.IT_NONE And Not moLoop.OutputTypeA = clsBF315Loop.OutType.OT_SPWM) Then  'gains
                txtGains.Visibility = Visibility.Visible
                btnProp.Visibility = Visibility.Visible
                btnProp.IsEnabled = False
                btnIntegral.Visibility = Visibility.Visible
                btnIntegral.IsEnabled = False

                btnNorm.Visibility = System.Windows.Visibility.Collapsed
                btnDelLoop.Content = PublicData.LocRM.GetString("USET")
                btnDelLoop.Width = 130
            ElseIf (moLoop.LoopType = clsBF315Loop.LpType.LT_AUXANALOG And Not moLoop.OutputTypeA = clsBF315Loop.OutType.OT_SPWM) _
                Or moLoop.LoopType = clsBF315Loop.LpType.LT_SERIAL Then    'Serial pump CO2 pressure control
                btnProp.Visibility = Visibility.Visible
                btnIntegral.Visibility = Visibility.Visible
                btnNorm.Visibility = Visibility.Visible
                txtGains.Visibility = Visibility.Visible
                btnDelLoop.Content = PublicData.LocRM.GetString("USET")
                btnDelLoop.Width = 130

            ElseIf moLoop.LoopType = clsBF315Loop.LpType.LT_AUXANALOG And moLoop.OutputTypeA = clsBF315Loop.OutType.OT_SPWM Then
                btnDelLoop.Visibility = System.Windows.Visibility.Hidden
                btnProp.Visibility = System.Windows.Visibility.Hidden
                btnIntegral.Visibility = System.Windows.Visibility.Hidden
                txtGains.Visibility = System.Windows.Visibility.Hidden
                btnNorm.Visibility = System.Windows.Visibility.Collapsed
            Else ' show all gains

                btnProp.Visibility = Visibility.Visible
                btnIntegral.Visibility = Visibility.Visible
                btnNorm.Visibility = System.Windows.Visibility.Collapsed
            End If

            If moLoop.LoopType = clsBF315Loop.LpType.LT_TEMP Or moLoop.LoopType = clsBF315Loop.LpType.LT_AGIT Then
                If PublicData.MaintModeTimer > 0 Then
                    btnDerivative.Visibility = System.Windows.Visibility.Visible
                    btnProp.Visibility = System.Windows.Visibility.Visible
                    btnIntegral.Visibility = System.Windows.Visibility.Visible
                    btnDelLoop.Visibility = System.Windows.Visibility.Visible
                    txtGains.Visibility = System.Windows.Visibility.Visible
                Else
                    btnDerivative.Visibility = System.Windows.Visibility.Hidden
                    btnProp.Visibility = System.Windows.Visibility.Hidden
                    btnIntegral.Visibility = System.Windows.Visibility.Hidden
                    btnDelLoop.Visibility = System.Windows.Visibility.Hidden
                    txtGains.Visibility = System.Windows.Visibility.Hidden
                End If
            Else
                btnDerivative.Visibility = System.Windows.Visibility.Hidden
            End If

            If moLoop.LoopType = clsBF315Loop.LpType.LT_AGIT Then
                txtDec.Visibility = System.Windows.Visibility.Hidden
                btnDec0.Visibility = System.Windows.Visibility.Hidden
                btnDec1.Visibility = System.Windows.Visibility.Hidden
                btnDec2.Visibility = System.Windows.Visibility.Hidden
                btnDec3.Visibility = System.Windows.Visibility.Hidden
            End If

            ' With maintenance mode inactive, a temperature loop can only be set to 0, 1 or 2
            ' decimal places.
            If moLoop.LoopType = clsBF315Loop.LpType.LT_TEMP And PublicData.MaintModeTimer <= 0 Then
                btnDec3.Visibility = System.Windows.Visibility.Hidden
            End If

            ' decimals places
            UpdateDecimal(moLoop.DecimalPlaces)

            ' Fills the sensor health panel once at start-up. Loop_Update calls it again on every
            ' tick.
            UpdateSensorHealth(moLoop.LoopType)

        Catch ex As System.Exception
            If PublicData.debugMsg_Popup = True Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the dynamic part of the display from moLoop: control mode toggles, cascade
    ''' indicator, rotation, setpoint, PV, output, limits, gains, deadband and the output bar. It
    ''' runs from the timer, from Loaded and after a cancelled pH/DO primary prompt. Errors are only
    ''' logged, plus a popup when debug popups are on.
    ''' </summary>
    Private Sub Loop_Update()
        ' All mode toggles and the cascade indicator are first reset, then set from the loop's
        ' state. This means a toggle the user clicked is always brought back in line with the
        ' actual ControlMode on the next tick.
        Try
            ' Control mode
            btnoff.IsChecked = False
            btnOn.IsChecked = False
            lblCsd.Foreground = CType(Me.FindResource("mLightText"), Brush)
            btnCsd.Source = imgCscOff.Source
            btnManual.IsChecked = False

            ' The Manual button is hidden outside maintenance mode, but CM_MANUAL can still be
            ' shown checked if another source put the loop there.
            If PublicData.MaintModeTimer > 0 Then
                btnManual.Visibility = System.Windows.Visibility.Visible
            Else
                btnManual.Visibility = System.Windows.Visibility.Collapsed
            End If

            ' The cascade indicator is lit when either cascade or a profile is enabled on the
            ' loop.
            If moLoop.CascadeEnable Or moLoop.ProfileEnabled Then
                lblCsd.Foreground = CType(Me.FindResource("mBlue"), Brush)
                btnCsd.Source = imgCscOn.Source
            End If

            ' AUTO and ON both check the On button, and a supervisory shutdown replaces the Off or
            ' On caption with the shutdown text. In CM_MANUAL neither Off nor On is checked.
            Select Case moLoop.ControlMode
                Case clsBF315Loop.ContMode.CM_OFF
                    btnoff.IsChecked = True
                    If moLoop.SupvShutDown Then
                        btnoff.Content = PublicData.LocRM.GetString("sShDn")
                    Else
                        btnoff.Content = locLG.GetString("sOff")
                    End If
                Case clsBF315Loop.ContMode.CM_AUTO
                    btnOn.IsChecked = True
                    If moLoop.SupvShutDown Then
                        btnOn.Content = PublicData.LocRM.GetString("sShDn")
                    Else
                        btnOn.Content = locLG.GetString("sOn")
                    End If
                Case clsBF315Loop.ContMode.CM_ON
                    btnOn.IsChecked = True
                    If moLoop.SupvShutDown Then
                        btnOn.Content = PublicData.LocRM.GetString("sShDn")
                    Else
                        btnOn.Content = locLG.GetString("sOn")
                    End If
                Case clsBF315Loop.ContMode.CM_MANUAL
                    btnManual.IsChecked = True
            End Select

            ' Only agitation loops show rotation. Primary True checks the clockwise toggle and
            ' False checks the anticlockwise one, using the On/Off content resources for each.
            If moLoop.LoopType = clsBF315Loop.LpType.LT_AGIT Then
                ' Rotation Off/On
                If moLoop.Primary Then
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
                txtRot.Visibility = System.Windows.Visibility.Hidden
                btnRotAClk.Visibility = System.Windows.Visibility.Hidden
                btnRotClk.Visibility = System.Windows.Visibility.Hidden
            End If


            ' The format string is built from DecimalPlaces. Example: DecimalPlaces 2 gives "F2",
            ' so a setpoint of 37 shows as "37.00".
            txtSP.Text = moLoop.SetPoint.ToString("F" & moLoop.DecimalPlaces)
            ' The unit text is looked up in LocRM under its upper-case form. A missing key returns
            ' Nothing, which VB's = treats as equal to "", so the raw Units text is used instead.
            ' Loops numbered 24 and above always show the raw Units. Both operands of Or are
            ' evaluated.
            If PublicData.LocRM.GetString(moLoop.Units.ToUpper) = "" Or moLoop.LpNumber >= 24 Then
                txtPV.Text = moLoop.CurrValue.ToString("F" & moLoop.DecimalPlaces) & " " & moLoop.Units
            Else
                txtPV.Text = moLoop.CurrValue.ToString("F" & moLoop.DecimalPlaces) & " " & PublicData.LocRM.GetString(moLoop.Units.ToUpper)
            End If

            ' The output percentage always uses one decimal place, whatever the loop's
            ' DecimalPlaces.
            txtOut.Text = moLoop.OutPercent.ToString("F1") & " %"


            ' Limits and gains are assigned to Text by VB's implicit conversion, so they display
            ' in default number formatting rather than the loop's decimal setting.
            txtLoLim.Text = moLoop.SPLowLimit
            txtHiLim.Text = moLoop.SPHighLimit


            txtProp.Text = moLoop.PGain
            txtIntegral.Text = moLoop.IGain
            txtDerivative.Text = moLoop.DGain
            txtNorm.Text = moLoop.NormConst

            ' The deadband button serves two purposes. For pH loops it edits a numeric deadband,
            ' shown with two decimals below. For DO loops it shows and toggles the unit's
            ' ReactorMode, with the numeric label collapsed. For every other type it is collapsed.
            If moLoop.LoopType = clsBF315Loop.LpType.LT_PH Or moLoop.LoopType = clsBF315Loop.LpType.LT_SSPH Or moLoop.LoopType = clsBF315Loop.LpType.LT_DGPH Then
                btnDeadband.Visibility = System.Windows.Visibility.Visible
            ElseIf moLoop.LoopType = clsBF315Loop.LpType.LT_DGDO Or moLoop.LoopType = clsBF315Loop.LpType.LT_DO Or moLoop.LoopType = clsBF315Loop.LpType.LT_SSDO Then
                btnDeadband.Visibility = System.Windows.Visibility.Visible
                lblDeadband.Visibility = System.Windows.Visibility.Collapsed
                If BF315Unit.ReactorMode = "Fermentation" Then
                    txtDeadband.Text = PublicData.LocRM.GetString("sFerm")
                Else
                    txtDeadband.Text = PublicData.LocRM.GetString("sCC")
                End If
            Else
                btnDeadband.Visibility = System.Windows.Visibility.Collapsed
            End If

            If moLoop.LoopType = clsBF315Loop.LpType.LT_DGPH Or moLoop.LoopType = clsBF315Loop.LpType.LT_PH Or moLoop.LoopType = clsBF315Loop.LpType.LT_SSPH Then
                txtDeadband.Text = moLoop.DeadBand.ToString("F2")
            End If

            ' Progression bar
            Select Case moLoop.OutputAction
                ' The bar is 2 px plus 3.99 px per percent of output, so it spans 2 to 401 px.
                ' Direct action: OutPercent 50 gives 2 + 50 × 3.99 = 201.5 px.
                Case clsBF315Loop.Action.AC_DIRECT
                    btnOutputRange.Content = "0 % to 100 %"
                    rectBar.Width = 2 + Math.Abs(moLoop.OutPercent) * 3.99
                    lbl100.Text = locLG.GetString("sOutput") & "  0 %"
                    lblP100.Text = " 100 %"
                ' Reverse action shifts the -100..0 range onto the bar. OutPercent -25 gives 2 +
                ' 75 × 3.99 = 301.25 px, -100 gives 2 px, and 0 gives the full 401 px.
                Case clsBF315Loop.Action.AC_REVERSE
                    btnOutputRange.Content = "-100 % to 0 %"
                    rectBar.Width = 2 + (100 + moLoop.OutPercent) * 3.99
                    lbl100.Text = locLG.GetString("sOutput") & " -100 %"
                    lblP100.Text = " 0 %"
                ' Two-channel action maps -100..100 onto the same width: (100 + OutPercent) / 2 ×
                ' 3.99. OutPercent 0 gives 2 + 50 × 3.99 = 201.5 px, the mid point. Other action
                ' values leave the bar and labels as they were.
                Case clsBF315Loop.Action.AC_2CH_DIRECT
                    btnOutputRange.Content = "-100 % to 100 %"
                    rectBar.Width = 2 + ((100) + (moLoop.OutPercent)) / 2 * 3.99
                    lbl100.Text = locLG.GetString("sOutput") & " -100 %"
                    lblP100.Text = " 100 %"
            End Select

            ' The health panel is refreshed every tick because SensorHealth, limits and probe data
            ' can change while the control is shown.
            UpdateSensorHealth(moLoop.LoopType)

        Catch ex As System.Exception
            If PublicData.debugMsg_Popup = True Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub


    ' Control mode
    Private Sub UCGauge_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Refreshes once immediately so the gauge is filled before the first 500 ms tick. Because
        ' Unloaded stops the timer and this starts it again, a control that is removed and
        ' re-added resumes updating.
        Timer_Tick()
        dpTimer.Start()

    End Sub


    ''' <summary>
    ''' Switches the loop to CM_OFF, doing nothing if it is already off. Only Off and On are
    ''' re-checked here, and the next Loop_Update clears Manual.
    ''' </summary>
    Private Sub btnoff_Click(sender As Object, e As RoutedEventArgs) Handles btnoff.Click
        If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then
            Exit Sub
        End If
        moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF
        btnoff.IsChecked = True
        btnOn.IsChecked = False
    End Sub


    ''' <summary>
    ''' Pauses the timer refresh for six ticks (about 3 s at 500 ms) after an edit, so the values
    ''' and toggles just set by a handler are not immediately overwritten by Loop_Update.
    ''' </summary>
    Private Sub AddDelay()
        TimerDelay = 6
    End Sub


    ''' <summary>
    ''' Puts the loop into CM_MANUAL, rewriting the setpoint limits to fit a manual output
    ''' percentage. A second click while already in manual does nothing.
    ''' </summary>
    Private Sub btnManual_Click(sender As Object, e As RoutedEventArgs) Handles btnManual.Click
        'Transition from ON or AUTO to MANUAL
        If moLoop.ControlMode <> clsBF315Loop.ContMode.CM_MANUAL Then
            ' From AUTO or ON, non-serial and non-auxiliary loops (gas included) get 0..100
            ' limits, and their setpoint is set to the current output percentage. The limits are
            ' written before the setpoint.
            If moLoop.ControlMode = clsBF315Loop.ContMode.CM_AUTO Or moLoop.ControlMode = clsBF315Loop.ContMode.CM_ON Then
                If moLoop.LoopType <> clsBF315Loop.LpType.LT_SERIAL And moLoop.LoopType <> clsBF315Loop.LpType.LT_AUXANALOG _
         And moLoop.LoopType <> clsBF315Loop.LpType.LT_AUXOUT Then

                    moLoop.SPHighLimit = 100.0
                    moLoop.SPLowLimit = 0.0

                    moLoop.SetPoint = moLoop.OutPercent
                End If
            Else
                ' From OFF, only agitation loops are touched here: 0..100 limits and a setpoint of
                ' 0.
                If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then
                    If moLoop.LoopType = clsBF315Loop.LpType.LT_AGIT Then
                        moLoop.SPHighLimit = 100.0
                        moLoop.SPLowLimit = 0.0
                        moLoop.SetPoint = 0.0
                    End If
                End If
            End If

            ' Runs after the block above, so for these loop types it replaces whatever limits were
            ' set there. Example: an output action value above 1 ends with -100..100 even though
            ' the block above just wrote 0..100. Gas, auxiliary analog and auxiliary output loops
            ' go to the ElseIf, which only narrows limits. Serial loops keep their limits
            ' unchanged.
            If moLoop.LoopType <> clsBF315Loop.LpType.LT_GAS And moLoop.LoopType <> clsBF315Loop.LpType.LT_SERIAL _
        And moLoop.LoopType <> clsBF315Loop.LpType.LT_AUXANALOG And moLoop.LoopType <> clsBF315Loop.LpType.LT_AUXOUT Then
                'when changing from AUTO/ON mode to MANUAL, the following assumptions are made:
                'Output action is changed to match SP values
                'GAS and SERIAL are excluded from this mass change
                If moLoop.OutputAction > 1 Then
                    moLoop.SPHighLimit = 100.0
                    moLoop.SPLowLimit = -100.0
                Else
                    moLoop.SPHighLimit = 100.0
                    moLoop.SPLowLimit = 0.0
                End If
            ElseIf moLoop.LoopType <> clsBF315Loop.LpType.LT_SERIAL Then
                'else, SP changing is conditional and will only lower the actual values
                'SERIAL is not handled here
                If moLoop.OutputAction > 1 Then
                    'Output is bi-directional, only lower the abs values
                    If moLoop.SPHighLimit > 100.0 Then
                        moLoop.SPHighLimit = 100.0
                    End If
                    If moLoop.SPLowLimit < -100.0 Then
                        moLoop.SPLowLimit = -100.0
                    End If
                Else
                    'Output is uni-directional, only lower the SP values without going below 0
                    If moLoop.SPHighLimit > 100.0 Then
                        moLoop.SPHighLimit = 100.0
                    End If
                    If moLoop.SPLowLimit < 0.0 Then
                        moLoop.SPLowLimit = 0.0
                    End If
                End If
            End If

            ' The mode is set last, after limits and setpoint are already in their manual form.
            ' Example: an auxiliary analog loop with limits -150..250 and an action value of 1 or
            ' less ends at 0..100, while an action above 1 gives -100..100.
            moLoop.ControlMode = clsBF315Loop.ContMode.CM_MANUAL

        End If
    End Sub

    ' SP
    Private Sub btnSP_Click(sender As Object, e As RoutedEventArgs) Handles btnSP.Click
        ' Opens the numeric keypad preset with the displayed setpoint and bounded by the loop's
        ' current limits. The value is written to both the text box and the loop only when the
        ' dialog returns True.
        Try
            btnSP.IsChecked = True

            Dim w As New WinNum(sender, False, False)
            w.SetExistingValue("Setpoint", txtSP.Text)

            w.SetLimits(moLoop.SPLowLimit, moLoop.SPHighLimit)

            If w.ShowDialog Then
                txtSP.Text = w.ReturnValue
                moLoop.SetPoint = w.ReturnValue
            End If

            btnSP.IsChecked = False

        Catch ex As System.Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Loop-LblSetptClick")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        End Try
    End Sub


    ' SP low limit
    Private Sub btnLoLim_Click(sender As Object, e As RoutedEventArgs) Handles btnLoLim.Click
        ' Edits the low setpoint limit. The Finally block clears the toggle even if the dialog
        ' throws, and AddDelay then holds off the refresh so the new value stays on screen.
        Try
            btnLoLim.IsChecked = True

            Dim w As New WinNum(sender, False, False)
            w.SetExistingValue("Setpoint", txtLoLim.Text)

            ' The allowed range runs from the unit's factory-default low limit for this loop type
            ' and number up to the current high limit.
            w.SetLimits(mo315Unit.FactoryDefSPLowLim(moLoop.LoopType, moLoop.LpNumber), moLoop.SPHighLimit)

            If w.ShowDialog Then
                txtLoLim.Text = w.ReturnValue
                moLoop.SPLowLimit = w.ReturnValue
            End If

        Catch ex As System.Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Loop-LblSetptLowLimitClick")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        Finally
            btnLoLim.IsChecked = False
        End Try

        AddDelay()
    End Sub


    ' SP high limit
    Private Sub btnHiLim_Click(sender As Object, e As RoutedEventArgs) Handles btnHiLim.Click
        ' Mirrors btnLoLim_Click for the high limit: the range runs from the current low limit up
        ' to the factory-default high limit for this loop type and number.
        Try
            btnHiLim.IsChecked = True

            Dim w As New WinNum(sender, False, False)
            w.SetExistingValue("Setpoint", txtHiLim.Text)
            w.SetLimits(moLoop.SPLowLimit, mo315Unit.FactoryDefSPHighLim(moLoop.LoopType, moLoop.LpNumber))

            If w.ShowDialog Then
                txtHiLim.Text = w.ReturnValue
                moLoop.SPHighLimit = w.ReturnValue
            End If

        Catch ex As System.Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Loop-LblSetHignLimitClick")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        Finally
            btnHiLim.IsChecked = False
        End Try

        AddDelay()
    End Sub

    ' mode rot
    Private Sub btnRotClk_Click(sender As Object, e As RoutedEventArgs) Handles btnRotClk.Click
        ' Rotation can only be changed to clockwise (Primary = True) while the loop is off. In any
        ' other mode the toggles are redrawn to the unchanged direction and the sSetOff message is
        ' shown. If the loop is already clockwise, the toggle the click just unchecked is
        ' re-checked.
        If Not moLoop.Primary Then
            If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then
                moLoop.Primary = True
                btnRotClk.IsChecked = True
                btnRotClk.Content = Me.FindResource("btnRotClkOn")
                btnRotAClk.IsChecked = False
                btnRotAClk.Content = Me.FindResource("btnRotAClkOff")
            Else
                If moLoop.Primary Then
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

                PublicData.MsgBox(PublicData.LocRM.GetString("sSetOff"))
            End If
        Else
            btnRotClk.IsChecked = True
            btnRotClk.Content = Me.FindResource("btnRotClkOn")
        End If
        ' Every path ends with AddDelay, so the toggle states set here are not overwritten by
        ' Loop_Update for about 3 s.
        AddDelay()
    End Sub

    Private Sub btnRotAClk_Click(sender As Object, e As RoutedEventArgs) Handles btnRotAClk.Click
        ' Mirror of btnRotClk_Click for anticlockwise (Primary = False): the change is allowed
        ' only when the loop is off.
        If moLoop.Primary Then
            If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then
                moLoop.Primary = False
                btnRotClk.IsChecked = False
                btnRotClk.Content = Me.FindResource("btnRotClkOff")
                btnRotAClk.IsChecked = True
                btnRotAClk.Content = Me.FindResource("btnRotAClkOn")
            Else
                If moLoop.Primary Then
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

                PublicData.MsgBox(PublicData.LocRM.GetString("sSetOff"))
            End If
        Else
            btnRotAClk.IsChecked = True
            btnRotAClk.Content = Me.FindResource("btnRotAClkOn")
        End If
        AddDelay()
    End Sub


    ''' <summary>
    ''' Stopping here keeps the timer from refreshing a control that is no longer shown. The Loaded
    ''' handler restarts it.
    ''' </summary>
    Private Sub UCLoopGauge_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        dpTimer.Stop()
    End Sub

    ''' <summary>
    ''' Switches the loop to CM_AUTO. A non-primary pH or DO loop first asks for confirmation,
    ''' because turning it on turns off every other loop of the same sensor family in the unit.
    ''' </summary>
    Private Sub btnOn_Click(sender As Object, e As RoutedEventArgs) Handles btnOn.Click

        If (moLoop.LoopType = clsBF315Loop.LpType.LT_PH Or moLoop.LoopType = clsBF315Loop.LpType.LT_DGPH Or moLoop.LoopType = clsBF315Loop.LpType.LT_SSPH) Then
            If Not moLoop.Primary Then
                If PublicData.MsgBox(PublicData.LocRM.GetString("pHPrimary"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then

                    ' Scans loop indices 0 to 31, so the unit's Loops must hold at least 32
                    ' entries. The current loop is skipped by comparing LpNumber, not by index.
                    For i As Integer = 0 To 31
                        If (BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_PH Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DGPH Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_SSPH) _
                                  AndAlso BF315Unit.Loops(i).LpNumber <> moLoop.LpNumber Then
                            BF315Unit.Loops(i).ControlMode = clsBF315Loop.ContMode.CM_OFF
                        End If
                    Next

                    moLoop.Primary = True
                Else
                    ' On Cancel, Loop_Update re-syncs the toggles so the On button the click just
                    ' checked shows the real mode again, and nothing else changes.
                    Loop_Update()
                    Exit Sub
                End If
            End If
        End If

        If (moLoop.LoopType = clsBF315Loop.LpType.LT_DO Or moLoop.LoopType = clsBF315Loop.LpType.LT_DGDO Or moLoop.LoopType = clsBF315Loop.LpType.LT_SSDO) Then
            If Not moLoop.Primary Then
                If PublicData.MsgBox(PublicData.LocRM.GetString("DOPrimary"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then

                    For i As Integer = 0 To 31
                        If (BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DO Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DGDO Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_SSDO) _
                                  AndAlso BF315Unit.Loops(i).LpNumber <> moLoop.LpNumber Then
                            BF315Unit.Loops(i).ControlMode = clsBF315Loop.ContMode.CM_OFF
                        End If
                    Next

                Else
                    Loop_Update()
                    Exit Sub
                End If
            End If
        End If

        ' Coming from manual, the setpoint is first set to the current measured value, so
        ' automatic control starts from where the process is. Both paths end in CM_AUTO, and this
        ' handler never selects CM_ON.
        If moLoop.ControlMode = clsBF315Loop.ContMode.CM_MANUAL Then
            moLoop.SetPoint = moLoop.CurrValue
            moLoop.ControlMode = clsBF315Loop.ContMode.CM_AUTO
        Else
            moLoop.ControlMode = clsBF315Loop.ContMode.CM_AUTO
        End If

        btnManual.IsChecked = False
        btnOn.IsChecked = True
        btnoff.IsChecked = False
    End Sub


    ''' <summary>
    ''' P gain entry through the keypad, bounded 0 to 999. The integral, derivative and
    ''' normalisation handlers below follow the same pattern, and none of them calls AddDelay.
    ''' </summary>
    Private Sub btnProp_Click(sender As Object, e As RoutedEventArgs) Handles btnProp.Click
        Try
            Dim w As New WinNum(sender, False, False)

            w.SetExistingValue("Setpoint", txtProp.Text)
            w.SetLimits(0.0, 999.0)

            If w.ShowDialog Then
                txtProp.Text = w.ReturnValue
                moLoop.PGain = w.ReturnValue
            End If

            btnProp.IsChecked = False
        Catch ex As Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Loop-btnProp_Click")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        End Try
    End Sub


    Private Sub btnIntegral_Click(sender As Object, e As RoutedEventArgs) Handles btnIntegral.Click
        Try
            Dim w As New WinNum(sender, False, False)

            w.SetExistingValue("Setpoint", txtIntegral.Text)
            w.SetLimits(0.0, 999.0)

            If w.ShowDialog() Then
                txtIntegral.Text = w.ReturnValue
                moLoop.IGain = w.ReturnValue
            End If

            btnIntegral.IsChecked = False

        Catch ex As Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Loop-btnIntegral_Click")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        End Try
    End Sub


    Private Sub btnDerivative_Click(sender As Object, e As RoutedEventArgs) Handles btnDerivative.Click
        Try
            Dim w As New WinNum(sender, False, False)

            w.SetExistingValue("Setpoint", txtDerivative.Text)
            w.SetLimits(0.0, 999.0)

            If w.ShowDialog Then
                txtDerivative.Text = w.ReturnValue
                moLoop.DGain = w.ReturnValue
            End If

            btnDerivative.IsChecked = False
        Catch ex As Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Loop-btnDerivative_Click")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        End Try
    End Sub

    ' decimals places

    Private Sub UpdateDecimal(i As Integer)
        ' All four decimal toggles are cleared, then the one matching moLoop.DecimalPlaces is
        ' checked. A value outside 0 to 3 leaves all four unchecked.
        btnDec0.IsChecked = False
        btnDec1.IsChecked = False
        btnDec2.IsChecked = False
        btnDec3.IsChecked = False

        Select Case moLoop.DecimalPlaces
            Case 0
                btnDec0.IsChecked = True
            Case 1
                btnDec1.IsChecked = True
            Case 2
                btnDec2.IsChecked = True
            Case 3
                btnDec3.IsChecked = True
        End Select
    End Sub


    ''' <summary>
    ''' Writes DecimalPlaces only when it differs, then re-syncs the toggles. Loop_Update uses the
    ''' new value for the setpoint and PV formats on the next tick.
    ''' </summary>
    Private Sub mnu0DP_Click(sender As Object, e As RoutedEventArgs) Handles btnDec0.Click
        If moLoop.DecimalPlaces <> 0 Then
            moLoop.DecimalPlaces = 0
        End If
        UpdateDecimal(0)
    End Sub


    Private Sub mnu1DP_Click(sender As Object, e As RoutedEventArgs) Handles btnDec1.Click
        If moLoop.DecimalPlaces <> 1 Then
            moLoop.DecimalPlaces = 1
        End If
        UpdateDecimal(1)
    End Sub


    Private Sub mnu2DP_Click(sender As Object, e As RoutedEventArgs) Handles btnDec2.Click
        If moLoop.DecimalPlaces <> 2 Then
            moLoop.DecimalPlaces = 2
        End If
        UpdateDecimal(2)
    End Sub


    Private Sub mnu3DP_Click(sender As Object, e As RoutedEventArgs) Handles btnDec3.Click
        If moLoop.DecimalPlaces <> 3 Then
            moLoop.DecimalPlaces = 3
        End If
        UpdateDecimal(3)
    End Sub


    ''' <summary>
    ''' DO-type loops share one output action. After a DO loop's action changes, every other DO-type
    ''' loop among indices 0 to 31 is given the same value. Other loop types are left alone.
    ''' </summary>
    Private Sub ApplyOutmode()
        If (moLoop.LoopType = clsBF315Loop.LpType.LT_DGDO Or moLoop.LoopType = clsBF315Loop.LpType.LT_DO Or moLoop.LoopType = clsBF315Loop.LpType.LT_SSDO) Then
            For i As Integer = 0 To 31  ' set all DOs to this output setting
                If BF315Unit.Loops(i).LpNumber <> moLoop.LpNumber AndAlso _
                    (BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DGDO Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DO Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_SSDO) Then
                    BF315Unit.Loops(i).OutputAction = moLoop.OutputAction
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each of the three output-mode menu items writes its action only if it differs and then
    ''' propagates it through ApplyOutmode. The bar and range labels follow on the next Loop_Update.
    ''' </summary>
    Private Sub mnuOutDirect_Click(sender As Object, e As RoutedEventArgs) Handles mnuOutDirect.Click
        If moLoop.OutputAction <> clsBF315Loop.Action.AC_DIRECT Then
            moLoop.OutputAction = clsBF315Loop.Action.AC_DIRECT
            ApplyOutmode()
        End If
    End Sub

    Private Sub mnuOutReverse_Click(sender As Object, e As RoutedEventArgs) Handles mnuOutReverse.Click
        If moLoop.OutputAction <> clsBF315Loop.Action.AC_REVERSE Then
            moLoop.OutputAction = clsBF315Loop.Action.AC_REVERSE
            ApplyOutmode()
        End If
    End Sub

    Private Sub mnuOut2CH_Click(sender As Object, e As RoutedEventArgs) Handles mnuOut2CH.Click
        If moLoop.OutputAction <> clsBF315Loop.Action.AC_2CH_DIRECT Then
            moLoop.OutputAction = clsBF315Loop.Action.AC_2CH_DIRECT
            ApplyOutmode()
        End If
    End Sub


    ''' <summary>
    ''' The output range menu is opened only while the loop is off. Auxiliary output, gas and serial
    ''' loops never get the menu. In any other mode the sSetOffOutput message is shown instead.
    ''' </summary>
    Private Sub btnOutputRange_Click(sender As Object, e As RoutedEventArgs) Handles btnOutputRange.Click
        btnOutputRange.IsChecked = True

        If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then
            Select Case moLoop.LoopType
                Case clsBF315Loop.LpType.LT_AUXOUT, clsBF315Loop.LpType.LT_GAS, clsBF315Loop.LpType.LT_SERIAL
                    btnOutputRange.ContextMenu.IsOpen = False
                    btnOutputRange.IsChecked = False
                Case Else
                    btnOutputRange.ContextMenu.IsOpen = True
            End Select
        Else
            PublicData.MsgBox(PublicData.LocRM.GetString("sSetOffOutput"))
            btnOutputRange.IsChecked = False
        End If

        ' The toggle is cleared unconditionally at the end. mnuOut_Closed clears it again when an
        ' opened menu closes.
        btnOutputRange.IsChecked = False
    End Sub

    Private Sub mnuOut_Closed(sender As Object, e As RoutedEventArgs) Handles mnuOut.Closed
        btnOutputRange.IsChecked = False
    End Sub

    ''' <summary>
    ''' The button has two roles. For the loop kinds that Localize labelled USET, it opens
    ''' WinAddLoop. Otherwise it offers to reset the loop's tuning and limits to factory defaults.
    ''' </summary>
    Private Sub btnDelLoop_Click(sender As Object, e As RoutedEventArgs) Handles btnDelLoop.Click
        btnDelLoop.IsChecked = True
        If moLoop.LoopType = clsBF315Loop.LpType.LT_AUXOUT Or moLoop.LoopType = clsBF315Loop.LpType.LT_VSPUMP Or (moLoop.InputType = clsBF315Loop.InType.IT_NONE And Not moLoop.OutputTypeA = clsBF315Loop.OutType.OT_SPWM) Then
            ' Only loop numbers 24 to 31 open the add/delete dialog. For any other number in these
            ' branches the click just resets the toggle.
            If moLoop.LpNumber >= 24 And moLoop.LpNumber <= 31 Then
                ' ShowDialog returns a nullable Boolean, so Not is applied to it: ChildEvnt is
                ' raised only when the dialog returns False, and a Nothing result raises nothing.
                If Not New WinAddLoop(BF315Unit, CShort(moLoop.LpNumber)).ShowDialog() Then 'all ADD/DEL LOOP package related to this loop has been fired
                    RaiseEvent ChildEvnt(BF315Unit)
                End If
            End If
        ElseIf (moLoop.LoopType = clsBF315Loop.LpType.LT_AUXANALOG And Not moLoop.OutputTypeA = clsBF315Loop.OutType.OT_SPWM) Or moLoop.LoopType = clsBF315Loop.LpType.LT_SERIAL Then    'Serial pump CO2 pressure control
            If moLoop.LpNumber >= 24 And moLoop.LpNumber <= 31 Then
                If Not New WinAddLoop(BF315Unit, CShort(moLoop.LpNumber)).ShowDialog() Then 'all ADD/DEL LOOP package related to this loop has been fired
                    RaiseEvent ChildEvnt(BF315Unit)
                End If
            End If
        Else
            ' btnResetOn is shown as the button's content while the confirmation is open, then
            ' btnResetOff is restored whether the user confirms or cancels.
            If moLoop.LoopType <> clsBF315Loop.LpType.LT_AUXANALOG Or moLoop.OutputTypeA <> clsBF315Loop.OutType.OT_SPWM Then
                btnDelLoop.Content = Me.FindResource("btnResetOn")
                ' On OK, P, I, deadband, D, normalisation constant and both limits are taken from
                ' the unit's factory defaults for this loop type and number. For AUXOUT loops the
                ' high limit is kept.
                If PublicData.MsgBox(PublicData.LocRM.GetString("sDefaults"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then
                    moLoop.PGain = BF315Unit.FactoryDefPGain(moLoop.LoopType, moLoop.LpNumber)
                    moLoop.IGain = BF315Unit.FactoryDefIGain(moLoop.LoopType, moLoop.LpNumber)
                    moLoop.DeadBand = BF315Unit.FactoryDefDeadband(moLoop.LoopType, moLoop.LpNumber)
                    moLoop.DGain = BF315Unit.FactoryDefDGain(moLoop.LoopType, moLoop.LpNumber)
                    moLoop.NormConst = BF315Unit.FactoryDefNormConst(moLoop.LoopType, moLoop.LpNumber)
                    moLoop.SPLowLimit = BF315Unit.FactoryDefSPLowLim(moLoop.LoopType, moLoop.LpNumber)
                    If (moLoop.LoopType <> clsBF315Loop.LpType.LT_AUXOUT) Then
                        moLoop.SPHighLimit = BF315Unit.FactoryDefSPHighLim(moLoop.LoopType, moLoop.LpNumber)
                    End If
                End If
                btnDelLoop.Content = Me.FindResource("btnResetOff")
            End If
        End If
        btnDelLoop.IsChecked = False
    End Sub


    ''' <summary>
    ''' For DO loops this button toggles the unit's ReactorMode between "Fermentation" and "Cell
    ''' Culture". For every other loop type it edits a numeric deadband from 0 to 999.
    ''' </summary>
    Private Sub btnDeadband_Click(sender As Object, e As RoutedEventArgs) Handles btnDeadband.Click
        Try
            If moLoop.LoopType = clsBF315Loop.LpType.LT_DGDO Or moLoop.LoopType = clsBF315Loop.LpType.LT_DO Or moLoop.LoopType = clsBF315Loop.LpType.LT_SSDO Then    ' DO
                ' The reactor mode may only change while this loop is off. Otherwise the sOffDO
                ' message is shown and nothing changes.
                If moLoop.ControlMode = clsBF315Loop.ContMode.CM_OFF Then
                    If BF315Unit.ReactorMode = "Fermentation" Then
                        BF315Unit.ReactorMode = "Cell Culture"
                        txtDeadband.Text = PublicData.LocRM.GetString("sCC")
                    Else
                        BF315Unit.ReactorMode = "Fermentation"
                        txtDeadband.Text = PublicData.LocRM.GetString("sFerm")
                    End If

                    ' After the mode switch, P, I, deadband and D of every DO-type loop among
                    ' indices 0 to 31 are reset. The defaults are computed from this loop's type
                    ' and number and read after ReactorMode has changed, so each DO loop receives
                    ' the same values.
                    For i As Integer = 0 To 31
                        If (BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DGDO Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DO Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_SSDO) Then
                            BF315Unit.Loops(i).PGain = BF315Unit.FactoryDefPGain(moLoop.LoopType, moLoop.LpNumber)
                            BF315Unit.Loops(i).IGain = BF315Unit.FactoryDefIGain(moLoop.LoopType, moLoop.LpNumber)
                            BF315Unit.Loops(i).DeadBand = BF315Unit.FactoryDefDeadband(moLoop.LoopType, moLoop.LpNumber)
                            BF315Unit.Loops(i).DGain = BF315Unit.FactoryDefDGain(moLoop.LoopType, moLoop.LpNumber)
                        End If
                    Next

                    ' Confirms the reset, with the new mode label appended to the sDOPI text.
                    PublicData.MsgBox(PublicData.LocRM.GetString("sDOPI") & txtDeadband.Text, WinPopupMsg.MessageType.OK, Nothing)
                Else
                    PublicData.MsgBox(PublicData.LocRM.GetString("sOffDO"))
                End If
            Else
                Dim w As New WinNum(sender, False, False)
                w.SetExistingValue("Setpoint", txtDeadband.Text)
                w.SetLimits(0.0, 999.0)

                If w.ShowDialog Then
                    txtDeadband.Text = w.ReturnValue
                    moLoop.DeadBand = w.ReturnValue
                End If
            End If

            btnDeadband.IsChecked = False
        Catch ex As Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Loop-btnIntegral_Click")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        End Try
    End Sub


    Private Sub btnNorm_Click(sender As Object, e As RoutedEventArgs) Handles btnNorm.Click
        Try
            Dim w As New WinNum(sender, False, False)
            w.SetExistingValue("Setpoint", txtNorm.Text)
            w.SetLimits(0.0, 999.0)

            If w.ShowDialog Then
                txtNorm.Text = w.ReturnValue
                moLoop.NormConst = w.ReturnValue
            End If

            btnNorm.IsChecked = False
        Catch ex As Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Loop-btnIntegral_Click")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Fills the sensor-health panel: first the health colour from SensorHealth, then, by loop
    ''' type, which labels show and what model and serial text they carry. Probe data is read from
    ''' the unit by module index and InputDevice.
    ''' </summary>
    Private Sub UpdateSensorHealth(ByVal LoopType As clsBF315Loop.LpType)
        ' Green is the starting colour, so a SensorHealth outside 0 to 3 still shows green.
        btnHealth.Foreground = CType(Me.FindResource("mHGreen"), Brush)

        Dim iName As Integer = moLoop.InputModule
        Dim iNumber As Integer = moLoop.InputDevice
        Dim dblPV As Double = moLoop.CurrValue
        Dim SPMin As Double = moLoop.SPLowLimit
        Dim SPMax As Double = moLoop.SPHighLimit
        Dim ModType As Integer = mo315Unit.HdwModType(1)

        lblSensHealth.Text = locLG.GetString("sSensHealth")

        ' Case 0 hides the health button, but the loop-type Select below sets it Visible again for
        ' most types. That leaves only DGC2, which hides it itself, and the types the Select does
        ' not handle showing the effect of 0.
        Select Case moLoop.SensorHealth
            Case 0
                btnHealth.Visibility = System.Windows.Visibility.Hidden
            Case 1
                btnHealth.Foreground = CType(Me.FindResource("mHGreen"), Brush)
            Case 2
                btnHealth.Foreground = CType(Me.FindResource("mHYellow"), Brush)
            Case 3
                btnHealth.Foreground = CType(Me.FindResource("mHRed"), Brush)
        End Select

        ' Types not listed here keep whatever visibility the panel already had. For serial loops
        ' the health caption is not hidden, only the frame and the model and serial lines.
        Select Case LoopType
            Case clsBF315Loop.LpType.LT_DGRX    'DGRX
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Text = mo315Unit.ProbeModelNumber(1, iNumber)
                lblHSerial.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Text = mo315Unit.ProbeSerialNumber(1, iNumber)

                btnHealth.Visibility = System.Windows.Visibility.Visible
            Case clsBF315Loop.LpType.LT_DGC2    'DGC2
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = Visibility.Visible
                ' A DGC2 loop shows probe model and serial only when InputModule is 1 and
                ' InputDevice is 4 to 7. The health button itself is always hidden for this type.
                If iName = 1 And iNumber >= 4 And iNumber < 8 Then
                    lblHModel.Visibility = Visibility.Visible
                    lblHModelVal.Visibility = Visibility.Visible
                    lblHModelVal.Text = mo315Unit.ProbeModelNumber(1, iNumber)
                    lblHSerial.Visibility = Visibility.Visible
                    lblHSerialVal.Visibility = Visibility.Visible
                    lblHSerialVal.Text = mo315Unit.ProbeSerialNumber(1, iNumber)
                End If
                btnHealth.Visibility = System.Windows.Visibility.Hidden
            Case clsBF315Loop.LpType.LT_TEMP    'Temp
                lblHModel.Visibility = Visibility.Visible
                lblHModelVal.Text = "Pt100"
                lblHSerial.Visibility = Visibility.Visible
                lblHSerialVal.Text = "---"
                lblSensHealth.Visibility = Visibility.Visible
                btnHealth.Visibility = Visibility.Visible
            Case clsBF315Loop.LpType.LT_DO    'DO Analog "008" (Superseded by PH Digital "047")
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Text = locLG.GetString("sAnalogDO")
                lblHSerial.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Text = "  ---  "
                btnHealth.Visibility = System.Windows.Visibility.Visible

            Case clsBF315Loop.LpType.LT_DGDO    ' DO Digital "038"
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Text = mo315Unit.ProbeModelNumber(1, iNumber)
                lblHSerial.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Text = mo315Unit.ProbeSerialNumber(1, iNumber)
                btnHealth.Visibility = System.Windows.Visibility.Visible

            Case clsBF315Loop.LpType.LT_PH    ' pH Analog (Ferm OR Culture) "010/011" (Superseded by "012")
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = Visibility.Visible
                lblHModelVal.Visibility = Visibility.Visible
                Dim intIT As clsBF315Loop.InType
                ' Only loop numbers 2 and 4 copy the loop's InputType. Any other LT_PH loop keeps
                ' the enum's default value, which then decides between the two model strings.
                Select Case moLoop.LpNumber
                    Case 2
                        intIT = moLoop.InputType
                    Case 4
                        intIT = moLoop.InputType
                End Select
                If intIT = clsBF315Loop.InType.IT_1PH Then
                    lblHModelVal.Text = locLG.GetString("sOneFermpH")
                Else
                    lblHModelVal.Text = locLG.GetString("sAnalogpH")
                End If

                lblHSerial.Visibility = Visibility.Visible
                lblHSerialVal.Visibility = Visibility.Visible
                lblHSerialVal.Text = "  ---  "
                btnHealth.Visibility = System.Windows.Visibility.Visible
            Case clsBF315Loop.LpType.LT_REDOX
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Visibility = Visibility.Visible
                lblHModelVal.Text = locLG.GetString("sAnalogRedox")
                lblHSerial.Visibility = Visibility.Visible
                lblHSerialVal.Visibility = Visibility.Visible
                lblHSerialVal.Text = "  ---  "
                btnHealth.Visibility = System.Windows.Visibility.Visible
            Case clsBF315Loop.LpType.LT_DGPH    ' pH Digital (Ferm OR Culture) "012/013"
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Text = mo315Unit.ProbeModelNumber(1, iNumber)
                lblHSerial.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Text = mo315Unit.ProbeSerialNumber(1, iNumber)
                Dim calpH1 As Double = mo315Unit.ProbeCalmV1(1, iNumber)
                Dim calmVPH2 As Double = mo315Unit.ProbeCalmV2(1, iNumber)
                Dim calpH1PH As Double = mo315Unit.ProbeCalpH1(1, iNumber)
                Dim calmVPH2PH As Double = mo315Unit.ProbeCalmV2(1, iNumber)
                Dim calTemp As Double = mo315Unit.ProbeCalTemp(1, iNumber)
                btnHealth.Visibility = System.Windows.Visibility.Visible
            Case clsBF315Loop.LpType.LT_SSDO
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Visibility = System.Windows.Visibility.Visible
                ' The template ID is read from module index 9. When it equals 31, model and serial
                ' also come from module 9. Otherwise they come from module 1, like the other
                ' digital probes.
                If mo315Unit.ProbeTemplateID(9, iNumber) = 31 Then  'DO GSR
                    lblHModelVal.Text = mo315Unit.ProbeModelNumber(9, iNumber)
                Else
                    lblHModelVal.Text = mo315Unit.ProbeModelNumber(1, iNumber)
                End If

                lblHSerial.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Visibility = System.Windows.Visibility.Visible
                If mo315Unit.ProbeTemplateID(9, iNumber) = 31 Then  'DO GSR
                    lblHSerialVal.Text = mo315Unit.ProbeSerialNumber(9, iNumber)
                Else
                    lblHSerialVal.Text = mo315Unit.ProbeSerialNumber(1, iNumber)
                End If
                btnHealth.Visibility = System.Windows.Visibility.Visible
            Case clsBF315Loop.LpType.LT_MTSCALE  'weigh scale
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Text = "---"
                lblHSerial.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Visibility = Visibility.Visible
                lblHSerialVal.Text = "---"
                btnHealth.Visibility = System.Windows.Visibility.Visible
            Case clsBF315Loop.LpType.LT_AGIT  'agitation
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                ' Agitation loops replace the health caption with the agitation text and show the
                ' unit's DriveMotor value as the model.
                lblSensHealth.Text = locLG.GetString("sAgitHealth")
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Visibility = System.Windows.Visibility.Visible
                lblHModelVal.Text = mo315Unit.DriveMotor
                lblHSerial.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Visibility = System.Windows.Visibility.Visible
                lblHSerialVal.Text = "---"
                btnHealth.Visibility = System.Windows.Visibility.Visible
            Case clsBF315Loop.LpType.LT_SERIAL  'serial pump
                rectHealth.Visibility = System.Windows.Visibility.Hidden
                lblHModel.Visibility = System.Windows.Visibility.Hidden
                lblHModelVal.Visibility = System.Windows.Visibility.Hidden
                lblHSerial.Visibility = System.Windows.Visibility.Hidden
                lblHSerialVal.Visibility = System.Windows.Visibility.Hidden
            Case clsBF315Loop.LpType.LT_AUXANALOG
                lblSensHealth.Visibility = System.Windows.Visibility.Hidden
                rectHealth.Visibility = System.Windows.Visibility.Hidden
                lblHModel.Visibility = System.Windows.Visibility.Hidden
                lblHModelVal.Visibility = System.Windows.Visibility.Hidden
                lblHSerial.Visibility = System.Windows.Visibility.Hidden
                lblHSerialVal.Visibility = System.Windows.Visibility.Hidden
            Case clsBF315Loop.LpType.LT_SSPH
                lblSensHealth.Visibility = System.Windows.Visibility.Visible
                rectHealth.Visibility = System.Windows.Visibility.Visible
                lblHModel.Visibility = Visibility.Visible
                lblHModelVal.Visibility = Visibility.Visible
                lblHModelVal.Text = locLG.GetString("sPreSenspH")
                lblHSerial.Visibility = Visibility.Visible
                lblHSerialVal.Visibility = Visibility.Visible
                lblHSerialVal.Text = "---"
                btnHealth.Visibility = System.Windows.Visibility.Visible
        End Select
    End Sub


End Class
