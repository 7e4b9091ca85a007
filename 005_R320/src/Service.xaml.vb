' Service-panel code for one module's analog outputs, mainly pumps and an agitator, with valve
' release helpers. Operators force an output by writing an override word into
' _moduleUnit.HdwModOutOverride; writing 4294967296 (2^32) hands the output back to normal
' control. Clicks choose a mode: Fix writes a word whose low 16 bits On and Off then set, while
' Var clears the word and lets the Out dialog write a scaled percentage. RefreshPumpOverrides
' copies live output percentages and a raw status word back into the panel, and resets any pump's
' buttons when its override is already at the released value.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading

Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl

#Region "Local Methods"

#Region "  Messages Tab"


#End Region


#Region "  Valves Tab"

    ''' <summary>
    ''' Writes the release value only when the current override is below 2^32, so a word already at
    ''' or above it is left alone. Unlike the On/Off releases below, the setpoint releases touch no
    ''' buttons.
    ''' </summary>
    Private Sub ReleaseTMFC2SPOvr() ' Chemical
        If _moduleUnit.HdwModOutOverride(11, 0) < 4294967296 Then _
            _moduleUnit.HdwModOutOverride(11, 0) = 4294967296
    End Sub

    ''' <summary>
    ''' Releases the on/off override in row 3 and clears both toggle buttons so neither state stays
    ''' shown as forced.
    ''' </summary>
    Private Sub ReleaseTMFC3Ovr() ' DI
        If _moduleUnit.HdwModOutOverride(3, 2) < 4294967296 Then _
        _moduleUnit.HdwModOutOverride(3, 2) = 4294967296
        btnTMFC3On.IsChecked = False
        btnTMFC3Off.IsChecked = False
    End Sub

    Private Sub ReleaseTMFC3SPOvr() ' DI
        If _moduleUnit.HdwModOutOverride(12, 0) < 4294967296 Then _
            _moduleUnit.HdwModOutOverride(12, 0) = 4294967296
    End Sub


    ''' <summary>
    ''' Same pattern as ReleaseTMFC3Ovr, for column 1 of row 3.
    ''' </summary>
    Private Sub ReleaseTMFC4Ovr() ' Overhang Spray 1, 2 
        If _moduleUnit.HdwModOutOverride(3, 1) < 4294967296 Then _
            _moduleUnit.HdwModOutOverride(3, 1) = 4294967296
        btnTMFC4On.IsChecked = False
        btnTMFC4Off.IsChecked = False
    End Sub

    Private Sub ReleaseTMFC4SPOvr()
        If _moduleUnit.HdwModOutOverride(13, 0) < 4294967296 Then _
            _moduleUnit.HdwModOutOverride(13, 0) = 4294967296
    End Sub

    ''' <summary>
    ''' Column 0 of row 3; the If is split across lines but tests the same element it then writes.
    ''' </summary>
    Private Sub ReleaseAirOvr() ' Air
        If _moduleUnit.HdwModOutOverride(3, _
        0) < 4294967296 Then _
            _moduleUnit.HdwModOutOverride(3, 0) = 4294967296
        btnSAirOn.IsChecked = False
        btnSAirOff.IsChecked = False
    End Sub

    ''' <summary>
    ''' This on/off output sits in row 4, column 14, unlike the other on/off outputs in row 3.
    ''' </summary>
    Private Sub ReleaseTMFCOvlOvr() ' Overhang Spray 3
        If _moduleUnit.HdwModOutOverride(4, 14) < 4294967296 Then _
            _moduleUnit.HdwModOutOverride(4, 14) = 4294967296
        btnTMFC5On.IsChecked = False
        btnTMFC5Off.IsChecked = False
    End Sub

    Private Sub ReleaseTMFCOvlSPOvr() ' Overhang Spray 3
        If _moduleUnit.HdwModOutOverride(14, 0) < 4294967296 Then _
            _moduleUnit.HdwModOutOverride(14, 0) = 4294967296
    End Sub

#End Region

#Region "  Pumps Tab"

    ''' <summary>
    ''' Releases every pump row of column 0 that the pumps tab drives (2 to 7 and the agitator at 0)
    ''' and resets their buttons.
    ''' </summary>
    Private Sub ReleasePumpOverrides()
        ReleaseP1Override()
        ReleaseP2Override()
        ReleaseP3Override()
        ReleaseP4Override()
        ReleaseP5Override()
        ReleaseP6Override()
        ReleaseAgitOverride()
    End Sub

    ''' <summary>
    ''' Runs on load and is meant to be called again to resync the tab; it only reads the module,
    ''' except that it writes 2^32 for rows it finds already released.
    ''' </summary>
    Private Sub RefreshPumpOverrides()
        ' Button Contents
        btnOut1.Content = Math.Abs(_moduleUnit.HdwModOutPct(0, 2)).ToString("F1")
        ' Pumps 1 to 4 and the agitator show the magnitude, so a negative percentage
        ' (counter-clockwise) shows as a positive number.
        btnOut2.Content = Math.Abs(_moduleUnit.HdwModOutPct(0, 3)).ToString("F1")
        btnOut3.Content = Math.Abs(_moduleUnit.HdwModOutPct(0, 4)).ToString("F1")
        btnOut4.Content = Math.Abs(_moduleUnit.HdwModOutPct(0, 5)).ToString("F1")
        ' Pumps 5 and 6 show 0.0 for any negative percentage instead of its magnitude.
        If _moduleUnit.HdwModOutPct(0, 6) >= 0 Then btnOut5.Content = _moduleUnit.HdwModOutPct(0, 6).ToString("F1") Else btnOut5.Content = "0.0"
        If _moduleUnit.HdwModOutPct(0, 7) >= 0 Then btnOut6.Content = _moduleUnit.HdwModOutPct(0, 7).ToString("F1") Else btnOut6.Content = "0.0"
        btnAgOut.Content = Math.Abs(_moduleUnit.HdwModOutPct(0, 0)).ToString("F1")
        ' Override Indicators
        If btnP1Rls.IsChecked = False And _moduleUnit.HdwModOutOverride(0, 2) >= 4294967296 Then
            ' The override is at or above 2^32 but the Rls button is unchecked, meaning the output
            ' was released by something other than this button; the panel is brought in line by
            ' checking Rls and running the normal release.
            btnP1Rls.IsChecked = True
            ' Buttons may not release themselves!
            ReleaseP1Override()
        End If
        If btnP2Rls.IsChecked = False And _moduleUnit.HdwModOutOverride(0, 3) >= 4294967296 Then
            btnP2Rls.IsChecked = True
            ' Buttons may not release themselves!
            ReleaseP2Override()
        End If
        If btnP3Rls.IsChecked = False And _moduleUnit.HdwModOutOverride(0, 4) >= 4294967296 Then
            btnP3Rls.IsChecked = True
            ' Buttons may not release themselves!
            ReleaseP3Override()
        End If
        If btnP4Rls.IsChecked = False And _moduleUnit.HdwModOutOverride(0, 5) >= 4294967296 Then
            btnP4Rls.IsChecked = True
            ' Buttons may not release themselves!
            ReleaseP4Override()
        End If
        If btnP5Rls.IsChecked = False And _moduleUnit.HdwModOutOverride(0, 6) >= 4294967296 Then
            btnP5Rls.IsChecked = True
            ' Buttons may not release themselves!
            ReleaseP5Override()
        End If
        If btnP6Rls.IsChecked = False And _moduleUnit.HdwModOutOverride(0, 7) >= 4294967296 Then
            btnP6Rls.IsChecked = True
            ' Buttons may not release themselves!
            ReleaseP6Override()
        End If
        If btnAgRls.IsChecked = False And _moduleUnit.HdwModOutOverride(0, 0) >= 4294967296 Then
            btnAgRls.IsChecked = True
            ' Buttons may not release themselves!
            ReleaseAgitOverride()
        End If
        ' One raw input word packs a supply reading in its upper bits and status flags in bits 1
        ' to 4.
        Dim mtrData As Integer = CInt(_moduleUnit.HdwModRawInput(4, 4))
        ' Integer division by 256 takes the bits above the low byte, adds an offset of 120 and
        ' scales by a tenth: raw &H0C04 gives 12 + 120 = 132, shown as 13.2.
        Dim mtr24V As Single = (mtrData \ &H100 + 120) / 10
        txt24V.Text = mtr24V.ToString("F1")
        ' Each flag test relies on a nonzero And result converting to True.
        If (mtrData And 2) Then txt12V.Text = "Fault" Else txt12V.Text = "Ok"
        ' Bit 2 has the opposite sense to the other flags: set means Ok, clear means Fault.
        If (mtrData And 4) Then txtMtr.Text = "Ok" Else txtMtr.Text = "Fault"
        If (mtrData And 8) Then txtExP1.Text = "Fault" Else txtExP1.Text = "Ok"
        If (mtrData And &H10) Then txtExP2.Text = "Fault" Else txtExP2.Text = "Ok"
    End Sub

    ''' <summary>
    ''' Writes 2^32 without the below-2^32 check used by the valve releases, then clears mode,
    ''' direction and state buttons.
    ''' </summary>
    Private Sub ReleaseP1Override() ' Wash
        _moduleUnit.HdwModOutOverride(0, 2) = 4294967296
        btnFix1.IsChecked = False
        btnVar1.IsChecked = False
        btnCCW1.IsChecked = False
        imgCCW1.Source = RotCCWOff.Source
        btnClk1.IsChecked = False
        imgClk1.Source = RotClkOff.Source
        btnOn1.IsChecked = False
        btnOff1.IsChecked = False
        btnOut1.IsChecked = False
        ' On, Off and Out are disabled so nothing can be written until Fix or Var is chosen again.
        btnOn1.IsEnabled = False
        btnOff1.IsEnabled = False
        btnOut1.IsEnabled = False
    End Sub

    Private Sub ReleaseP2Override() ' AcidPrimer
        _moduleUnit.HdwModOutOverride(0, 3) = 4294967296
        btnFix2.IsChecked = False
        btnVar2.IsChecked = False
        btnCCW2.IsChecked = False
        imgCCW2.Source = RotCCWOff.Source
        btnClk2.IsChecked = False
        imgClk2.Source = RotClkOff.Source
        btnOn2.IsChecked = False
        btnOff2.IsChecked = False
        btnOut2.IsChecked = False
        btnOn2.IsEnabled = False
        btnOff2.IsEnabled = False
        btnOut2.IsEnabled = False
    End Sub

    Private Sub ReleaseP3Override() ' Source
        _moduleUnit.HdwModOutOverride(0, 4) = 4294967296
        btnFix3.IsChecked = False
        btnVar3.IsChecked = False
        btnCCW3.IsChecked = False
        imgCCW3.Source = RotCCWOff.Source
        btnClk3.IsChecked = False
        imgClk3.Source = RotClkOff.Source
        btnOn3.IsChecked = False
        btnOff3.IsChecked = False
        btnOut3.IsChecked = False
        btnOn3.IsEnabled = False
        btnOff3.IsEnabled = False
        btnOut3.IsEnabled = False
    End Sub

    Private Sub ReleaseP4Override() ' DI
        _moduleUnit.HdwModOutOverride(0, 5) = 4294967296
        btnFix4.IsChecked = False
        btnVar4.IsChecked = False
        btnCCW4.IsChecked = False
        imgCCW4.Source = RotCCWOff.Source
        btnClk4.IsChecked = False
        imgClk4.Source = RotClkOff.Source
        btnOn4.IsChecked = False
        btnOff4.IsChecked = False
        btnOut4.IsChecked = False
        btnOn4.IsEnabled = False
        btnOff4.IsEnabled = False
        btnOut4.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Pump 5 has no Fix/Var or On/Off buttons, so only direction and Out are reset;
    ''' ReleaseP6Override and ReleaseAgitOverride follow the same shape.
    ''' </summary>
    Private Sub ReleaseP5Override() ' S Degr
        _moduleUnit.HdwModOutOverride(0, 6) = 4294967296
        btnCCW5.IsChecked = False
        imgCCW5.Source = RotCCWOff.Source
        btnClk5.IsChecked = False
        imgClk5.Source = RotClkOff.Source
        btnOut5.IsChecked = False
    End Sub

    Private Sub ReleaseP6Override() '  R Degr
        _moduleUnit.HdwModOutOverride(0, 7) = 4294967296
        btnCCW6.IsChecked = False
        imgCCW6.Source = RotCCWOff.Source
        btnClk6.IsChecked = False
        imgClk6.Source = RotClkOff.Source
        btnOut6.IsChecked = False
    End Sub

    Private Sub ReleaseAgitOverride() ' Agitator
        _moduleUnit.HdwModOutOverride(0, 0) = 4294967296
        btnAgCCW.IsChecked = False
        imgAgCCW.Source = RotCCWOff.Source
        btnAgClk.IsChecked = False
        imgAgClk.Source = RotClkOff.Source
        btnAgOut.IsChecked = False
    End Sub

#End Region

#End Region


#Region "Event Handlers"

#Region "  User Control"

    ''' <summary>
    ''' mbFirstRead is set and the third analog output's button, label and release button are hidden
    ''' before the first refresh fills the pump tab.
    ''' </summary>
    Private Sub UCService_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ShowPumpsTab()
        mbFirstRead = True
        btnAnOut3.Visibility = Visibility.Hidden
        lblAnOut3.Visibility = Visibility.Hidden
        btnRAnOut3.Visibility = Visibility.Hidden
        RefreshPumpOverrides()
    End Sub

#End Region

#Region "  Valves Tab"


#End Region

#Region "  Pumps Tab"

    ''' <summary>
    ''' Fix mode: the word 655360000 is 10000 × 65536, so its low 16 bits are zero until On sets
    ''' them. Out is disabled and On/Off enabled, the reverse of Var.
    ''' </summary>
    Private Sub btnFix1_Click(sender As Object, e As RoutedEventArgs) Handles btnFix1.Click
        If btnFix1.IsChecked = True Then
            _moduleUnit.HdwModOutOverride(0, 2) = 655360000
            btnP1Rls.IsChecked = False
            btnVar1.IsChecked = False
            btnOut1.IsChecked = False
            btnOut1.IsEnabled = False
            btnOff1.IsEnabled = True
            btnOn1.IsEnabled = True
        Else
            ' A click that unchecks an already checked mode button is undone, so these toggles act
            ' like option buttons that can only be left by choosing another.
            btnFix1.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Checking Rls releases pump 1; clicking it while checked only re-checks it, so release is
    ''' undone only by choosing another mode.
    ''' </summary>
    Private Sub btnP1Rls_Click(sender As Object, e As RoutedEventArgs) Handles btnP1Rls.Click
        If btnP1Rls.IsChecked = True Then
            ReleaseP1Override()
        Else
            btnP1Rls.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Var mode clears the override to 0 so a value left by a previous Fix/On cannot persist, and
    ''' swaps the enabled buttons so only Out can set the output.
    ''' </summary>
    Private Sub btnVar1_Click(sender As Object, e As RoutedEventArgs) Handles btnVar1.Click
        If btnVar1.IsChecked = True Then
            ' clear output value in case already set by Out overlay
            _moduleUnit.HdwModOutOverride(0, 2) = 0
            btnP1Rls.IsChecked = False
            btnFix1.IsChecked = False
            btnOn1.IsChecked = False
            btnOff1.IsChecked = False
            btnOn1.IsEnabled = False
            btnOff1.IsEnabled = False
            btnOut1.IsEnabled = True
        Else
            btnVar1.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' On picks clockwise when no direction is chosen, so a direction is set before the word is
    ''' written.
    ''' </summary>
    Private Sub btnOn1_Click(sender As Object, e As RoutedEventArgs) Handles btnOn1.Click
        If btnOn1.IsChecked = True Then
            If btnClk1.IsChecked = False And btnCCW1.IsChecked = False Then
                btnClk1.IsChecked = True
                imgClk1.Source = RotClkOn.Source
            End If
            ' The two words differ only in the low 16 bits: 655370000 has 10000 there and
            ' 655415536 has 55536, which is 65536 − 10000, the same negation the Clk and CCW
            ' handlers apply.
            If btnClk1.IsChecked = True Then _moduleUnit.HdwModOutOverride(0, 2) = 655370000 Else _moduleUnit.HdwModOutOverride(0, 2) = 655415536
            btnP1Rls.IsChecked = False
            btnOff1.IsChecked = False
        Else
            btnOn1.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Off writes 0, clearing the whole word rather than restoring the Fix value 655360000; On
    ''' writes a complete word again.
    ''' </summary>
    Private Sub btnOff1_Click(sender As Object, e As RoutedEventArgs) Handles btnOff1.Click
        If btnOff1.IsChecked = True Then
            _moduleUnit.HdwModOutOverride(0, 2) = 0
            btnP1Rls.IsChecked = False
            btnOn1.IsChecked = False
        Else
            btnOff1.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Switching direction rewrites only the low 16 bits of the current override so the magnitude
    ''' is kept.
    ''' </summary>
    Private Sub btnClk1_Click(sender As Object, e As RoutedEventArgs) Handles btnClk1.Click
        If btnClk1.IsChecked = True Then
            Dim lTmp As Long = _moduleUnit.HdwModOutOverride(0, 2)
            ' The low 16 bits are read as a signed magnitude: 32768 or more counts as
            ' counter-clockwise.
            Dim iTmp As Integer = CInt(lTmp And 65535L)
            ' A counter-clockwise value is negated back: 55536 becomes 65536 − 55536 = 10000.
            If iTmp >= 32768 Then iTmp = 65536 - iTmp
            ' The mask 4294967296 − 65536 keeps bits 16 to 31 and drops bit 32 and above, so a
            ' word holding 2^32 becomes 0 here. Example: 655415536 keeps 655360000 and adds 10000,
            ' giving 655370000.
            _moduleUnit.HdwModOutOverride(0, 2) = (lTmp And (4294967296 - 65536L)) + iTmp
            btnP1Rls.IsChecked = False
            btnCCW1.IsChecked = False
            imgCCW1.Source = RotCCWOff.Source
            imgClk1.Source = RotClkOn.Source
        Else
            btnClk1.IsChecked = True
        End If
    End Sub

    Private Sub btnCCW1_Click(sender As Object, e As RoutedEventArgs) Handles btnCCW1.Click
        If btnCCW1.IsChecked = True Then
            Dim lTmp As Long = _moduleUnit.HdwModOutOverride(0, 2)
            Dim iTmp As Integer = CInt(lTmp And 65535L)
            ' The iTmp > 0 test keeps 0 at 0; 65536 − 0 would carry into bit 16 and alter the
            ' upper half.
            If iTmp < 32768 And iTmp > 0 Then iTmp = 65536 - iTmp
            ' Example: 655370000 has low bits 10000, which become 55536, giving 655415536.
            _moduleUnit.HdwModOutOverride(0, 2) = (lTmp And (4294967296 - 65536L)) + iTmp
            btnP1Rls.IsChecked = False
            btnClk1.IsChecked = False
            imgCCW1.Source = RotCCWOn.Source
            imgClk1.Source = RotClkOff.Source
        Else
            btnCCW1.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Out is opened for Var-mode pumps; _refreshTimer is stopped for the duration of the modal
    ''' dialog and restarted at the end whether or not a value was accepted.
    ''' </summary>
    Private Sub btnOut1_Click(sender As Object, e As RoutedEventArgs) Handles btnOut1.Click
        Dim iTmp As Integer, wTmp As WinNum
        ' The timer is stopped first so no tick happens while the button content and override are
        ' being changed.
        _refreshTimer.Stop()
        btnOut1.IsChecked = True
        btnP1Rls.IsChecked = False
        If btnClk1.IsChecked = False And btnCCW1.IsChecked = False Then
            btnClk1.IsChecked = True
            imgClk1.Source = RotClkOn.Source
        End If
        ' WinNum gets the current button text as its starting value and is limited to 0 to 100
        ' percent.
        wTmp = New WinNum(sender, False, False)
        wTmp.SetExistingValue("Override Output %", btnOut1.Content)
        wTmp.SetLimits(0, 100)
        ' A cancelled dialog leaves both the button text and the override as they were.
        If wTmp.ShowDialog = True Then
            btnOut1.Content = wTmp.ReturnValue.ToString("F1")
            ' The override is only written in Var mode; in Fix mode the dialog result only changes
            ' the button text.
            If btnVar1.IsChecked = True Then
                ' The percentage is scaled by 16, so 0 to 100 gives 0 to 1600; 50.0 gives 800.
                iTmp = CInt(16 * CSng(btnOut1.Content))
                If btnClk1.IsChecked = True Then
                    _moduleUnit.HdwModOutOverride(0, 2) = iTmp
                Else
                    ' Counter-clockwise stores the 16-bit negation: 800 becomes 64736, and 0 stays
                    ' 0 because the And drops the carry from 65536.
                    _moduleUnit.HdwModOutOverride(0, 2) = (65536 - iTmp) And 65535
                End If
            End If
        End If
        ' Out acts as a momentary button: it is shown checked only while the dialog is open.
        btnOut1.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Same Fix handling as pump 1, applied to row 3 of column 0; btnFix3 and btnFix4 use rows 4
    ''' and 5.
    ''' </summary>
    Private Sub btnFix2_Click(sender As Object, e As RoutedEventArgs) Handles btnFix2.Click
        If btnFix2.IsChecked = True Then
            _moduleUnit.HdwModOutOverride(0, 3) = 655360000
            btnP2Rls.IsChecked = False
            btnVar2.IsChecked = False
            btnOut2.IsChecked = False
            btnOut2.IsEnabled = False
            btnOff2.IsEnabled = True
            btnOn2.IsEnabled = True
        Else
            btnFix2.IsChecked = True
        End If
    End Sub

    Private Sub btnFix3_Click(sender As Object, e As RoutedEventArgs) Handles btnFix3.Click
        If btnFix3.IsChecked = True Then
            _moduleUnit.HdwModOutOverride(0, 4) = 655360000
            btnP3Rls.IsChecked = False
            btnVar3.IsChecked = False
            btnOut3.IsChecked = False
            btnOut3.IsEnabled = False
            btnOff3.IsEnabled = True
            btnOn3.IsEnabled = True
        Else
            btnFix3.IsChecked = True
        End If
    End Sub

    Private Sub btnFix4_Click(sender As Object, e As RoutedEventArgs) Handles btnFix4.Click
        If btnFix4.IsChecked = True Then
            _moduleUnit.HdwModOutOverride(0, 5) = 655360000
            btnP4Rls.IsChecked = False
            btnVar4.IsChecked = False
            btnOut4.IsChecked = False
            btnOut4.IsEnabled = False
            btnOff4.IsEnabled = True
            btnOn4.IsEnabled = True
        Else
            btnFix4.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same Var handling as pump 1, for row 3; btnVar3 and btnVar4 use rows 4 and 5.
    ''' </summary>
    Private Sub btnVar2_Click(sender As Object, e As RoutedEventArgs) Handles btnVar2.Click
        If btnVar2.IsChecked = True Then
            ' clear output value in case already set by Out overlay
            _moduleUnit.HdwModOutOverride(0, 3) = 0
            btnP2Rls.IsChecked = False
            btnFix2.IsChecked = False
            btnOn2.IsChecked = False
            btnOff2.IsChecked = False
            btnOn2.IsEnabled = False
            btnOff2.IsEnabled = False
            btnOut2.IsEnabled = True
        Else
            btnVar2.IsChecked = True
        End If
    End Sub

    Private Sub btnVar3_Click(sender As Object, e As RoutedEventArgs) Handles btnVar3.Click
        If btnVar3.IsChecked = True Then
            ' clear output value in case already set by Out overlay
            _moduleUnit.HdwModOutOverride(0, 4) = 0
            btnP3Rls.IsChecked = False
            btnFix3.IsChecked = False
            btnOn3.IsChecked = False
            btnOff3.IsChecked = False
            btnOn3.IsEnabled = False
            btnOff3.IsEnabled = False
            btnOut3.IsEnabled = True
        Else
            btnVar3.IsChecked = True
        End If
    End Sub

    Private Sub btnVar4_Click(sender As Object, e As RoutedEventArgs) Handles btnVar4.Click
        If btnVar4.IsChecked = True Then
            ' clear output value in case already set by Out overlay
            _moduleUnit.HdwModOutOverride(0, 5) = 0
            btnP4Rls.IsChecked = False
            btnFix4.IsChecked = False
            btnOn4.IsChecked = False
            btnOff4.IsChecked = False
            btnOn4.IsEnabled = False
            btnOff4.IsEnabled = False
            btnOut4.IsEnabled = True
        Else
            btnVar4.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Release buttons for pumps 2 to 6 and the agitator follow the pump 1 pattern, each calling
    ''' its own release method.
    ''' </summary>
    Private Sub btnP2Rls_Click(sender As Object, e As RoutedEventArgs) Handles btnP2Rls.Click
        If btnP2Rls.IsChecked = True Then
            ReleaseP2Override()
        Else
            btnP2Rls.IsChecked = True
        End If
    End Sub

    Private Sub btnP3Rls_Click(sender As Object, e As RoutedEventArgs) Handles btnP3Rls.Click
        If btnP3Rls.IsChecked = True Then
            ReleaseP3Override()
        Else
            btnP3Rls.IsChecked = True
        End If
    End Sub

    Private Sub btnP4Rls_Click(sender As Object, e As RoutedEventArgs) Handles btnP4Rls.Click
        If btnP4Rls.IsChecked = True Then
            ReleaseP4Override()
        Else
            btnP4Rls.IsChecked = True
        End If
    End Sub

    Private Sub btnP5Rls_Click(sender As Object, e As RoutedEventArgs) Handles btnP5Rls.Click
        If btnP5Rls.IsChecked = True Then
            ReleaseP5Override()
        Else
            btnP5Rls.IsChecked = True
        End If
    End Sub

    Private Sub btnP6Rls_Click(sender As Object, e As RoutedEventArgs) Handles btnP6Rls.Click
        If btnP6Rls.IsChecked = True Then
            ReleaseP6Override()
        Else
            btnP6Rls.IsChecked = True
        End If
    End Sub

    Private Sub btnAgRls_Click(sender As Object, e As RoutedEventArgs) Handles btnAgRls.Click
        If btnAgRls.IsChecked = True Then
            ReleaseAgitOverride()
        Else
            btnAgRls.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same On handling as pump 1, writing to row 3 with the same direction words.
    ''' </summary>
    Private Sub btnOn2_Click(sender As Object, e As RoutedEventArgs) Handles btnOn2.Click
        If btnOn2.IsChecked = True Then
            If btnClk2.IsChecked = False And btnCCW2.IsChecked = False Then
                btnClk2.IsChecked = True
                imgClk2.Source = RotClkOn.Source
            End If
            If btnClk2.IsChecked = True Then _moduleUnit.HdwModOutOverride(0, 3) = 655370000 Else _moduleUnit.HdwModOutOverride(0, 3) = 655415536
            btnP2Rls.IsChecked = False
            btnOff2.IsChecked = False
        Else
            btnOn2.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same On handling as pump 1, writing to row 4.
    ''' </summary>
    Private Sub btnOn3_Click(sender As Object, e As RoutedEventArgs) Handles btnOn3.Click
        If btnOn3.IsChecked = True Then
            If btnClk3.IsChecked = False And btnCCW3.IsChecked = False Then
                btnClk3.IsChecked = True
                imgClk3.Source = RotClkOn.Source
            End If
            If btnClk3.IsChecked = True Then _moduleUnit.HdwModOutOverride(0, 4) = 655370000 Else _moduleUnit.HdwModOutOverride(0, 4) = 655415536
            btnP3Rls.IsChecked = False
            btnOff3.IsChecked = False
        Else
            btnOn3.IsChecked = True
        End If
    End Sub


#End Region


#End Region

End Class
