' Keeps a panel of three-way toggle buttons in step with row 4 of _moduleUnit.HdwModOutOverride,
' where columns 0 to 12 each hold one 64-bit override word. RefreshDOutOverrides reads every
' column and checks the release, off or on button that matches the stored word. It also shows the
' unit number, whether that number equals miUnitNum, and three heater values. The click handlers
' work the other way: choosing an off or on button clears its two siblings and writes a fixed word
' into its column, and choosing a release button calls that channel's ReleaseDOut…Override
' routine. Buttons with suffixes 0 to 3 use columns 0 to 3, and suffixes 12 to 20 use columns 4 to
' 12, so a button's suffix is not always its column index.
Imports System.Windows.Threading
Imports Microsoft.Win32

Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl

#Region "MainTab"
    ''' <summary>
    ''' Polls the module unit and brings the buttons into line with it. Each channel block changes a
    ''' button only when the stored state differs from what is shown, so repeated calls leave a
    ''' steady channel untouched. A release routine therefore runs once when a channel moves into
    ''' the released state, not on every refresh.
    ''' </summary>
    Private Sub RefreshDOutOverrides()

        ' The unit-number button shows the module's current unit number. The LED toggle is checked
        ' only when that number equals miUnitNum: UnitNum 3 with miUnitNum 3 checks it, and
        ' UnitNum 2 clears it.
        btnUnitNum.Content = _moduleUnit.UnitNum
        If _moduleUnit.UnitNum <> miUnitNum Then
            btnRUnitLED.IsChecked = False
        Else
            btnRUnitLED.IsChecked = True
        End If

        ' Holds one override word at a time. It must be a Long because the release test compares
        ' it with &H100000000, a value beyond the 32-bit range.
        Dim lng As Long

        ' Column 0 drives the ...0 buttons. The tests run in a fixed order. A value at or above
        ' &H100000000 means released. Otherwise, zero low 16 bits means off, and anything else
        ' means on. For example, &H7D00000 has low half &H0000 and reads as off, while &H7D007D0
        ' has low half &H07D0 and reads as on.
        lng = _moduleUnit.HdwModOutOverride(4, 0)
        If lng >= &H100000000 Then
            ' Only a change into the released state acts here. The release button is checked and
            ' ReleaseDOut0Override is called. If the button is already checked, nothing happens,
            ' so later refreshes do not call the routine again.
            If btnROut0.IsChecked = False Then
                btnROut0.IsChecked = True
                ReleaseDOut0Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            ' In the off state the off button is checked and the release and on buttons are
            ' cleared, leaving off as the only one of the three shown selected. In WPF, setting
            ' IsChecked from code does not raise Click, so these assignments do not re-enter the
            ' click handlers below.
            If btnOffOut0.IsChecked = False Then
                btnOffOut0.IsChecked = True
                btnROut0.IsChecked = False
                btnOnOut0.IsChecked = False
            End If
        Else
            ' The on branch mirrors the off branch. Any nonzero low 16 bits count as on, not only
            ' the &H07D0 that the on handlers write.
            If btnOnOut0.IsChecked = False Then
                btnOnOut0.IsChecked = True
                btnROut0.IsChecked = False
                btnOffOut0.IsChecked = False
            End If
        End If
        ' Column 1 runs the same ordered three-way test for the ...1 buttons.
        lng = _moduleUnit.HdwModOutOverride(4, 1)
        If lng >= &H100000000 Then
            If btnROut1.IsChecked = False Then
                btnROut1.IsChecked = True
                ReleaseDOut1Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut1.IsChecked = False Then
                btnOffOut1.IsChecked = True
                btnROut1.IsChecked = False
                btnOnOut1.IsChecked = False
            End If
        Else
            If btnOnOut1.IsChecked = False Then
                btnOnOut1.IsChecked = True
                btnROut1.IsChecked = False
                btnOffOut1.IsChecked = False
            End If
        End If


        ' Column 2 runs the same test for the ...2 buttons.
        lng = _moduleUnit.HdwModOutOverride(4, 2)
        If lng >= &H100000000 Then
            If btnROut2.IsChecked = False Then
                btnROut2.IsChecked = True
                ReleaseDOut2Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut2.IsChecked = False Then
                btnOffOut2.IsChecked = True
                btnROut2.IsChecked = False
                btnOnOut2.IsChecked = False
            End If
        Else
            If btnOnOut2.IsChecked = False Then
                btnOnOut2.IsChecked = True
                btnROut2.IsChecked = False
                btnOffOut2.IsChecked = False
            End If
        End If


        ' Column 3 drives the ...3 buttons. It is the last column whose index matches its button
        ' suffix.
        lng = _moduleUnit.HdwModOutOverride(4, 3)
        If lng >= &H100000000 Then
            If btnROut3.IsChecked = False Then
                btnROut3.IsChecked = True
                ReleaseDOut3Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut3.IsChecked = False Then
                btnOffOut3.IsChecked = True
                btnROut3.IsChecked = False
                btnOnOut3.IsChecked = False
            End If
        Else
            If btnOnOut3.IsChecked = False Then
                btnOnOut3.IsChecked = True
                btnROut3.IsChecked = False
                btnOffOut3.IsChecked = False
            End If
        End If

        ' Column 4 is shown on the ...12 buttons. From here on, each suffix is 8 above its column
        ' index, so column 12 ends on the ...20 buttons.
        lng = _moduleUnit.HdwModOutOverride(4, 4)
        If lng >= &H100000000 Then
            If btnROut12.IsChecked = False Then
                btnROut12.IsChecked = True
                ReleaseDOut12Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut12.IsChecked = False Then
                btnOffOut12.IsChecked = True
                btnROut12.IsChecked = False
                btnOnOut12.IsChecked = False
            End If
        Else
            If btnOnOut12.IsChecked = False Then
                btnOnOut12.IsChecked = True
                btnROut12.IsChecked = False
                btnOffOut12.IsChecked = False
            End If
        End If

        ' Column 5 maps to the ...13 buttons and uses the same released, off, on order.
        lng = _moduleUnit.HdwModOutOverride(4, 5)
        If lng >= &H100000000 Then
            If btnROut13.IsChecked = False Then
                btnROut13.IsChecked = True
                ReleaseDOut13Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut13.IsChecked = False Then
                btnOffOut13.IsChecked = True
                btnROut13.IsChecked = False
                btnOnOut13.IsChecked = False
            End If
        Else
            If btnOnOut13.IsChecked = False Then
                btnOnOut13.IsChecked = True
                btnROut13.IsChecked = False
                btnOffOut13.IsChecked = False
            End If
        End If

        ' Column 6 maps to the ...14 buttons.
        lng = _moduleUnit.HdwModOutOverride(4, 6)
        If lng >= &H100000000 Then
            If btnROut14.IsChecked = False Then
                btnROut14.IsChecked = True
                ReleaseDOut14Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut14.IsChecked = False Then
                btnOffOut14.IsChecked = True
                btnROut14.IsChecked = False
                btnOnOut14.IsChecked = False
            End If
        Else
            If btnOnOut14.IsChecked = False Then
                btnOnOut14.IsChecked = True
                btnROut14.IsChecked = False
                btnOffOut14.IsChecked = False
            End If
        End If

        ' Column 7 maps to the ...15 buttons.
        lng = _moduleUnit.HdwModOutOverride(4, 7)
        If lng >= &H100000000 Then
            If btnROut15.IsChecked = False Then
                btnROut15.IsChecked = True
                ReleaseDOut15Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut15.IsChecked = False Then
                btnOffOut15.IsChecked = True
                btnROut15.IsChecked = False
                btnOnOut15.IsChecked = False
            End If
        Else
            If btnOnOut15.IsChecked = False Then
                btnOnOut15.IsChecked = True
                btnROut15.IsChecked = False
                btnOffOut15.IsChecked = False
            End If
        End If

        ' Column 8 maps to the ...16 buttons.
        lng = _moduleUnit.HdwModOutOverride(4, 8)
        If lng >= &H100000000 Then
            If btnROut16.IsChecked = False Then
                btnROut16.IsChecked = True
                ReleaseDOut16Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut16.IsChecked = False Then
                btnOffOut16.IsChecked = True
                btnROut16.IsChecked = False
                btnOnOut16.IsChecked = False
            End If
        Else
            If btnOnOut16.IsChecked = False Then
                btnOnOut16.IsChecked = True
                btnROut16.IsChecked = False
                btnOffOut16.IsChecked = False
            End If
        End If

        ' Column 9 maps to the ...17 buttons.
        lng = _moduleUnit.HdwModOutOverride(4, 9)
        If lng >= &H100000000 Then
            If btnROut17.IsChecked = False Then
                btnROut17.IsChecked = True
                ReleaseDOut17Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut17.IsChecked = False Then
                btnOffOut17.IsChecked = True
                btnROut17.IsChecked = False
                btnOnOut17.IsChecked = False
            End If
        Else
            If btnOnOut17.IsChecked = False Then
                btnOnOut17.IsChecked = True
                btnROut17.IsChecked = False
                btnOffOut17.IsChecked = False
            End If
        End If

        ' Column 10 maps to the ...18 buttons.
        lng = _moduleUnit.HdwModOutOverride(4, 10)
        If lng >= &H100000000 Then
            If btnROut18.IsChecked = False Then
                btnROut18.IsChecked = True
                ReleaseDOut18Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut18.IsChecked = False Then
                btnOffOut18.IsChecked = True
                btnROut18.IsChecked = False
                btnOnOut18.IsChecked = False
            End If
        Else
            If btnOnOut18.IsChecked = False Then
                btnOnOut18.IsChecked = True
                btnROut18.IsChecked = False
                btnOffOut18.IsChecked = False
            End If
        End If

        ' Column 11 maps to the ...19 buttons.
        lng = _moduleUnit.HdwModOutOverride(4, 11)
        If lng >= &H100000000 Then
            If btnROut19.IsChecked = False Then
                btnROut19.IsChecked = True
                ReleaseDOut19Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut19.IsChecked = False Then
                btnOffOut19.IsChecked = True
                btnROut19.IsChecked = False
                btnOnOut19.IsChecked = False
            End If
        Else
            If btnOnOut19.IsChecked = False Then
                btnOnOut19.IsChecked = True
                btnROut19.IsChecked = False
                btnOffOut19.IsChecked = False
            End If
        End If

        ' Column 12 maps to the ...20 buttons and is the last column read.
        lng = _moduleUnit.HdwModOutOverride(4, 12)
        If lng >= &H100000000 Then
            If btnROut20.IsChecked = False Then
                btnROut20.IsChecked = True
                ReleaseDOut20Override()
            End If
        ElseIf (lng And &HFFFF) = 0 Then
            If btnOffOut20.IsChecked = False Then
                btnOffOut20.IsChecked = True
                btnROut20.IsChecked = False
                btnOnOut20.IsChecked = False
            End If
        Else
            If btnOnOut20.IsChecked = False Then
                btnOnOut20.IsChecked = True
                btnROut20.IsChecked = False
                btnOffOut20.IsChecked = False
            End If
        End If

        ' The "F1" format shows each heater value with one decimal place, so 120 appears as 120.0
        ' and 85.27 as 85.3. The values are read on every refresh, so a change made elsewhere
        ' appears at the next call.
        btnHtrLim.Content = _moduleUnit.HeaterHighLimit.ToString("F1")
        btnHtrTrip.Content = _moduleUnit.HeaterLowLimit.ToString("F1")
        btnHtrRst.Content = _moduleUnit.HeaterLowReset.ToString("F1")
    End Sub
    ''' <summary>
    ''' WPF toggles IsChecked before raising Click. True here means the user has just selected this
    ''' button, so the channel is handed to ReleaseDOut0Override. False means the user clicked a
    ''' button that was already selected. Re-checking it keeps the button latched, so the selection
    ''' can only move by clicking another button of the same trio.
    ''' </summary>
    Private Sub btnROut0_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut0.Click
        If btnROut0.IsChecked = True Then
            ReleaseDOut0Override()
        Else
            btnROut0.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Same latch pattern for the release button of column 1.
    ''' </summary>
    Private Sub btnROut1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut1.Click
        If btnROut1.IsChecked = True Then
            ReleaseDOut1Override()
        Else
            btnROut1.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Same latch pattern for the release button of column 2.
    ''' </summary>
    Private Sub btnROut2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut2.Click
        If btnROut2.IsChecked = True Then
            ReleaseDOut2Override()
        Else
            btnROut2.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Same latch pattern for the release button of column 3.
    ''' </summary>
    Private Sub btnROut3_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut3.Click
        If btnROut3.IsChecked = True Then
            ReleaseDOut3Override()
        Else
            btnROut3.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Suffix 12 releases the channel in column 4, matching the mapping RefreshDOutOverrides uses.
    ''' </summary>
    Private Sub btnROut12_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut12.Click
        If btnROut12.IsChecked = True Then
            ReleaseDOut12Override()
        Else
            btnROut12.IsChecked = True
        End If
    End Sub
    Private Sub btnROut13_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut13.Click
        If btnROut13.IsChecked = True Then
            ReleaseDOut13Override()
        Else
            btnROut13.IsChecked = True
        End If
    End Sub
    Private Sub btnROut14_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut14.Click
        If btnROut14.IsChecked = True Then
            ReleaseDOut14Override()
        Else
            btnROut14.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Suffix 15 covers column 7 and follows the same select-or-relatch rule.
    ''' </summary>
    Private Sub btnROut15_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut15.Click
        If btnROut15.IsChecked = True Then
            ReleaseDOut15Override()
        Else
            btnROut15.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Suffix 16 covers column 8 and follows the same select-or-relatch rule.
    ''' </summary>
    Private Sub btnROut16_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut16.Click
        If btnROut16.IsChecked = True Then
            ReleaseDOut16Override()
        Else
            btnROut16.IsChecked = True
        End If
    End Sub
    Private Sub btnROut17_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut17.Click
        If btnROut17.IsChecked = True Then
            ReleaseDOut17Override()
        Else
            btnROut17.IsChecked = True
        End If
    End Sub
    Private Sub btnROut18_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut18.Click
        If btnROut18.IsChecked = True Then
            ReleaseDOut18Override()
        Else
            btnROut18.IsChecked = True
        End If
    End Sub
    Private Sub btnROut19_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut19.Click
        If btnROut19.IsChecked = True Then
            ReleaseDOut19Override()
        Else
            btnROut19.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Suffix 20 covers column 12, the last column the refresh reads.
    ''' </summary>
    Private Sub btnROut20_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnROut20.Click
        If btnROut20.IsChecked = True Then
            ReleaseDOut20Override()
        Else
            btnROut20.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Off button for column 0. Selecting it clears the release and on buttons, then writes the off
    ''' word into the column.
    ''' </summary>
    Private Sub btnOffOut0_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOffOut0.Click

        If btnOffOut0.IsChecked = True Then
            btnROut0.IsChecked = False
            btnOnOut0.IsChecked = False
            ' &H7D00000 has upper 16 bits &H07D0 and lower 16 bits zero, and it is below
            ' &H100000000. The next RefreshDOutOverrides therefore reads it as off, sees the off
            ' button already checked, and changes nothing.
            _moduleUnit.HdwModOutOverride(4, 0) = &H7D00000L
        Else
            ' Clicking the off button while it is already selected unchecks it. Checking it again
            ' here means the button cannot be cleared on its own.
            btnOffOut0.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Off button for column 1, using the same word and latch rule as column 0.
    ''' </summary>
    Private Sub btnOffOut1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOffOut1.Click

        If btnOffOut1.IsChecked = True Then
            btnROut1.IsChecked = False
            btnOnOut1.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 1) = &H7D00000L
        Else
            btnOffOut1.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' On button for column 0. It follows the off handler's pattern but writes a different word.
    ''' </summary>
    Private Sub btnOnOut0_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut0.Click

        If btnOnOut0.IsChecked = True Then
            btnROut0.IsChecked = False
            btnOffOut0.IsChecked = False
            ' &H7D007D0 differs from the off word only in its low 16 bits, &H07D0 instead of zero,
            ' and that is the field the refresh test reads as on. Both words share the upper half
            ' &H07D0 and stay below the release threshold.
            _moduleUnit.HdwModOutOverride(4, 0) = &H7D007D0L
        Else
            btnOnOut0.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button for column 1, with the same word and latch rule.
    ''' </summary>
    Private Sub btnOnOut1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut1.Click

        If btnOnOut1.IsChecked = True Then
            btnROut1.IsChecked = False
            btnOffOut1.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 1) = &H7D007D0L
        Else
            btnOnOut1.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button for column 2.
    ''' </summary>
    Private Sub btnOnOut2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut2.Click

        If btnOnOut2.IsChecked = True Then
            btnROut2.IsChecked = False
            btnOffOut2.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 2) = &H7D007D0L
        Else
            btnOnOut2.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button for column 3, the last on button whose suffix equals its column.
    ''' </summary>
    Private Sub btnOnOut3_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut3.Click

        If btnOnOut3.IsChecked = True Then
            btnROut3.IsChecked = False
            btnOffOut3.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 3) = &H7D007D0L
        Else
            btnOnOut3.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Suffix 12 writes column 4. The on handlers for suffixes 12 to 20 keep the offset of 8 up to
    ''' column 12.
    ''' </summary>
    Private Sub btnOnOut12_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut12.Click

        If btnOnOut12.IsChecked = True Then
            btnROut12.IsChecked = False
            btnOffOut12.IsChecked = False
            ' This is the same on word written to column 0, so refresh reads column 4 as on.
            _moduleUnit.HdwModOutOverride(4, 4) = &H7D007D0L
        Else
            btnOnOut12.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button suffix 13 writes column 5.
    ''' </summary>
    Private Sub btnOnOut13_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut13.Click

        If btnOnOut13.IsChecked = True Then
            btnROut13.IsChecked = False
            btnOffOut13.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 5) = &H7D007D0L
        Else
            btnOnOut13.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button suffix 14 writes column 6.
    ''' </summary>
    Private Sub btnOnOut14_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut14.Click

        If btnOnOut14.IsChecked = True Then
            btnROut14.IsChecked = False
            btnOffOut14.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 6) = &H7D007D0L
        Else
            btnOnOut14.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button suffix 15 writes column 7.
    ''' </summary>
    Private Sub btnOnOut15_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut15.Click

        If btnOnOut15.IsChecked = True Then
            btnROut15.IsChecked = False
            btnOffOut15.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 7) = &H7D007D0L
        Else
            btnOnOut15.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' On button suffix 16 writes column 8.
    ''' </summary>
    Private Sub btnOnOut16_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut16.Click

        If btnOnOut16.IsChecked = True Then
            btnROut16.IsChecked = False
            btnOffOut16.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 8) = &H7D007D0L
        Else
            btnOnOut16.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button suffix 17 writes column 9.
    ''' </summary>
    Private Sub btnOnOut17_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut17.Click

        If btnOnOut17.IsChecked = True Then
            btnROut17.IsChecked = False
            btnOffOut17.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 9) = &H7D007D0L
        Else
            btnOnOut17.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button suffix 18 writes column 10.
    ''' </summary>
    Private Sub btnOnOut18_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut18.Click

        If btnOnOut18.IsChecked = True Then
            btnROut18.IsChecked = False
            btnOffOut18.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 10) = &H7D007D0L
        Else
            btnOnOut18.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button suffix 19 writes column 11.
    ''' </summary>
    Private Sub btnOnOut19_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut19.Click

        If btnOnOut19.IsChecked = True Then
            btnROut19.IsChecked = False
            btnOffOut19.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 11) = &H7D007D0L
        Else
            btnOnOut19.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' On button suffix 20 writes column 12, the highest column RefreshDOutOverrides reads.
    ''' </summary>
    Private Sub btnOnOut20_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOnOut20.Click

        If btnOnOut20.IsChecked = True Then
            btnROut20.IsChecked = False
            btnOffOut20.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 12) = &H7D007D0L
        Else
            btnOnOut20.IsChecked = True
        End If
    End Sub


    ''' <summary>
    ''' Off button for column 2. It writes the same &amp;H7D00000 word as columns 0 and 1, so every
    ''' off handler produces a word that refresh reads as off.
    ''' </summary>
    Private Sub btnOffOut2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOffOut2.Click

        If btnOffOut2.IsChecked = True Then
            btnROut2.IsChecked = False
            btnOnOut2.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 2) = &H7D00000L
        Else
            btnOffOut2.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Off button for column 3, with the same clear-siblings-then-write order.
    ''' </summary>
    Private Sub btnOffOut3_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOffOut3.Click

        If btnOffOut3.IsChecked = True Then
            btnROut3.IsChecked = False
            btnOnOut3.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 3) = &H7D00000L
        Else
            btnOffOut3.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Off button suffix 12 writes column 4, the same column its on and release siblings use.
    ''' </summary>
    Private Sub btnOffOut12_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOffOut12.Click

        If btnOffOut12.IsChecked = True Then
            btnROut12.IsChecked = False
            btnOnOut12.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 4) = &H7D00000L
        Else
            btnOffOut12.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Off button suffix 13 writes column 5.
    ''' </summary>
    Private Sub btnOffOut13_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOffOut13.Click

        If btnOffOut13.IsChecked = True Then
            btnROut13.IsChecked = False
            btnOnOut13.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 5) = &H7D00000L
        Else
            btnOffOut13.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Off button suffix 14 writes column 6.
    ''' </summary>
    Private Sub btnOffOut14_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOffOut14.Click

        If btnOffOut14.IsChecked = True Then
            btnROut14.IsChecked = False
            btnOnOut14.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 6) = &H7D00000L
        Else
            btnOffOut14.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Off button suffix 15 writes column 7.
    ''' </summary>
    Private Sub btnOffOut15_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOffOut15.Click

        If btnOffOut15.IsChecked = True Then
            btnROut15.IsChecked = False
            btnOnOut15.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 7) = &H7D00000L
        Else
            btnOffOut15.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Off button suffix 16 writes column 8. As in every handler, both sibling buttons are cleared
    ''' before the word is stored, so the panel already matches what the next refresh will read.
    ''' </summary>
    Private Sub btnOffOut16_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOffOut16.Click

        If btnOffOut16.IsChecked = True Then
            btnROut16.IsChecked = False
            btnOnOut16.IsChecked = False
            _moduleUnit.HdwModOutOverride(4, 8) = &H7D00000L
        Else
            btnOffOut16.IsChecked = True
        End If
    End Sub
#End Region


End Class
