' Handles the buttons of a panel that overrides a module unit's outputs by writing packed Long
' words into _moduleUnit.HdwModOutOverride. Analog channels sit in row 0: index 0 for the Ag
' controls and index n+1 for the controls numbered n. The low 16 bits of each word hold a level
' whose sign, read as a 16-bit two's complement number, selects clockwise (positive) or
' counter-clockwise (negative). The On, Off, Clk and CCW handlers clear the opposite toggle and
' the P-release toggle, and re-check themselves when clicked while already checked. Level entry
' pauses _refreshTimer around a modal WinNum dialog, and the Release routines write fixed values
' to the digital outputs in row 4 and restore the unit number.
Option Strict Off
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports XDANet


Partial Public Class AnalogIoPanel
    Inherits UserControl

    ''' <summary>
    ''' Turns on index 5. If no direction is latched, it first defaults to clockwise. It then writes
    ''' &amp;H2710 into the upper 16-bit half and a signed &amp;H2710 into the lower half.
    ''' </summary>
    Private Sub btnOn4_Click(sender As Object, e As RoutedEventArgs) Handles btnOn4.Click
        If btnOn4.IsChecked Then
            If Not btnClk4.IsChecked And Not btnCCW4.IsChecked Then
                btnClk4.IsChecked = True
                imgClk4.Source = RotClkOn.Source
            End If
            'set the last state of the outputs
            If btnClk4.IsChecked Then
                ' Clockwise puts &H2710 into both halves, giving &H27102710.
                _moduleUnit.HdwModOutOverride(0, 5) = (&H2710&) * (&H10000&) + &H2710
            Else
                ' Counter-clockwise stores the lower half as &H10000 - &H2710 = &HD8F0, the 16-bit
                ' two's complement of &H2710, while the upper half stays &H2710.
                _moduleUnit.HdwModOutOverride(0, 5) = (&H2710&) * (&H10000&) + (&H10000 - &H2710)
            End If
            ' On, Off and P-release are kept mutually exclusive, so turning on clears the other
            ' two.
            btnP4Rls.IsChecked = False
            btnOff4.IsChecked = False
        Else
            ' A click on a checked toggle unchecks it, so re-checking it here makes On latch until
            ' Off is pressed.
            btnOn4.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Off writes 0 to the whole word of index 3, clearing both halves. It also unlatches the On
    ''' and P-release toggles.
    ''' </summary>
    Private Sub btnOff2_Click(sender As Object, e As RoutedEventArgs) Handles btnOff2.Click
        If btnOff2.IsChecked Then
            'set the last state of the outputs
            _moduleUnit.HdwModOutOverride(0, 3) = 0
            btnP2Rls.IsChecked = False
            btnOn2.IsChecked = False
        Else
            ' Keeps Off latched when clicked again, so only On can clear it.
            btnOff2.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same as btnOff2_Click, but for index 4.
    ''' </summary>
    Private Sub btnOff3_Click(sender As Object, e As RoutedEventArgs) Handles btnOff3.Click
        If btnOff3.IsChecked Then
            'set the last state of the outputs
            _moduleUnit.HdwModOutOverride(0, 4) = 0
            btnP3Rls.IsChecked = False
            btnOn3.IsChecked = False
        Else
            btnOff3.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same as btnOff2_Click, but for index 5.
    ''' </summary>
    Private Sub btnOff4_Click(sender As Object, e As RoutedEventArgs) Handles btnOff4.Click
        If btnOff4.IsChecked Then
            'set the last state of the outputs
            _moduleUnit.HdwModOutOverride(0, 5) = 0
            btnP4Rls.IsChecked = False
            btnOn4.IsChecked = False
        Else
            btnOff4.IsChecked = True
        End If

    End Sub

    ''' <summary>
    ''' Switches index 3 to clockwise by making the low 16-bit level positive, while the upper half
    ''' is kept.
    ''' </summary>
    Private Sub btnClk2_Click(sender As Object, e As RoutedEventArgs) Handles btnClk2.Click
        If btnClk2.IsChecked Then

            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 3)
            ' Only the low half holds the signed level, so &HFFFF& masks it out of the Long.
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            ' Values at or above &H8000 are negative in 16-bit two's complement, and &H10000 -
            ' iVal gives their magnitude, for example &HFF60 becomes &H00A0. A positive level is
            ' left alone. &H8000 maps to itself.
            If iVal >= &H8000 Then
                iVal = &H10000 - iVal
            End If
            ' &HFFFF0000L keeps bits 16 to 31, so only the level half changes. The L suffix makes
            ' the mask a positive Long, so anything above bit 31 is dropped.
            _moduleUnit.HdwModOutOverride(0, 3) = (lVal And &HFFFF0000L) + iVal

            ' Clearing the CCW toggle and swapping both images keeps exactly one direction lit.
            btnP2Rls.IsChecked = False
            btnCCW2.IsChecked = False
            imgCCW2.Source = RotCCWOff.Source
            imgClk2.Source = RotClkOn.Source
        Else
            btnClk2.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same as btnClk2_Click, but for index 5.
    ''' </summary>
    Private Sub btnClk4_Click(sender As Object, e As RoutedEventArgs) Handles btnClk4.Click
        If btnClk4.IsChecked Then

            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 5)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal >= &H8000 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 5) = (lVal And &HFFFF0000L) + iVal

            btnP4Rls.IsChecked = False
            btnCCW4.IsChecked = False
            imgCCW4.Source = RotCCWOff.Source
            imgClk4.Source = RotClkOn.Source
        Else
            btnClk4.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same as btnClk2_Click, but for index 4.
    ''' </summary>
    Private Sub btnClk3_Click(sender As Object, e As RoutedEventArgs) Handles btnClk3.Click
        If btnClk3.IsChecked Then

            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 4)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal >= &H8000 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 4) = (lVal And &HFFFF0000L) + iVal

            btnP3Rls.IsChecked = False
            btnCCW3.IsChecked = False
            imgCCW3.Source = RotCCWOff.Source
            imgClk3.Source = RotClkOn.Source
        Else
            btnClk3.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same as btnClk2_Click, but for index 6.
    ''' </summary>
    Private Sub btnClk5_Click(sender As Object, e As RoutedEventArgs) Handles btnClk5.Click
        If btnClk5.IsChecked Then

            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 6)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal >= &H8000 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 6) = (lVal And &HFFFF0000L) + iVal

            btnP5Rls.IsChecked = False
            btnCCW5.IsChecked = False
            imgCCW5.Source = RotCCWOff.Source
            imgClk5.Source = RotClkOn.Source
        Else
            btnClk5.IsChecked = True
        End If

    End Sub

    ''' <summary>
    ''' Same as btnClk2_Click, but for index 7.
    ''' </summary>
    Private Sub btnClk6_Click(sender As Object, e As RoutedEventArgs) Handles btnClk6.Click
        If btnClk6.IsChecked Then

            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 7)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal >= &H8000 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 7) = (lVal And &HFFFF0000L) + iVal

            btnP6Rls.IsChecked = False
            btnCCW6.IsChecked = False
            imgCCW6.Source = RotCCWOff.Source
            imgClk6.Source = RotClkOn.Source
        Else
            btnClk6.IsChecked = True
        End If

    End Sub

    ''' <summary>
    ''' Switches index 3 to counter-clockwise by negating a positive low 16-bit level, while the
    ''' upper half is kept.
    ''' </summary>
    Private Sub btnCCW2_Click(sender As Object, e As RoutedEventArgs) Handles btnCCW2.Click
        If btnCCW2.IsChecked Then


            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 3)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            ' The iVal > 0 test leaves a zero level at zero. Without it, 0 would become &H10000,
            ' and adding that back would carry into bit 16 of the upper half. A positive level
            ' such as &H00A0 becomes &HFF60. Levels already at or above &H8000 are already
            ' negative and stay unchanged.
            If iVal < &H8000 And iVal > 0 Then
                iVal = &H10000 - iVal
            End If
            ' Recombines the preserved upper half with the new level.
            _moduleUnit.HdwModOutOverride(0, 3) = (lVal And &HFFFF0000L) + iVal


            ' Clears the P-release and Clk toggles and swaps the images, so only CCW shows as
            ' active.
            btnP2Rls.IsChecked = False
            btnClk2.IsChecked = False
            imgCCW2.Source = RotCCWOn.Source
            imgClk2.Source = RotClkOff.Source
        Else
            btnCCW2.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same as btnCCW2_Click, but for index 4.
    ''' </summary>
    Private Sub btnCCW3_Click(sender As Object, e As RoutedEventArgs) Handles btnCCW3.Click
        If btnCCW3.IsChecked Then


            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 4)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal < &H8000 And iVal > 0 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 4) = (lVal And &HFFFF0000L) + iVal


            btnP3Rls.IsChecked = False
            btnClk3.IsChecked = False
            imgCCW3.Source = RotCCWOn.Source
            imgClk3.Source = RotClkOff.Source
        Else
            btnCCW3.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same as btnCCW2_Click, but for index 5.
    ''' </summary>
    Private Sub btnCCW4_Click(sender As Object, e As RoutedEventArgs) Handles btnCCW4.Click
        If btnCCW4.IsChecked Then


            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 5)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal < &H8000 And iVal > 0 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 5) = (lVal And &HFFFF0000L) + iVal


            btnP4Rls.IsChecked = False
            btnClk4.IsChecked = False
            imgCCW4.Source = RotCCWOn.Source
            imgClk4.Source = RotClkOff.Source
        Else
            btnCCW4.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same as btnCCW2_Click, but for index 6.
    ''' </summary>
    Private Sub btnCCW5_Click(sender As Object, e As RoutedEventArgs) Handles btnCCW5.Click
        If btnCCW5.IsChecked Then


            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 6)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal < &H8000 And iVal > 0 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 6) = (lVal And &HFFFF0000L) + iVal


            btnP5Rls.IsChecked = False
            btnClk5.IsChecked = False
            imgCCW5.Source = RotCCWOn.Source
            imgClk5.Source = RotClkOff.Source
        Else
            btnCCW5.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same as btnCCW2_Click, but for index 7.
    ''' </summary>
    Private Sub btnCCW6_Click(sender As Object, e As RoutedEventArgs) Handles btnCCW6.Click
        If btnCCW6.IsChecked Then


            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 7)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal < &H8000 And iVal > 0 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 7) = (lVal And &HFFFF0000L) + iVal


            btnP6Rls.IsChecked = False
            btnClk6.IsChecked = False
            imgCCW6.Source = RotCCWOn.Source
            imgClk6.Source = RotClkOff.Source
        Else
            btnCCW6.IsChecked = True
        End If

    End Sub

    ''' <summary>
    ''' Lets the user enter a 0 to 100 percent level for index 3. That level is written to the
    ''' override only when btnVar2 is checked.
    ''' </summary>
    Private Sub btnOut2_Click(sender As Object, e As RoutedEventArgs) Handles btnOut2.Click
        Dim iVal As Integer

        ' Stopping the refresh timer keeps periodic updates from changing the button or the
        ' override while the modal dialog is open. The timer is restarted at the end whether or
        ' not the dialog was accepted.
        _refreshTimer.Stop()
        ' Held checked so the button shows as pressed during the dialog, then cleared at the end.
        btnOut2.IsChecked = True
        'turn off the P-CTL
        btnP2Rls.IsChecked = False

        'set the last state of the relay outputs
        If Not btnClk2.IsChecked And Not btnCCW2.IsChecked Then
            ' A direction must be latched before the level's sign can be chosen, so clockwise is
            ' the default.
            btnClk2.IsChecked = True
            imgClk2.Source = RotClkOn.Source
        End If

        'set the level
        Dim numDlg As New WinNum(sender, False, False)
        ' The dialog opens on the currently displayed percentage.
        numDlg.SetExistingValue("Override Output %", btnOut2.Content)
        numDlg.SetLimits(0, 100)

        ' On cancel, only the toggle changes made above remain, and the level and override stay as
        ' they were.
        If numDlg.ShowDialog Then
            'display it
            btnOut2.Content = numDlg.ReturnValue.ToString("F1")
            'also get the linked VarLink and set it also
            If btnVar2.IsChecked Then


                ' The level is taken from the one-decimal text just displayed and multiplied by
                ' 16. For example, 100% gives 1600, and 33.3% gives 532.8, which CInt rounds to
                ' 533.
                iVal = CInt(16.0F * CSng(btnOut2.Content))
                If btnClk2.IsChecked Then

                    ' Assigning the bare level replaces the whole word, so the upper half becomes
                    ' 0.
                    _moduleUnit.HdwModOutOverride(0, 3) = iVal
                Else

                    ' Counter-clockwise stores the 16-bit negation. For example, 50% gives 800,
                    ' and &H10000 - 800 = &HFCE0. The And &HFFFF& mask turns 0% into 0 instead of
                    ' &H10000.
                    _moduleUnit.HdwModOutOverride(0, 3) = (&H10000 - iVal) And &HFFFF&

                End If

            End If

        End If
        ' Restores the unpressed look and resumes refreshing, whatever the dialog result.
        btnOut2.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Same as btnOut2_Click, but for index 4, gated by btnVar3.
    ''' </summary>
    Private Sub btnOut3_Click(sender As Object, e As RoutedEventArgs) Handles btnOut3.Click

        Dim iVal As Integer

        _refreshTimer.Stop()
        btnOut3.IsChecked = True
        'turn off the P-CTL
        btnP3Rls.IsChecked = False
        If Not btnClk3.IsChecked And Not btnCCW3.IsChecked Then
            btnClk3.IsChecked = True
            imgClk3.Source = RotClkOn.Source
        End If
        'set the level
        Dim numDlg As New WinNum(sender, False, False)
        numDlg.SetExistingValue("Override Output %", btnOut3.Content)
        numDlg.SetLimits(0, 100)

        If numDlg.ShowDialog Then
            'display it
            btnOut3.Content = numDlg.ReturnValue.ToString("F1")
            'also get the linked VarLink and set it also
            If btnVar3.IsChecked Then
                ' Scaled by 16 from the displayed text, as in btnOut2_Click.
                iVal = CInt(16.0F * CSng(btnOut3.Content))
                If btnClk3.IsChecked Then

                    _moduleUnit.HdwModOutOverride(0, 4) = iVal
                Else

                    _moduleUnit.HdwModOutOverride(0, 4) = (&H10000 - iVal) And &HFFFF&

                End If

            End If

        End If
        btnOut3.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Same as btnOut2_Click, but for index 5, gated by btnVar4.
    ''' </summary>
    Private Sub btnOut4_Click(sender As Object, e As RoutedEventArgs) Handles btnOut4.Click
        Dim iVal As Integer

        _refreshTimer.Stop()
        btnOut4.IsChecked = True
        'turn off the P-CTL
        btnP4Rls.IsChecked = False
        If Not btnClk4.IsChecked And Not btnCCW4.IsChecked Then
            btnClk4.IsChecked = True
            imgClk4.Source = RotClkOn.Source
        End If

        'set the level
        Dim numDlg As New WinNum(sender, False, False)
        numDlg.SetExistingValue("Override Output %", btnOut4.Content)
        numDlg.SetLimits(0, 100)

        If numDlg.ShowDialog Then
            'display it
            btnOut4.Content = numDlg.ReturnValue.ToString("F1")
            'also get the linked VarLink and set it also
            If btnVar4.IsChecked Then
                ' Scaled by 16 from the displayed text, as in btnOut2_Click.
                iVal = CInt(16.0F * CSng(btnOut4.Content))
                If btnClk4.IsChecked Then

                    _moduleUnit.HdwModOutOverride(0, 5) = iVal
                Else

                    _moduleUnit.HdwModOutOverride(0, 5) = (&H10000 - iVal) And &HFFFF&

                End If


            End If

        End If
        btnOut4.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Sets the level for index 6. Unlike channels 2 to 4, it writes on every accepted dialog, with
    ''' no VarLink check.
    ''' </summary>
    Private Sub btnOut5_Click(sender As Object, e As RoutedEventArgs) Handles btnOut5.Click
        Dim iVal As Integer

        _refreshTimer.Stop()
        btnOut5.IsChecked = True
        'turn off the P-CTL
        btnP5Rls.IsChecked = False
        If Not btnClk5.IsChecked And Not btnCCW5.IsChecked Then
            btnClk5.IsChecked = True
            imgClk5.Source = RotClkOn.Source
        End If

        'set the level
        Dim numDlg As New WinNum(sender, False, False)
        numDlg.SetExistingValue("Override Output %", btnOut5.Content)
        numDlg.SetLimits(0, 100)

        If numDlg.ShowDialog Then
            'display it
            btnOut5.Content = numDlg.ReturnValue.ToString("F1")

            ' Maps 0 to 100% onto 40.95 times (16 to 80). So 0% gives 655.2, rounded to 655; 50%
            ' gives 1965.6, rounded to 1966; and 100% gives 3276.
            iVal = CInt(40.95 * (CSng(btnOut5.Content) * 0.64 + 16.0))

            If btnClk5.IsChecked Then

                _moduleUnit.HdwModOutOverride(0, 6) = iVal
            Else

                ' No mask is needed because iVal is at least 655, so &H10000 - iVal stays within
                ' 16 bits. For example, 655 gives &HFD71.
                _moduleUnit.HdwModOutOverride(0, 6) = &H10000 - iVal

            End If

        End If
        btnOut5.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Same as btnOut5_Click, but for index 7.
    ''' </summary>
    Private Sub btnOut6_Click(sender As Object, e As RoutedEventArgs) Handles btnOut6.Click
        Dim iVal As Integer

        _refreshTimer.Stop()
        btnOut6.IsChecked = True
        'turn off the P-CTL
        btnP6Rls.IsChecked = False
        If Not btnClk6.IsChecked And Not btnCCW6.IsChecked Then
            btnClk6.IsChecked = True
            imgClk6.Source = RotClkOn.Source
        End If

        'set the level
        Dim numDlg As New WinNum(sender, False, False)
        numDlg.SetExistingValue("Override Output %", btnOut6.Content)
        numDlg.SetLimits(0, 100)

        If numDlg.ShowDialog Then
            'display it
            btnOut6.Content = numDlg.ReturnValue.ToString("F1")
            ' Uses the same 40.95 times (percent × 0.64 + 16) scaling as btnOut5_Click.
            iVal = CInt(40.95 * (CSng(btnOut6.Content) * 0.64 + 16.0))

            If btnClk6.IsChecked Then

                _moduleUnit.HdwModOutOverride(0, 7) = iVal
            Else

                _moduleUnit.HdwModOutOverride(0, 7) = &H10000 - iVal

            End If

        End If
        btnOut6.IsChecked = False
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Sets the level for index 0 of the Ag controls. It uses the times-16 scaling of channel 2,
    ''' but writes on every accepted dialog.
    ''' </summary>
    Private Sub btnAgOut_Click(sender As Object, e As RoutedEventArgs) Handles btnAgOut.Click
        Dim iVal As Integer

        _refreshTimer.Stop()
        btnAgOut.IsChecked = True
        'turn off the P-CTL
        btnAgRls.IsChecked = False
        If Not btnAgClk.IsChecked And Not btnAgCCW.IsChecked Then
            btnAgClk.IsChecked = True
            imgAgClk.Source = RotClkOn.Source
        End If
        'set the level
        Dim numDlg As New WinNum(sender, False, False)
        numDlg.SetExistingValue("Override Output %", btnAgOut.Content)
        numDlg.SetLimits(0, 100)

        If numDlg.ShowDialog Then
            'display it
            btnAgOut.Content = numDlg.ReturnValue.ToString("F1")

            ' For example, 12.5% gives 200, and counter-clockwise stores &H10000 - 200 = &HFF38.
            iVal = CInt(16.0F * CSng(btnAgOut.Content))
            If btnAgClk.IsChecked Then

                _moduleUnit.HdwModOutOverride(0, 0) = iVal
            Else

                _moduleUnit.HdwModOutOverride(0, 0) = (&H10000 - iVal) And &HFFFF&

            End If

        End If
        btnAgOut.IsChecked = False
        _refreshTimer.Start()
    End Sub
    ''' <summary>
    ''' Same as btnCCW2_Click, but for index 0.
    ''' </summary>
    Private Sub btnAgCCW_Click(sender As Object, e As RoutedEventArgs) Handles btnAgCCW.Click
        If btnAgCCW.IsChecked Then


            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 0)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal < &H8000 And iVal > 0 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 0) = (lVal And &HFFFF0000L) + iVal


            btnAgRls.IsChecked = False
            btnAgClk.IsChecked = False
            imgAgCCW.Source = RotCCWOn.Source
            imgAgClk.Source = RotClkOff.Source
        Else
            btnAgCCW.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Same as btnClk2_Click, but for index 0.
    ''' </summary>
    Private Sub btnAgClk_Click(sender As Object, e As RoutedEventArgs) Handles btnAgClk.Click
        If btnAgClk.IsChecked Then


            Dim lVal As Long = _moduleUnit.HdwModOutOverride(0, 0)
            Dim iVal As Integer = CInt(lVal And &HFFFF&)
            If iVal >= &H8000 Then
                iVal = &H10000 - iVal
            End If
            _moduleUnit.HdwModOutOverride(0, 0) = (lVal And &HFFFF0000L) + iVal


            btnAgRls.IsChecked = False
            btnAgCCW.IsChecked = False
            imgAgCCW.Source = RotCCWOff.Source
            imgAgClk.Source = RotClkOn.Source
        Else
            btnAgClk.IsChecked = True
        End If
    End Sub


    ''' <summary>
    ''' Writes the release word for row 4, index 0. &amp;H10000 * &amp;H10000&amp; evaluates as a
    ''' Long to 2^32: bit 32 is set and both 16-bit halves are zero. Both On and Off are then
    ''' unchecked, so neither is latched.
    ''' </summary>
    Private Sub ReleaseDOut0Override()

        _moduleUnit.HdwModOutOverride(4, 0) = (&H10000) * (&H10000&)
        btnOnOut0.IsChecked = False
        btnOffOut0.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for row 4, index 1.
    ''' </summary>
    Private Sub ReleaseDOut1Override()

        _moduleUnit.HdwModOutOverride(4, 1) = (&H10000) * (&H10000&)
        btnOnOut1.IsChecked = False
        btnOffOut1.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for row 4, index 2.
    ''' </summary>
    Private Sub ReleaseDOut2Override()

        _moduleUnit.HdwModOutOverride(4, 2) = (&H10000) * (&H10000&)
        btnOnOut2.IsChecked = False
        btnOffOut2.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for row 4, index 3.
    ''' </summary>
    Private Sub ReleaseDOut3Override()

        _moduleUnit.HdwModOutOverride(4, 3) = (&H10000) * (&H10000&)
        btnOnOut3.IsChecked = False
        btnOffOut3.IsChecked = False
    End Sub
    ''' <summary>
    ''' Outputs 12 to 20 use indices 4 to 12 of row 4, directly after outputs 0 to 3 at indices 0 to
    ''' 3.
    ''' </summary>
    Private Sub ReleaseDOut12Override()

        _moduleUnit.HdwModOutOverride(4, 4) = (&H10000) * (&H10000&)
        btnOnOut12.IsChecked = False
        btnOffOut12.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for index 5.
    ''' </summary>
    Private Sub ReleaseDOut13Override()

        _moduleUnit.HdwModOutOverride(4, 5) = (&H10000) * (&H10000&)
        btnOnOut13.IsChecked = False
        btnOffOut13.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for index 6.
    ''' </summary>
    Private Sub ReleaseDOut14Override()

        _moduleUnit.HdwModOutOverride(4, 6) = (&H10000) * (&H10000&)
        btnOnOut14.IsChecked = False
        btnOffOut14.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for index 7.
    ''' </summary>
    Private Sub ReleaseDOut15Override()

        _moduleUnit.HdwModOutOverride(4, 7) = (&H10000) * (&H10000&)
        btnOnOut15.IsChecked = False
        btnOffOut15.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for index 8.
    ''' </summary>
    Private Sub ReleaseDOut16Override()

        _moduleUnit.HdwModOutOverride(4, 8) = (&H10000) * (&H10000&)
        btnOnOut16.IsChecked = False
        btnOffOut16.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for index 9.
    ''' </summary>
    Private Sub ReleaseDOut17Override()

        _moduleUnit.HdwModOutOverride(4, 9) = (&H10000) * (&H10000&)
        btnOnOut17.IsChecked = False
        btnOffOut17.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for index 10.
    ''' </summary>
    Private Sub ReleaseDOut18Override()

        _moduleUnit.HdwModOutOverride(4, 10) = (&H10000) * (&H10000&)
        btnOnOut18.IsChecked = False
        btnOffOut18.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for index 11.
    ''' </summary>
    Private Sub ReleaseDOut19Override()

        _moduleUnit.HdwModOutOverride(4, 11) = (&H10000) * (&H10000&)
        btnOnOut19.IsChecked = False
        btnOffOut19.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same release value as ReleaseDOut0Override, but for index 12, the last one written.
    ''' </summary>
    Private Sub ReleaseDOut20Override()

        _moduleUnit.HdwModOutOverride(4, 12) = (&H10000) * (&H10000&)
        btnOnOut20.IsChecked = False
        btnOffOut20.IsChecked = False

    End Sub

    ''' <summary>
    ''' Sets the module's unit number back to miUnitNum and shows the same value on btnUnitNum.
    ''' </summary>
    Private Sub ReleaseUnitLEDOverride()
        'set the Unit num and button value
        _moduleUnit.UnitNum = miUnitNum
        btnUnitNum.Content = miUnitNum
    End Sub

    ''' <summary>
    ''' Restores the unit number first, then calls each of the thirteen digital-output releases,
    ''' covering indices 0 to 12 of row 4.
    ''' </summary>
    Private Sub ReleaseDOutOverrides()
        'release all of the L0.x outputs
        ReleaseUnitLEDOverride()

        ReleaseDOut0Override()
        ReleaseDOut1Override()
        ReleaseDOut2Override()
        ReleaseDOut3Override()

        ReleaseDOut12Override()
        ReleaseDOut13Override()
        ReleaseDOut14Override()
        ReleaseDOut15Override()
        ReleaseDOut16Override()
        ReleaseDOut17Override()
        ReleaseDOut18Override()
        ReleaseDOut19Override()
        ReleaseDOut20Override()


    End Sub


End Class
