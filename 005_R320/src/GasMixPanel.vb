' Keeps a gas-mixing panel's toggle buttons, cascade indicators and combined-flow controls in step
' with the control modes and mix mode held in _analyzerUnit. SetGasMixMode is the entry point: it
' stores the chosen mix mode in GasMixMode or OvlyMixMode depending on mbOvly, refreshes the
' combined-flow controls through SetCombinedFlowButtons, and then drives each gas loop through
' SetGasLoopMode. SetGasLoopMode first updates the On, Off and Mix buttons and the cascade
' indicator for one gas, then writes the control mode into the loop, shifting the loop index by
' five when mbOvly is True. The mbOvly flag and _analyzerUnit are shared state that every method
' here reads. A button the caller checks before a SetGasLoopMode call survives only if that call's
' branch leaves it alone.
Imports System.Management
Imports System.IO.Ports
Imports System.Windows.Threading

Partial Public Class GasMixPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Chooses which combined-flow controls are visible from the active mix mode, reading
    ''' GasMixMode when mbOvly is False and OvlyMixMode otherwise. ThreeGas, OxygenEnriched and
    ''' NitrogenEnriched show both the Min and Max buttons with lblCombFlow. FourGas shows only the
    ''' Max button, relabelled with "sGM_TCmb", plus lblCombFlow2. It must run after the mode
    ''' property has been written, as SetGasMixMode does, because it reads the mode back from
    ''' _analyzerUnit.
    ''' </summary>
    Private Sub SetCombinedFlowButtons()

        ' The two halves match except in their fallback: the non-mbOvly fallback consults the
        ' multi-drawer and manual-gas checks before hiding anything, while the mbOvly fallback
        ' hides unconditionally.
        If mbOvly = False Then
            If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Or _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then
                lblCmbMin.Text = _resourceStrings.GetString("sGM_Min")
                btnCmbMin.Visibility = Windows.Visibility.Visible
                lblCmbMax.Text = _resourceStrings.GetString("sGM_Max")
                btnCmbMax.Visibility = Windows.Visibility.Visible
                lblCombFlow.Visibility = Windows.Visibility.Visible
                lblCombFlow2.Visibility = Windows.Visibility.Hidden
            ElseIf _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas Then
                btnCmbMin.Visibility = Windows.Visibility.Hidden
                lblCmbMax.Text = _resourceStrings.GetString("sGM_TCmb")
                btnCmbMax.Visibility = Windows.Visibility.Visible
                lblCombFlow.Visibility = Windows.Visibility.Hidden
                lblCombFlow2.Visibility = Windows.Visibility.Visible
            Else
                ' For modes outside the mixed groups, the controls are hidden when
                ' CheckMultiLowFlowTMFCDrawer returns False, or when it returns True and
                ' GetManualGasOnCount is 0. When it returns True and the count is nonzero, neither
                ' branch runs, and the four controls keep the visibility they had before this
                ' call.
                If CheckMultiLowFlowTMFCDrawer() = False Then
                    btnCmbMin.Visibility = Windows.Visibility.Hidden
                    btnCmbMax.Visibility = Windows.Visibility.Hidden
                    lblCombFlow.Visibility = Windows.Visibility.Hidden
                    lblCombFlow2.Visibility = Windows.Visibility.Hidden

                ElseIf CheckMultiLowFlowTMFCDrawer() = True And GetManualGasOnCount() = 0 Then
                    btnCmbMin.Visibility = Windows.Visibility.Hidden
                    btnCmbMax.Visibility = Windows.Visibility.Hidden
                    lblCombFlow.Visibility = Windows.Visibility.Hidden
                    lblCombFlow2.Visibility = Windows.Visibility.Hidden
                End If
            End If
        Else
            ' The same mode groups as above, but read from OvlyMixMode.
            If _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.ThreeGas Or _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Or _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then
                lblCmbMin.Text = _resourceStrings.GetString("sGM_Min")
                btnCmbMin.Visibility = Windows.Visibility.Visible
                lblCmbMax.Text = _resourceStrings.GetString("sGM_Max")
                btnCmbMax.Visibility = Windows.Visibility.Visible
                lblCombFlow.Visibility = Windows.Visibility.Visible
                lblCombFlow2.Visibility = Windows.Visibility.Hidden
            ElseIf _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.FourGas Then
                btnCmbMin.Visibility = Windows.Visibility.Hidden
                lblCmbMax.Text = _resourceStrings.GetString("sGM_TCmb")
                btnCmbMax.Visibility = Windows.Visibility.Visible
                lblCombFlow.Visibility = Windows.Visibility.Hidden
                lblCombFlow2.Visibility = Windows.Visibility.Visible
            Else
                btnCmbMin.Visibility = Windows.Visibility.Hidden
                btnCmbMax.Visibility = Windows.Visibility.Hidden
                lblCombFlow.Visibility = Windows.Visibility.Hidden
                lblCombFlow2.Visibility = Windows.Visibility.Hidden
            End If
        End If
        ' Reached on every path, so the total button is hidden whatever the mode.
        btnCmbTot.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Applies one control mode to one gas loop in two stages: first the On, Off and Mix buttons
    ''' and the cascade indicator for that gas are brought into line, then the mode is written to
    ''' _analyzerUnit.Loops. GASFLOW and OVLYFLOW share one set of controls, as does each GASFLOWn
    ''' and OVLYGASn pair, so the UI stage is the same for both; only the write stage branches on
    ''' mbOvly. Buttons a branch does not touch keep the state the caller gave them.
    ''' </summary>
    Private Sub SetGasLoopMode(ByVal Mode As clsBF315Loop.ContMode, ByVal LpNum As clsBF315Loop.LoopNumber)

        'If mode is set to off or mix, turn off cascade if it has been activated
        If ((Mode = clsBF315Loop.ContMode.CM_OFF)) Then

            ' CM_OFF clears On and Mix but never touches the Off button. A caller that checked Off
            ' beforehand, as SetGasMixMode does for N2 in ThreeGas, therefore keeps it checked.
            If LpNum = clsBF315Loop.LoopNumber.GASFLOW Or LpNum = clsBF315Loop.LoopNumber.OVLYFLOW Then
                btnGasOn.IsChecked = False
                txtGasCasc.Foreground = Me.FindResource("mLightText")
                imgGasCasc.Source = imgCscOff.Source
                btnGasMix.IsChecked = False

            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW1 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS1 Then
                btnAirOn.IsChecked = False
                txtAirCasc.Foreground = Me.FindResource("mLightText")
                imgAirCasc.Source = imgCscOff.Source
                btnAirMix.IsChecked = False

            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW2 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS2 Then
                btnO2On.IsChecked = False
                txtO2Casc.Foreground = Me.FindResource("mLightText")
                imgO2Casc.Source = imgCscOff.Source
                btnO2Mix.IsChecked = False

            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW3 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS3 Then
                btnN2On.IsChecked = False
                txtN2Casc.Foreground = Me.FindResource("mLightText")
                imgN2Casc.Source = imgCscOff.Source
                btnN2Mix.IsChecked = False

            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW4 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS4 Then
                btnCO2On.IsChecked = False
                txtCO2Casc.Foreground = Me.FindResource("mLightText")
                imgCO2Casc.Source = imgCscOff.Source
                btnCO2Mix.IsChecked = False

            End If

        ElseIf Mode = clsBF315Loop.ContMode.CM_ON Then

            ' CM_ON clears Off and Mix and leaves On as it is; the cascade indicator turns blue
            ' only when the test below passes.
            If LpNum = clsBF315Loop.LoopNumber.GASFLOW Or LpNum = clsBF315Loop.LoopNumber.OVLYFLOW Then
                btnGasOff.IsChecked = False
                ' VB's And binds tighter than Or and neither short-circuits, so this reads
                ' (CascadeEnable And CascadeFrom >= 0) Or (ProfileEnabled And SetpointProfile <>
                ' ""). Example: CascadeEnable True with CascadeFrom -1 and ProfileEnabled False
                ' gives False, so the indicator shows off.
                If (_analyzerUnit.Loops(LpNum).CascadeEnable) And (_analyzerUnit.Loops(LpNum).CascadeFrom >= 0) Or ((_analyzerUnit.Loops(LpNum).ProfileEnabled) And (_analyzerUnit.Loops(LpNum).SetpointProfile <> "")) Then
                    txtGasCasc.Foreground = Me.FindResource("mBlue")
                    imgGasCasc.Source = imgCscOn.Source
                Else
                    txtGasCasc.Foreground = Me.FindResource("mLightText")
                    imgGasCasc.Source = imgCscOff.Source
                End If
                btnGasMix.IsChecked = False

            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW1 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS1 Then
                btnAirOff.IsChecked = False
                If (_analyzerUnit.Loops(LpNum).CascadeEnable) And (_analyzerUnit.Loops(LpNum).CascadeFrom >= 0) Or ((_analyzerUnit.Loops(LpNum).ProfileEnabled) And (_analyzerUnit.Loops(LpNum).SetpointProfile <> "")) Then
                    txtAirCasc.Foreground = Me.FindResource("mBlue")
                    imgAirCasc.Source = imgCscOn.Source
                Else
                    txtAirCasc.Foreground = Me.FindResource("mLightText")
                    imgAirCasc.Source = imgCscOff.Source
                End If
                btnAirMix.IsChecked = False

            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW2 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS2 Then
                btnO2Off.IsChecked = False
                If (_analyzerUnit.Loops(LpNum).CascadeEnable) And (_analyzerUnit.Loops(LpNum).CascadeFrom >= 0) Or ((_analyzerUnit.Loops(LpNum).ProfileEnabled) And (_analyzerUnit.Loops(LpNum).SetpointProfile <> "")) Then
                    txtO2Casc.Foreground = Me.FindResource("mBlue")
                    imgO2Casc.Source = imgCscOn.Source
                Else
                    txtO2Casc.Foreground = Me.FindResource("mLightText")
                    imgO2Casc.Source = imgCscOff.Source
                End If
                btnO2Mix.IsChecked = False

            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW3 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS3 Then
                btnN2Off.IsChecked = False

                If (_analyzerUnit.Loops(LpNum).CascadeEnable) And (_analyzerUnit.Loops(LpNum).CascadeFrom >= 0) Or ((_analyzerUnit.Loops(LpNum).ProfileEnabled) And (_analyzerUnit.Loops(LpNum).SetpointProfile <> "")) Then
                    txtN2Casc.Foreground = Me.FindResource("mBlue")
                    imgN2Casc.Source = imgCscOn.Source
                Else
                    txtN2Casc.Foreground = Me.FindResource("mLightText")
                    imgN2Casc.Source = imgCscOff.Source
                End If
                btnN2Mix.IsChecked = False

            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW4 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS4 Then
                btnCO2Off.IsChecked = False
                If (_analyzerUnit.Loops(LpNum).CascadeEnable) And (_analyzerUnit.Loops(LpNum).CascadeFrom >= 0) Or ((_analyzerUnit.Loops(LpNum).ProfileEnabled) And (_analyzerUnit.Loops(LpNum).SetpointProfile <> "")) Then
                    txtCO2Casc.Foreground = Me.FindResource("mBlue")
                    imgCO2Casc.Source = imgCscOn.Source
                Else
                    txtCO2Casc.Foreground = Me.FindResource("mLightText")
                    imgCO2Casc.Source = imgCscOff.Source
                End If
                btnCO2Mix.IsChecked = False

            End If

        ElseIf Mode = clsBF315Loop.ContMode.CM_AUTO Then
            ' CM_AUTO unchecks all three buttons of the gas, leaving none selected, and does not
            ' change the cascade indicator.
            If LpNum = clsBF315Loop.LoopNumber.GASFLOW Or LpNum = clsBF315Loop.LoopNumber.OVLYFLOW Then
                btnGasOn.IsChecked = False
                btnGasOff.IsChecked = False
                btnGasMix.IsChecked = False
            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW1 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS1 Then
                btnAirOn.IsChecked = False
                btnAirOff.IsChecked = False
                btnAirMix.IsChecked = False
            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW2 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS2 Then
                btnO2On.IsChecked = False
                btnO2Off.IsChecked = False
                btnO2Mix.IsChecked = False
            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW3 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS3 Then
                btnN2On.IsChecked = False
                btnN2Off.IsChecked = False
                btnN2Mix.IsChecked = False
            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW4 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS4 Then
                btnCO2On.IsChecked = False
                btnCO2Off.IsChecked = False
                btnCO2Mix.IsChecked = False
            End If

        ElseIf Mode = clsBF315Loop.ContMode.CM_MIX Then
            ' For GASFLOW/OVLYFLOW this branch checks On and clears Off and Mix. For each
            ' individual gas it clears On and Off and leaves Mix as the caller set it. In every
            ' case the cascade indicator is shown off.
            If LpNum = clsBF315Loop.LoopNumber.GASFLOW Or LpNum = clsBF315Loop.LoopNumber.OVLYFLOW Then
                btnGasOn.IsChecked = True
                txtGasCasc.Foreground = Me.FindResource("mLightText")
                imgGasCasc.Source = imgCscOff.Source
                btnGasOff.IsChecked = False
                btnGasMix.IsChecked = False
            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW1 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS1 Then
                btnAirOn.IsChecked = False
                txtAirCasc.Foreground = Me.FindResource("mLightText")
                imgAirCasc.Source = imgCscOff.Source
                btnAirOff.IsChecked = False
            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW2 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS2 Then
                btnO2On.IsChecked = False
                txtO2Casc.Foreground = Me.FindResource("mLightText")
                imgO2Casc.Source = imgCscOff.Source
                btnO2Off.IsChecked = False
            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW3 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS3 Then
                btnN2On.IsChecked = False
                txtN2Casc.Foreground = Me.FindResource("mLightText")
                imgN2Casc.Source = imgCscOff.Source
                btnN2Off.IsChecked = False
            ElseIf LpNum = clsBF315Loop.LoopNumber.GASFLOW4 Or LpNum = clsBF315Loop.LoopNumber.OVLYGAS4 Then
                btnCO2On.IsChecked = False
                txtCO2Casc.Foreground = Me.FindResource("mLightText")
                imgCO2Casc.Source = imgCscOff.Source
                btnCO2Off.IsChecked = False
            End If
        End If

        ' Write stage: with mbOvly False the loop index is used exactly as passed.
        If mbOvly = False Then


            '--mode must be passed as ContMode.CM_ON for AIR, O2, N2, and CO2
            '--for loops 13,14,15,16, and 17 (all in "GASFLOW" page.)
            If Mode = clsBF315Loop.ContMode.CM_AUTO Then
                ' CM_AUTO is never stored on these loops; it is written as CM_ON, and
                ' CascadeEnable is left unchanged in this branch.
                Mode = clsBF315Loop.ContMode.CM_ON
            ElseIf Mode = clsBF315Loop.ContMode.CM_MIX Then
                ' Clearing CascadeEnable also makes the indicator test above read off on a later
                ' CM_ON for this loop, unless a setpoint profile is active.
                _analyzerUnit.Loops(LpNum).CascadeEnable = False
            End If

            'Turn setpoint to zero for a loop in the off mode
            If Mode = clsBF315Loop.ContMode.CM_OFF Then
                ' The setpoint is zeroed before ControlMode is written. Only this branch does so;
                ' in the mbOvly branch a CM_OFF leaves the setpoint unchanged.
                _analyzerUnit.Loops(LpNum).SetPoint = 0
            End If

            'Change to new mode
            _analyzerUnit.Loops(LpNum).ControlMode = Mode

        Else

            '--mode must be passed as ContMode.CM_ON for AIR, O2, N2, and CO2
            '--for loops 13,14,15,16, and 17 (all in "GASFLOW" page.)
            If Mode = clsBF315Loop.ContMode.CM_AUTO Then
                ' Here CM_AUTO also sets CascadeEnable True on the shifted loop (LpNum + 18 - 13,
                ' that is LpNum + 5) before being stored as CM_ON, whereas the branch above leaves
                ' CascadeEnable alone.
                _analyzerUnit.Loops(LpNum + 18 - 13).CascadeEnable = True
                Mode = clsBF315Loop.ContMode.CM_ON
            ElseIf Mode = clsBF315Loop.ContMode.CM_MIX Then
                ' As in the other branch, mixing clears cascade, but on the shifted loop rather
                ' than on LpNum.
                _analyzerUnit.Loops(LpNum + 18 - 13).CascadeEnable = False
            End If

            '--loop 18 is overlay flow, and bf315 loop 13 is gasflow
            '--loop 19 is overlay gas 1, and bf315 loop 14 is air
            '--loop 20 is overlay gas 2, and bf315 loop 15 is O2
            '--loop 21 is overlay gas 3, and bf315 loop 16 is N2
            '--loop 22 is overlay gas 4, and bf315 loop 17 is CO2
            _analyzerUnit.Loops(LpNum + 18 - 13).ControlMode = Mode
        End If


    End Sub

    ''' <summary>
    ''' Switches the active gas mix mode and reconfigures every gas loop and its buttons to match.
    ''' Each mode first checks the Mix or Off buttons for the gases, then hands the total-flow loop
    ''' and the four gas loops to SetGasLoopMode. Finally it sets the output action of each loop
    ''' among indices 2 to 5 whose LoopType is LT_DGDO, LT_DO or LT_SSDO.
    ''' </summary>
    Private Sub SetGasMixMode(ByVal Mode As clsBF315Unit.GasMixMd)
        If mbOvly = False Then

            ' The mode is written to only one of GasMixMode and OvlyMixMode, so the other keeps
            ' its previous value.
            _analyzerUnit.GasMixMode = Mode
        Else

            _analyzerUnit.OvlyMixMode = Mode
        End If
        ' Must come after the property write, because SetCombinedFlowButtons reads the mode back
        ' to pick the visible controls.
        Call SetCombinedFlowButtons()
        ' Gas map per mode: FourGas mixes Air, O2, N2 and CO2; ThreeGas mixes all but N2;
        ' OxygenEnriched mixes Air and O2; NitrogenEnriched mixes N2 only. GMOff turns the mixed
        ' gases off, and On switches every gas on.
        If Mode = clsBF315Unit.GasMixMd.FourGas Then
            btnAirMix.IsChecked = True
            btnO2Mix.IsChecked = True
            btnN2Mix.IsChecked = True
            btnCO2Mix.IsChecked = True


            ' The total-flow loop is driven here only when mbOvly is True or there is at most one
            ' TMFC; with more than one, GASFLOW keeps its current mode and buttons.
            If mbOvly = True Or (_analyzerUnit.NumTMFCs <= 1) Then
                SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW)
                ' This must follow the SetGasLoopMode call, because its CM_ON branch clears
                ' btnGasMix. Unchecking btnGasOn leaves the total flow showing Mix rather than On.
                btnGasMix.IsChecked = True
                btnGasOn.IsChecked = False
            End If

            ' These CM_MIX calls clear each gas's On and Off buttons and leave the Mix checks set
            ' above in place.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW1)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW2)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW3)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW4)

            ' FourGas is the only mode that uses AC_2CH_DIRECT. ThreeGas, OxygenEnriched, GMOff
            ' and On use AC_DIRECT, and NitrogenEnriched uses AC_REVERSE. Loops of other types in
            ' this range keep their output action.
            For index = 2 To 5
                Select Case _analyzerUnit.Loops(index).LoopType
                    Case clsBF315Loop.LpType.LT_DGDO, clsBF315Loop.LpType.LT_DO, clsBF315Loop.LpType.LT_SSDO
                        ' Make sure control action is direct when using acceleration valves & mixing mode is selected
                        _analyzerUnit.Loops(index).OutputAction = clsBF315Loop.Action.AC_2CH_DIRECT
                End Select
            Next index

        ElseIf Mode = clsBF315Unit.GasMixMd.ThreeGas Then

            btnAirMix.IsChecked = True
            btnO2Mix.IsChecked = True
            ' N2's Off check survives the CM_OFF call for GASFLOW3 below, since that branch clears
            ' only On and Mix. When mbOvly is False, the loop's setpoint is also zeroed.
            btnN2Off.IsChecked = True
            btnCO2Mix.IsChecked = True


            If mbOvly = True Or (_analyzerUnit.NumTMFCs <= 1) Then
                SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW)
                btnGasMix.IsChecked = True
                btnGasOn.IsChecked = False
            End If

            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW1)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW2)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW3)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW4)

            For index = 2 To 5
                Select Case _analyzerUnit.Loops(index).LoopType
                    Case clsBF315Loop.LpType.LT_DGDO, clsBF315Loop.LpType.LT_DO, clsBF315Loop.LpType.LT_SSDO
                        ' Make sure control action is direct when using acceleration valves & mixing mode is selected
                        _analyzerUnit.Loops(index).OutputAction = clsBF315Loop.Action.AC_DIRECT
                End Select
            Next index

        ElseIf Mode = clsBF315Unit.GasMixMd.OxygenEnriched Then

            btnAirMix.IsChecked = True
            btnO2Mix.IsChecked = True
            btnN2Off.IsChecked = True
            btnCO2Off.IsChecked = True


            If mbOvly = True Or (_analyzerUnit.NumTMFCs <= 1) Then
                SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW)
                btnGasMix.IsChecked = True
                btnGasOn.IsChecked = False
            End If

            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW1)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW2)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW3)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW4)

            For index = 2 To 5
                Select Case _analyzerUnit.Loops(index).LoopType
                    Case clsBF315Loop.LpType.LT_DGDO, clsBF315Loop.LpType.LT_DO, clsBF315Loop.LpType.LT_SSDO
                        ' Make sure control action is direct when using acceleration valves & mixing mode is selected
                        _analyzerUnit.Loops(index).OutputAction = clsBF315Loop.Action.AC_DIRECT
                End Select
            Next index

        ElseIf Mode = clsBF315Unit.GasMixMd.NitrogenEnriched Then

            btnAirMix.IsChecked = True
            btnO2Off.IsChecked = True
            btnN2Mix.IsChecked = True
            btnCO2Off.IsChecked = True


            If mbOvly = True Or (_analyzerUnit.NumTMFCs <= 1) Then
                SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW)
                btnGasMix.IsChecked = True
                btnGasOn.IsChecked = False
            End If

            ' Air was checked as Mix above, but the CM_OFF branch for GASFLOW1 clears btnAirMix
            ' again. Air therefore ends with no Mix check and its Off button left as it was.
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW1)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW2)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_MIX, clsBF315Loop.LoopNumber.GASFLOW3)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW4)

            For index = 2 To 5
                Select Case _analyzerUnit.Loops(index).LoopType
                    Case clsBF315Loop.LpType.LT_DGDO, clsBF315Loop.LpType.LT_DO, clsBF315Loop.LpType.LT_SSDO
                        _analyzerUnit.Loops(index).OutputAction = clsBF315Loop.Action.AC_REVERSE
                End Select
            Next index

        ElseIf Mode = clsBF315Unit.GasMixMd.GMOff Then

            ' Only gases currently showing Mix are switched off. A gas set to On stays on unless
            ' the block below also runs.
            If btnAirMix.IsChecked = True Then
                btnAirOff.IsChecked = True
                SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW1)
            End If
            If btnO2Mix.IsChecked = True Then
                btnO2Off.IsChecked = True
                SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW2)
            End If
            If btnN2Mix.IsChecked = True Then
                btnN2Off.IsChecked = True
                SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW3)
            End If
            If btnCO2Mix.IsChecked = True Then
                btnCO2Off.IsChecked = True
                SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW4)
            End If

            ' With mbOvly True or at most one TMFC, all five loops are forced off and every Off
            ' button is checked, whatever their prior state. Repeating CM_OFF for a loop already
            ' turned off above writes the same button, setpoint and mode values again.
            If mbOvly = True Or (_analyzerUnit.NumTMFCs <= 1) Then
                SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW)
                SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW1)
                SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW2)
                SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW3)
                SetGasLoopMode(clsBF315Loop.ContMode.CM_OFF, clsBF315Loop.LoopNumber.GASFLOW4)
                btnGasOff.IsChecked = True
                btnAirOff.IsChecked = True
                btnO2Off.IsChecked = True
                btnN2Off.IsChecked = True
                btnCO2Off.IsChecked = True
            End If

            ' Only GMOff and On clear all four mode selector buttons. The mix modes leave them as
            ' they are.
            btn4Gas.IsChecked = False
            btn3Gas.IsChecked = False
            btnN2Enrh.IsChecked = False
            btnO2Enrh.IsChecked = False

            ' Clearing the mode buttons does not reset OutputAction, so this loop restores
            ' AC_DIRECT on the matching loop types, replacing FourGas's AC_2CH_DIRECT or
            ' NitrogenEnriched's AC_REVERSE.
            For index = 2 To 5
                Select Case _analyzerUnit.Loops(index).LoopType
                    Case clsBF315Loop.LpType.LT_DGDO, clsBF315Loop.LpType.LT_DO, clsBF315Loop.LpType.LT_SSDO
                        _analyzerUnit.Loops(index).OutputAction = clsBF315Loop.Action.AC_DIRECT
                End Select
            Next index

            ' To make sure multiple TMFC drawers can communicate
            If mbOvly = False And _analyzerUnit.NumTMFCs > 1 And CheckMultiLowFlowTMFCDrawer() = False Then
                ' Applies only with mbOvly False, several TMFCs and no multi-low-flow drawer.
                ' MixTotalFlow is reset to the factory setpoint high limit for an LT_ANALOG loop
                ' at GASFLOW1.
                _analyzerUnit.MixTotalFlow = _analyzerUnit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.GASFLOW1)
            End If

        ElseIf Mode = clsBF315Unit.GasMixMd.On Then

            ' On turns each gas on individually. The total-flow loop follows the same
            ' mbOvly-or-single-TMFC rule as the mix modes.
            If mbOvly = True Or (_analyzerUnit.NumTMFCs <= 1) Then
                SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW)
                btnGasOn.IsChecked = True
            End If

            SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW1)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW2)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW3)
            SetGasLoopMode(clsBF315Loop.ContMode.CM_ON, clsBF315Loop.LoopNumber.GASFLOW4)

            ' The CM_ON calls above clear only Off and Mix, so checking On afterwards leaves all
            ' four On buttons selected.
            btnAirOn.IsChecked = True
            btnO2On.IsChecked = True
            btnN2On.IsChecked = True
            btnCO2On.IsChecked = True

            btn4Gas.IsChecked = False
            btn3Gas.IsChecked = False
            btnN2Enrh.IsChecked = False
            btnO2Enrh.IsChecked = False

            For index = 2 To 5
                Select Case _analyzerUnit.Loops(index).LoopType
                    Case clsBF315Loop.LpType.LT_DGDO, clsBF315Loop.LpType.LT_DO, clsBF315Loop.LpType.LT_SSDO
                        _analyzerUnit.Loops(index).OutputAction = clsBF315Loop.Action.AC_DIRECT
                End Select
            Next index

            ' Unlike in GMOff, this MixTotalFlow reset does not depend on
            ' CheckMultiLowFlowTMFCDrawer. It applies whenever mbOvly is False and more than one
            ' TMFC is present.
            If mbOvly = False And _analyzerUnit.NumTMFCs > 1 Then
                _analyzerUnit.MixTotalFlow = _analyzerUnit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.GASFLOW1)
            End If

        End If

    End Sub

End Class
