' Runs the gas mix panel's touch controls: the decimal-place choice, set point and set point limit
' entry for the air, total gas, O2, N2 and CO2 rows, combined minimum and maximum flow entry, and
' the mix mode and per-gas On/Off/Mix buttons. Most handlers branch on mbOvly to pick either the
' overlay loops (OVLYFLOW, OVLYGAS1 to OVLYGAS4) or the gas-flow loops (GASFLOW, GASFLOW1 to
' GASFLOW4) inside _analyzerUnit, which holds all the state the panel edits. Values are entered
' through WinNum dialogs and refusals are shown in WinPopupMsg popups placed beside the pressed
' control. Most accepted edits end with RefreshGasMixScreen so the texts follow the model. Toggle
' buttons used as push buttons are held checked while their dialog is open and unchecked
' afterwards.
#Region "Imports"
Imports System.Windows
Imports System.Windows.Controls

#End Region

Partial Public Class GasMixPanel
    Inherits UserControl

#Region " ****************** R320 UCGasMixG METHODS & FUNCTIONS ************************"

#Region "Display refresh functions ------------------------------"

    ''' <summary>
    ''' Makes the four decimal-place buttons act as one radio group and stores NumDP on the
    ''' total-flow loop. Any NumDP other than 1, 2 or 3 checks the 0 button. The per-gas loops take
    ''' NumDP only outside overlay with more than one TMFC. Otherwise they are held at 1 place.
    ''' </summary>
    Private Sub SetNumDecimals(ByVal NumDP As Integer)

        ' All four are cleared first, so the If chain below leaves exactly one button checked.
        btnDecPlaces0.IsChecked = False
        btnDecPlaces1.IsChecked = False
        btnDecPlaces2.IsChecked = False
        btnDecPlaces3.IsChecked = False
        If NumDP = 3 Then btnDecPlaces3.IsChecked = True _
        Else If NumDP = 2 Then btnDecPlaces2.IsChecked = True _
        Else If NumDP = 1 Then btnDecPlaces1.IsChecked = True _
        Else btnDecPlaces0.IsChecked = True

        ' In overlay only OVLYFLOW follows NumDP. The four overlay gas loops always get 1 place,
        ' whatever was chosen.
        If mbOvly Then
            _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYFLOW).DecimalPlaces = NumDP
            _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYGAS1).DecimalPlaces = 1
            _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYGAS2).DecimalPlaces = 1
            _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYGAS3).DecimalPlaces = 1
            _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYGAS4).DecimalPlaces = 1

        Else
            _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW).DecimalPlaces = NumDP
            ' With one TMFC or none, only GASFLOW follows the chosen precision and the four gas
            ' loops stay at 1 place.
            If _analyzerUnit.NumTMFCs > 1 Then
                _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW1).DecimalPlaces = NumDP
                _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW2).DecimalPlaces = NumDP
                _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW3).DecimalPlaces = NumDP
                _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW4).DecimalPlaces = NumDP

            Else
                _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW1).DecimalPlaces = 1
                _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW2).DecimalPlaces = 1
                _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW3).DecimalPlaces = 1
                _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW4).DecimalPlaces = 1
            End If
        End If
        ' Redraws the screen so every text is formatted again with the new DecimalPlaces values.
        RefreshGasMixScreen()
    End Sub

#End Region

#Region "SetPoint Change ----------------------------------------"

    ''' <summary>
    ''' The air set point can be edited only outside overlay, with cascade off on GASFLOW1, with no
    ''' automatic mix mode (three-gas, four-gas, O2-enriched or N2-enriched) and with more than one
    ''' TMFC. In every refused case a popup explains why and the button is unchecked.
    ''' </summary>
    Private Sub btnAirSP_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAirSP.Click
        If mbOvly = False Then

            ' Reject if cascade is on
            If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW1).CascadeEnable _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then

                ' The cascade check runs before the TMFC count check. So with one TMFC and an
                ' automatic mix mode, the user sees the cascade message rather than the no-air
                ' message.
                Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_CascOn"), .OKButton = True}
                ' PointToScreen turns the offset (-30, 10) from the button's top-left corner into
                ' screen coordinates. This places the popup just left of and below that corner.
                Dim loc As Point = btnAirSP.PointToScreen(New Point(-30, 10))
                P.Left = loc.X : P.Top = loc.Y
                P.ShowDialog()
                btnAirSP.IsChecked = False : Exit Sub
            End If

            ' No TMFC - info message
            If _analyzerUnit.NumTMFCs <= 1 Then
                Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_NoAir"), .OKButton = True}
                Dim loc As Point = btnAirSP.PointToScreen(New Point(-30, 10))
                P.Left = loc.X : P.Top = loc.Y
                P.ShowDialog()
                btnAirSP.IsChecked = False : Exit Sub
            End If

            ' Air maps to GASFLOW1. DoChangeSPDialog also refreshes the screen once the dialog
            ' closes.
            DoChangeSPDialog(txtAirSP, clsBF315Loop.LoopNumber.GASFLOW1)
        Else
            ' Overlay - no air
            Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_NoAir"), .OKButton = True}
            Dim loc As Point = btnAirSP.PointToScreen(New Point(-30, 10))
            P.Left = loc.X : P.Top = loc.Y
            P.ShowDialog()
            btnAirSP.IsChecked = False : Exit Sub
        End If
        btnAirSP.IsChecked = False
    End Sub

    ''' <summary>
    ''' The air limits edit GASFLOW1 in normal mode and OVLYGAS1 in overlay. The button is forced
    ''' checked so it looks pressed while the limit dialog is open.
    ''' </summary>
    Private Sub btnAirHiLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAirHiLim.Click
        btnAirHiLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtAirHiLim, clsBF315Loop.LoopNumber.GASFLOW1, True)
        Else
            DoChangeSPLimDialog(txtAirHiLim, clsBF315Loop.LoopNumber.OVLYGAS1, True)
        End If
        btnAirHiLim.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same as the high limit, but the low limit is edited (High = False).
    ''' </summary>
    Private Sub btnAirLoLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAirLoLim.Click
        btnAirLoLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtAirLoLim, clsBF315Loop.LoopNumber.GASFLOW1, False)
        Else
            DoChangeSPLimDialog(txtAirLoLim, clsBF315Loop.LoopNumber.OVLYGAS1, False)
        End If
        btnAirLoLim.IsChecked = False
    End Sub

    ''' <summary>
    ''' The gas row edits the total-flow loop, GASFLOW or OVLYFLOW. Only that loop's own cascade
    ''' flag blocks the edit; the mix mode does not.
    ''' </summary>
    Private Sub btnGasSP_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnGasSP.Click
        If mbOvly = False Then
            ' Reject if cascade is on
            If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW).CascadeEnable Then
                Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_CascOn"), .OKButton = True}
                Dim loc As Point = btnGasSP.PointToScreen(New Point(-30, 10))
                P.Left = loc.X : P.Top = loc.Y
                P.ShowDialog()
                btnGasSP.IsChecked = False : Exit Sub
            End If
            DoChangeSPDialog(txtGasSP, clsBF315Loop.LoopNumber.GASFLOW)
        Else
            ' In overlay, cascade on refuses the edit silently, with no popup.
            If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYFLOW).CascadeEnable Then
                btnGasSP.IsChecked = False : Exit Sub
            End If
            DoChangeSPDialog(txtGasSP, clsBF315Loop.LoopNumber.OVLYFLOW)
        End If
        btnGasSP.IsChecked = False
    End Sub
    ''' <summary>
    ''' The total-flow high limit goes to GASFLOW, or to OVLYFLOW in overlay.
    ''' </summary>
    Private Sub btnGasHiLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnGasHiLim.Click
        btnGasHiLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtGasHiLim, clsBF315Loop.LoopNumber.GASFLOW, True)
        Else
            DoChangeSPLimDialog(txtGasHiLim, clsBF315Loop.LoopNumber.OVLYFLOW, True)
        End If
        btnGasHiLim.IsChecked = False
    End Sub
    Private Sub btnGasLoLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnGasLoLim.Click
        btnGasLoLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtGasLoLim, clsBF315Loop.LoopNumber.GASFLOW, False)
        Else
            DoChangeSPLimDialog(txtGasLoLim, clsBF315Loop.LoopNumber.OVLYFLOW, False)
        End If
        btnGasLoLim.IsChecked = False
    End Sub

    ''' <summary>
    ''' The O2 row uses GASFLOW2, or OVLYGAS2 in overlay. It follows the same cascade and
    ''' automatic-mode rule as air but has no TMFC count check.
    ''' </summary>
    Private Sub btnO2SP_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnO2SP.Click
        If mbOvly = False Then
            ' Reject if cascade is on
            If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW2).CascadeEnable _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then

                Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_CascOn"), .OKButton = True}
                Dim loc As Point = btnO2SP.PointToScreen(New Point(-30, 10))
                P.Left = loc.X : P.Top = loc.Y
                P.ShowDialog()
                btnO2SP.IsChecked = False : Exit Sub
            End If
            DoChangeSPDialog(txtO2SP, clsBF315Loop.LoopNumber.GASFLOW2)
        Else
            ' In overlay the only block is cascade on OVLYGAS2, and it is refused without a
            ' message.
            If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYGAS2).CascadeEnable Then
                btnO2SP.IsChecked = False : Exit Sub
            End If
            DoChangeSPDialog(txtO2SP, clsBF315Loop.LoopNumber.OVLYGAS2)
        End If
        btnO2SP.IsChecked = False
    End Sub

    ''' <summary>
    ''' The O2 limits edit GASFLOW2 in normal mode and OVLYGAS2 in overlay.
    ''' </summary>
    Private Sub btnO2HiLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnO2HiLim.Click
        btnO2HiLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtO2HiLim, clsBF315Loop.LoopNumber.GASFLOW2, True)
        Else
            DoChangeSPLimDialog(txtO2HiLim, clsBF315Loop.LoopNumber.OVLYGAS2, True)
        End If
        btnO2HiLim.IsChecked = False
    End Sub
    Private Sub btnO2LoLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnO2LoLim.Click
        btnO2LoLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtO2LoLim, clsBF315Loop.LoopNumber.GASFLOW2, False)
        Else
            DoChangeSPLimDialog(txtO2LoLim, clsBF315Loop.LoopNumber.OVLYGAS2, False)
        End If
        btnO2LoLim.IsChecked = False
    End Sub

    ''' <summary>
    ''' The CO2 row uses GASFLOW4, or OVLYGAS4 in overlay. In normal mode it is refused under
    ''' cascade or any automatic mix mode, and in overlay only under cascade.
    ''' </summary>
    Private Sub btnCO2SP_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCO2SP.Click
        If mbOvly = False Then
            ' Reject if cascade is on
            If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW4).CascadeEnable _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then
                Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_CascOn"), .OKButton = True}
                Dim loc As Point = btnCO2SP.PointToScreen(New Point(-30, 10))
                P.Left = loc.X : P.Top = loc.Y
                P.ShowDialog()
                btnCO2SP.IsChecked = False : Exit Sub
            End If
            DoChangeSPDialog(txtCO2SP, clsBF315Loop.LoopNumber.GASFLOW4)
        Else
            If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYGAS4).CascadeEnable Then
                btnCO2SP.IsChecked = False : Exit Sub
            End If
            DoChangeSPDialog(txtCO2SP, clsBF315Loop.LoopNumber.OVLYGAS4)
        End If
        btnCO2SP.IsChecked = False
    End Sub
    ''' <summary>
    ''' The CO2 limits edit GASFLOW4 in normal mode and OVLYGAS4 in overlay.
    ''' </summary>
    Private Sub btnCO2HiLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCO2HiLim.Click
        btnCO2HiLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtCO2HiLim, clsBF315Loop.LoopNumber.GASFLOW4, True)
        Else
            DoChangeSPLimDialog(txtCO2HiLim, clsBF315Loop.LoopNumber.OVLYGAS4, True)
        End If
        btnCO2HiLim.IsChecked = False
    End Sub
    Private Sub btnCO2LoLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCO2LoLim.Click
        btnCO2LoLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtCO2LoLim, clsBF315Loop.LoopNumber.GASFLOW4, False)
        Else
            DoChangeSPLimDialog(txtCO2LoLim, clsBF315Loop.LoopNumber.OVLYGAS4, False)
        End If
        btnCO2LoLim.IsChecked = False
    End Sub

    ''' <summary>
    ''' The N2 row uses GASFLOW3, or OVLYGAS3 in overlay, with the same refusal rules as the O2 and
    ''' CO2 rows.
    ''' </summary>
    Private Sub btnN2SP_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnN2SP.Click
        If mbOvly = False Then
            ' Reject if cascade is on
            If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW3).CascadeEnable _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then

                Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_CascOn"), .OKButton = True}
                Dim loc As Point = btnN2SP.PointToScreen(New Point(-30, 10))
                P.Left = loc.X : P.Top = loc.Y
                P.ShowDialog()
                btnN2SP.IsChecked = False : Exit Sub
            End If
            DoChangeSPDialog(txtN2SP, clsBF315Loop.LoopNumber.GASFLOW3)
        Else
            If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYGAS3).CascadeEnable Then
                btnN2SP.IsChecked = False : Exit Sub
            End If
            DoChangeSPDialog(txtN2SP, clsBF315Loop.LoopNumber.OVLYGAS3)
        End If
        btnN2SP.IsChecked = False
    End Sub
    ''' <summary>
    ''' The N2 limits edit GASFLOW3 in normal mode and OVLYGAS3 in overlay.
    ''' </summary>
    Private Sub btnN2HiLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnN2HiLim.Click
        btnN2HiLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtN2HiLim, clsBF315Loop.LoopNumber.GASFLOW3, True)
        Else
            DoChangeSPLimDialog(txtN2HiLim, clsBF315Loop.LoopNumber.OVLYGAS3, True)
        End If
        btnN2HiLim.IsChecked = False
    End Sub
    Private Sub btnN2LoLim_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnN2LoLim.Click
        btnN2LoLim.IsChecked = True
        If mbOvly = False Then
            DoChangeSPLimDialog(txtN2LoLim, clsBF315Loop.LoopNumber.GASFLOW3, False)
        Else
            DoChangeSPLimDialog(txtN2LoLim, clsBF315Loop.LoopNumber.OVLYGAS3, False)
        End If
        btnN2LoLim.IsChecked = False
    End Sub

    ''' <summary>
    ''' Hands the target text box, the unit and the loop to DoChangeGasSPDialog. It then refreshes
    ''' every time, whether or not a value was accepted.
    ''' </summary>
    Private Sub DoChangeSPDialog(ByVal sender As Object, ByVal LpNum As clsBF315Loop.LoopNumber)
        DoChangeGasSPDialog(sender, _analyzerUnit, LpNum)
        RefreshGasMixScreen()
    End Sub
    ''' <summary>
    ''' Sets the dialog range so the limits cannot cross. A new high limit may run from the current
    ''' low limit up to the factory default high for that loop's type and number. A new low limit
    ''' may run from the factory default low up to the current high limit. For example, with a low
    ''' limit of 0.5 and a factory high of 5, the high limit may be set anywhere from 0.5 to 5.
    ''' </summary>
    Private Sub DoChangeSPLimDialog(ByVal sender As Object, ByVal LpNum As clsBF315Loop.LoopNumber, ByVal High As Boolean)
        Dim Num As New WinNum(sender, False, False)
        If High Then
            Num.SetExistingValue(_analyzerUnit.Loops(LpNum).LpName, _analyzerUnit.Loops(LpNum).SPHighLimit)
            Num.SetLimits(_analyzerUnit.Loops(LpNum).SPLowLimit, _analyzerUnit.FactoryDefSPHighLim(_analyzerUnit.Loops(LpNum).LoopType, LpNum))
        Else
            Num.SetExistingValue(_analyzerUnit.Loops(LpNum).LpName, _analyzerUnit.Loops(LpNum).SPLowLimit)
            Num.SetLimits(_analyzerUnit.FactoryDefSPLowLim(_analyzerUnit.Loops(LpNum).LoopType, LpNum), _analyzerUnit.Loops(LpNum).SPHighLimit)
        End If
        ' On OK the text box is always rewritten. The model is written and the screen refreshed
        ' only when the value actually differs from the stored limit.
        If Num.ShowDialog() Then
            Dim NewValue As Single = Num.ReturnValue
            ' sender is typed Object, so .Text is resolved late at run time and callers must pass
            ' a control that has a Text property. "F" & DecimalPlaces gives a fixed-point format:
            ' with 2 places, 1.5 shows as "1.50".
            sender.Text = NewValue.ToString("F" & _analyzerUnit.Loops(LpNum).DecimalPlaces)
            If High Then
                If _analyzerUnit.Loops(LpNum).SPHighLimit <> NewValue Then
                    _analyzerUnit.Loops(LpNum).SPHighLimit = NewValue
                    RefreshGasMixScreen()
                End If
            Else
                If _analyzerUnit.Loops(LpNum).SPLowLimit <> NewValue Then
                    _analyzerUnit.Loops(LpNum).SPLowLimit = NewValue
                    RefreshGasMixScreen()
                End If
            End If
        End If
    End Sub

#End Region

#Region "SetPoint & Type Change Data ----------------------------"

    ''' <summary>
    ''' Edits the minimum combined flow, from 0 up to the current maximum. That maximum is
    ''' MaxOvlyFlow in overlay and MixTotalFlow otherwise. The dialog prompt joins the two label
    ''' texts.
    ''' </summary>
    Private Sub btnCmbMin_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCmbMin.Click
        btnCmbMin.IsChecked = True
        ' Dialog for user to enter Combine Min or Max
        Dim Num As New WinNum(sender, False, False)
        If mbOvly Then
            Num.SetExistingValue(lblCombFlow.Text & " " & lblCmbMin.Text, _analyzerUnit.MinOvlyFlow)
            Num.SetLimits(0, _analyzerUnit.MaxOvlyFlow)
        Else
            Num.SetExistingValue(lblCombFlow.Text & " " & lblCmbMin.Text, _analyzerUnit.MinMixFlow)
            Num.SetLimits(0, _analyzerUnit.MixTotalFlow)
        End If
        If Num.ShowDialog() Then
            Dim NewValue As Single = Num.ReturnValue
            ' "##0.0" always shows one decimal place, so 3 is displayed as "3.0".
            txtCmbMin.Text = Format(NewValue, "##0.0")
            If mbOvly Then
                If _analyzerUnit.MinOvlyFlow <> NewValue Then
                    _analyzerUnit.MinOvlyFlow = NewValue
                    RefreshGasMixScreen()
                End If
            Else
                If _analyzerUnit.MinMixFlow <> NewValue Then
                    _analyzerUnit.MinMixFlow = NewValue
                    RefreshGasMixScreen()
                End If
            End If
        End If
        btnCmbMin.IsChecked = False
    End Sub

    ''' <summary>
    ''' Edits the maximum combined flow, with the current minimum as the lower bound. The upper
    ''' bound comes from, in order of precedence: the OVLYFLOW high limit in overlay; the GASFLOW
    ''' high limit with exactly one TMFC; fixed values chosen by mix mode when the multi low-flow
    ''' drawer is fitted; and otherwise the GASFLOW1 high limit.
    ''' </summary>
    Private Sub btnCmbMax_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnCmbMax.Click
        btnCmbMax.IsChecked = True
        ' Dialog for user to enter Combine Min or Max
        Dim Num As New WinNum(sender, False, False)
        Num.SetExistingValue(lblCombFlow.Text & " " & lblCmbMax.Text, If(mbOvly, _analyzerUnit.MaxOvlyFlow, _analyzerUnit.MixTotalFlow))
        If mbOvly Then
            Num.SetLimits(_analyzerUnit.MinOvlyFlow, _analyzerUnit.Loops(clsBF315Loop.LoopNumber.OVLYFLOW).SPHighLimit)
        ElseIf _analyzerUnit.NumTMFCs = 1 Then
            Num.SetLimits(_analyzerUnit.MinMixFlow, _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW).SPHighLimit)

        ElseIf CheckMultiLowFlowTMFCDrawer() Then
            ' With the drawer fitted the upper bound depends on the mode: 3 for three-gas or
            ' four-gas, 2 for O2-enriched and 1 for N2-enriched.
            If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas _
                Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas Then
                Num.SetLimits(_analyzerUnit.MinMixFlow, 3)
            ElseIf _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Then
                Num.SetLimits(_analyzerUnit.MinMixFlow, 2)
            ElseIf _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then
                Num.SetLimits(_analyzerUnit.MinMixFlow, 1)
            Else
                ' In manual mixing the bound equals the number of gas loops that are On, capped at
                ' 3. So two gases On allow up to 2, and four allow up to 3. With none On,
                ' SetLimits is not called here.
                Dim NumGasManualOn As Integer = GetManualGasOnCount()
                If NumGasManualOn >= 1 And NumGasManualOn <= 3 Then
                    Num.SetLimits(_analyzerUnit.MinMixFlow, NumGasManualOn)
                ElseIf NumGasManualOn = 4 Then
                    Num.SetLimits(_analyzerUnit.MinMixFlow, 3)
                End If
            End If
        Else
            Num.SetLimits(_analyzerUnit.MinMixFlow, _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW1).SPHighLimit)
        End If
        If Num.ShowDialog() Then
            Dim NewValue As Single = Num.ReturnValue
            txtCmbMax.Text = Format(NewValue, "##0.0")
            If mbOvly Then
                If _analyzerUnit.MaxOvlyFlow <> NewValue Then
                    _analyzerUnit.MaxOvlyFlow = NewValue
                    RefreshGasMixScreen()
                End If
            Else
                If _analyzerUnit.MixTotalFlow <> NewValue Then
                    ' With the drawer fitted, the set points of the gas loops that are On with a
                    ' positive set point are added up. A new total below that sum is refused. For
                    ' example, GASFLOW1 On at 0.8 and GASFLOW2 On at 0.7 give a sum of 1.5, so a
                    ' total of 1.2 is refused and 1.5 is accepted. Without the drawer the sum
                    ' stays 0, so any value from the dialog is accepted.
                    Dim SumSP As Double = 0
                    If CheckMultiLowFlowTMFCDrawer() Then
                        With _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW1)
                            If .ControlMode = clsBF315Loop.ContMode.CM_ON And .SetPoint > 0 Then SumSP += .SetPoint
                        End With
                        With _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW2)
                            If .ControlMode = clsBF315Loop.ContMode.CM_ON And .SetPoint > 0 Then SumSP += .SetPoint
                        End With
                        With _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW3)
                            If .ControlMode = clsBF315Loop.ContMode.CM_ON And .SetPoint > 0 Then SumSP += .SetPoint
                        End With
                        With _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW4)
                            If .ControlMode = clsBF315Loop.ContMode.CM_ON And .SetPoint > 0 Then SumSP += .SetPoint
                        End With
                    End If
                    If SumSP > NewValue Then

                        Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_MaxFlo"), .OKButton = True}
                        Dim loc As Point = txtO2SP.PointToScreen(New Point(-30, 10))
                        P.Left = loc.X : P.Top = loc.Y
                        P.ShowDialog()

                        btnCmbMax.IsChecked = False : Exit Sub
                    Else
                        ' The new total is stored and the screen redrawn only when it covers the
                        ' sum of the active set points.
                        _analyzerUnit.MixTotalFlow = NewValue
                        RefreshGasMixScreen()
                    End If
                End If
            End If
        End If
        btnCmbMax.IsChecked = False
    End Sub

    ''' <summary>
    ''' True only when TMFC device ID entries 10, 11, 12 and 13 all equal the same fixed ID string.
    ''' The non-short-circuit And reads all four entries every time.
    ''' </summary>
    Public Function CheckMultiLowFlowTMFCDrawer() As Boolean
        Return _analyzerUnit.HdwTMFCDeviceID(10) = "98126019" _
            And _analyzerUnit.HdwTMFCDeviceID(11) = "98126019" _
            And _analyzerUnit.HdwTMFCDeviceID(12) = "98126019" _
            And _analyzerUnit.HdwTMFCDeviceID(13) = "98126019"
    End Function

    ''' <summary>
    ''' Counts how many of GASFLOW1 to GASFLOW4 have ControlMode CM_ON, giving 0 to 4. Loops in
    ''' CM_MIX or CM_OFF are not counted. Callers use this count to scale the combined maximum flow.
    ''' </summary>
    Public Function GetManualGasOnCount() As Integer
        Dim NumGasManualOn As Integer = 0
        If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW1).ControlMode = clsBF315Loop.ContMode.CM_ON _
            Then NumGasManualOn = NumGasManualOn + 1
        If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW2).ControlMode = clsBF315Loop.ContMode.CM_ON _
            Then NumGasManualOn = NumGasManualOn + 1
        If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW3).ControlMode = clsBF315Loop.ContMode.CM_ON _
            Then NumGasManualOn = NumGasManualOn + 1
        If _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW4).ControlMode = clsBF315Loop.ContMode.CM_ON _
            Then NumGasManualOn = NumGasManualOn + 1
        Return NumGasManualOn
    End Function

#End Region

#Region "Button Changes -----------------------------------------"

    ''' <summary>
    ''' Stops _refreshTimer and clears mbTmrStart together when the panel is unloaded, so the panel
    ''' is not refreshed while it is off screen.
    ''' </summary>
    Private Sub UCGasMixG_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        mbTmrStart = False : _refreshTimer.Stop()
    End Sub

    ''' <summary>
    ''' Each mode button's Checked handler unchecks the other three, so the four mix modes act as
    ''' one exclusive group.
    ''' </summary>
    Private Sub btn4Gas_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn4Gas.Checked
        btn3Gas.IsChecked = False : btnO2Enrh.IsChecked = False : btnN2Enrh.IsChecked = False
    End Sub
    ''' <summary>
    ''' A Click that leaves the button checked means it was just selected, so the mode is applied. A
    ''' Click on an already checked button would uncheck it, so it is checked again. A mode
    ''' therefore cannot be turned off by its own button.
    ''' </summary>
    Private Sub btn4Gas_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn4Gas.Click
        If btn4Gas.IsChecked = True Then
            SetGasMixMode(clsBF315Unit.GasMixMd.FourGas)
        Else
            btn4Gas.IsChecked = True
        End If
    End Sub
    Private Sub btn3Gas_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn3Gas.Checked
        btn4Gas.IsChecked = False : btnO2Enrh.IsChecked = False : btnN2Enrh.IsChecked = False
    End Sub
    Private Sub btn3Gas_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn3Gas.Click
        If btn3Gas.IsChecked = True Then
            SetGasMixMode(clsBF315Unit.GasMixMd.ThreeGas)
        Else
            btn3Gas.IsChecked = True
        End If
    End Sub
    Private Sub btnN2Enrh_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnN2Enrh.Checked
        btn4Gas.IsChecked = False : btnO2Enrh.IsChecked = False : btn3Gas.IsChecked = False
    End Sub
    Private Sub btnN2Enrh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnN2Enrh.Click
        If btnN2Enrh.IsChecked = True Then
            SetGasMixMode(clsBF315Unit.GasMixMd.NitrogenEnriched)
        Else
            btnN2Enrh.IsChecked = True
        End If
    End Sub
    Private Sub btnO2Enrh_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnO2Enrh.Checked
        btn4Gas.IsChecked = False : btn3Gas.IsChecked = False : btnN2Enrh.IsChecked = False
    End Sub
    Private Sub btnO2Enrh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnO2Enrh.Click
        If btnO2Enrh.IsChecked = True Then
            SetGasMixMode(clsBF315Unit.GasMixMd.OxygenEnriched)
        Else
            btnO2Enrh.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Shared handler for the On and Off buttons of all four gases and the Checked events of the
    ''' four mode buttons. When the multi low-flow drawer is fitted, it resets MixTotalFlow to fit
    ''' how many gases will be on after this press. It does nothing when the pressed mode button
    ''' matches the mode already active.
    ''' </summary>
    Private Sub DefaultMixedTotalFlow(ByVal sender As Object, ByVal e As RoutedEventArgs) _
    Handles btnAirOff.Click, btnAirOn.Click, btnO2Off.Click, btnO2On.Click, btnN2Off.Click, btnN2On.Click, btnCO2Off.Click, btnCO2On.Click, btn4Gas.Checked, btn3Gas.Checked, btnO2Enrh.Checked, btnN2Enrh.Checked
        Dim btn As Primitives.ToggleButton = CType(sender, Primitives.ToggleButton)
        ' The button's Content text decides the change in count. "Off" subtracts one from the
        ' current On count and "On" adds one, giving the count expected after the press. Any other
        ' content leaves the count as it is.
        Dim OffOn As String = btn.Content.ToString
        ' If an enrichment mode or 4 gas mode for this button press
        If Not ((_analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas And btn.Name = "btn4Gas") _
                        Or (_analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas And btn.Name = "btn3Gas") _
                        Or (_analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched And btn.Name = "btnO2Enrh") _
                        Or (_analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched And btn.Name = "btnN2Enrh")) Then
            ' Get the number of manual gas flows selected on
            Dim NumGasManualOn As Integer = GetManualGasOnCount()
            If OffOn = "Off" Then
                ' Turn button off - subtract count
                NumGasManualOn = NumGasManualOn - 1
            ElseIf OffOn = "On" Then
                ' Turn button on - add count
                NumGasManualOn = NumGasManualOn + 1
            End If
            ' If multi low flow drawer present, do auto-scale 
            If CheckMultiLowFlowTMFCDrawer() Then
                ' MixTotalFlow is reset to GASFLOW1's factory analog high limit when any of these
                ' holds: no gases remain with the mode off; a mode button is pressed while gases
                ' are On; no gases remain under an automatic mode with a total above 1; or one gas
                ' remains, either after an Off press with a total above 1 or after an On press.
                ' For example, with only air On and the mode off, pressing air Off gives a count
                ' of 0 and the total is reset.
                If (NumGasManualOn = 0 And _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.GMOff) _
                        Or (NumGasManualOn > 0 And (btn.Name = "btn4Gas" Or btn.Name = "btn3Gas" Or btn.Name = "btnO2Enrh" Or btn.Name = "btnN2Enrh")) _
                        Or (NumGasManualOn = 0 And (_analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched) And _analyzerUnit.MixTotalFlow > 1.0) _
                        Or (NumGasManualOn = 1 And _analyzerUnit.MixTotalFlow > 1 And OffOn = "Off") _
                        Or (NumGasManualOn = 1 And OffOn = "On") Then
                    _analyzerUnit.MixTotalFlow = _analyzerUnit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.GASFLOW1)
                ElseIf NumGasManualOn = 2 And _analyzerUnit.MixTotalFlow > 2.0 Then
                    ' The value 2 is formatted as text with GASFLOW1's decimal places and is
                    ' converted back to a number by the assignment.
                    _analyzerUnit.MixTotalFlow = 2.ToString("F" & _analyzerUnit.Loops(clsBF315Loop.LoopNumber.GASFLOW1).DecimalPlaces)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Air Off puts GASFLOW1 in CM_OFF and the mix mode in GMOff. Clicking an already checked Off
    ''' button checks it again rather than clearing it.
    ''' </summary>
    Private Sub btnAirOff_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAirOff.Click
        If btnAirOff.IsChecked = True Then
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW1)
            SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
        Else
            btnAirOff.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Air On puts GASFLOW1 in CM_ON. The mix mode becomes On in overlay or with at most one TMFC.
    ''' With several TMFCs outside overlay it becomes GMOff, so the gases are mixed by hand.
    ''' </summary>
    Private Sub btnAirOn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAirOn.Click
        If btnAirOn.IsChecked = True Then
            SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW1)
            If mbOvly Or _analyzerUnit.NumTMFCs <= 1 Then
                SetGasMixMode(clsBF315Unit.GasMixMd.On)
            Else
                SetGasMixMode(clsBF315Unit.GasMixMd.GMOff)
            End If
        Else
            btnAirOn.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Mix is accepted only after a mix mode has been chosen. That mode is GasMixMode in normal
    ''' operation and OvlyMixMode in overlay. On acceptance GASFLOW1 is switched to CM_MIX.
    ''' </summary>
    Private Sub btnAirMix_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAirMix.Click
        If btnAirMix.IsChecked = True Then
            If mbOvly = False Then
                ' Mix needs a mix mode chosen first. With the mode off or On, Mix is unchecked
                ' and refused before any loop change.
                If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.GMOff Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.On Then
                    btnAirMix.IsChecked = False

                    Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_SelMx"), .OKButton = True}
                    Dim loc As Point = btnAirMix.PointToScreen(New Point(-30, 10))
                    P.Left = loc.X : P.Top = loc.Y
                    P.ShowDialog()

                    Exit Sub
                End If
            Else
                ' Overlay tests OvlyMixMode, not GasMixMode, against the same two refused values.
                If _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.GMOff Or _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.On Then
                    btnAirMix.IsChecked = False

                    Dim P As New WinPopupMsg With {.Header = "R320", .Message = _resourceStrings.GetString("sGM_SelMx"), .OKButton = True}
                    Dim loc As Point = btnAirMix.PointToScreen(New Point(-30, 10))
                    P.Left = loc.X : P.Top = loc.Y
                    P.ShowDialog()

                    Exit Sub
                End If
            End If
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW1)
        Else
            ' As with the other toggle buttons, a Click on an already checked Mix button checks it
            ' again, so it cannot be cleared by its own click.
            btnAirMix.IsChecked = True
        End If
    End Sub

#End Region

#End Region

End Class
