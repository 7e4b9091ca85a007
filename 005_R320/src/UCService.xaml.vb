' Implements the click handlers of a WPF service panel that let an operator force hardware module
' outputs, gas selections and heater settings through the shared _moduleUnit object. The toggle
' buttons form groups such as On/Off/Release, where pressing one member writes or releases an
' override and unchecks its siblings. Numeric buttons pause _refreshTimer, open a WinNum dialog
' seeded with the button's current text, and on confirm write the value to
' _moduleUnit.HdwModOutOverride(module, channel) or to a unit property before restarting the
' timer. The four tab buttons show one panel at a time and refresh that panel's override display.
Option Explicit On
Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Forces digital output 17 to its Off state and makes Off the selected member of its
    ''' On/Off/Release group.
    ''' </summary>
    Private Sub btnOffOut17_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOffOut17.Click
        ' WPF toggles IsChecked before Click is raised, so True here means the button has just
        ' been pressed from an unchecked state.
        If btnOffOut17.IsChecked Then
            ' Clearing the Release and On buttons keeps exactly one button of the group checked.
            btnROut17.IsChecked = False
            btnOnOut17.IsChecked = False
            ' The trailing & makes this a Long literal, and the trailing comment gives its decimal
            ' value; the same value is written by all four Off handlers.
            Dim lVal As Long = &H7D00000&  '131072000
            ' Outputs 17 to 20 sit on module 4 at channels 9 to 12, so the channel is the output
            ' number minus 8; output 17 gives 17 - 8 = 9.
            _moduleUnit.HdwModOutOverride(4, 9) = lVal
        Else
            ' The user clicked the button that was already selected and WPF has unchecked it;
            ' re-checking it keeps the group from ending up with nothing selected, and no override
            ' is written again.
            btnOffOut17.IsChecked = True
        End If
    End Sub

    Private Sub btnOffOut18_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOffOut18.Click
        If btnOffOut18.IsChecked Then
            btnROut18.IsChecked = False
            btnOnOut18.IsChecked = False
            Dim lVal As Long = &H7D00000&  '131072000
            ' Output 18 gives 18 - 8 = 10 on module 4.
            _moduleUnit.HdwModOutOverride(4, 10) = lVal
        Else
            btnOffOut18.IsChecked = True
        End If
    End Sub

    Private Sub btnOffOut19_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOffOut19.Click
        If btnOffOut19.IsChecked Then
            btnROut19.IsChecked = False
            btnOnOut19.IsChecked = False
            Dim lVal As Long = &H7D00000&  '131072000
            _moduleUnit.HdwModOutOverride(4, 11) = lVal
        Else
            btnOffOut19.IsChecked = True
        End If
    End Sub

    Private Sub btnOffOut20_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOffOut20.Click
        If btnOffOut20.IsChecked Then
            btnROut20.IsChecked = False
            btnOnOut20.IsChecked = False
            Dim lVal As Long = &H7D00000&  '131072000
            ' Output 20 gives 20 - 8 = 12, the last channel written by this group.
            _moduleUnit.HdwModOutOverride(4, 12) = lVal
        Else
            btnOffOut20.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Release button of the overlay gas group; it follows the same re-check pattern as the Off
    ''' buttons.
    ''' </summary>
    Private Sub btnOvlR_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOvlR.Click
        If btnOvlR.IsChecked Then
            ReleaseOvlyOverride()
        Else
            btnOvlR.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Each overlay gas button passes a fixed code to OverrideOvlyGas: 0 Off, 1 Air, 2 O2, 3 N2 and
    ''' 4 CO2, as the inline comments state.
    ''' </summary>
    Private Sub btnOvAir_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOvAir.Click
        If btnOvAir.IsChecked Then
            OverrideOvlyGas(1) '1 => Air
        Else
            btnOvAir.IsChecked = True
        End If
    End Sub

    Private Sub btnOvO2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOvO2.Click
        If btnOvO2.IsChecked Then
            OverrideOvlyGas(2) '2 => O2
        Else
            btnOvO2.IsChecked = True
        End If
    End Sub

    Private Sub btnOvN2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOvN2.Click
        If btnOvN2.IsChecked Then
            OverrideOvlyGas(3) '3 => N2
        Else
            btnOvN2.IsChecked = True
        End If
    End Sub

    Private Sub btnOvCO2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOvCO2.Click
        If btnOvCO2.IsChecked Then
            OverrideOvlyGas(4) '4 => CO2
        Else
            btnOvCO2.IsChecked = True
        End If
    End Sub

    Private Sub btnOvOff_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOvOff.Click
        If btnOvOff.IsChecked Then
            OverrideOvlyGas(0) 'Off
        Else
            btnOvOff.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Sets a percentage override for TMFC1 on module 10, channel 0. The value is typed into a
    ''' WinNum dialog limited to 0 to 100 and shown on the button with one decimal. For example,
    ''' 42.5 becomes the text "42.5", and CInt rounds that to even, so 42 is written, while 43.5
    ''' writes 44 and 37.2 writes 37.
    ''' </summary>
    Private Sub btnTMFC1SP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC1SP.Click
        Dim iVal As Integer
        ' Cast to FrameworkElement so WinNum receives the clicked element, which it is constructed
        ' with.
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        ' The timer is paused for the whole time the modal dialog is open and restarted below on
        ' both the confirm and cancel paths, so refresh ticks do not run while the edit is in
        ' progress.
        _refreshTimer.Stop()
        ' The button is highlighted while its dialog is open, and the Release button is cleared
        ' because a new override is about to replace it.
        btnTMFC1SP.IsChecked = True
        btnTMFC1R.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        ' The button's current Content is the starting value, so the dialog opens on the last
        ' value shown.
        NumVal.SetExistingValue("Override Output %", btnTMFC1SP.Content)
        NumVal.SetLimits(0, 100)
        ' ShowDialog returns a nullable Boolean; a cancel or a Nothing result skips the write and
        ' leaves the button text unchanged.
        If NumVal.ShowDialog = True Then
            btnTMFC1SP.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            ' The integer comes from parsing the formatted text, not from ReturnValue, so the
            ' written value is the displayed one-decimal value rounded to a whole percent.
            iVal = CInt(btnTMFC1SP.Content)
            _moduleUnit.HdwModOutOverride(10, 0) = iVal
        End If
        ' The button is not left checked after the edit; the override state is shown by the
        ' Release button no longer being checked.
        btnTMFC1SP.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Same flow as TMFC1. TMFC n writes module 9 + n, channel 0, so TMFC2 writes module 11 and
    ''' TMFC5 writes module 14.
    ''' </summary>
    Private Sub btnTMFC2SP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC2SP.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnTMFC2SP.IsChecked = True
        btnTMFC2R.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnTMFC2SP.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnTMFC2SP.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnTMFC2SP.Content)
            _moduleUnit.HdwModOutOverride(11, 0) = iVal
        End If
        btnTMFC2SP.IsChecked = False
        _refreshTimer.Start()
    End Sub

    Private Sub btnTMFC3SP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC3SP.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnTMFC3SP.IsChecked = True
        btnTMFC3R.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnTMFC3SP.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnTMFC3SP.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnTMFC3SP.Content)
            _moduleUnit.HdwModOutOverride(12, 0) = iVal
        End If
        btnTMFC3SP.IsChecked = False
        _refreshTimer.Start()
    End Sub

    Private Sub btnTMFC4SP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC4SP.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnTMFC4SP.IsChecked = True
        btnTMFC4R.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnTMFC4SP.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnTMFC4SP.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnTMFC4SP.Content)
            _moduleUnit.HdwModOutOverride(13, 0) = iVal
        End If
        btnTMFC4SP.IsChecked = False
        _refreshTimer.Start()
    End Sub

    Private Sub btnTMFC5SP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC5SP.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnTMFC5SP.IsChecked = True
        btnTMFC5R.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnTMFC5SP.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnTMFC5SP.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnTMFC5SP.Content)
            _moduleUnit.HdwModOutOverride(14, 0) = iVal
        End If
        btnTMFC5SP.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Releases both the TMFC1 on/off override and its percentage override in one click, so the
    ''' controller gets back both kinds of output.
    ''' </summary>
    Private Sub btnTMFC1R_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC1R.Click
        If btnTMFC1R.IsChecked Then
            ReleaseTMFC1Ovr()
            ReleaseTMFC1SPOvr()
        Else
            btnTMFC1R.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' With a single TMFC configured, the TMFC2 to TMFC4 button groups operate the sparge gas
    ''' selection. Their Release button then drops the sparge override instead of the per-controller
    ''' overrides.
    ''' </summary>
    Private Sub btnTMFC2R_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC2R.Click
        If btnTMFC2R.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                ReleaseSpargeOverride()
            Else
                ReleaseTMFC2Ovr()
                ReleaseTMFC2SPOvr()
            End If
        Else
            btnTMFC2R.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC3R_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC3R.Click
        If btnTMFC3R.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                ReleaseSpargeOverride()
            Else
                ReleaseTMFC3Ovr()
                ReleaseTMFC3SPOvr()
            End If
        Else
            btnTMFC3R.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC4R_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC4R.Click
        If btnTMFC4R.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                ReleaseSpargeOverride()
            Else
                ReleaseTMFC4Ovr()
                ReleaseTMFC4SPOvr()
            End If
        Else
            btnTMFC4R.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' TMFC5 is released through the overlay TMFC routines and has no NumTMFCs branch, so it
    ''' behaves the same for every TMFC count.
    ''' </summary>
    Private Sub btnTMFC5R_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC5R.Click
        If btnTMFC5R.IsChecked Then
            ReleaseTMFCOvlOvr()
            ReleaseTMFCOvlSPOvr()
        Else
            btnTMFC5R.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Release buttons of analog outputs 0 to 3 undo the override set by the matching btnAnOut
    ''' handler, and each handler unchecks its release button.
    ''' </summary>
    Private Sub btnRAnOut0_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRAnOut0.Click
        If btnRAnOut0.IsChecked Then
            ReleaseAnOut0()
        Else
            btnRAnOut0.IsChecked = True
        End If
    End Sub

    Private Sub btnRAnOut1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRAnOut1.Click
        If btnRAnOut1.IsChecked Then
            ReleaseAnOut1()
        Else
            btnRAnOut1.IsChecked = True
        End If
    End Sub

    Private Sub btnRAnOut2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRAnOut2.Click
        If btnRAnOut2.IsChecked Then
            ReleaseAnOut2()
        Else
            btnRAnOut2.IsChecked = True
        End If
    End Sub

    Private Sub btnRAnOut3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRAnOut3.Click
        If btnRAnOut3.IsChecked Then
            ReleaseAnOut3()
        Else
            btnRAnOut3.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' The Handles clause, not the method name, ties this handler to LevelOutputRangeButton1, which
    ''' is the release button of level output 1.
    ''' </summary>
    Private Sub btnRLvlOut1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LevelOutputRangeButton1.Click
        If LevelOutputRangeButton1.IsChecked Then
            ReleaseLvlOut1()
        Else
            LevelOutputRangeButton1.IsChecked = True
        End If
    End Sub

    Private Sub btnRLvlOut2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LevelOutputRangeButton2.Click
        If LevelOutputRangeButton2.IsChecked Then
            ReleaseLvlOut2()
        Else
            LevelOutputRangeButton2.IsChecked = True
        End If
    End Sub

    Private Sub btnRLvlOut3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LevelOutputRangeButton3.Click
        If LevelOutputRangeButton3.IsChecked Then
            ReleaseLvlOut3()
        Else
            LevelOutputRangeButton3.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Analog outputs 0 to 3 are overridden on module 5, and the channel equals the output number.
    ''' The flow and the rounding are the same as for the TMFC percentage buttons.
    ''' </summary>
    Private Sub btnAnOut0_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAnOut0.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnAnOut0.IsChecked = True
        btnRAnOut0.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnAnOut0.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnAnOut0.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnAnOut0.Content)
            _moduleUnit.HdwModOutOverride(5, 0) = iVal
        End If
        btnAnOut0.IsChecked = False
        _refreshTimer.Start()
    End Sub

    Private Sub btnAnOut1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAnOut1.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnAnOut1.IsChecked = True
        btnRAnOut1.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnAnOut1.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnAnOut1.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnAnOut1.Content)
            _moduleUnit.HdwModOutOverride(5, 1) = iVal
        End If
        btnAnOut1.IsChecked = False
        _refreshTimer.Start()
    End Sub

    Private Sub btnAnOut2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAnOut2.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnAnOut2.IsChecked = True
        btnRAnOut2.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnAnOut2.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnAnOut2.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnAnOut2.Content)
            _moduleUnit.HdwModOutOverride(5, 2) = iVal
        End If
        btnAnOut2.IsChecked = False
        _refreshTimer.Start()
    End Sub

    Private Sub btnAnOut3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAnOut3.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnAnOut3.IsChecked = True
        btnRAnOut3.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnAnOut3.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnAnOut3.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnAnOut3.Content)
            _moduleUnit.HdwModOutOverride(5, 3) = iVal
        End If
        btnAnOut3.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Level outputs 1 to 3 are overridden on module 2 at channels 0 to 2, so the channel is the
    ''' output number minus 1. The matching LevelOutputRangeButton is cleared as its release button.
    ''' </summary>
    Private Sub btnlvlOut1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnlvlOut1.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnlvlOut1.IsChecked = True
        LevelOutputRangeButton1.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnlvlOut1.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnlvlOut1.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnlvlOut1.Content)
            _moduleUnit.HdwModOutOverride(2, 0) = iVal
        End If
        btnlvlOut1.IsChecked = False
        _refreshTimer.Start()
    End Sub

    Private Sub btnlvlOut2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnlvlOut2.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnlvlOut2.IsChecked = True
        LevelOutputRangeButton2.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnlvlOut2.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnlvlOut2.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnlvlOut2.Content)
            _moduleUnit.HdwModOutOverride(2, 1) = iVal
        End If
        btnlvlOut2.IsChecked = False
        _refreshTimer.Start()
    End Sub

    Private Sub btnlvlOut3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnlvlOut3.Click
        Dim iVal As Integer
        Dim mySender As Windows.FrameworkElement = CType(sender, Windows.FrameworkElement)

        _refreshTimer.Stop()
        btnlvlOut3.IsChecked = True
        LevelOutputRangeButton3.IsChecked = False

        Dim NumVal As New WinNum(mySender, False, False)
        NumVal.SetExistingValue("Override Output %", btnlvlOut3.Content)
        NumVal.SetLimits(0, 100)
        If NumVal.ShowDialog = True Then
            btnlvlOut3.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            iVal = CInt(btnlvlOut3.Content)
            _moduleUnit.HdwModOutOverride(2, 2) = iVal
        End If
        btnlvlOut3.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops periodic refresh when the panel leaves the visual tree, so timer ticks no longer act
    ''' on a panel that is not displayed.
    ''' </summary>
    Private Sub UCService_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        _refreshTimer.Stop()
    End Sub

    Private Sub tabPumps_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tabPumps.Click
        ShowPumpsTab()
    End Sub

    ''' <summary>
    ''' Used by the pumps tab click and kept as its own method so the same tab switch can be invoked
    ''' without a click event.
    ''' </summary>
    Private Sub ShowPumpsTab()
        tabAnOut.IsChecked = False
        tabDigOut.IsChecked = False
        tabGas.IsChecked = False
        tabPumps.IsChecked = True
        ' Hidden keeps each panel's layout space, which differs from Collapsed, so switching tabs
        ' does not reflow the surrounding layout.
        pnlAnOut.Visibility = Windows.Visibility.Hidden
        pnlDigOut.Visibility = Windows.Visibility.Hidden
        pnlGasMix.Visibility = Windows.Visibility.Hidden
        pnlPumps.Visibility = Windows.Visibility.Visible

        ' Only the newly shown panel has its override indicators refreshed; the hidden panels are
        ' left as they were.
        RefreshPumpOverrides()
    End Sub

    ''' <summary>
    ''' Same tab pattern as ShowPumpsTab: the other three tab buttons are cleared, only the gas mix
    ''' panel is made visible, and its overrides are refreshed.
    ''' </summary>
    Private Sub tabGas_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tabGas.Click
        tabAnOut.IsChecked = False
        tabDigOut.IsChecked = False
        tabPumps.IsChecked = False
        tabGas.IsChecked = True
        pnlAnOut.Visibility = Windows.Visibility.Hidden
        pnlDigOut.Visibility = Windows.Visibility.Hidden
        pnlPumps.Visibility = Windows.Visibility.Hidden
        pnlGasMix.Visibility = Windows.Visibility.Visible

        RefreshGasOvr()
    End Sub

    ''' <summary>
    ''' Selects the digital output tab in the same way and refreshes the digital override
    ''' indicators.
    ''' </summary>
    Private Sub tabDigOut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tabDigOut.Click
        tabAnOut.IsChecked = False
        tabPumps.IsChecked = False
        tabGas.IsChecked = False
        tabDigOut.IsChecked = True
        pnlAnOut.Visibility = Windows.Visibility.Hidden
        pnlPumps.Visibility = Windows.Visibility.Hidden
        pnlGasMix.Visibility = Windows.Visibility.Hidden
        pnlDigOut.Visibility = Windows.Visibility.Visible

        RefreshDOutOverrides()
    End Sub

    ''' <summary>
    ''' Selects the analog output tab in the same way and refreshes the analog override indicators.
    ''' </summary>
    Private Sub tabAnOut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles tabAnOut.Click
        tabPumps.IsChecked = False
        tabDigOut.IsChecked = False
        tabGas.IsChecked = False
        tabAnOut.IsChecked = True
        pnlPumps.Visibility = Windows.Visibility.Hidden
        pnlDigOut.Visibility = Windows.Visibility.Hidden
        pnlGasMix.Visibility = Windows.Visibility.Hidden
        pnlAnOut.Visibility = Windows.Visibility.Visible

        RefreshAnOutOvr()
    End Sub

    ''' <summary>
    ''' The TMFC1 On/Off buttons always call OverrideTMFC1 and have no single-TMFC branch, unlike
    ''' TMFC2 to TMFC4.
    ''' </summary>
    Private Sub btnTMFC1On_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC1On.Click
        If btnTMFC1On.IsChecked Then
            OverrideTMFC1(True)
        Else
            btnTMFC1On.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC1Off_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC1Off.Click
        If btnTMFC1Off.IsChecked Then
            OverrideTMFC1(False)
        Else
            btnTMFC1Off.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' With one TMFC, releasing the sparge air group releases the whole sparge gas override;
    ''' otherwise only the air override is released.
    ''' </summary>
    Private Sub btnSAirR_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSAirR.Click
        If btnSAirR.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                ReleaseSpargeOverride()
            Else
                ReleaseAirOvr()
            End If
        Else
            btnSAirR.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' With one TMFC, each On button selects a sparge gas by code: the air group passes 1, TMFC2
    ''' passes 4, TMFC3 passes 3 and TMFC4 passes 2, while every Off button passes 0. With more than
    ''' one TMFC, these buttons switch their own output on or off instead.
    ''' </summary>
    Private Sub btnSAirOn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSAirOn.Click
        If btnSAirOn.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                OverrideSpargeGas(1) 'Air
            Else
                OverrideSAir(True)
            End If
        Else
            btnSAirOn.IsChecked = True
        End If
    End Sub

    Private Sub btnSAirOff_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSAirOff.Click
        If btnSAirOff.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                ' Code 0 is passed by every Off button in single-TMFC mode, whichever group it
                ' belongs to.
                OverrideSpargeGas(0) 'N2
            Else
                OverrideSAir(False)
            End If
        Else
            btnSAirOff.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC2On_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC2On.Click
        If btnTMFC2On.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                OverrideSpargeGas(4) 'CO2
            Else
                OverrideTMFC2(True)
            End If
        Else
            btnTMFC2On.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC2Off_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC2Off.Click
        If btnTMFC2Off.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                OverrideSpargeGas(0) 'N2
            Else
                OverrideTMFC2(False)
            End If
        Else
            btnTMFC2Off.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC3On_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC3On.Click
        If btnTMFC3On.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                OverrideSpargeGas(3) 'O2
            Else
                OverrideTMFC3(True)
            End If
        Else
            btnTMFC3On.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC3Off_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC3Off.Click
        If btnTMFC3Off.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                OverrideSpargeGas(0) 'N2
            Else
                OverrideTMFC3(False)
            End If
        Else
            btnTMFC3Off.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC4On_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC4On.Click
        If btnTMFC4On.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                ' In single-TMFC mode, TMFC4 On passes code 2 to OverrideSpargeGas.
                OverrideSpargeGas(2)
            Else
                OverrideTMFC4(True)
            End If
        Else
            btnTMFC4On.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC4Off_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC4Off.Click
        If btnTMFC4Off.IsChecked Then
            If _moduleUnit.NumTMFCs = 1 Then
                OverrideSpargeGas(0) 'N2
            Else
                OverrideTMFC4(False)
            End If
        Else
            btnTMFC4Off.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' The TMFC5 On/Off buttons call OverrideTMFC5 directly in every configuration.
    ''' </summary>
    Private Sub btnTMFC5On_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC5On.Click
        If btnTMFC5On.IsChecked Then
            OverrideTMFC5(True)
        Else
            btnTMFC5On.IsChecked = True
        End If
    End Sub

    Private Sub btnTMFC5Off_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFC5Off.Click
        If btnTMFC5Off.IsChecked Then
            OverrideTMFC5(False)
        Else
            btnTMFC5Off.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Release button of the unit LED; btnUnitNum unchecks it whenever a new number is entered.
    ''' </summary>
    Private Sub btnRUnitLED_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRUnitLED.Click
        If btnRUnitLED.IsChecked Then
            ReleaseUnitLEDOverride()
        Else
            btnRUnitLED.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Edits the unit LED number in the range 0 to 9. Unlike the output dialogs, it passes sender
    ''' to WinNum without a cast, and the button shows the value with no decimals.
    ''' </summary>
    Private Sub btnUnitNum_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnUnitNum.Click
        _refreshTimer.Stop()
        btnUnitNum.IsChecked = True
        btnRUnitLED.IsChecked = False
        Dim NumVal As New WinNum(sender, False, False)
        NumVal.SetExistingValue("Unit LED", btnUnitNum.Content)
        NumVal.SetLimits(0, 9)
        If NumVal.ShowDialog = True Then
            btnUnitNum.Content = CType(NumVal.ReturnValue, Decimal).ToString("F0")
            ' The dialog's ReturnValue is assigned directly, without re-parsing the button text.
            _moduleUnit.UnitNum = NumVal.ReturnValue
        End If
        btnUnitNum.IsChecked = False
        ' Only the unit and heater dialogs set miTimerDelay to 5 before the timer restarts; the
        ' output override dialogs leave it unchanged.
        miTimerDelay = 5
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Edits the heater high limit within 20 to 200 and shows it with one decimal. The value goes
    ''' to HeaterHighLimit unrounded, unlike the integer output overrides.
    ''' </summary>
    Private Sub btnHtrLim_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHtrLim.Click
        _refreshTimer.Stop()
        btnHtrLim.IsChecked = True
        Dim NumVal As New WinNum(sender, False, False)
        NumVal.SetExistingValue("Heater Limit", btnHtrLim.Content)
        NumVal.SetLimits(20, 200)
        If NumVal.ShowDialog = True Then
            btnHtrLim.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            _moduleUnit.HeaterHighLimit = NumVal.ReturnValue
        End If
        btnHtrLim.IsChecked = False
        miTimerDelay = 5
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' The Heater Trip dialog writes HeaterLowLimit and uses the same 20 to 200 range as the other
    ''' heater settings.
    ''' </summary>
    Private Sub btnHtrTrip_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHtrTrip.Click
        _refreshTimer.Stop()
        btnHtrTrip.IsChecked = True
        Dim NumVal As New WinNum(sender, False, False)
        NumVal.SetExistingValue("Heater Trip", btnHtrTrip.Content)
        NumVal.SetLimits(20, 200)
        If NumVal.ShowDialog = True Then
            btnHtrTrip.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            _moduleUnit.HeaterLowLimit = NumVal.ReturnValue
        End If
        btnHtrTrip.IsChecked = False
        miTimerDelay = 5
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' The Heater Reset dialog writes HeaterLowReset with the same range. The dialog itself does
    ''' not check how this value relates to the limit or trip values.
    ''' </summary>
    Private Sub btnHtrRst_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHtrRst.Click
        _refreshTimer.Stop()
        btnHtrRst.IsChecked = True
        Dim NumVal As New WinNum(sender, False, False)
        NumVal.SetExistingValue("Heater Reset", btnHtrRst.Content)
        NumVal.SetLimits(20, 200)
        If NumVal.ShowDialog = True Then
            btnHtrRst.Content = CType(NumVal.ReturnValue, Decimal).ToString("F1")
            _moduleUnit.HeaterLowReset = NumVal.ReturnValue
        End If
        btnHtrRst.IsChecked = False
        miTimerDelay = 5
        _refreshTimer.Start()
    End Sub

End Class
