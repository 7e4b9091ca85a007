' Runs the calibration screen: choosing a loop sets `_selectedLoop` and the loop type `meLpType`,
' and every button handler then branches on that type to enter parameters or to do zero,
' standardize and span calibration against the shared `_unit` object. Handlers set `mbFreeze`
' while a number dialog is open. `Tmr_Tick` then skips `RefreshCalData`, so the text boxes the
' handler reads after the dialog still hold the values shown when it opened. Handlers also set
' `miRefreshDelay` to hold off the next refresh for a few ticks after a write. The timer is
' started on Loaded, ticks once a second after its first tick, cycles configuration and status
' requests to `_unit` over four ticks, and is stopped on Unloaded.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Resources

Partial Public Class CalibrationPanel
    Inherits System.Windows.Controls.UserControl
#Region "Process Messages"
    ''' <summary>
    ''' Acts only when a loop is selected and its type is LT_SSPH. It copies the six Presens text
    ''' boxes into element 8 of the `_unit.PresensCalParam1`–`6` arrays and then calls
    ''' `_unit.SavePresensCalData(8, 0)`. The first four values are scaled by 100 (for example
    ''' "7.25" becomes 725), the fifth is stored as entered, and the sixth depends on the
    ''' maintenance timer. `CType` from text throws `InvalidCastException` if a box does not hold a
    ''' number.
    ''' </summary>
    Private Sub SavePresensCalData()
        If _selectedLoop >= 0 AndAlso meLpType = clsBF315Loop.LpType.LT_SSPH Then
            _unit.PresensCalParam1(8) = CType(txtCalP1.Text, Single) * 100
            _unit.PresensCalParam2(8) = CType(txtCalP2.Text, Single) * 100
            _unit.PresensCalParam3(8) = CType(txtCalP3.Text, Single) * 100
            _unit.PresensCalParam4(8) = CType(txtCalP4.Text, Single) * 100
            _unit.PresensCalParam5(8) = CType(txtCalP5.Text, Single)
            ' With `PublicData.MaintModeTimer` at zero the sixth parameter is forced to 370.0,
            ' whatever `txtCalP6` shows. Otherwise the text is scaled by 10, so "37.0" is stored
            ' as 370.
            If PublicData.MaintModeTimer = 0 Then
                _unit.PresensCalParam6(8) = 370.0
            Else
                _unit.PresensCalParam6(8) = CType(txtCalP6.Text, Single) * 10
            End If
            _unit.SavePresensCalData(8, 0)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' `miRefreshDelay` of 1 makes the first tick count down to zero and refresh at once. All
    ''' displayed values start at "0", and the Presens parameter buttons, slope display and
    ''' span/save/cancel controls start hidden.
    ''' </summary>
    Private Sub UCCalibrate_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        miRefreshDelay = 1
        ' The first tick comes after 0.1 s so the screen fills quickly; `Tmr_Tick` resets the
        ' interval to one second on every tick.
        _refreshTimer.Interval = TimeSpan.FromSeconds(0.1)
        _refreshTimer.Start()
        LocalizeText()
        txtOffset.Text = "0"
        PvText.Text = "0"
        txtSlope.Text = "0"
        txtRaw.Text = "0"
        ZeroStdText.Text = "0"
        btnCalP1.Visibility = Windows.Visibility.Hidden
        btnCalP2.Visibility = Windows.Visibility.Hidden
        btnCalP3.Visibility = Windows.Visibility.Hidden
        btnCalP4.Visibility = Windows.Visibility.Hidden
        btnCalP5.Visibility = Windows.Visibility.Hidden
        btnCalP6.Visibility = Windows.Visibility.Hidden
        btnCalP7.Visibility = Windows.Visibility.Hidden
        btnCalP8.Visibility = Windows.Visibility.Hidden
        ' The SSDO zero-scaling and span paths also reset this tag to "Live".
        btnCalP7.Tag = "Live"
        lblSens.Visibility = Windows.Visibility.Hidden
        txtSlope.Visibility = Windows.Visibility.Hidden
        lblSlope.Visibility = Windows.Visibility.Hidden
        rectSlope.Visibility = Windows.Visibility.Hidden
        btnSpan.Visibility = Windows.Visibility.Hidden
        btnSavPre.Visibility = Windows.Visibility.Hidden
        btnCanPre.Visibility = Windows.Visibility.Hidden
    End Sub
    Private Sub lstLoops_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstLoops.SelectionChanged
        Dim Item = CType(lstLoops.SelectedItem, LpItems)
        _selectedLoop = Item.LpNum
        ' The types are reset to NONE first, so an index outside both ranges below (for example a
        ' negative one) matches none of the type-specific branches in the button handlers.
        meLpType = clsBF315Loop.LpType.LT_NONE
        meInType = clsBF315Loop.InType.IT_NONE
        ' Indices below `NUM_LOOPS` are real loops whose type comes from `_unit.Loops`. Indices
        ' from `NUM_LOOPS` up to 34 are level entries, which get LT_LEVEL and keep input type
        ' NONE.
        If _selectedLoop >= 0 And _selectedLoop < NUM_LOOPS Then
            meLpType = _unit.Loops(_selectedLoop).LoopType
            meInType = _unit.Loops(_selectedLoop).InputType
        ElseIf _selectedLoop >= NUM_LOOPS And _selectedLoop < 35 Then
            meLpType = clsBF315Loop.LpType.LT_LEVEL
        End If
        ' Clears the 60-sample raw history and its write index, so samples taken on the previously
        ' selected loop are not carried over to the new one.
        For i As Integer = 0 To 59
            mfRawDataArr(i) = 0.0
        Next
        miRawDataIdx = 0
        ' Auto Cal controls are managed only for the three dissolved-oxygen loop types.
        If meLpType = clsBF315Loop.LpType.LT_DO Or meLpType = clsBF315Loop.LpType.LT_DGDO Or meLpType = clsBF315Loop.LpType.LT_SSDO Then
            ' While no auto calibration is running, the request flag is cleared. The buttons are
            ' reset only when the selection is a different loop from `_unit.AutoCalLpNum`; the
            ' loop last auto-calibrated keeps its current button state.
            If _unit.AutoCalState = AutoCalState.CAL_IDLE Then ' initialize flag(s) for Auto Cal
                mbDoAutoCal = False
                If _selectedLoop <> _unit.AutoCalLpNum Then
                    btnCalAll.Visibility = Windows.Visibility.Hidden ' hide Cal All button until we know that availability
                    pnlAutoCal.Visibility = Windows.Visibility.Hidden ' hide Auto Cal options until we know availability
                    btnAutoCal.Visibility = Windows.Visibility.Visible
                    btnAutoCal.IsEnabled = True ' always do this in case it's been disabled previously 
                End If
            Else ' Auto Cal is in progress so:
                If _selectedLoop = _unit.AutoCalLpNum Then
                    btnAutoCal.Visibility = Windows.Visibility.Hidden
                End If
            End If
        End If
        ' Refreshes straight away instead of waiting up to a second for the next tick.
        RefreshCalData()
    End Sub
    ''' <summary>
    ''' Each Presens parameter button follows one pattern. It stays checked while the `WinNum`
    ''' dialog, anchored to the button, is open. On OK it writes the value as text and turns it red
    ''' to mark an unsaved edit, and it sets `mbPreSensEdit`. Nothing reaches `_unit` until
    ''' `SavePresensCalData` runs, and cancelling leaves the text as it was. Here the value is
    ''' limited to 0–100 and shown with two decimals, so 7.5 appears as "7.50".
    ''' </summary>
    Private Sub btnCalP1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalP1.Click
        Dim Num As Single
        btnCalP1.IsChecked = True
        Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
        numPopup.SetExistingValue("Presens Cal Param1", txtCalP1.Text)
        numPopup.SetLimits(0.0, 100.0)
        If numPopup.ShowDialog Then
            Num = numPopup.ReturnValue
            txtCalP1.Text = Num.ToString("F2")
            txtCalP1.Foreground = CType(Me.FindResource("bkRed"), System.Windows.Media.Brush)
            mbPreSensEdit = True
        End If
        btnCalP1.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same flow as parameter 1: limited to 0–100, two decimals, staged in red until saved.
    ''' </summary>
    Private Sub btnCalP2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalP2.Click
        Dim Num As Single
        btnCalP2.IsChecked = True
        Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
        numPopup.SetExistingValue("Presens Cal Param2", txtCalP2.Text)
        numPopup.SetLimits(0.0, 100.0)
        If numPopup.ShowDialog Then
            Num = numPopup.ReturnValue
            txtCalP2.Text = Num.ToString("F2")
            txtCalP2.Foreground = CType(Me.FindResource("bkRed"), System.Windows.Media.Brush)
            mbPreSensEdit = True
        End If
        btnCalP2.IsChecked = False
    End Sub
    Private Sub btnCalP3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalP3.Click
        Dim Num As Single
        btnCalP3.IsChecked = True
        Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
        numPopup.SetExistingValue("Presens Cal Param3", txtCalP3.Text)
        numPopup.SetLimits(0.0, 100.0)
        If numPopup.ShowDialog Then
            ' For LT_SSPH the value is staged like parameters 1 and 2. For other types it is shown
            ' with one decimal and `SavePresensCalData` is called straight away, without the red
            ' marking.
            If meLpType = clsBF315Loop.LpType.LT_SSPH Then
                Num = numPopup.ReturnValue
                txtCalP3.Text = Num.ToString("F2")
                txtCalP3.Foreground = CType(Me.FindResource("bkRed"), System.Windows.Media.Brush)
                mbPreSensEdit = True
            Else
                Num = numPopup.ReturnValue
                txtCalP3.Text = Num.ToString("F1")
                SavePresensCalData()
            End If
        End If
        btnCalP3.IsChecked = False
    End Sub
    Private Sub btnCalP4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalP4.Click
        Dim Num As Single
        btnCalP4.IsChecked = True
        Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
        numPopup.SetExistingValue("Presens Cal Param4", txtCalP4.Text)
        ' LT_SSPH allows 0–100 here, while other types allow 0–5000 and are shown rounded to whole
        ' numbers (1234.6 becomes "1235").
        If meLpType = clsBF315Loop.LpType.LT_SSPH Then
            numPopup.SetLimits(0.0, 100.0)
        Else
            numPopup.SetLimits(0, 5000)
        End If
        If numPopup.ShowDialog Then
            If meLpType = clsBF315Loop.LpType.LT_SSPH Then
                Num = numPopup.ReturnValue
                txtCalP4.Text = Num.ToString("F2")
                txtCalP4.Foreground = CType(Me.FindResource("bkRed"), System.Windows.Media.Brush)
                mbPreSensEdit = True
            Else
                Num = numPopup.ReturnValue
                txtCalP4.Text = Num.ToString("F0")
                SavePresensCalData()
            End If
        End If
        btnCalP4.IsChecked = False
    End Sub
    ''' <summary>
    ''' Shown rounded to a whole number (42.4 becomes "42"); `SavePresensCalData` stores this fifth
    ''' value without scaling.
    ''' </summary>
    Private Sub btnCalP5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalP5.Click
        Dim Num As Single
        btnCalP5.IsChecked = True
        Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
        numPopup.SetExistingValue("Presens Cal Param5", txtCalP5.Text)
        numPopup.SetLimits(0.0, 100.0)
        If numPopup.ShowDialog Then
            Num = numPopup.ReturnValue
            txtCalP5.Text = Num.ToString("F0")
            txtCalP5.Foreground = CType(Me.FindResource("bkRed"), System.Windows.Media.Brush)
            mbPreSensEdit = True
        End If
        btnCalP5.IsChecked = False
    End Sub
    Private Sub btnZero_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnZero.Click
        btnZero.IsChecked = True
        ' Real loops go through the type-specific zero procedures below; level entries from
        ' `NUM_LOOPS` to 34 take the sensitivity branch further down.
        If _selectedLoop >= 0 And _selectedLoop < NUM_LOOPS Then ' MenuCalibration_Probes
            Dim iOptoDOMod As Integer = _unit.Loops(_selectedLoop).InputModule
            Dim iDevice As Integer = _unit.Loops(_selectedLoop).InputDevice
            ' Freezing the refresh keeps `PvText`, `txtRaw` and `ZeroStdText` unchanged while the
            ' dialog is open, because the arithmetic after it reads those boxes.
            mbFreeze = True
            Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
            ' For LT_SSDO there is no value entry. The current phase readings are captured as the
            ' pending zero in `OptoDOCalPhi0Cor` and `OptoDOCalPhi0Ref`, and the span gain is
            ' reset to 1. A non-zero `OptoDOCalPhi0Cor` later blocks `btnStd` and is required by
            ' `btnSpan`.
            If meLpType = clsBF315Loop.LpType.LT_SSDO Then ' single sensor dissolved O
                Dim SetZeroPopup As New WinPopupMsg
                _unit.OptoDOCalPhi0Cor(iDevice) = _unit.OptoDOPhiXTb(iDevice)
                _unit.OptoDOCalPhi0Ref(iDevice) = _unit.OptoDOPhiXTref(iDevice)
                _unit.Loops(_selectedLoop).CalSpanGain = 1.0!
                SetZeroPopup.Header = _resourceManager.GetString("R320")
                SetZeroPopup.Message = _resourceManager.GetString("sOptoDOZero")
                SetZeroPopup.OKButton = True
                ' `PointToScreen` turns a point 200 units left of and 10 units below the button's
                ' corner into screen coordinates, so the message opens next to the Zero button.
                Dim p = btnZero.PointToScreen(New Point(-200, 10))
                SetZeroPopup.Left = p.X
                SetZeroPopup.Top = p.Y
                SetZeroPopup.ShowDialog()
                miRefreshDelay = 1
                btnZero.IsChecked = False
                mbFreeze = False
                Exit Sub
            ElseIf meLpType = clsBF315Loop.LpType.LT_DGDO Then ' dig gas dissolved O
                Dim rawDOp As Single = _unit.Loops(_selectedLoop).RawInput
                Dim AzeroPopup As New WinPopupMsg
                Dim p As Point = btnZero.PointToScreen(New Point(-200, 10))
                If Math.Abs(rawDOp) > DOpAZeroLim Then
                    AzeroPopup.Header = _resourceManager.GetString("R320")
                    AzeroPopup.Message = _resourceManager.GetString("sZRange")
                    AzeroPopup.OKButton = True
                    AzeroPopup.Left = p.X
                    AzeroPopup.Top = p.Y
                    AzeroPopup.ShowDialog()
                    miRefreshDelay = 1
                    btnZero.IsChecked = False
                    mbFreeze = False
                    Exit Sub
                End If
                AzeroPopup.Header = _resourceManager.GetString("R320")
                AzeroPopup.Message = _resourceManager.GetString("sZPrompt")
                AzeroPopup.OKButton = True
                AzeroPopup.CanButton = True
                AzeroPopup.Left = p.X
                AzeroPopup.Top = p.Y
                AzeroPopup.ShowDialog()
                If AzeroPopup.Result = MessageBoxResult.OK Then
                    _unit.ProbeCalpAOffset(iOptoDOMod, iDevice) = CType(txtRaw.Text, Single) * 1000
                    _unit.Loops(_selectedLoop).ZeroStandard = 0.0!
                    _unit.SaveProbeCalData(iOptoDOMod, iDevice, DateTime.Now)
                    miRefreshDelay = 5
                End If
                miRefreshDelay = 1
                btnZero.IsChecked = False
                mbFreeze = False
                Exit Sub
            ElseIf meLpType = clsBF315Loop.LpType.LT_SSPH Then
                numPopup.SetExistingValue("Restandardize", PvText.Text)
                numPopup.SetLimits(_unit.Loops(_selectedLoop).SPLowLimit, _unit.Loops(_selectedLoop).SPHighLimit)
            Else
                numPopup.SetExistingValue("Set Zero", PvText.Text)
                numPopup.SetLimits(-10000.0, 10000.0)
            End If
            If numPopup.ShowDialog Then
                ' For LT_DGPH this stores the first calibration point, pairing the entered pH with
                ' the current millivolt reading. The span step later needs a second reading that
                ' differs from this one.
                If meLpType = clsBF315Loop.LpType.LT_DGPH Then
                    _unit.ProbeCalpH1(iOptoDOMod, iDevice) = numPopup.ReturnValue
                    _unit.ProbeCalmV1(iOptoDOMod, iDevice) = CType(txtRaw.Text, Single)
                    _unit.SaveProbeCalData(iOptoDOMod, iDevice, DateTime.Now)
                    _unit.Loops(_selectedLoop).ZeroStandard = 0.0!
                    miRefreshDelay = 5
                ElseIf meLpType = clsBF315Loop.LpType.LT_SSDO Then
                    ' not here - see Setzero above only 
                ElseIf meLpType = clsBF315Loop.LpType.LT_SSPH Then
                    ' The offset moves by the gap between the entered and displayed values. With
                    ' ZeroStandard 0.10, PV 7.05 and entry 7.00, the new ZeroStandard is 0.10 +
                    ' 7.00 - 7.05 = 0.05.
                    _unit.Loops(_selectedLoop).ZeroStandard = CType(ZeroStdText.Text, Single) + numPopup.ReturnValue - CType(PvText.Text, Single)
                ElseIf meLpType = clsBF315Loop.LpType.LT_DGRX Then
                    ' `CInt` rounds the raw text to the nearest integer, with ties to even, so
                    ' "12.6" gives 13. The span step then measures the raw change from this
                    ' offset.
                    _unit.Loops(_selectedLoop).InputOffset = CInt(txtRaw.Text)
                    _unit.Loops(_selectedLoop).ZeroStandard = numPopup.ReturnValue
                    miRefreshDelay = 5
                ElseIf meLpType = clsBF315Loop.LpType.LT_DGC2 Then
                    ' Same offset arithmetic as LT_SSPH, with a three-tick refresh hold.
                    _unit.Loops(_selectedLoop).ZeroStandard = CType(ZeroStdText.Text, Single) + numPopup.ReturnValue - CType(PvText.Text, Single)
                    miRefreshDelay = 3
                Else
                    ' The current raw input and the entered value form the zero point. The default
                    ' span branch divides by the raw change from this `InputOffset` and subtracts
                    ' this `ZeroStandard`.
                    _unit.Loops(_selectedLoop).InputOffset = _unit.Loops(_selectedLoop).RawInput
                    _unit.Loops(_selectedLoop).ZeroStandard = numPopup.ReturnValue
                    miRefreshDelay = 5
                End If
            End If
            mbFreeze = False
        ElseIf _selectedLoop >= NUM_LOOPS And _selectedLoop < 35 Then
            mbFreeze = True
            Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
            numPopup.SetExistingValue("Set Sensitivity", ZeroStdText.Text)
            numPopup.SetLimits(0.0, 100.0)
            If numPopup.ShowDialog Then
                If _selectedLoop = NUM_LOOPS Then
                    _unit.Level1Sensitivity = numPopup.ReturnValue
                ElseIf (_selectedLoop = 33) Then
                    _unit.Level2Sensitivity = numPopup.ReturnValue
                ElseIf (_selectedLoop = 34) Then
                    _unit.Level3Sensitivity = numPopup.ReturnValue
                End If
            End If
            mbFreeze = False
        End If
        btnZero.IsChecked = False
    End Sub
    Private Sub btnStd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStd.Click
        btnStd.IsChecked = True
        If _selectedLoop >= 0 Then ' MenuCalibration_Probes
            mbFreeze = True
            If meLpType = clsBF315Loop.LpType.LT_SSDO Then
                Dim iDevice As Integer = _unit.Loops(_selectedLoop).InputDevice
                Dim iOptoDOMod As Integer = _unit.Loops(_selectedLoop).InputModule
                Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
                ' A non-zero pending zero means a two-point SSDO calibration has been started with
                ' Zero, so process scaling is refused until Span completes or discards it.
                If _unit.OptoDOCalPhi0Cor(iDevice) <> 0.0 Then
                    Dim CalZeroStartedPopup As New WinPopupMsg
                    CalZeroStartedPopup.Header = _resourceManager.GetString("R320")
                    CalZeroStartedPopup.Message = _resourceManager.GetString("s2PtBusy")
                    CalZeroStartedPopup.OKButton = True
                    Dim p = btnZero.PointToScreen(New Point(-200, 10))
                    CalZeroStartedPopup.Left = p.X
                    CalZeroStartedPopup.Top = p.Y
                    CalZeroStartedPopup.ShowDialog()
                    btnStd.IsChecked = False
                    mbFreeze = False
                    Return
                End If
                ' Values below 10 are rejected before the gain is divided by the current value,
                ' which keeps the divisor at 10 or more.
                If _unit.Loops(_selectedLoop).CurrValue < 10 Then
                    PublicData.MsgBox("Current value is too low for Process Scaling.")
                    btnStd.IsChecked = False
                    mbFreeze = False
                    Return
                End If
                numPopup.SetExistingValue("Process Scaling DO", PvText.Text)
                numPopup.SetLimits(-10000.0, 10000.0)
                If numPopup.ShowDialog Then
                    ' The gain is scaled by the ratio of the entered value to the current reading.
                    ' With gain 1.0, current value 80 and entry 100, the new gain is 1.0 × 100 /
                    ' 80 = 1.25.
                    _unit.Loops(_selectedLoop).CalSpanGain = (_unit.Loops(_selectedLoop).CalSpanGain * numPopup.ReturnValue) / _unit.Loops(_selectedLoop).CurrValue
                    btnCalP7.Tag = "Live"
                    miRefreshDelay = 3
                End If
            Else
                Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
                numPopup.SetExistingValue("Restandardize", PvText.Text)
                numPopup.SetLimits(_unit.Loops(_selectedLoop).SPLowLimit, _unit.Loops(_selectedLoop).SPHighLimit)
                If numPopup.ShowDialog Then
                    ' Same offset arithmetic as the SSPH zero: old ZeroStandard plus the entered
                    ' value minus the displayed PV.
                    _unit.Loops(_selectedLoop).ZeroStandard = CType(ZeroStdText.Text, Single) + numPopup.ReturnValue - CType(PvText.Text, Single)
                    miRefreshDelay = 3
                End If
            End If
            mbFreeze = False
        End If
        btnStd.IsChecked = False
    End Sub
    Private Sub btnSpan_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSpan.Click
        btnSpan.IsChecked = True
        If _selectedLoop >= 0 Then ' MenuCalibration_Probes
            mbFreeze = True
            Dim iOptoDOMod As Integer = _unit.Loops(_selectedLoop).InputModule
            Dim iDevice As Integer = _unit.Loops(_selectedLoop).InputDevice
            Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
            If meLpType = clsBF315Loop.LpType.LT_SSDO Then
                ' An SSDO span needs the pending zero captured by the Zero button; without it the
                ' user is told to zero first and nothing changes.
                If _unit.OptoDOCalPhi0Cor(iDevice) = 0.0 Then
                    Dim SpanErrorPopup As New WinPopupMsg
                    SpanErrorPopup.Header = _resourceManager.GetString("R320")
                    SpanErrorPopup.Message = _resourceManager.GetString("sNeedZero")
                    SpanErrorPopup.OKButton = True
                    Dim p = btnZero.PointToScreen(New Point(-200, 10))
                    SpanErrorPopup.Left = p.X
                    SpanErrorPopup.Top = p.Y
                    SpanErrorPopup.ShowDialog()
                    btnSpan.IsChecked = False
                    mbFreeze = False
                    Return
                End If
                numPopup.SetExistingValue("Set Span", PvText.Text)
                numPopup.SetLimits(-10000.0, 10000.0)
            Else
                numPopup.SetExistingValue("Set Span", PvText.Text)
                numPopup.SetLimits(-10000.0, 10000.0)
            End If
            If numPopup.ShowDialog Then
                If meLpType = clsBF315Loop.LpType.LT_DGPH Then
                    ' The second pH point must have a millivolt reading different from the first
                    ' one. Otherwise both points would sit at the same millivolt value and the
                    ' span is rejected with an error message.
                    If ((CType(txtRaw.Text, Single) - _unit.ProbeCalmV1(iOptoDOMod, iDevice)) <> 0.0!) Then
                        _unit.ProbeCalmV2(iOptoDOMod, iDevice) = CType(txtRaw.Text, Single)
                        _unit.ProbeCalpH2(iOptoDOMod, iDevice) = numPopup.ReturnValue
                        _unit.SaveProbeCalData(iOptoDOMod, iDevice, DateTime.Now)
                        _unit.Loops(_selectedLoop).ZeroStandard = 0.0!
                        miRefreshDelay = 5
                    Else
                        Dim SpanErrPopup As New WinPopupMsg
                        SpanErrPopup.Header = _resourceManager.GetString("R320")
                        SpanErrPopup.Message = _resourceManager.GetString("sSpanErr")
                        SpanErrPopup.OKButton = True
                        Dim p = btnSpan.PointToScreen(New Point(-200, 10))
                        SpanErrPopup.Left = p.X
                        SpanErrPopup.Top = p.Y
                        SpanErrPopup.ShowDialog()
                    End If
                ElseIf meLpType = clsBF315Loop.LpType.LT_DGC2 Then
                    ' For LT_DGC2 the gain is the entered value minus ZeroStandard, divided by the
                    ' displayed slope text. If the entered value equals ZeroStandard, the gain is
                    ' left unchanged.
                    Dim dPckt4ph = numPopup.ReturnValue - _unit.Loops(_selectedLoop).ZeroStandard
                    If dPckt4ph <> 0 Then
                        _unit.Loops(_selectedLoop).CalSpanGain = dPckt4ph / CType(txtSlope.Text, Single)
                        miRefreshDelay = 3
                    End If
                ElseIf meLpType = clsBF315Loop.LpType.LT_DGDO Then
                    ' The raw reading times 1000 must differ from the stored zero offset, and the
                    ' entered value must be non-zero, because both appear as divisors or
                    ' differences in the slope calculation.
                    If (CType(txtRaw.Text, Single) * 1000 <> _unit.ProbeCalpAOffset(iOptoDOMod, iDevice)) And (numPopup.ReturnValue <> 0) Then
                        ' The slope is the signal above zero, divided by the entered value over
                        ' 100, divided by (1013 - water vapour pressure at the probe temperature),
                        ' times a fixed factor. For example, with raw 0.512 → 512, offset 12 →
                        ' 500, entry 100 → 1.0 and a vapour pressure of 23, the slope is 500 / 1.0
                        ' / 990 × 0.98133 ≈ 0.4956.
                        Dim watervpres = CalcWaterVaporPres(_unit.ProbeMeasTemp(iOptoDOMod, iDevice))
                        Dim mVxZero = (CType(txtRaw.Text, Single) * 1000) - _unit.ProbeCalpAOffset(iOptoDOMod, iDevice)
                        Dim Pckt4pA As Single = numPopup.ReturnValue / 100.0
                        Dim Pckt10ppA As Single = mVxZero / Pckt4pA / (1013.0! - watervpres) * 0.9813317422434368
                        ' Below firmware revision 1000006 the slope is saved without a stability
                        ' check. From that revision on, it is saved only when `IsRawValStable`
                        ' agrees.
                        If GetISMFWRev() < 1000006 Then
                            _unit.ProbeCalDOSlope(iOptoDOMod, iDevice) = Pckt10ppA
                            _unit.Loops(_selectedLoop).ZeroStandard = 0.0
                            _unit.SaveProbeCalData(iOptoDOMod, iDevice, DateTime.Now)
                            miRefreshDelay = 5
                        Else
                            If IsRawValStable() Then
                                _unit.ProbeCalDOSlope(iOptoDOMod, iDevice) = Pckt10ppA
                                _unit.Loops(_selectedLoop).ZeroStandard = 0.0
                                _unit.SaveProbeCalData(iOptoDOMod, iDevice, DateTime.Now)
                                miRefreshDelay = 5
                            Else
                                Dim NotStablePopup As New WinPopupMsg
                                NotStablePopup.Header = _resourceManager.GetString("R320")
                                NotStablePopup.Message = _resourceManager.GetString("sNotStable")
                                NotStablePopup.OKButton = True
                                Dim p = btnSpan.PointToScreen(New Point(-200, 10))
                                NotStablePopup.Left = p.X
                                NotStablePopup.Top = p.Y
                                NotStablePopup.ShowDialog()
                            End If
                            ' The slope and parameter 2 turn red when the computed slope is
                            ' outside `DOpASpanLoLim`–`DOpASpanHighLim` and green otherwise. This
                            ' is colored even when an unstable reading stopped the save.
                            If Pckt10ppA < DOpASpanLoLim Or Pckt10ppA > DOpASpanHighLim Then
                                txtSlope.Foreground = CType(Me.FindResource("bkRed"), System.Windows.Media.Brush)
                                txtCalP2.Foreground = CType(Me.FindResource("bkRed"), System.Windows.Media.Brush)
                            Else
                                txtSlope.Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 160, 69))
                                txtCalP2.Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 160, 69))
                            End If
                        End If
                    Else
                        Dim SpanErrPopup As New WinPopupMsg
                        SpanErrPopup.Header = _resourceManager.GetString("R320")
                        SpanErrPopup.Message = _resourceManager.GetString("sSpanErr")
                        SpanErrPopup.OKButton = True
                        Dim p = btnSpan.PointToScreen(New Point(-200, 10))
                        SpanErrPopup.Left = p.X
                        SpanErrPopup.Top = p.Y
                        SpanErrPopup.ShowDialog()
                    End If
                ElseIf meLpType = clsBF315Loop.LpType.LT_SSDO Then ' single sensor dissolved O
                    If _unit.OptoDOCalPhi0Cor(iDevice) = 0.0 Then
                        Dim SpanErrorPopup As New WinPopupMsg
                        SpanErrorPopup.Header = _resourceManager.GetString("R320")
                        SpanErrorPopup.Message = _resourceManager.GetString("sNeedZero")
                        SpanErrorPopup.OKButton = True
                        Dim p = btnZero.PointToScreen(New Point(-200, 10))
                        SpanErrorPopup.Left = p.X
                        SpanErrorPopup.Top = p.Y
                        SpanErrorPopup.ShowDialog()
                    Else
                        ' The pending zero phases must both lie between 50 and 65. If not, the
                        ' pending zero is cleared, so the user has to run Zero again before
                        ' another span.
                        If _unit.OptoDOCalPhi0Cor(iDevice) < 50.0 Or _unit.OptoDOCalPhi0Cor(iDevice) > 65.0 _
                           Or _unit.OptoDOCalPhi0Ref(iDevice) < 50.0 Or _unit.OptoDOCalPhi0Ref(iDevice) > 65.0 Then
                            PublicData.MsgBox("Cal zero params are out of range.")
                            btnCalP7.Tag = "Live"
                            miRefreshDelay = 5
                            _unit.OptoDOCalPhi0Cor(iDevice) = 0.0
                            btnSpan.IsChecked = False
                            mbFreeze = False
                            Exit Sub
                        End If
                        ' The current phases must both lie between 20 and 38. On failure the
                        ' pending zero is kept, so Span can be retried without zeroing again.
                        If _unit.OptoDOPhiXTb(iDevice) < 20.0 Or _unit.OptoDOPhiXTb(iDevice) > 38.0 _
                           Or _unit.OptoDOPhiXTref(iDevice) < 20.0 Or _unit.OptoDOPhiXTref(iDevice) > 38.0 Then
                            PublicData.MsgBox("Cal 100 params are out of range.")
                            btnCalP7.Tag = "Live"
                            miRefreshDelay = 5
                            btnSpan.IsChecked = False
                            mbFreeze = False
                            Exit Sub
                        End If

                        ' The pending zero and the live readings become the stored calibration
                        ' points. The same current `OptoDOTmX` reading fills both the 0 and 100
                        ' slots, and the pressure is fixed at 1013. The entered value and 3.0 are
                        ' passed to `SaveOptoDOCalData`.
                        _unit.OptoDOPhi0Tb(iDevice) = _unit.OptoDOCalPhi0Cor(iDevice)
                        _unit.OptoDOPhi0Tref(iDevice) = _unit.OptoDOCalPhi0Ref(iDevice)
                        _unit.OptoDOPhi100Tb(iDevice) = _unit.OptoDOPhiXTb(iDevice)
                        _unit.OptoDOPhi100Tref(iDevice) = _unit.OptoDOPhiXTref(iDevice)
                        _unit.OptoDOCalTb(iDevice) = _unit.OptoDOTbX(iDevice)
                        _unit.OptoDOCalTm100(iDevice) = _unit.OptoDOTmX(iDevice)
                        _unit.OptoDOCalTm0(iDevice) = _unit.OptoDOTmX(iDevice)
                        _unit.OptoDOCalPres(iDevice) = 1013
                        _unit.SaveOptoDOCalData(iOptoDOMod, iDevice, numPopup.ReturnValue, DateTime.Now, 3.0!)
                        btnCalP7.Tag = "Live"
                        miRefreshDelay = 5
                        ' Clearing the pending zero ends the two-point sequence: `btnStd` scaling
                        ' is allowed again, and the next span needs a new zero.
                        _unit.OptoDOCalPhi0Cor(iDevice) = 0.0
                    End If
                ElseIf meLpType = clsBF315Loop.LpType.LT_DGRX Then
                    ' The LT_DGRX gain is the change from the zero point in value over the change
                    ' in raw reading. With InputOffset 100, ZeroStandard 0, raw text 600 and entry
                    ' 250, the gain is (250 - 0) / (600 - 100) = 0.5.
                    Dim actualval As Single = numPopup.ReturnValue
                    Dim rawintval As Single = CType(txtRaw.Text, Single) - _unit.Loops(_selectedLoop).InputOffset
                    If rawintval <> 0 Then
                        _unit.Loops(_selectedLoop).CalSpanGain = (actualval - _unit.Loops(_selectedLoop).ZeroStandard) / rawintval
                        miRefreshDelay = 5
                    Else
                        Dim SpanErrPopup As New WinPopupMsg
                        SpanErrPopup.Header = _resourceManager.GetString("R320")
                        SpanErrPopup.Message = _resourceManager.GetString("sSpanErr")
                        SpanErrPopup.OKButton = True
                        Dim p = btnSpan.PointToScreen(New Point(-200, 10))
                        SpanErrPopup.Left = p.X
                        SpanErrPopup.Top = p.Y
                        SpanErrPopup.ShowDialog()
                    End If
                Else
                    ' Same calculation as LT_DGRX, but it uses the loop's `RawInput` instead of
                    ' the displayed raw text. It rejects a span taken at the zero reading.
                    Dim actualval As Single = numPopup.ReturnValue
                    Dim rawintval As Single = _unit.Loops(_selectedLoop).RawInput - _unit.Loops(_selectedLoop).InputOffset
                    If rawintval <> 0 Then
                        _unit.Loops(_selectedLoop).CalSpanGain = (actualval - _unit.Loops(_selectedLoop).ZeroStandard) / rawintval
                        miRefreshDelay = 5
                    Else
                        Dim SpanErrPopup As New WinPopupMsg
                        SpanErrPopup.Header = _resourceManager.GetString("R320")
                        SpanErrPopup.Message = _resourceManager.GetString("sSpanErr")
                        SpanErrPopup.OKButton = True
                        Dim p = btnSpan.PointToScreen(New Point(-200, 10))
                        SpanErrPopup.Left = p.X
                        SpanErrPopup.Top = p.Y
                        SpanErrPopup.ShowDialog()
                    End If
                End If
            End If
            mbFreeze = False
        End If
        btnSpan.IsChecked = False
    End Sub
    Private Sub Tmr_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Only the first tick after Loaded uses the short interval; from here on ticks come once a
        ' second.
        _refreshTimer.Interval = TimeSpan.FromSeconds(1.0)
        ' A delay of N skips N-1 ticks and refreshes on the Nth; for example, 5 gives four quiet
        ' ticks and a refresh on the fifth. A delay of 0 refreshes on every tick.
        If miRefreshDelay > 0 Then
            miRefreshDelay -= 1
            If miRefreshDelay <> 0 Then Exit Sub
        End If
        ' While frozen, both the display refresh and the request cycle are skipped, but
        ' `refreshAutoCal` below still runs on every tick that passes the delay.
        If Not mbFreeze Then
            RefreshCalData()
            ' The loop list is reloaded while nothing is selected, so it fills once the unit's
            ' data is available.
            If lstLoops.SelectedIndex < 0 Then RefreshLoopList()
            ' `TickCount` cycles 0 to 3. Tick 1 asks for unit and hardware configuration, tick 3
            ' for loop configuration, and ticks 0 and 2 for status. Each flag is set only if it is
            ' not already pending.
            If TickCount = 1 Then
                If Not _unit.RequestUnitCfg Then _unit.RequestUnitCfg = True
                If Not _unit.RequestHdwCfg Then _unit.RequestHdwCfg = True
            ElseIf TickCount = 3 Then
                If Not _unit.RequestLoopCfg Then _unit.RequestLoopCfg = True
            Else
                If Not _unit.RequestStatus Then _unit.RequestStatus = True
            End If
            TickCount += 1
            If TickCount >= 4 Then TickCount = 0
        End If

        refreshAutoCal()

    End Sub
    ''' <summary>
    ''' Stops polling while the panel is not shown; the Loaded handler starts the timer again.
    ''' </summary>
    Private Sub UCCalibrate_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        _refreshTimer.Stop()
    End Sub
#Region "Private C20 cal routines"
    ''' <summary>
    ''' Only for LT_DGC2 loops: it records a first pH point between 2 and 12, pairs it with the
    ''' current millivolt reading, saves it and clears ZeroStandard, the same way the DGPH zero
    ''' does. Other loop types do nothing except toggle the button.
    ''' </summary>
    Private Sub btnC2pHZero_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnC2pHZero.Click
        btnC2pHZero.IsChecked = True
        If _selectedLoop >= 0 And _selectedLoop < NUM_LOOPS Then ' MenuCalibration_Probes
            Dim iOptoDOMod As Integer = _unit.Loops(_selectedLoop).InputModule
            Dim iDevice As Integer = _unit.Loops(_selectedLoop).InputDevice
            mbFreeze = True
            Dim numPopup As New WinNum(CType(sender, FrameworkElement), False, False)
            If meLpType = clsBF315Loop.LpType.LT_DGC2 Then
                numPopup.SetExistingValue("Set Zero", txtCalP3.Text)
                numPopup.SetLimits(2.0, 12.0)
                If numPopup.ShowDialog Then
                    _unit.ProbeCalpH1(iOptoDOMod, iDevice) = numPopup.ReturnValue
                    _unit.ProbeCalmV1(iOptoDOMod, iDevice) = CType(txtRaw.Text, Single)
                    _unit.SaveProbeCalData(iOptoDOMod, iDevice, DateTime.Now)
                    _unit.Loops(_selectedLoop).ZeroStandard = 0.0!
                    miRefreshDelay = 5
                End If
            End If
            mbFreeze = False
        End If
        btnC2pHZero.IsChecked = False
    End Sub
#End Region
End Class
