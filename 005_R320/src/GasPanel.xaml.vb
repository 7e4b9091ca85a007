Imports System.Windows.Threading
Imports System.Windows

Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Runs in three phases: layout, then button state from the override words, then readouts.
    ''' Within each row the value word is handled before the setpoint word, because the setpoint
    ''' step reads the On/Off state the value step just left. Layout changes only for NumTMFCs of 1,
    ''' 3 or 4; any other count leaves labels and visibility as they were last set.
    ''' </summary>
    Private Sub RefreshGasOvr()
        'Gases Row
        If _moduleUnit.OverlayTMFC Then
            ' The overlay row and the overlay gas selector are shown or hidden as one group,
            ' driven only by OverlayTMFC.
            btnTMFC5R.Visibility = Windows.Visibility.Visible
            btnTMFC5On.Visibility = Windows.Visibility.Visible
            btnTMFC5Off.Visibility = Windows.Visibility.Visible
            btnTMFC5SP.Visibility = Windows.Visibility.Visible
            lblMaxT5.Visibility = Windows.Visibility.Visible
            lblIntT5.Visibility = Windows.Visibility.Visible
            lblSWRev5.Visibility = Windows.Visibility.Visible

            lblOvly.Visibility = Windows.Visibility.Visible
            btnOvlR.Visibility = Windows.Visibility.Visible
            btnOvAir.Visibility = Windows.Visibility.Visible
            btnOvO2.Visibility = Windows.Visibility.Visible
            btnOvN2.Visibility = Windows.Visibility.Visible
            btnOvCO2.Visibility = Windows.Visibility.Visible
            btnOvOff.Visibility = Windows.Visibility.Visible
            lblTMFC5.Visibility = Windows.Visibility.Visible
            lblTDR5.Visibility = Windows.Visibility.Visible
        Else
            ' Hidden, unlike Collapsed, keeps the controls' layout space, so the rest of the grid
            ' does not shift when overlay is off.
            btnTMFC5R.Visibility = Windows.Visibility.Hidden
            btnTMFC5On.Visibility = Windows.Visibility.Hidden
            btnTMFC5Off.Visibility = Windows.Visibility.Hidden
            btnTMFC5SP.Visibility = Windows.Visibility.Hidden
            lblMaxT5.Visibility = Windows.Visibility.Hidden
            lblIntT5.Visibility = Windows.Visibility.Hidden
            lblSWRev5.Visibility = Windows.Visibility.Hidden

            lblOvly.Visibility = Windows.Visibility.Hidden
            btnOvlR.Visibility = Windows.Visibility.Hidden
            btnOvAir.Visibility = Windows.Visibility.Hidden
            btnOvO2.Visibility = Windows.Visibility.Hidden
            btnOvN2.Visibility = Windows.Visibility.Hidden
            btnOvCO2.Visibility = Windows.Visibility.Hidden
            btnOvOff.Visibility = Windows.Visibility.Hidden
            lblTMFC5.Visibility = Windows.Visibility.Hidden
            lblTDR5.Visibility = Windows.Visibility.Hidden
        End If


        ' With one controller, rows 2 to 4 and the air row are relabelled as sparge gases. Their
        ' setpoint, temperature, revision and turn-down readouts are hidden, and later their state
        ' comes from the sparge group logic rather than per-row blocks.
        If _moduleUnit.NumTMFCs = 1 Then
            lblTMFC2.Text = "Sparge CO2"
            lblTMFC3.Text = "Sparge N2"
            lblTMFC4.Text = "Sparge O2"
            lblSAir.Visibility = Windows.Visibility.Visible
            lblSAir.Text = "Sparge Air"

            btnSAirR.Visibility = Windows.Visibility.Visible
            btnSAirOn.Visibility = Windows.Visibility.Visible
            btnSAirOff.Visibility = Windows.Visibility.Visible
            btnTMFC2SP.Visibility = Windows.Visibility.Hidden
            btnTMFC3SP.Visibility = Windows.Visibility.Hidden
            btnTMFC4SP.Visibility = Windows.Visibility.Hidden
            lblMaxT2.Visibility = Windows.Visibility.Hidden
            lblMaxT3.Visibility = Windows.Visibility.Hidden
            lblMaxT4.Visibility = Windows.Visibility.Hidden
            lblIntT2.Visibility = Windows.Visibility.Hidden
            lblIntT3.Visibility = Windows.Visibility.Hidden
            lblIntT4.Visibility = Windows.Visibility.Hidden
            lblSWRev2.Visibility = Windows.Visibility.Hidden
            lblSWRev3.Visibility = Windows.Visibility.Hidden
            lblSWRev4.Visibility = Windows.Visibility.Hidden
            lblTDR2.Visibility = Windows.Visibility.Hidden
            lblTDR3.Visibility = Windows.Visibility.Hidden
            lblTDR4.Visibility = Windows.Visibility.Hidden

        ElseIf _moduleUnit.NumTMFCs = 3 Then
            ' With three controllers, rows 2 and 3 are full controllers with readouts. Row 4 and
            ' the air row become sparge O2 and sparge N2 rows without readouts.
            lblTMFC2.Text = "TMFC2"
            lblTMFC3.Text = "TMFC3"
            lblTMFC4.Text = "Sparge O2"
            lblSAir.Visibility = Windows.Visibility.Visible
            lblSAir.Text = "Sparge N2"

            btnSAirR.Visibility = Windows.Visibility.Visible
            btnSAirOn.Visibility = Windows.Visibility.Visible
            btnSAirOff.Visibility = Windows.Visibility.Visible
            btnTMFC2SP.Visibility = Windows.Visibility.Visible
            btnTMFC3SP.Visibility = Windows.Visibility.Visible
            btnTMFC4SP.Visibility = Windows.Visibility.Hidden
            lblMaxT2.Visibility = Windows.Visibility.Visible
            lblMaxT3.Visibility = Windows.Visibility.Visible
            lblMaxT4.Visibility = Windows.Visibility.Hidden
            lblIntT2.Visibility = Windows.Visibility.Visible
            lblIntT3.Visibility = Windows.Visibility.Visible
            lblIntT4.Visibility = Windows.Visibility.Hidden
            lblSWRev2.Visibility = Windows.Visibility.Visible
            lblSWRev3.Visibility = Windows.Visibility.Visible
            lblSWRev4.Visibility = Windows.Visibility.Hidden
            lblTDR2.Visibility = Windows.Visibility.Visible
            lblTDR3.Visibility = Windows.Visibility.Visible
            lblTDR4.Visibility = Windows.Visibility.Hidden
        ElseIf _moduleUnit.NumTMFCs = 4 Then
            ' With four controllers, all rows carry readouts and the sparge air row is hidden
            ' entirely.
            lblTMFC2.Text = "TMFC2"
            lblTMFC3.Text = "TMFC3"
            lblTMFC4.Text = "TMFC4"
            lblSAir.Visibility = Windows.Visibility.Hidden
            btnSAirR.Visibility = Windows.Visibility.Hidden
            btnSAirOn.Visibility = Windows.Visibility.Hidden
            btnSAirOff.Visibility = Windows.Visibility.Hidden
            btnTMFC2SP.Visibility = Windows.Visibility.Visible
            btnTMFC3SP.Visibility = Windows.Visibility.Visible
            btnTMFC4SP.Visibility = Windows.Visibility.Visible
            lblMaxT2.Visibility = Windows.Visibility.Visible
            lblMaxT3.Visibility = Windows.Visibility.Visible
            lblMaxT4.Visibility = Windows.Visibility.Visible
            lblIntT2.Visibility = Windows.Visibility.Visible
            lblIntT3.Visibility = Windows.Visibility.Visible
            lblIntT4.Visibility = Windows.Visibility.Visible
            lblSWRev2.Visibility = Windows.Visibility.Visible
            lblSWRev3.Visibility = Windows.Visibility.Visible
            lblSWRev4.Visibility = Windows.Visibility.Visible
            lblTDR2.Visibility = Windows.Visibility.Visible
            lblTDR3.Visibility = Windows.Visibility.Visible
            lblTDR4.Visibility = Windows.Visibility.Visible
        End If

        ' Row 1 and overlay-row On/Off buttons are re-enabled on every refresh, whatever state
        ' they were left in.
        btnTMFC1On.IsEnabled = True
        btnTMFC1Off.IsEnabled = True
        btnTMFC5On.IsEnabled = True
        btnTMFC5Off.IsEnabled = True
        ' Dim (3) gives four slots, 0 to 3, loaded from module 3 channels 0 to 3. Later blocks
        ' reuse slots 1 to 3 for other channels.
        Dim O2SpargeOvr(3) As Int64
        Dim bFound As Boolean = False
        Dim Indx As Integer
        For Indx = 0 To 3
            O2SpargeOvr(Indx) = _moduleUnit.HdwModOutOverride(3, Indx)               'sparge gases
        Next

        If _moduleUnit.NumTMFCs = 1 Then
            ' The whole sparge group counts as released only when all four words are at or above
            ' the marker. One overridden channel is enough to take the else branch.
            If O2SpargeOvr(0) >= &H100000000L And O2SpargeOvr(1) >= &H100000000L And O2SpargeOvr(2) >= &H100000000L And O2SpargeOvr(3) >= &H100000000L Then
                ReleaseSpargeOverride()
            Else
                For Indx = 0 To 3
                    ' The first channel whose low 16 bits are nonzero wins and is passed
                    ' one-based, so 0 can mean no channel on. For example, words (0, 0, 2000, 0)
                    ' give OverrideSpargeGas(3).
                    If (O2SpargeOvr(Indx) And &HFFFF&) > 0 Then
                        OverrideSpargeGas(Indx + 1)
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound = False Then
                    OverrideSpargeGas(0)
                End If
            End If
        ElseIf _moduleUnit.NumTMFCs = 3 Then
            ' Slot 0 (module 3 channel 0) drives the air row. The R button is checked before the
            ' release helper runs.
            If O2SpargeOvr(0) >= &H100000000L Then '        if last gas was override turn on autoblend
                btnSAirR.IsChecked = True
                ReleaseAirOvr()
            Else
                If (O2SpargeOvr(0) And &HFFFF&) > 0 Then
                    OverrideSAir(True)
                Else
                    OverrideSAir(False)
                End If
            End If
            ' Slot 1 (module 3 channel 1) drives the row-4 buttons here, the same channel
            ' OverrideTMFC4 writes.
            If O2SpargeOvr(1) >= &H100000000L Then '        if last gas was override turn on autoblend
                btnTMFC4R.IsChecked = True
                ReleaseTMFC4Ovr()
            Else
                If (O2SpargeOvr(1) And &HFFFF&) > 0 Then
                    OverrideTMFC4(True)
                Else
                    OverrideTMFC4(False)
                End If
            End If
        End If

        'Gases Row
        Dim OvlGasOvr(3) As Int64
        ' Overlay gases use module 3 channels 4 to 7 with the same rules as the sparge group: all
        ' released, else first channel on, else 0.
        If _moduleUnit.OverlayMix Then
            bFound = False
            Dim Indx2 As Integer
            For Indx2 = 0 To 3
                OvlGasOvr(Indx2) = _moduleUnit.HdwModOutOverride(3, Indx2 + 4)               'ovly gases
            Next
            If OvlGasOvr(0) >= &H100000000L And OvlGasOvr(1) >= &H100000000L And OvlGasOvr(2) >= &H100000000L And OvlGasOvr(3) >= &H100000000L Then
                ReleaseOvlyOverride()
            Else
                For Indx2 = 0 To 3
                    If (OvlGasOvr(Indx2) And &HFFFF&) > 0 Then
                        OverrideOvlyGas(Indx2 + 1)
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound = False Then
                    OverrideOvlyGas(0)
                End If
            End If
        End If
        'TMFC1
        If _moduleUnit.HdwModOutOverride(4, 13) >= &H100000000L Then
            ' A word at or above &H100000000 means the row follows its normal output. No on/off
            ' test is made.
            ReleaseTMFC1Ovr()
        Else
            ' Row 1 stores on as 65537000 and off as 65536000. 65537000 Mod 65536 = 1000 gives on,
            ' and 65536000 Mod 65536 = 0 gives off.
            If _moduleUnit.HdwModOutOverride(4, 13) Mod 65536 > 0 Then
                OverrideTMFC1(True)
            Else
                OverrideTMFC1(False)
            End If
        End If

        ' TMFC1 SP field
        If _moduleUnit.HdwModOutOverride(10, 0) >= &H100000000L Then
            ' Overrides are active so disable button animation
            ReleaseTMFC1SPOvr()
            ' The release helper clears both On and Off, so R gets checked only when the value
            ' word was released too. When the value is overridden, one of On/Off is checked and R
            ' stays false.
            If (btnTMFC1On.IsChecked = False) And _
                    (btnTMFC1Off.IsChecked = False) Then '        if last gas was override turn on autoblend
                btnTMFC1R.IsChecked = True
            End If
        End If

        ' The setpoint percentage is shown with one decimal whether or not its word is overridden.
        btnTMFC1SP.Content = _moduleUnit.HdwModOutPct(10, 0).ToString("F1")
        'Sparge TMFC - Int and Max Temp
        lblIntT1.Text = (CSng(_moduleUnit.HdwModRawInput(10, 2)) / 10.0).ToString("F1")
        ' Raw temperatures are in tenths. For example, a raw 253 shows as "25.3".
        lblMaxT1.Text = (CSng(_moduleUnit.HdwModRawInput(10, 4)) / 10.0).ToString("F1")
        'TMD Device ID
        lblSWRev1.Text = Chr(_moduleUnit.HdwModRawInput(10, 6) Mod 256) & "." & _
                       _moduleUnit.HdwModRawInput(10, 6) \ 256 & "." & _
                       _moduleUnit.HdwModRawInput(10, 7) Mod 256 & "." & _
                       _moduleUnit.HdwModRawInput(10, 7) \ 256 & "     " & _
                       _moduleUnit.HdwTMFCDeviceID(10)
        'TMD Turn down ratio
        lblTDR1.Text = (_moduleUnit.HdwTMFCTurnDown(10)).ToString("F0") & ":1"

        ' Per-row readouts for rows 2 and 3 exist only with three or four controllers. With one,
        ' those rows belong to the sparge group handled above.
        If _moduleUnit.NumTMFCs = 3 Or _moduleUnit.NumTMFCs = 4 Then
            'TMFC 2
            O2SpargeOvr(1) = _moduleUnit.HdwModOutOverride(3, 3)
            ' Slot 1 is reloaded from module 3 channel 3, overwriting the channel-1 word used
            ' above. Rows 2, 3 and 4 use channels 3, 2 and 1, the reverse of row order.
            If O2SpargeOvr(1) >= &H100000000L Then
                ReleaseTMFC2Ovr()
            Else
                ' Row 2's words are 2000 and 0 (see OverrideTMFC2), so 2000 Mod 65536 = 2000 reads
                ' as on.
                If O2SpargeOvr(1) Mod 65536 > 0 Then
                    OverrideTMFC2(True)
                Else
                    OverrideTMFC2(False)
                End If
            End If

            'TMFC 2 SP field
            If _moduleUnit.HdwModOutOverride(11, 0) >= &H100000000L Then
                ' Overrides are active so disable button animation
                ReleaseTMFC2SPOvr()
                ' Same rule as row 1: R is checked only if the value step above left both On and
                ' Off clear.
                If (btnTMFC2On.IsChecked = False) And _
                    (btnTMFC2Off.IsChecked = False) Then '        if last gas was override turn on autoblend
                    btnTMFC2R.IsChecked = True
                End If
            End If

            ' Rows 1 to 5 read their setpoint, temperatures, revision and turn-down from modules
            ' 10 to 14 in order.
            btnTMFC2SP.Content = _moduleUnit.HdwModOutPct(11, 0).ToString("F1")
            'Sparge TMFC - Int and Max Temp
            lblIntT2.Text = (CSng(_moduleUnit.HdwModRawInput(11, 2)) / 10.0).ToString("F1")
            ' The revision string below takes each raw word's low byte and high byte. For example,
            ' raw 6 = 578 and raw 7 = 1281 give "B.2.1.5", followed by the device ID.
            lblMaxT2.Text = (CSng(_moduleUnit.HdwModRawInput(11, 4)) / 10.0).ToString("F1")
            'TMD Device ID
            lblSWRev2.Text = Chr(_moduleUnit.HdwModRawInput(11, 6) Mod 256) & "." & _
                           _moduleUnit.HdwModRawInput(11, 6) \ 256 & "." & _
                           _moduleUnit.HdwModRawInput(11, 7) Mod 256 & "." & _
                           _moduleUnit.HdwModRawInput(11, 7) \ 256 & "     " & _
                           _moduleUnit.HdwTMFCDeviceID(11)
            'TMD Turn down ratio
            lblTDR2.Text = (_moduleUnit.HdwTMFCTurnDown(11)).ToString("F0") & ":1"

            'TMFC 3
            O2SpargeOvr(2) = _moduleUnit.HdwModOutOverride(3, 2)
            ' Row 3 reads module 3 channel 2 into slot 2, replacing the channel-2 word loaded
            ' earlier with the same value.
            If O2SpargeOvr(2) >= &H100000000L Then
                ReleaseTMFC3Ovr()
            Else
                If O2SpargeOvr(2) Mod 65536 > 0 Then
                    OverrideTMFC3(True)
                Else
                    OverrideTMFC3(False)
                End If
            End If

            'TMFC3 SP field
            If _moduleUnit.HdwModOutOverride(12, 0) >= &H100000000L Then
                ' Overrides are active so disable button animation
                ReleaseTMFC3SPOvr()
                If (btnTMFC3On.IsChecked = False) And _
                    (btnTMFC3Off.IsChecked = False) Then '        if last gas was override turn on autoblend
                    btnTMFC3R.IsChecked = True
                End If
            End If

            ' Row 3 readouts come from module 12.
            btnTMFC3SP.Content = _moduleUnit.HdwModOutPct(12, 0).ToString("F1")
            'Sparge TMFC - Int and Max Temp
            lblIntT3.Text = (CSng(_moduleUnit.HdwModRawInput(12, 2)) / 10.0).ToString("F1")
            ' The turn-down label below prints the ratio with no decimals plus ":1". For example,
            ' 20 becomes "20:1".
            lblMaxT3.Text = (CSng(_moduleUnit.HdwModRawInput(12, 4)) / 10.0).ToString("F1")
            'TMD Device ID
            lblSWRev3.Text = Chr(_moduleUnit.HdwModRawInput(12, 6) Mod 256) & "." & _
                           _moduleUnit.HdwModRawInput(12, 6) \ 256 & "." & _
                           _moduleUnit.HdwModRawInput(12, 7) Mod 256 & "." & _
                           _moduleUnit.HdwModRawInput(12, 7) \ 256 & "     " & _
                           _moduleUnit.HdwTMFCDeviceID(12)
            'TMD Turn down ratio
            lblTDR3.Text = (_moduleUnit.HdwTMFCTurnDown(12)).ToString("F0") & ":1"

        End If

        'TMFC 4
        If _moduleUnit.NumTMFCs = 4 Then
            ' Row 4 reads channel 1 into slot 3, which until now held channel 3. With three
            ' controllers, row 4 was already set in the sparge branch from the same channel.
            O2SpargeOvr(3) = _moduleUnit.HdwModOutOverride(3, 1)
            ' Only with four controllers does row 4 get the released/on/off handling as a full row
            ' here.
            If O2SpargeOvr(3) >= &H100000000L Then
                ReleaseTMFC4Ovr()
            Else
                If O2SpargeOvr(3) Mod 65536 > 0 Then
                    OverrideTMFC4(True)
                Else
                    OverrideTMFC4(False)
                End If
            End If

            'TMFC4 SP field

            If _moduleUnit.HdwModOutOverride(13, 0) >= &H100000000L Then
                ' Overrides are active so disable button animation
                ReleaseTMFC4SPOvr()
                If (btnTMFC4On.IsChecked = False) And _
                    (btnTMFC4Off.IsChecked = False) Then '        if last gas was override turn on autoblend
                    btnTMFC4R.IsChecked = True
                End If
            End If

            ' Row 4 readouts come from module 13.
            btnTMFC4SP.Content = _moduleUnit.HdwModOutPct(13, 0).ToString("F1")
            'Sparge TMFC - Int and Max Temp
            lblIntT4.Text = (CSng(_moduleUnit.HdwModRawInput(13, 2)) / 10.0).ToString("F1")
            lblMaxT4.Text = (CSng(_moduleUnit.HdwModRawInput(13, 4)) / 10.0).ToString("F1")
            'TMD Device ID
            lblSWRev4.Text = Chr(_moduleUnit.HdwModRawInput(13, 6) Mod 256) & "." & _
                           _moduleUnit.HdwModRawInput(13, 6) \ 256 & "." & _
                           _moduleUnit.HdwModRawInput(13, 7) Mod 256 & "." & _
                           _moduleUnit.HdwModRawInput(13, 7) \ 256 & "     " & _
                           _moduleUnit.HdwTMFCDeviceID(13)
            'TMD Turn down ratio
            lblTDR4.Text = (_moduleUnit.HdwTMFCTurnDown(13)).ToString("F0") & ":1"

        End If
        ' The overlay row uses value word (4,14) and module 14. When overlay is off, this block is
        ' skipped and the hidden controls keep their last state.
        If _moduleUnit.OverlayTMFC Then
            'TMFC 5 Value 
            If _moduleUnit.HdwModOutOverride(4, 14) >= &H100000000L Then
                ReleaseTMFCOvlOvr()
            Else
                ' Uses the same 65537000/65536000 encoding as row 1.
                If _moduleUnit.HdwModOutOverride(4, 14) Mod 65536 > 0 Then
                    OverrideTMFC5(True)
                Else
                    OverrideTMFC5(False)
                End If
            End If

            'TMFC5 SP field
            If _moduleUnit.HdwModOutOverride(14, 0) >= &H100000000L Then
                'Overrides are active so disable button animation
                ReleaseTMFCOvlSPOvr()
                If (btnTMFC5On.IsChecked = False) And _
                    (btnTMFC5Off.IsChecked = False) Then
                    'if last gas was override turn on autoblend
                    btnTMFC5R.IsChecked = True
                End If
            End If
            'TMFC5 SP
            btnTMFC5SP.Content = _moduleUnit.HdwModOutPct(14, 0).ToString("F1")
            'Sparge TMFC - Int and Max Temp
            lblIntT5.Text = (CSng(_moduleUnit.HdwModRawInput(14, 2)) / 10.0).ToString("F1")
            lblMaxT5.Text = (CSng(_moduleUnit.HdwModRawInput(14, 4)) / 10.0).ToString("F1")
            'TMD Device ID
            lblSWRev5.Text = Chr(_moduleUnit.HdwModRawInput(14, 6) Mod 256) & "." & _
                           _moduleUnit.HdwModRawInput(14, 6) \ 256 & "." & _
                           _moduleUnit.HdwModRawInput(14, 7) Mod 256 & "." & _
                           _moduleUnit.HdwModRawInput(14, 7) \ 256 & "     " & _
                           _moduleUnit.HdwTMFCDeviceID(14)
            'TMD Turn down ratio
            lblTDR5.Text = (_moduleUnit.HdwTMFCTurnDown(14)).ToString("F0") & ":1"
        End If
    End Sub

    ''' <summary>
    ''' Releases the value word and then the setpoint word for rows 1 to 4 and the overlay row. The
    ''' sparge group and overlay gas selector are not called here.
    ''' </summary>
    Private Sub ReleaseTMFCOverrides()
        ReleaseTMFC1Ovr()
        ReleaseTMFC1SPOvr()
        ReleaseTMFC2Ovr()
        ReleaseTMFC2SPOvr()
        ReleaseTMFC3Ovr()
        ReleaseTMFC3SPOvr()
        ReleaseTMFC4Ovr()
        ReleaseTMFC4SPOvr()
        ReleaseTMFCOvlOvr()
        ReleaseTMFCOvlSPOvr()
    End Sub

    ''' <summary>
    ''' Raises the word to the released marker only if it is below it, so a word already at or above
    ''' it is left alone. Clears On and Off but leaves R as is.
    ''' </summary>
    Private Sub ReleaseTMFC1Ovr()
        'TMFC1
        If _moduleUnit.HdwModOutOverride(4, 13) < &H100000000L Then
            _moduleUnit.HdwModOutOverride(4, 13) = &H100000000L
        End If
        btnTMFC1On.IsChecked = False
        btnTMFC1Off.IsChecked = False
    End Sub
    ''' <summary>
    ''' Releases row 1's setpoint word (module 10 channel 0) with the same marker. No buttons
    ''' change.
    ''' </summary>
    Private Sub ReleaseTMFC1SPOvr()
        'TMFC1 SP field
        If _moduleUnit.HdwModOutOverride(10, 0) < &H100000000L Then
            _moduleUnit.HdwModOutOverride(10, 0) = &H100000000L
        End If
    End Sub
    ''' <summary>
    ''' Both row-1 words stay below &amp;H100000000: 65537000 = 65536 × 1000 + 1000, and 65536000 =
    ''' 65536 × 1000. The write is skipped when the word already holds the value, so repeated
    ''' refreshes do not rewrite it. R is always unchecked.
    ''' </summary>
    Private Sub OverrideTMFC1(ByVal TMFCOn As Boolean)
        Dim New1 As Int64
        If TMFCOn = True Then
            New1 = 65537000


            btnTMFC1On.IsChecked = True
            btnTMFC1Off.IsChecked = False
        Else
            New1 = 65536000
            btnTMFC1On.IsChecked = False
            btnTMFC1Off.IsChecked = True
        End If
        If (_moduleUnit.HdwModOutOverride(4, 13) <> New1) Then
            _moduleUnit.HdwModOutOverride(4, 13) = New1
        End If
        btnTMFC1R.IsChecked = False
    End Sub
    ''' <summary>
    ''' Row 2 writes 2000 or 0 to module 3 channel 3, unlike rows 1 and 5. RefreshGasOvr reads
    ''' either back through the low-16-bit test.
    ''' </summary>
    Private Sub OverrideTMFC2(ByVal TMFCOn As Boolean)
        Dim O2SpargeNew As Int64
        If TMFCOn = True Then
            O2SpargeNew = 2000
            btnTMFC2On.IsChecked = True
            btnTMFC2Off.IsChecked = False
        Else
            O2SpargeNew = 0
            btnTMFC2On.IsChecked = False
            btnTMFC2Off.IsChecked = True
        End If
        If _moduleUnit.HdwModOutOverride(3, 3) <> O2SpargeNew Then
            _moduleUnit.HdwModOutOverride(3, 3) = O2SpargeNew
        End If
        btnTMFC2R.IsChecked = False
    End Sub
    ''' <summary>
    ''' Row 3 uses module 3 channel 2 with the same 2000/0 words.
    ''' </summary>
    Private Sub OverrideTMFC3(ByVal TMFCOn As Boolean)
        Dim O2SpargeNew As Int64
        If TMFCOn = True Then
            O2SpargeNew = 2000
            btnTMFC3On.IsChecked = True
            btnTMFC3Off.IsChecked = False
        Else
            O2SpargeNew = 0
            btnTMFC3On.IsChecked = False
            btnTMFC3Off.IsChecked = True
        End If
        If _moduleUnit.HdwModOutOverride(3, 2) <> O2SpargeNew Then
            _moduleUnit.HdwModOutOverride(3, 2) = O2SpargeNew
        End If
        btnTMFC3R.IsChecked = False
    End Sub
    ''' <summary>
    ''' Module 3 channel 1 serves both the four-controller row 4 and the three-controller sparge O2
    ''' row. Both callers share this writer.
    ''' </summary>
    Private Sub OverrideTMFC4(ByVal TMFCOn As Boolean)
        Dim O2SpargeNew As Int64
        If TMFCOn = True Then
            O2SpargeNew = 2000
            btnTMFC4On.IsChecked = True
            btnTMFC4Off.IsChecked = False
        Else
            O2SpargeNew = 0
            btnTMFC4On.IsChecked = False
            btnTMFC4Off.IsChecked = True
        End If
        If _moduleUnit.HdwModOutOverride(3, 1) <> O2SpargeNew Then
            _moduleUnit.HdwModOutOverride(3, 1) = O2SpargeNew
        End If
        btnTMFC4R.IsChecked = False
    End Sub
    ''' <summary>
    ''' The overlay row uses word (4,14) with row 1's 65537000/65536000 encoding.
    ''' </summary>
    Private Sub OverrideTMFC5(ByVal TMFCOn As Boolean)
        Dim New1 As Int64
        If TMFCOn = True Then
            New1 = 65537000


            btnTMFC5On.IsChecked = True
            btnTMFC5Off.IsChecked = False
        Else
            New1 = 65536000
            btnTMFC5On.IsChecked = False
            btnTMFC5Off.IsChecked = True
        End If
        If (_moduleUnit.HdwModOutOverride(4, 14) <> New1) Then
            _moduleUnit.HdwModOutOverride(4, 14) = New1
        End If
        btnTMFC5R.IsChecked = False
    End Sub

    ''' <summary>
    ''' Writes 2000 or 0 to module 3 channel 0. RefreshGasOvr calls this only in the
    ''' three-controller layout, where that row is labelled sparge N2.
    ''' </summary>
    Private Sub OverrideSAir(ByVal TMFCOn As Boolean)
        Dim SAirNew As Int64
        If TMFCOn = True Then
            SAirNew = 2000
            btnSAirOn.IsChecked = True
            btnSAirOff.IsChecked = False
        Else
            SAirNew = 0
            btnSAirOn.IsChecked = False
            btnSAirOff.IsChecked = True
        End If
        If (_moduleUnit.HdwModOutOverride(3, 0) <> SAirNew) Then
            _moduleUnit.HdwModOutOverride(3, 0) = SAirNew
        End If
        btnSAirR.IsChecked = False
    End Sub

    ''' <summary>
    ''' Raises module 3 channel 3 to the released marker. This channel is also one of the four
    ''' sparge words tested with a single controller, so calling it through ReleaseTMFCOverrides
    ''' raises that word too.
    ''' </summary>
    Private Sub ReleaseTMFC2Ovr()
        'TMFC 2
        If _moduleUnit.HdwModOutOverride(3, 3) < &H100000000L Then
            _moduleUnit.HdwModOutOverride(3, 3) = &H100000000L
        End If
        btnTMFC2On.IsChecked = False
        btnTMFC2Off.IsChecked = False

    End Sub

End Class
