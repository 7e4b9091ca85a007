' Copies the analyzer unit's gas-flow loops onto the gas-mix panel each time RefreshGasMixScreen
' runs. It reads the mode, value, setpoint, limits and output of each loop from _analyzerUnit and
' writes them to toggle buttons, text blocks, cascade images and output bars. The shared flag
' mbOvly picks the loop set: loops 13 to 17 for the main mix, or loops 18 to 22 for the overlay
' mix. Both sets map in the same Gas, Air, O2, N2, CO2 order onto the same controls, and an
' inactive loop is skipped, so its controls keep what an earlier refresh wrote. The method also
' writes back to the unit: an Air loop in CM_ON can set GasMixMode or OvlyMixMode to On, and the
' mix-mode checks further down read that value in the same call.
Imports System.Windows
Imports System.Windows.Media.Animation

Partial Public Class GasMixPanel
    Inherits System.Windows.Controls.UserControl


#Region "Details"
    '----------------------------------------------------------------
    'PROGRAM NAME:          R320/GasMixPanel
    'RELEASE HISTORY:       See Commit History on Github for full details.

#End Region
#Region "Regions"
    'A: Declarations & Module Level Variables
    'B: Form Specific Subroutines and Functions
#End Region

#Region " ---- A: Module Level Declarations ---- "

#End Region

#Region " ---- B: Form Specific SubRoutines & Functions ---- "

    ' These assume the order of the Gas LPs defines their channels
    Private Sub RefreshGasMixScreen()
        '----------------------------------------------------------------
        '3/16/2015 UPDATED screen used within R320 GasMix Operations
        '----------------------------------------------------------------

        Dim LP As clsBF315Loop
        ' Holds the unit suffix for the main-mix running totals; the overlay branch appends the
        ' same " L" as a literal instead.
        Dim sUnits As String
        Dim fTotalFlow As Single

        fTotalFlow = 0

        '3/16/2015 Make Decplaces buttons greyed and disabled when onlu 1 GasMix drawer attached AND RunGasMixTimer is off (i.e. not editing a mix)
        'Only turn them off if RunnGasMixTimer is False, all Decplaces just set once every 0.5sec when Timer is being used for Gas Mix
        If (_analyzerUnit.TMFCRange <> 20) Or mbOvly Then
            Me.btnDecPlaces3.IsEnabled = True
            Me.btnDecPlaces3.Visibility = Visibility.Visible
        Else
            ' Visibility.Hidden keeps the button's space in the WPF layout, so the other
            ' decimal-place buttons do not move when it disappears.
            Me.btnDecPlaces3.IsEnabled = False
            Me.btnDecPlaces3.Visibility = Visibility.Hidden
        End If

        ' All four decimal-place buttons are cleared first so that only the one picked by the
        ' driving loop ends up checked. If that loop is inactive in this refresh, none stay
        ' checked.
        If mbOvly = False Then      'Optival GasMix
            Me.btnDecPlaces0.IsChecked = False
            Me.btnDecPlaces1.IsChecked = False
            Me.btnDecPlaces2.IsChecked = False
            Me.btnDecPlaces3.IsChecked = False

            ' Each channel block runs only when its loop is Active. An inactive loop leaves its
            ' buttons, texts, cascade marker and bar exactly as the last refresh set them.
            LP = _analyzerUnit.Loops(13)   'Ch1 = Gas - DriverBoardLoop(13)
            If LP.Active Then
                ' The Gas channel differs from the other four: every mode except CM_OFF falls into
                ' Case Else. The button shown then depends on the unit's GasMixMode and
                ' CascadeEnable, not on the loop's own mode.
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnGasOff.IsChecked = True
                        Me.btnGasOn.IsChecked = False
                        Me.btnGasMix.IsChecked = False
                        ' FindResource looks up the brush by key on every refresh. A missing key
                        ' throws ResourceReferenceKeyNotFoundException rather than returning
                        ' Nothing, so renaming mLightText or mBlue in the XAML breaks the whole
                        ' refresh.
                        txtGasCasc.Foreground = Me.FindResource("mLightText")
                        ' The marker copies its Source from imgCscOff or imgCscOn, so both of
                        ' those image controls must exist on the panel for the cascade markers to
                        ' switch.
                        imgGasCasc.Source = imgCscOff.Source
                        Me.btnGasMix.IsChecked = False
                    Case Else
                        ' A running Gas loop has three outcomes. CascadeEnable with GasMixMode On
                        ' shows On with the blue marker. Any of the four mixing modes shows Mix
                        ' with a grey marker, even when CascadeEnable is True. Anything else shows
                        ' plain On. Example: CascadeEnable True with ThreeGas gives Mix.
                        If LP.CascadeEnable = True And _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.On Then
                            txtGasCasc.Foreground = Me.FindResource("mBlue")
                            imgGasCasc.Source = imgCscOn.Source
                            Me.btnGasOff.IsChecked = False
                            Me.btnGasOn.IsChecked = True
                            Me.btnGasMix.IsChecked = False
                        ElseIf _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Or _
                                _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Or _
                                _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas Or _
                                _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas Then
                            Me.btnGasMix.IsChecked = True
                            Me.btnGasOff.IsChecked = False
                            Me.btnGasOn.IsChecked = False
                            txtGasCasc.Foreground = Me.FindResource("mLightText")
                            imgGasCasc.Source = imgCscOff.Source
                        Else
                            txtGasCasc.Foreground = Me.FindResource("mLightText")
                            imgGasCasc.Source = imgCscOff.Source
                            Me.btnGasOff.IsChecked = False
                            Me.btnGasOn.IsChecked = True
                            Me.btnGasMix.IsChecked = False
                        End If
                End Select

                ' Each number is formatted with an "F" format string built from the loop's
                ' DecimalPlaces, so value, setpoint and both limits share one precision. For
                ' example, DecimalPlaces 2 turns 3.14159 into "3.14". Output percent is always
                ' shown with one decimal.
                txtGasPV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtGasSP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtGasUN.Text = LP.Units
                txtGasLoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtGasHiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtGasOut.Text = LP.OutPercent.ToString("F1")
                ' Bar width is 2 at 0% output and 401 at 100%. For example, 50% gives 2 + 199.5 =
                ' 201.5, and the added 2 leaves a thin bar even at zero output.
                rectGasBar.Width = (2 + (LP.OutPercent * 3.99))

                ' With at most one TMFC, the Gas loop drives the decimal-place buttons and the
                ' combined-flow texts. With more than one, the Air block does so instead, so only
                ' one of the two writes these controls in a refresh.
                If _analyzerUnit.NumTMFCs <= 1 Then
                    ' Case Else catches 0 and any value outside 1 to 3, so an unexpected
                    ' DecimalPlaces still checks btnDecPlaces0 instead of leaving no button
                    ' checked.
                    Select Case LP.DecimalPlaces
                        Case 3
                            btnDecPlaces3.IsChecked = True
                        Case 2
                            btnDecPlaces2.IsChecked = True
                        Case 1
                            btnDecPlaces1.IsChecked = True
                        Case Else
                            btnDecPlaces0.IsChecked = True
                    End Select
                    ' SetCombinedFlowButtons runs before the min and max texts are written, so the
                    ' texts set here are what this refresh leaves on screen. Both use the Gas
                    ' loop's precision; for example, MixTotalFlow 5 with DecimalPlaces 3 shows
                    ' "5.000".
                    SetCombinedFlowButtons()
                    txtCmbMin.Text = _analyzerUnit.MinMixFlow.ToString("F" & LP.DecimalPlaces)
                    txtCmbMax.Text = _analyzerUnit.MixTotalFlow.ToString("F" & LP.DecimalPlaces)
                End If


                fTotalFlow = fTotalFlow + LP.CurrValue
            End If

            ' The Air, O2, N2 and CO2 blocks switch on the loop's own ControlMode with three
            ' cases. A mode outside CM_OFF, CM_ON and CM_MIX matches no arm, so the mode buttons
            ' and marker stay unchanged while the numbers still refresh.
            LP = _analyzerUnit.Loops(14)   'Ch2 = Air - DriverBoardLoop(14)
            If LP.Active Then
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnAirOff.IsChecked = True     'gOn.btnAirOff
                        Me.btnAirOn.IsChecked = False
                        txtAirCasc.Foreground = Me.FindResource("mLightText")
                        imgAirCasc.Source = imgCscOff.Source
                        Me.btnAirMix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_ON
                        ' The cascade marker turns blue only in CM_ON with CascadeEnable True. In
                        ' CM_OFF and CM_MIX it is grey whatever CascadeEnable holds.
                        If LP.CascadeEnable = True Then
                            txtAirCasc.Foreground = Me.FindResource("mBlue")
                            imgAirCasc.Source = imgCscOn.Source
                        Else
                            txtAirCasc.Foreground = Me.FindResource("mLightText")
                            imgAirCasc.Source = imgCscOff.Source
                        End If
                        Me.btnAirOff.IsChecked = False
                        Me.btnAirOn.IsChecked = True
                        Me.btnAirMix.IsChecked = False
                        ' This changes the unit, not just the screen. The Gas block has already
                        ' read GasMixMode in this call, so its buttons show the change only from
                        ' the next refresh, while the mix-mode buttons further down see it now.
                        ' With two or more TMFCs, GasMixMode is left alone.
                        If _analyzerUnit.NumTMFCs <= 1 Then _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.On '3/18/2015 So that Setcombinedflow will work
                    Case clsBF315Loop.ContMode.CM_MIX            'CriticalPressure loop associated with Acc Sue/bleed - not used/displayed in Optival ?
                        Me.btnAirMix.IsChecked = True
                        Me.btnAirOff.IsChecked = False
                        Me.btnAirOn.IsChecked = False
                        txtAirCasc.Foreground = Me.FindResource("mLightText")
                        imgAirCasc.Source = imgCscOff.Source
                End Select

                ' Air numbers refresh for any Active Air loop whatever its mode, including modes
                ' no arm above matched.
                txtAirPV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtAirSP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtAirUN.Text = LP.Units
                txtAirLoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtAirHiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtAirOut.Text = LP.OutPercent.ToString("F1")
                rectAirBar.Width = (2 + (LP.OutPercent * 3.99))
                ' With more than one TMFC, the Air loop's DecimalPlaces pick the checked button
                ' and format the combined min and max, mirroring the Gas block's single-TMFC case.
                ' If Air is inactive, no decimal-place button ends up checked.
                If _analyzerUnit.NumTMFCs > 1 Then
                    Select Case LP.DecimalPlaces
                        Case 3
                            btnDecPlaces3.IsChecked = True
                        Case 2
                            btnDecPlaces2.IsChecked = True
                        Case 1
                            btnDecPlaces1.IsChecked = True
                        Case Else
                            btnDecPlaces0.IsChecked = True
                    End Select

                    SetCombinedFlowButtons()
                    txtCmbMin.Text = _analyzerUnit.MinMixFlow.ToString("F" & LP.DecimalPlaces)
                    txtCmbMax.Text = _analyzerUnit.MixTotalFlow.ToString("F" & LP.DecimalPlaces)
                End If

                fTotalFlow = fTotalFlow + LP.CurrValue
            End If

            ' O2, N2 and CO2 follow the Air pattern but never touch the decimal-place buttons, the
            ' combined-flow texts or GasMixMode.
            LP = _analyzerUnit.Loops(15)   'Ch3 = Oxygen - DriverBoardLoop(15)
            If LP.Active Then
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnO2Off.IsChecked = True
                        Me.btnO2On.IsChecked = False
                        txtO2Casc.Foreground = Me.FindResource("mLightText")
                        imgO2Casc.Source = imgCscOff.Source
                        Me.btnO2Mix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_ON
                        If LP.CascadeEnable = True Then
                            txtO2Casc.Foreground = Me.FindResource("mBlue")
                            imgO2Casc.Source = imgCscOn.Source
                        Else
                            txtO2Casc.Foreground = Me.FindResource("mLightText")
                            imgO2Casc.Source = imgCscOff.Source
                        End If
                        Me.btnO2Off.IsChecked = False
                        Me.btnO2On.IsChecked = True
                        Me.btnO2Mix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_MIX   'Critical Pressure loop associated with Acc Suc/bleed-not used/displayed in Optival ?
                        Me.btnO2Mix.IsChecked = True
                        Me.btnO2Off.IsChecked = False
                        Me.btnO2On.IsChecked = False
                        txtO2Casc.Foreground = Me.FindResource("mLightText")
                        imgO2Casc.Source = imgCscOff.Source
                End Select
                txtO2PV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtO2SP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtO2UN.Text = LP.Units
                txtO2LoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtO2HiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtO2Out.Text = LP.OutPercent.ToString("F1")
                rectO2Bar.Width = (2 + (LP.OutPercent * 3.99))

                fTotalFlow = fTotalFlow + LP.CurrValue
            End If

            ' N2 matches O2 apart from its controls. A change to how one channel is drawn usually
            ' needs the same change in the other channels and in the overlay copies below.
            LP = _analyzerUnit.Loops(16)   'Ch4 = Nitrogen - DriverBoardLoop(16)
            If LP.Active Then
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnN2Off.IsChecked = True
                        Me.btnN2On.IsChecked = False
                        txtN2Casc.Foreground = Me.FindResource("mLightText")
                        imgN2Casc.Source = imgCscOff.Source
                        Me.btnN2Mix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_ON
                        If LP.CascadeEnable = True Then
                            txtN2Casc.Foreground = Me.FindResource("mBlue")
                            imgN2Casc.Source = imgCscOn.Source
                        Else
                            txtN2Casc.Foreground = Me.FindResource("mLightText")
                            imgN2Casc.Source = imgCscOff.Source
                        End If
                        Me.btnN2Off.IsChecked = False
                        Me.btnN2On.IsChecked = True
                        Me.btnN2Mix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_MIX   'CriticalPressure loop associated with Acc Suc/bleed-not used in Optival ?
                        Me.btnN2Mix.IsChecked = True
                        Me.btnN2Off.IsChecked = False
                        Me.btnN2On.IsChecked = False
                        txtN2Casc.Foreground = Me.FindResource("mLightText")
                        imgN2Casc.Source = imgCscOff.Source
                End Select
                txtN2PV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtN2SP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtN2UN.Text = LP.Units
                txtN2LoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtN2HiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtN2Out.Text = LP.OutPercent.ToString("F1")
                rectN2Bar.Width = (2 + (LP.OutPercent * 3.99))

                fTotalFlow = fTotalFlow + LP.CurrValue
            End If

            LP = _analyzerUnit.Loops(17)   'Ch5 = CO2 - DriverBoardLoop(17)
            If LP.Active Then
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnCO2Off.IsChecked = True
                        Me.btnCO2On.IsChecked = False
                        txtCO2Casc.Foreground = Me.FindResource("mLightText")
                        imgCO2Casc.Source = imgCscOff.Source
                        Me.btnCO2Mix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_ON
                        If LP.CascadeEnable = True Then
                            txtCO2Casc.Foreground = Me.FindResource("mBlue")
                            imgCO2Casc.Source = imgCscOn.Source
                        Else
                            txtCO2Casc.Foreground = Me.FindResource("mLightText")
                            imgCO2Casc.Source = imgCscOff.Source
                        End If
                        Me.btnCO2Off.IsChecked = False
                        Me.btnCO2On.IsChecked = True
                        Me.btnCO2Mix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_MIX   'CriticalPressure loop associated with Acc Suc/bleed-not used in Optival ?
                        Me.btnCO2Mix.IsChecked = True
                        Me.btnCO2Off.IsChecked = False
                        Me.btnCO2On.IsChecked = False
                        txtCO2Casc.Foreground = Me.FindResource("mLightText")
                        imgCO2Casc.Source = imgCscOff.Source
                End Select
                txtCO2PV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtCO2SP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtCO2UN.Text = LP.Units
                txtCO2LoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtCO2HiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtCO2Out.Text = LP.OutPercent.ToString("F1")
                rectCO2Bar.Width = (2 + (LP.OutPercent * 3.99))

                fTotalFlow = fTotalFlow + LP.CurrValue
            End If

            ' Mix-mode buttons are enabled by the first rule that matches. An active Air loop of
            ' type LT_GAS enables all four; otherwise more than two TMFCs enables all four;
            ' exactly two enables only the O2 and N2 enrichment buttons; fewer disables all.
            ' Example: NumTMFCs 2 with Air not LT_GAS leaves 3-gas and 4-gas disabled.
            If _analyzerUnit.Loops(14).LoopType = clsBF315Loop.LpType.LT_GAS And _analyzerUnit.Loops(14).Active = True Then
                btn3Gas.IsEnabled = True
                btn4Gas.IsEnabled = True
                btnO2Enrh.IsEnabled = True
                btnN2Enrh.IsEnabled = True
            ElseIf _analyzerUnit.NumTMFCs > 2 Then
                btn3Gas.IsEnabled = True
                btn4Gas.IsEnabled = True
                btnO2Enrh.IsEnabled = True
                btnN2Enrh.IsEnabled = True
            ElseIf _analyzerUnit.NumTMFCs = 2 Then
                btn3Gas.IsEnabled = False
                btn4Gas.IsEnabled = False
                btnO2Enrh.IsEnabled = True
                btnN2Enrh.IsEnabled = True
            Else
                btn3Gas.IsEnabled = False
                btn4Gas.IsEnabled = False
                btnO2Enrh.IsEnabled = False
                btnN2Enrh.IsEnabled = False
            End If


            ' Each matching branch sets only its own button to True and leaves the other three as
            ' they were. Only a GasMixMode outside the four mixing modes clears all four at once.
            If _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas Then
                btn3Gas.IsChecked = True
            ElseIf _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.FourGas Then
                btn4Gas.IsChecked = True
            ElseIf _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Then
                btnO2Enrh.IsChecked = True
            ElseIf _analyzerUnit.GasMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then
                btnN2Enrh.IsChecked = True
            Else
                btn3Gas.IsChecked = False : btn4Gas.IsChecked = False : btnN2Enrh.IsChecked = False : btnO2Enrh.IsChecked = False

            End If

            sUnits = "L"

            ' Totals read loops 14 to 17 without checking Active, so an inactive channel still
            ' shows its PumpTotalFlowRate. From one million up the decimal is dropped: 1234567.8
            ' shows "1234568 L", while 2500.04 shows "2500.0 L".
            If _analyzerUnit.Loops(14).PumpTotalFlowRate >= 1000000.0 Then      'Ch2 = Air - DriverBoardLoop(14)
                txtTotAir.Text = _analyzerUnit.Loops(14).PumpTotalFlowRate.ToString("F0") & " " & sUnits
            Else
                txtTotAir.Text = _analyzerUnit.Loops(14).PumpTotalFlowRate.ToString("F1") & " " & sUnits
            End If

            If _analyzerUnit.Loops(15).PumpTotalFlowRate >= 1000000.0 Then      'Ch3 = Oxygen - DriverBoardLoop(15)
                txtTotO2.Text = _analyzerUnit.Loops(15).PumpTotalFlowRate.ToString("F0") & " " & sUnits
            Else
                txtTotO2.Text = _analyzerUnit.Loops(15).PumpTotalFlowRate.ToString("F1") & " " & sUnits
            End If

            If _analyzerUnit.Loops(16).PumpTotalFlowRate >= 1000000.0 Then      'Ch4 = Nitrogen - DriverBoardLoop(16)
                txtTotN2.Text = _analyzerUnit.Loops(16).PumpTotalFlowRate.ToString("F0") & " " & sUnits
            Else
                txtTotN2.Text = _analyzerUnit.Loops(16).PumpTotalFlowRate.ToString("F1") & " " & sUnits
            End If

            If _analyzerUnit.Loops(17).PumpTotalFlowRate >= 1000000.0 Then      'Ch5 = CO2 - DriverBoardLoop(17)
                txtTotCO2.Text = _analyzerUnit.Loops(17).PumpTotalFlowRate.ToString("F0") & " " & sUnits
            Else
                txtTotCO2.Text = _analyzerUnit.Loops(17).PumpTotalFlowRate.ToString("F1") & " " & sUnits
            End If

            ' VB's And evaluates both sides, so GetManualGasOnCount runs even when
            ' CheckMultiLowFlowTMFCDrawer returns False. When both conditions hold, the combined
            ' area shows a single max button relabelled from the sGM_TCmb resource string, with
            ' the alternate label. This method has no branch that switches the layout back.
            If CheckMultiLowFlowTMFCDrawer() And (GetManualGasOnCount() > 0) Then
                btnCmbMin.Visibility = Visibility.Hidden
                lblCmbMax.Text = _resourceStrings.GetString("sGM_TCmb")
                btnCmbMax.Visibility = Visibility.Visible
                lblCombFlow.Visibility = Visibility.Hidden
                lblCombFlow2.Visibility = Visibility.Visible
            End If

        Else    'Overlay GasMix
            ' The overlay branch clears the decimal-place buttons the same way, but here the
            ' overlay Gas loop always drives them, whatever NumTMFCs is.
            Me.btnDecPlaces0.IsChecked = False
            Me.btnDecPlaces1.IsChecked = False
            Me.btnDecPlaces2.IsChecked = False
            Me.btnDecPlaces3.IsChecked = False

            ' This is the same three-way choice as the main Gas block, but decided by OvlyMixMode.
            ' The same controls can therefore show different states for the main and overlay mixes
            ' as mbOvly changes.
            LP = _analyzerUnit.Loops(18)   'Ch1 = Gas - DriverBoardLoop(18)
            If LP.Active Then
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnGasOff.IsChecked = True
                        Me.btnGasOn.IsChecked = False
                        txtGasCasc.Foreground = Me.FindResource("mLightText")
                        imgGasCasc.Source = imgCscOff.Source
                        Me.btnGasMix.IsChecked = False
                    Case Else
                        If LP.CascadeEnable = True And _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.On Then
                            txtGasCasc.Foreground = Me.FindResource("mBlue")
                            imgGasCasc.Source = imgCscOn.Source
                            Me.btnGasOff.IsChecked = False
                            Me.btnGasOn.IsChecked = True
                            Me.btnGasMix.IsChecked = False
                        ElseIf _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Or _
                               _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Or _
                               _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.ThreeGas Or _
                               _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.FourGas Then
                            Me.btnGasMix.IsChecked = True
                            Me.btnGasOff.IsChecked = False
                            Me.btnGasOn.IsChecked = False
                            txtGasCasc.Foreground = Me.FindResource("mLightText")
                            imgGasCasc.Source = imgCscOff.Source
                        Else
                            txtGasCasc.Foreground = Me.FindResource("mLightText")
                            imgGasCasc.Source = imgCscOff.Source
                            Me.btnGasOff.IsChecked = False
                            Me.btnGasOn.IsChecked = True
                            Me.btnGasMix.IsChecked = False
                        End If
                End Select

                ' Overlay values use this loop's own DecimalPlaces, so a field can change
                ' precision when the screen flips between main and overlay.
                txtGasPV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtGasSP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtGasUN.Text = LP.Units
                txtGasLoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtGasHiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtGasOut.Text = LP.OutPercent.ToString("F1")
                rectGasBar.Width = (2 + (LP.OutPercent * 3.99))

                ' Unlike the main branch, there is no NumTMFCs test: whenever the overlay Gas loop
                ' is active, it sets the checked decimal-place button.
                Select Case LP.DecimalPlaces
                    Case 3
                        btnDecPlaces3.IsChecked = True
                    Case 2
                        btnDecPlaces2.IsChecked = True
                    Case 1
                        btnDecPlaces1.IsChecked = True
                    Case Else
                        btnDecPlaces0.IsChecked = True
                End Select
                SetCombinedFlowButtons()
                ' Combined limits come from MinOvlyFlow and MaxOvlyFlow, not MinMixFlow and
                ' MixTotalFlow, and are formatted with the overlay Gas loop's precision.
                txtCmbMin.Text = _analyzerUnit.MinOvlyFlow.ToString("F" & LP.DecimalPlaces)
                txtCmbMax.Text = _analyzerUnit.MaxOvlyFlow.ToString("F" & LP.DecimalPlaces)
            End If

            ' The overlay Air block does no decimal-place or combined-flow work; the overlay Gas
            ' block above already handled those.
            LP = _analyzerUnit.Loops(19)  'Ch2 = Air - DriverBoardLoop(19)
            If LP.Active Then
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnAirOff.IsChecked = True     'gOn.btnAirOff
                        Me.btnAirOn.IsChecked = False
                        txtAirCasc.Foreground = Me.FindResource("mLightText")
                        imgAirCasc.Source = imgCscOff.Source
                        Me.btnAirMix.IsChecked = False
                    ' CM_MIX is listed before CM_ON here, unlike the main branch. Select Case
                    ' picks the arm by value, so the order has no effect.
                    Case clsBF315Loop.ContMode.CM_MIX
                        Me.btnAirMix.IsChecked = True
                        Me.btnAirOn.IsChecked = False
                        txtAirCasc.Foreground = Me.FindResource("mLightText")
                        imgAirCasc.Source = imgCscOff.Source
                        Me.btnAirOff.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_ON
                        If LP.CascadeEnable = True Then
                            txtAirCasc.Foreground = Me.FindResource("mBlue")
                            imgAirCasc.Source = imgCscOn.Source
                        Else
                            txtAirCasc.Foreground = Me.FindResource("mLightText")
                            imgAirCasc.Source = imgCscOff.Source
                        End If
                        Me.btnAirOn.IsChecked = True
                        Me.btnAirOff.IsChecked = False
                        Me.btnAirMix.IsChecked = False
                        ' This runs for any TMFC count. Example: OvlyMixMode ThreeGas with Air in
                        ' CM_ON shows btnGasMix checked this refresh, because Gas read ThreeGas
                        ' earlier. OvlyMixMode then becomes On, so the mode check below clears all
                        ' four mix buttons, and the next refresh shows Gas as On.
                        _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.On  '3/31/2015 Needed for Setting control mode of AIR MFC
                End Select

                txtAirPV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtAirSP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtAirUN.Text = LP.Units
                txtAirLoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtAirHiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtAirOut.Text = LP.OutPercent.ToString("F1")
                rectAirBar.Width = (2 + (LP.OutPercent * 3.99))
            End If

            ' The overlay O2, N2 and CO2 blocks mirror the main ones on their own loops, each
            ' reading its own ControlMode and DecimalPlaces.
            LP = _analyzerUnit.Loops(20)  'Ch3 = Oxygen - DriverBoardLoop(20)
            If LP.Active Then
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnO2Off.IsChecked = True
                        Me.btnO2On.IsChecked = False
                        txtO2Casc.Foreground = Me.FindResource("mLightText")
                        imgO2Casc.Source = imgCscOff.Source
                        Me.btnO2Mix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_MIX
                        Me.btnO2Mix.IsChecked = True
                        Me.btnO2On.IsChecked = False
                        txtO2Casc.Foreground = Me.FindResource("mLightText")
                        imgO2Casc.Source = imgCscOff.Source
                        Me.btnO2Off.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_ON
                        If LP.CascadeEnable = True Then
                            txtO2Casc.Foreground = Me.FindResource("mBlue")
                            imgO2Casc.Source = imgCscOn.Source
                        Else
                            txtO2Casc.Foreground = Me.FindResource("mLightText")
                            imgO2Casc.Source = imgCscOff.Source
                        End If
                        Me.btnO2On.IsChecked = True
                        Me.btnO2Off.IsChecked = False
                        Me.btnO2Mix.IsChecked = False
                End Select
                txtO2PV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtO2SP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtO2UN.Text = LP.Units
                txtO2LoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtO2HiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtO2Out.Text = LP.OutPercent.ToString("F1")
                rectO2Bar.Width = (2 + (LP.OutPercent * 3.99))
            End If

            LP = _analyzerUnit.Loops(21)  'Ch4 = Nitrogen - DriverBoardLoop(21)
            If LP.Active Then
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnN2Off.IsChecked = True
                        Me.btnN2On.IsChecked = False
                        txtN2Casc.Foreground = Me.FindResource("mLightText")
                        imgN2Casc.Source = imgCscOff.Source
                        Me.btnN2Mix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_MIX
                        Me.btnN2Mix.IsChecked = True
                        Me.btnN2On.IsChecked = False
                        txtN2Casc.Foreground = Me.FindResource("mLightText")
                        imgN2Casc.Source = imgCscOff.Source
                        Me.btnN2Off.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_ON
                        If LP.CascadeEnable = True Then
                            txtN2Casc.Foreground = Me.FindResource("mBlue")
                            imgN2Casc.Source = imgCscOn.Source
                        Else
                            txtN2Casc.Foreground = Me.FindResource("mLightText")
                            imgN2Casc.Source = imgCscOff.Source
                        End If
                        Me.btnN2On.IsChecked = True
                        Me.btnN2Off.IsChecked = False
                        Me.btnN2Mix.IsChecked = False
                End Select
                txtN2PV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtN2SP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtN2UN.Text = LP.Units
                txtN2LoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtN2HiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtN2Out.Text = LP.OutPercent.ToString("F1")
                rectN2Bar.Width = (2 + (LP.OutPercent * 3.99))
            End If

            LP = _analyzerUnit.Loops(22)  'Ch5 = CO2 - DriverBoardLoop(22)
            If LP.Active Then
                Select Case LP.ControlMode
                    Case clsBF315Loop.ContMode.CM_OFF
                        Me.btnCO2Off.IsChecked = True
                        Me.btnCO2On.IsChecked = False
                        txtCO2Casc.Foreground = Me.FindResource("mLightText")
                        imgCO2Casc.Source = imgCscOff.Source
                        Me.btnCO2Mix.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_MIX
                        Me.btnCO2Mix.IsChecked = True
                        Me.btnCO2On.IsChecked = False
                        txtCO2Casc.Foreground = Me.FindResource("mLightText")
                        imgCO2Casc.Source = imgCscOff.Source
                        Me.btnCO2Off.IsChecked = False
                    Case clsBF315Loop.ContMode.CM_ON
                        If LP.CascadeEnable = True Then
                            txtCO2Casc.Foreground = Me.FindResource("mBlue")
                            imgCO2Casc.Source = imgCscOn.Source
                        Else
                            txtCO2Casc.Foreground = Me.FindResource("mLightText")
                            imgCO2Casc.Source = imgCscOff.Source
                        End If
                        Me.btnCO2On.IsChecked = True
                        Me.btnCO2Off.IsChecked = False
                        Me.btnCO2Mix.IsChecked = False
                End Select
                txtCO2PV.Text = LP.CurrValue.ToString("F" & LP.DecimalPlaces)
                txtCO2SP.Text = LP.SetPoint.ToString("F" & LP.DecimalPlaces)
                txtCO2UN.Text = LP.Units
                txtCO2LoLim.Text = LP.SPLowLimit.ToString("F" & LP.DecimalPlaces)
                txtCO2HiLim.Text = LP.SPHighLimit.ToString("F" & LP.DecimalPlaces)
                txtCO2Out.Text = LP.OutPercent.ToString("F1")
                rectCO2Bar.Width = (2 + (LP.OutPercent * 3.99))
            End If

            ' Overlay mix buttons are checked from OvlyMixMode with the same only-set-one rule.
            ' Their IsEnabled state is not recalculated in this branch, so they keep whatever
            ' enabled state they last had.
            If _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.ThreeGas Then
                btn3Gas.IsChecked = True
            ElseIf _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.FourGas Then
                btn4Gas.IsChecked = True
            ElseIf _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.OxygenEnriched Then
                btnO2Enrh.IsChecked = True
            ElseIf _analyzerUnit.OvlyMixMode = clsBF315Unit.GasMixMd.NitrogenEnriched Then
                btnN2Enrh.IsChecked = True
            Else
                btn3Gas.IsChecked = False : btn4Gas.IsChecked = False : btnN2Enrh.IsChecked = False : btnO2Enrh.IsChecked = False
            End If

            ' Overlay totals read loops 19 to 22, again with no Active check and the same
            ' one-million threshold for dropping the decimal.
            If _analyzerUnit.Loops(19).PumpTotalFlowRate >= 1000000.0 Then      'Ch2 = Air - DriverBoardLoop(19)
                txtTotAir.Text = _analyzerUnit.Loops(19).PumpTotalFlowRate.ToString("F0") & " L"
            Else
                txtTotAir.Text = _analyzerUnit.Loops(19).PumpTotalFlowRate.ToString("F1") & " L"
            End If

            If _analyzerUnit.Loops(20).PumpTotalFlowRate >= 1000000.0 Then      'Ch3 = Oxygen - DriverBoardLoop(20)
                txtTotO2.Text = _analyzerUnit.Loops(20).PumpTotalFlowRate.ToString("F0") & " L"
            Else
                txtTotO2.Text = _analyzerUnit.Loops(20).PumpTotalFlowRate.ToString("F1") & " L"
            End If

            If _analyzerUnit.Loops(21).PumpTotalFlowRate >= 1000000.0 Then      'Ch4 = Nitrogen - DriverBoardLoop(21)
                txtTotN2.Text = _analyzerUnit.Loops(21).PumpTotalFlowRate.ToString("F0") & " L"
            Else
                txtTotN2.Text = _analyzerUnit.Loops(21).PumpTotalFlowRate.ToString("F1") & " L"
            End If

            If _analyzerUnit.Loops(22).PumpTotalFlowRate >= 1000000.0 Then      'Ch5 = CO2 - DriverBoardLoop(22)
                txtTotCO2.Text = _analyzerUnit.Loops(22).PumpTotalFlowRate.ToString("F0") & " L"
            Else
                txtTotCO2.Text = _analyzerUnit.Loops(22).PumpTotalFlowRate.ToString("F1") & " L"
            End If
        End If

        ' This runs after both branches, so the total combined-flow button is hidden after every
        ' refresh, main or overlay.
        btnCmbTot.Visibility = Visibility.Hidden
    End Sub


#End Region


End Class
