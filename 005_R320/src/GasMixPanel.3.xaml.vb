' Drives the gas-mix panel's toggle buttons, which switch the O2, N2, CO2 and main gas flow loops
' between off, on and mix; it also checks cascade limits across the four mixing loops, sets the
' number of displayed decimals and resets per-loop flow totals. Every handler reads the shared
' _analyzerUnit and the mbOvly flag. When mbOvly is set, OvlyMixMode and loops 19 to 22 are used
' in place of GasMixMode and loops 14 to 17. Loop changes go through SetGasLoopMode and mix-mode
' changes through SetGasMixMode. Refusals and confirmations appear as modal WinPopupMsg dialogs
' placed next to a control.
Option Strict Off

Imports System
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class GasMixPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Switches loop GASFLOW2 off. The Off, On and Mix handlers of each gas act only when the click
    ''' left their button checked.
    ''' </summary>
    Private Sub btnO2Off_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnO2Off.Click
        If btnO2Off.IsChecked Then
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW2)
            ' O2 off clears the mix when the current mix is FourGas, ThreeGas or OxygenEnriched,
            ' which are the listed modes the O2 mix check does not refuse. It also clears the mix
            ' whenever the overlay is shown or there is at most one TMFC; in overlay, OvlyMixMode
            ' is not consulted here.
            If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas Or _
               _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas Or _
               _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Or _
               mbOvly Or _analyzerUnit.NumTMFCs <= 1 Then
                ' The loop mode is sent before the mix mode, so the controller sees GASFLOW2 off
                ' before the mix is cleared.
                SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
            End If
        Else
            ' A click on the already-checked toggle unchecks it. Setting it back keeps the current
            ' selection visible and sends nothing to the controller.
            btnO2Off.IsChecked = True
        End If
    End Sub

    Private Sub btnO2On_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnO2On.Click
        If btnO2On.IsChecked Then
            ' The loop is set first, then the mix mode is adjusted to match.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW2)
            ' With the overlay or a single TMFC, a plain On puts the mix mode into On. On a
            ' multi-TMFC unit, a plain On takes the unit out of mixing, so the mix mode drops to
            ' GMOff.
            If mbOvly Or _analyzerUnit.NumTMFCs <= 1 Then
                SetGasMixMode(clsBF315Unit.GasMixMd.[On])
            Else
                SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
            End If
        Else
            ' Re-checks the button the click just cleared, so the On selection stays shown.
            btnO2On.IsChecked = True
        End If
    End Sub

    Private Sub btnO2Mix_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnO2Mix.Click
        If btnO2Mix.IsChecked Then
            If mbOvly = False Then
                ' Modes without O2 (GMOff, On, NitrogenEnriched) are refused. The button is unchecked
                ' again and Exit Sub skips the loop-mode change, so the controller keeps its
                ' current mode.
                If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.GMOff Or _
                   _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.[On] Or _
                   _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then
                    btnO2Mix.IsChecked = False
                    Dim msg As New WinPopupMsg
                    msg.Header = "R320"
                    msg.Message = _resourceStrings.GetString("sGM_SelMx")
                    msg.OKButton = True
                    ' PointToScreen converts an offset 30 left and 10 down from the button's
                    ' corner into screen coordinates, so the popup opens beside the button;
                    ' ShowDialog blocks until OK is pressed.
                    Dim pt As Point = btnO2Mix.PointToScreen(New Point(-30, 10))
                    msg.Left = pt.X : msg.Top = pt.Y
                    msg.ShowDialog()
                    Exit Sub
                End If
            Else
                ' In overlay, the same refusal is tested against OvlyMixMode instead of
                ' GasMixMode.
                If _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.GMOff Or _
                   _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.[On] Or _
                   _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then
                    btnO2Mix.IsChecked = False
                    Dim msg As New WinPopupMsg
                    msg.Header = "R320"
                    msg.Message = _resourceStrings.GetString("sGM_SelMx")
                    msg.OKButton = True
                    Dim pt As Point = btnO2Mix.PointToScreen(New Point(-30, 10))
                    msg.Left = pt.X : msg.Top = pt.Y
                    msg.ShowDialog()
                    Exit Sub
                End If
            End If
            ' Reached only when the relevant mix mode is not one of the refused modes. The loop
            ' goes to mix, but the mix mode itself is left as it is.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW2)
        Else
            btnO2Mix.IsChecked = True
        End If
    End Sub

    Private Sub btnN2Off_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnN2Off.Click
        If btnN2Off.IsChecked Then
            ' Switches loop GASFLOW3 off before deciding whether the mix must be cleared.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW3)
            ' N2 off clears the mix when the mix contains N2 (FourGas or NitrogenEnriched), in
            ' overlay, or with a single TMFC.
            If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas Or _
               _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Or _
               mbOvly Or _analyzerUnit.NumTMFCs <= 1 Then
                SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
            End If
        Else
            btnN2Off.IsChecked = True
        End If
    End Sub

    Private Sub btnN2On_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnN2On.Click
        If btnN2On.IsChecked Then
            ' Same On rule as for O2, applied to loop GASFLOW3.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW3)
            If mbOvly Or _analyzerUnit.NumTMFCs <= 1 Then
                SetGasMixMode(clsBF315Unit.GasMixMd.[On])
            Else
                SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
            End If
        Else
            btnN2On.IsChecked = True
        End If
    End Sub

    Private Sub btnN2Mix_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnN2Mix.Click
        If btnN2Mix.IsChecked Then
            If mbOvly = False Then
                ' Modes without N2 refuse an N2 mix: GMOff, On, ThreeGas and OxygenEnriched.
                If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.GMOff Or _
                   _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.[On] Or _
                   _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas Or _
                   _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Then
                    ' Unchecking first means the refused Mix button never appears selected while
                    ' the popup is open.
                    btnN2Mix.IsChecked = False
                    Dim msg As New WinPopupMsg
                    msg.Header = "R320"
                    msg.Message = _resourceStrings.GetString("sGM_SelMx")
                    msg.OKButton = True
                    Dim pt As Point = btnN2Mix.PointToScreen(New Point(-30, 10))
                    msg.Left = pt.X : msg.Top = pt.Y
                    msg.ShowDialog()
                    Exit Sub
                End If
            Else
                ' Overlay uses the same four refused modes, read from OvlyMixMode.
                If _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.GMOff Or _
                   _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.[On] Or _
                   _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.ThreeGas Or _
                   _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Then
                    btnN2Mix.IsChecked = False
                    Dim msg As New WinPopupMsg
                    msg.Header = "R320"
                    msg.Message = _resourceStrings.GetString("sGM_SelMx")
                    msg.OKButton = True
                    Dim pt As Point = btnN2Mix.PointToScreen(New Point(-30, 10))
                    msg.Left = pt.X : msg.Top = pt.Y
                    msg.ShowDialog()
                    Exit Sub
                End If
            End If
            ' Only a mix mode that passed the check above puts GASFLOW3 into mix.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW3)
        Else
            btnN2Mix.IsChecked = True
        End If
    End Sub

    Private Sub btnCO2Off_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCO2Off.Click
        If btnCO2Off.IsChecked Then
            ' Switches loop GASFLOW4 off before the mix check below.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW4)
            ' CO2 off clears the mix when the mix contains CO2 (FourGas or ThreeGas),
            ' in overlay, or with a single TMFC.
            If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas Or _
               _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas Or _
               mbOvly Or _analyzerUnit.NumTMFCs <= 1 Then
                SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
            End If
        Else
            btnCO2Off.IsChecked = True
        End If
    End Sub

    Private Sub btnCO2On_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCO2On.Click
        If btnCO2On.IsChecked Then
            ' Same On rule as for O2 and N2, applied to loop GASFLOW4.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW4)
            If mbOvly Or _analyzerUnit.NumTMFCs <= 1 Then
                SetGasMixMode(clsBF315Unit.GasMixMd.[On])
            Else
                SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
            End If
        Else
            btnCO2On.IsChecked = True
        End If
    End Sub

    Private Sub btnCO2Mix_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCO2Mix.Click
        If btnCO2Mix.IsChecked Then
            If mbOvly = False Then
                ' Modes without CO2 refuse a CO2 mix: GMOff, On, NitrogenEnriched and OxygenEnriched.
                If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.GMOff Or _
                   _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.[On] Or _
                   _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Or _
                   _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Then
                    btnCO2Mix.IsChecked = False
                    Dim msg As New WinPopupMsg
                    msg.Header = "R320"
                    msg.Message = _resourceStrings.GetString("sGM_SelMx")
                    msg.OKButton = True
                    Dim pt As Point = btnCO2Mix.PointToScreen(New Point(-30, 10))
                    msg.Left = pt.X : msg.Top = pt.Y
                    msg.ShowDialog()
                    Exit Sub
                End If
            Else
                ' Overlay refusal for CO2, tested against OvlyMixMode with the same four modes.
                If _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.GMOff Or _
                   _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.[On] Or _
                   _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Or _
                   _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Then
                    btnCO2Mix.IsChecked = False
                    Dim msg As New WinPopupMsg
                    msg.Header = "R320"
                    msg.Message = _resourceStrings.GetString("sGM_SelMx")
                    msg.OKButton = True
                    Dim pt As Point = btnCO2Mix.PointToScreen(New Point(-30, 10))
                    msg.Left = pt.X : msg.Top = pt.Y
                    msg.ShowDialog()
                    Exit Sub
                End If
            End If
            ' Puts GASFLOW4 into mix only after the mode check passed.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW4)
        Else
            btnCO2Mix.IsChecked = True
        End If
    End Sub

    Private Sub btnGasOff_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnGasOff.Click
        ' Unlike the per-gas Off buttons, this handler itself unchecks the sibling On and Mix
        ' buttons and greys the cascade label and image.
        If btnGasOff.IsChecked Then
            btnGasOn.IsChecked = False
            txtGasCasc.Foreground = Me.FindResource("mLightText")
            imgGasCasc.Source = imgCscOff.Source
            btnGasMix.IsChecked = False
            ' The mix mode is cleared before the main loop is switched off. Unlike the per-gas Off
            ' handlers, this happens unconditionally, whatever the overlay flag and TMFC count.
            SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW)
        Else
            btnGasOff.IsChecked = True
        End If
    End Sub

    Private Sub btnGasOn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnGasOn.Click
        If btnGasOn.IsChecked Then
            ' Same On rule as the per-gas buttons, applied to the main GASFLOW loop.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW)
            If mbOvly Or _analyzerUnit.NumTMFCs <= 1 Then
                SetGasMixMode(clsBF315Unit.GasMixMd.[On])
            Else
                SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
            End If
        Else
            btnGasOn.IsChecked = True
        End If
    End Sub

    Private Sub btnGasMix_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnGasMix.Click
        If btnGasMix.IsChecked Then
            If mbOvly = False Then
                ' The main gas loop refuses a mix only in GMOff and On, so every other mix mode
                ' passes, including the single-gas enriched modes.
                If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.GMOff Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.[On] Then
                    btnGasMix.IsChecked = False
                    Dim msg As New WinPopupMsg
                    msg.Header = "R320"
                    msg.Message = _resourceStrings.GetString("sGM_SelMx")
                    msg.OKButton = True
                    Dim pt As Point = btnGasMix.PointToScreen(New Point(-30, 10))
                    ' The colon-joined statements still end with Exit Sub, so the loop mode is not
                    ' changed after a refusal.
                    msg.Left = pt.X : msg.Top = pt.Y : msg.ShowDialog() : Exit Sub
                End If
            Else
                If _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.GMOff Or _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.[On] Then
                    btnGasMix.IsChecked = False
                    Dim msg As New WinPopupMsg
                    msg.Header = "R320"
                    msg.Message = _resourceStrings.GetString("sGM_SelMx")
                    msg.OKButton = True
                    Dim pt As Point = btnGasMix.PointToScreen(New Point(-30, 10))
                    msg.Left = pt.X : msg.Top = pt.Y : msg.ShowDialog() : Exit Sub
                End If
            End If
            ' Switches the main GASFLOW loop to mix once the mode check has passed.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW)
        Else
            btnGasMix.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the cascade settings of loop LpNum are acceptable. Otherwise it shows a
    ''' popup at Sender and returns False. For LpNum 14 to 17 it sums the flows of all four mixing
    ''' loops. Example, single TMFC, no overlay, LpNum 15: its own cascade high limit is 40; loop 14
    ''' is cascaded with a high limit of 30; loops 16 and 17 are not cascaded, with set points 20
    ''' and 15. The total is 40+30+20+15=105, which is over 100, so the result is False.
    ''' </summary>
    Private Function ValidateCascadeLimits(ByVal LpNum As Integer, ByVal Sender As Object) As Boolean
        Dim CascadeHiLim As Single

        'Return TRUE if Cascade limits are OK
        ValidateCascadeLimits = False

        ' Outside overlay, the loop is read at LpNum itself.
        If mbOvly = False Then
            'Set the percent flow to the Cascade High Limit (if enabled and cascaded)
            If _analyzerUnit.Loops(LpNum).CascadeFrom >= 0 Then
                ' The starting total is the loop's own cascade high limit. Only CascadeFrom is
                ' tested here, not CascadeEnable, unlike the other loops summed below.
                CascadeHiLim = _analyzerUnit.Loops(LpNum).CascadeHiLim
            Else
                ' A negative CascadeFrom means no cascade source, so validation fails before any
                ' totals are added.
                Dim msg As New WinPopupMsg
                msg.Header = "R320"
                msg.Message = _resourceStrings.GetString("sGM_NoCscFrm")
                msg.OKButton = True
                ' Sender is an Object, so PointToScreen is bound at run time under Option Strict
                ' Off. Callers must pass a control that has this method.
                Dim pt As Point = Sender.PointToScreen(New Point(-30, 10))
                msg.Left = pt.X : msg.Top = pt.Y
                msg.ShowDialog()
                Return False
            End If

            'Test if total Flow is OK
            If LpNum >= 14 And LpNum <= 17 Then
                'Add percent flow of other tmfc mfc loops
                If LpNum <> 14 Then
                    ' For each other mixing loop, the cascade high limit counts when the loop is
                    ' cascade-enabled and has a source; otherwise its set point counts. And
                    ' evaluates both operands.
                    If _analyzerUnit.Loops(14).CascadeEnable And _analyzerUnit.Loops(14).CascadeFrom >= 0 Then
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(14).CascadeHiLim
                    Else
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(14).SetPoint
                    End If
                End If

                If LpNum <> 15 Then
                    If _analyzerUnit.Loops(15).CascadeEnable And _analyzerUnit.Loops(15).CascadeFrom >= 0 Then
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(15).CascadeHiLim
                    Else
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(15).SetPoint
                    End If
                End If

                If LpNum <> 16 Then
                    If _analyzerUnit.Loops(16).CascadeEnable And _analyzerUnit.Loops(16).CascadeFrom >= 0 Then
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(16).CascadeHiLim
                    Else
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(16).SetPoint
                    End If
                End If

                If LpNum <> 17 Then
                    If _analyzerUnit.Loops(17).CascadeEnable And _analyzerUnit.Loops(17).CascadeFrom >= 0 Then
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(17).CascadeHiLim
                    Else
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(17).SetPoint
                    End If
                End If

                ' With at most one TMFC, all flows are percentages of one device, so the sum may
                ' not pass 100. A sum of exactly 100 is still accepted.
                If _analyzerUnit.NumTMFCs <= 1 Then  'total cannot exceed 100 for single tmfc
                    If CascadeHiLim > 100 Then
                        Dim msg As New WinPopupMsg
                        msg.Header = "R320"
                        msg.Message = _resourceStrings.GetString("sGM_MaxPct")
                        msg.OKButton = True
                        Dim pt As Point = Sender.PointToScreen(New Point(-30, 10))
                        msg.Left = pt.X : msg.Top = pt.Y
                        msg.ShowDialog()
                        Return False
                    End If

                Else 'total flows cant exceed totalcontrollerflow for multi tmfc
                    ' With several TMFCs, the ceiling is the unit's MixTotalFlow instead of 100.
                    ' Example: totals 60+50+40+30=180 against a MixTotalFlow of 150 fail.
                    If CascadeHiLim > _analyzerUnit.MixTotalFlow Then
                        Dim msg As New WinPopupMsg
                        msg.Header = "R320"
                        msg.Message = _resourceStrings.GetString("sGM_MaxCsc")
                        msg.OKButton = True
                        Dim pt As Point = Sender.PointToScreen(New Point(-30, 10))
                        msg.Left = pt.X : msg.Top = pt.Y
                        msg.ShowDialog()
                        Return False
                    End If
                End If

            End If

        Else

            'Set the percent flow to the Cascade High Limit (if enabled and cascaded)
            If _analyzerUnit.Loops(LpNum + 18 - 13).CascadeFrom >= 0 Then
                ' In overlay, the loop index is shifted by 18-13=5, so LpNum 14 to 17 maps to
                ' loops 19 to 22. The LpNum range test below still uses 14 to 17.
                CascadeHiLim = _analyzerUnit.Loops(LpNum + 18 - 13).CascadeHiLim
            Else
                Dim msg As New WinPopupMsg
                msg.Header = "R320"
                msg.Message = _resourceStrings.GetString("sGM_NoCscFrm")
                msg.OKButton = True
                Dim pt As Point = Sender.PointToScreen(New Point(-30, 10))
                msg.Left = pt.X : msg.Top = pt.Y
                msg.ShowDialog()
                Return False
            End If

            'Test if total Flow is OK
            If LpNum >= 14 And LpNum <= 17 Then
                'Add percent flow of other tmfc mfc loops
                If LpNum <> 14 Then
                    ' The overlay sum uses loops 19 to 22 in the same order. It skips the loop
                    ' matching LpNum, since that loop's limit is already in the total.
                    If _analyzerUnit.Loops(19).CascadeEnable And _analyzerUnit.Loops(19).CascadeFrom >= 0 Then
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(19).CascadeHiLim
                    Else
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(19).SetPoint
                    End If
                End If

                If LpNum <> 15 Then
                    If _analyzerUnit.Loops(20).CascadeEnable And _analyzerUnit.Loops(20).CascadeFrom >= 0 Then
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(20).CascadeHiLim
                    Else
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(20).SetPoint
                    End If
                End If

                If LpNum <> 16 Then
                    If _analyzerUnit.Loops(21).CascadeEnable And _analyzerUnit.Loops(21).CascadeFrom >= 0 Then
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(21).CascadeHiLim
                    Else
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(21).SetPoint
                    End If
                End If

                If LpNum <> 17 Then
                    If _analyzerUnit.Loops(22).CascadeEnable And _analyzerUnit.Loops(22).CascadeFrom >= 0 Then
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(22).CascadeHiLim
                    Else
                        CascadeHiLim = CascadeHiLim + _analyzerUnit.Loops(22).SetPoint
                    End If
                End If

                ' In overlay, the ceiling is 100 whatever the TMFC count; MixTotalFlow is not
                ' used.
                If CascadeHiLim > 100 Then
                    Dim msg As New WinPopupMsg
                    msg.Header = "R320"
                    msg.Message = _resourceStrings.GetString("sGM_MaxPct")
                    msg.OKButton = True
                    Dim pt As Point = Sender.PointToScreen(New Point(-30, 10))
                    msg.Left = pt.X : msg.Top = pt.Y
                    msg.ShowDialog()
                    Return False
                End If
            End If
        End If
        ' Loops outside 14 to 17 pass once a cascade source exists, because no total is checked
        ' for them.
        Return True          'Limits are OK
    End Function

    ''' <summary>
    ''' Each decimal-place button passes its fixed count, 0 to 3, to SetNumDecimals.
    ''' </summary>
    Private Sub btnDecPlaces0_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDecPlaces0.Click
        SetNumDecimals(0)
    End Sub

    Private Sub btnDecPlaces1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDecPlaces1.Click
        SetNumDecimals(1)
    End Sub

    Private Sub btnDecPlaces2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDecPlaces2.Click
        SetNumDecimals(2)
    End Sub

    Private Sub btnDecPlaces3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDecPlaces3.Click
        SetNumDecimals(3)
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then resets the accumulated flow total of the first mixing loop.
    ''' </summary>
    Private Sub btnRstAir_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstAir.Click
        Dim msg As New WinPopupMsg
        ' The button and its image show the active state while the modal dialog is open.
        btnRstAir.IsChecked = True : imgRst1.Source = imgRstOn.Source

        msg.Header = "R320"
        msg.Message = _resourceStrings.GetString("sGM_RstTot")
        msg.OKButton = True
        msg.CanButton = True
        ' All four reset popups are placed relative to rectN2Bar, 40 left and 20 up, not relative
        ' to the clicked button.
        Dim pt As Point = rectN2Bar.PointToScreen(New Point(-40, -20))
        msg.Left = pt.X : msg.Top = pt.Y : msg.ShowDialog()
        ' Any dialog result other than Cancel counts as a confirmation and zeroes the total.
        If msg.Result <> MessageBoxResult.Cancel Then
            ' In overlay the reset applies to loop 19, otherwise to loop 14; the offset of 5
            ' matches the one in ValidateCascadeLimits.
            If mbOvly Then
                _analyzerUnit.Loops(19).PumpTotalFlowRate = 0
            Else
                _analyzerUnit.Loops(14).PumpTotalFlowRate = 0
            End If
        End If
        ' Restores the button and image after the dialog, whether or not the reset was confirmed.
        imgRst1.Source = imgRstOff.Source : btnRstAir.IsChecked = False
    End Sub

    ''' <summary>
    ''' Same confirm-and-reset sequence for loop 15, or loop 20 in overlay.
    ''' </summary>
    Private Sub btnRstO2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstO2.Click
        Dim msg As New WinPopupMsg
        btnRstO2.IsChecked = True : imgRst2.Source = imgRstOn.Source

        msg.Header = "R320"
        msg.Message = _resourceStrings.GetString("sGM_RstTot")
        msg.OKButton = True
        msg.CanButton = True
        Dim pt As Point = rectN2Bar.PointToScreen(New Point(-40, -20))
        msg.Left = pt.X : msg.Top = pt.Y : msg.ShowDialog()
        If msg.Result <> MessageBoxResult.Cancel Then
            If mbOvly Then
                _analyzerUnit.Loops(20).PumpTotalFlowRate = 0
            Else
                _analyzerUnit.Loops(15).PumpTotalFlowRate = 0
            End If
        End If
        ' Returns the button and image to their idle state after the dialog closes.
        imgRst2.Source = imgRstOff.Source : btnRstO2.IsChecked = False
    End Sub

    ''' <summary>
    ''' Same confirm-and-reset sequence for loop 16, or loop 21 in overlay.
    ''' </summary>
    Private Sub btnRstN2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstN2.Click
        Dim msg As New WinPopupMsg
        btnRstN2.IsChecked = True : imgRst3.Source = imgRstOn.Source

        msg.Header = "R320"
        msg.Message = _resourceStrings.GetString("sGM_RstTot")
        msg.OKButton = True
        msg.CanButton = True
        Dim pt As Point = rectN2Bar.PointToScreen(New Point(-40, -20))
        msg.Left = pt.X : msg.Top = pt.Y : msg.ShowDialog()
        If msg.Result <> MessageBoxResult.Cancel Then
            If mbOvly Then
                _analyzerUnit.Loops(21).PumpTotalFlowRate = 0
            Else
                _analyzerUnit.Loops(16).PumpTotalFlowRate = 0
            End If
        End If
        ' Returns the button and image to their idle state after the dialog closes.
        imgRst3.Source = imgRstOff.Source : btnRstN2.IsChecked = False
    End Sub

    ''' <summary>
    ''' Same confirm-and-reset sequence for loop 17, or loop 22 in overlay.
    ''' </summary>
    Private Sub btnRstCO2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstCO2.Click
        Dim msg As New WinPopupMsg
        btnRstCO2.IsChecked = True : imgRst4.Source = imgRstOn.Source

        msg.Header = "R320"
        msg.Message = _resourceStrings.GetString("sGM_RstTot")
        msg.OKButton = True
        msg.CanButton = True
        Dim pt As Point = rectN2Bar.PointToScreen(New Point(-40, -20))
        msg.Left = pt.X : msg.Top = pt.Y : msg.ShowDialog()
        If msg.Result <> MessageBoxResult.Cancel Then
            If mbOvly Then
                _analyzerUnit.Loops(22).PumpTotalFlowRate = 0
            Else
                _analyzerUnit.Loops(17).PumpTotalFlowRate = 0
            End If
        End If
        ' Returns the button and image to their idle state after the dialog closes.
        imgRst4.Source = imgRstOff.Source : btnRstCO2.IsChecked = False
    End Sub

End Class
