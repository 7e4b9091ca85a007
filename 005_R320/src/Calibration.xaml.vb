' Rebuilds the calibration panel for the currently selected loop each time it is called. It first
' restores captions, default row visibility and text colours. It then picks exactly one branch
' from _selectedLoop and meLpType (and meInType for pH loops), fills the read-only text fields
' from _unit and returns. Every branch changes only the controls it cares about and relies on the
' reset at the top for the rest, so the reset must run before any branch. Shared state it reads or
' writes includes _unit, _selectedLoop, meLpType, meInType, mbDoAutoCal, mbPreSensEdit,
' btnCalP7.Tag and the raw-sample ring buffer mfRawDataArr/miRawDataIdx.
Imports System.Text
Imports System.Windows.Threading
Imports System.Windows.Media

Partial Public Class CalibrationPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Redraws every calibration control from current unit data and can be called repeatedly; it
    ''' keeps no state of its own except the DGDO raw-sample buffer and mbDoAutoCal. The order is
    ''' fixed: reset captions, reset visibility, handle the no-selection and level cases before any
    ''' _unit.Loops lookup, then handle probe loop types one at a time, each ending with Exit Sub. A
    ''' loop type with no branch falls through to the block at the end, which hides nearly
    ''' everything.
    ''' </summary>
    Private Sub RefreshCalData()

        'set common elements

        btnZero.Content = _resourceManager.GetString("sZero")
        ' Captions are reset on every call because several branches replace them (btnZero becomes
        ' sAdjust or sReStd, lblSlope becomes "PHI X Tb" or smBar, lblOffset becomes sStability,
        ' btnStd becomes "Process Scale" or sTare). Without this reset, a caption from the
        ' previously shown loop type would stay on screen.
        lblOffset.Text = _resourceManager.GetString("sOffset")
        lblSlope.Text = _resourceManager.GetString("sSlope")
        PvLabel.Text = _resourceManager.GetString("sPV")
        btnSpan.Content = _resourceManager.GetString("sSpan")
        btnStd.Content = _resourceManager.GetString("sReStd")

        'enable the zstd, raw & rawunit boxes
        ZeroStdText.Visibility = Windows.Visibility.Visible
        ' Default layout: the zero-standard, raw, offset and PV rows start visible, and the
        ' type-specific extras below start collapsed. Branches then hide or show controls relative
        ' to this baseline.
        ZeroStdLabel.Visibility = Windows.Visibility.Visible
        rectZS.Visibility = Windows.Visibility.Visible

        txtRaw.Visibility = Windows.Visibility.Visible
        lblRaw.Visibility = Windows.Visibility.Visible
        rectRaw.Visibility = Windows.Visibility.Visible

        txtOffset.Visibility = Windows.Visibility.Visible
        rectOff.Visibility = Windows.Visibility.Visible
        lblOffset.Visibility = Windows.Visibility.Visible

        PvText.Visibility = Windows.Visibility.Visible
        rectPV.Visibility = Windows.Visibility.Visible
        PvLabel.Visibility = Windows.Visibility.Visible

        ' These extras are shown only by the branches that need them (the DGC2 buttons, the SSDO
        ' error row, and the measured-temperature row and btnCalP7 when MaintModeTimer is above
        ' zero). Collapsing them here keeps them from lingering after a switch to another loop
        ' type.
        btnC2pHSpan.Visibility = Windows.Visibility.Collapsed
        btnC2pHZero.Visibility = Windows.Visibility.Collapsed
        btnCalP7.Visibility = Windows.Visibility.Collapsed
        btnCalP8.Visibility = Windows.Visibility.Collapsed
        rectErr.Visibility = Windows.Visibility.Collapsed
        txtErr.Visibility = Windows.Visibility.Collapsed
        lblErr.Visibility = Windows.Visibility.Collapsed

        rectMT.Visibility = Windows.Visibility.Collapsed
        txtMT.Visibility = Windows.Visibility.Collapsed
        ProbeTempLabel.Visibility = Windows.Visibility.Collapsed

        btnSavPre.Visibility = Windows.Visibility.Collapsed
        btnCanPre.Visibility = Windows.Visibility.Collapsed
        btnDefCal.Visibility = Windows.Visibility.Collapsed
        grdTComp.Visibility = Windows.Visibility.Collapsed
        btnCalTemp.Visibility = Windows.Visibility.Collapsed
        btnCalOff.Visibility = Windows.Visibility.Collapsed
        btnCalSlope.Visibility = Windows.Visibility.Collapsed

        ' The DGDO branch may colour these two fields red or green. Resetting to gmDarkGray here
        ' means every other loop type, and DGDO on firmware below the revision check, shows them
        ' gray.
        txtSlope.Foreground = FindResource("gmDarkGray")
        txtCalP2.Foreground = FindResource("gmDarkGray")

        'if no loop selected then ensure the controls are setup correctly
        If _selectedLoop < 0 Then
            ' A negative _selectedLoop means nothing is selected. The fields are zeroed and every
            ' calibration row and button is collapsed, so no stale figures from the last loop
            ' remain.
            txtOffset.Text = "0"
            PvText.Text = "0"
            txtSlope.Text = "0"
            txtRaw.Text = "0"
            ZeroStdText.Text = "0"
            lblRaw.Text = _resourceManager.GetString("sRawA")

            btnZero.Visibility = Windows.Visibility.Collapsed
            btnSpan.Visibility = Windows.Visibility.Collapsed
            btnStd.Visibility = Windows.Visibility.Collapsed

            btnCalP1.Visibility = Windows.Visibility.Collapsed
            btnCalP2.Visibility = Windows.Visibility.Collapsed
            btnCalP3.Visibility = Windows.Visibility.Collapsed
            btnCalP4.Visibility = Windows.Visibility.Collapsed
            btnCalP5.Visibility = Windows.Visibility.Collapsed
            btnCalP6.Visibility = Windows.Visibility.Collapsed
            lblSens.Visibility = Windows.Visibility.Collapsed

            ' This undoes the PV, offset, zero-standard and raw visibility that the common section
            ' set a few lines earlier. In this case the panel shows no data rows at all.
            PvText.Visibility = Windows.Visibility.Collapsed
            rectPV.Visibility = Windows.Visibility.Collapsed
            PvLabel.Visibility = Windows.Visibility.Collapsed

            txtOffset.Visibility = Windows.Visibility.Collapsed
            rectOff.Visibility = Windows.Visibility.Collapsed
            lblOffset.Visibility = Windows.Visibility.Collapsed

            ZeroStdText.Visibility = Windows.Visibility.Collapsed
            ZeroStdLabel.Visibility = Windows.Visibility.Collapsed
            rectZS.Visibility = Windows.Visibility.Collapsed

            txtRaw.Visibility = Windows.Visibility.Collapsed
            lblRaw.Visibility = Windows.Visibility.Collapsed
            rectRaw.Visibility = Windows.Visibility.Collapsed

            txtSlope.Visibility = Windows.Visibility.Collapsed
            lblSlope.Visibility = Windows.Visibility.Collapsed
            rectSlope.Visibility = Windows.Visibility.Collapsed

            btnSpan.Visibility = Windows.Visibility.Collapsed

            ' Returning here keeps a negative index from ever reaching _unit.Loops(_selectedLoop)
            ' further down.
            Exit Sub
        End If

        'if this is a level loop then set the controls to show the level

        If meLpType = clsBF315Loop.LpType.LT_LEVEL Then

            ' Level loops show only the PV row as Wet/Dry text and a sensitivity value in the
            ' zero-standard row. btnZero is relabelled sAdjust and kept enabled; the slope,
            ' offset, raw and preset controls are hidden.
            btnZero.Visibility = Windows.Visibility.Visible
            btnZero.Content = _resourceManager.GetString("sAdjust")
            ZeroStdLabel.Text = _resourceManager.GetString("sSensitivity")

            btnCalP1.Visibility = Windows.Visibility.Collapsed
            btnCalP2.Visibility = Windows.Visibility.Collapsed
            btnCalP3.Visibility = Windows.Visibility.Collapsed
            btnCalP4.Visibility = Windows.Visibility.Collapsed
            btnCalP5.Visibility = Windows.Visibility.Collapsed
            btnCalP6.Visibility = Windows.Visibility.Collapsed
            lblSens.Visibility = Windows.Visibility.Collapsed

            btnStd.Visibility = Windows.Visibility.Collapsed
            txtOffset.Visibility = Windows.Visibility.Collapsed
            lblOffset.Visibility = Windows.Visibility.Collapsed
            rectOff.Visibility = Windows.Visibility.Collapsed

            txtRaw.Visibility = Windows.Visibility.Collapsed
            lblRaw.Visibility = Windows.Visibility.Collapsed
            rectRaw.Visibility = Windows.Visibility.Collapsed

            txtSlope.Visibility = Windows.Visibility.Collapsed
            lblSlope.Visibility = Windows.Visibility.Collapsed
            rectSlope.Visibility = Windows.Visibility.Collapsed

            btnSpan.Visibility = Windows.Visibility.Collapsed
            btnZero.IsEnabled = True
            rectPV.IsEnabled = True
            rectZS.IsEnabled = True

            ' The auto-cal controls are hidden directly in this branch. Unlike most probe
            ' branches, it does not call UpdateDOCalMode, and it leaves mbDoAutoCal unchanged.
            btnAutoCal.Visibility = Windows.Visibility.Collapsed
            pnlAutoCal.Visibility = Windows.Visibility.Collapsed

            ' The three level selections are NUM_LOOPS, 33 and 34, each with its own Level flag
            ' and sensitivity on _unit. If _selectedLoop matches none of them, PvText and
            ' ZeroStdText keep whatever they held before.
            If _selectedLoop = NUM_LOOPS Then
                If _unit.Level1 Then
                    PvText.Text = _resourceManager.GetString("sWet")
                Else
                    PvText.Text = _resourceManager.GetString("sDry")
                End If
                ' Sensitivity is shown to one decimal place; for example, 12.34 displays as
                ' "12.3".
                ZeroStdText.Text = _unit.Level1Sensitivity.ToString("F1")
            ElseIf _selectedLoop = 33 Then
                If _unit.Level2 Then
                    PvText.Text = _resourceManager.GetString("sWet")
                Else
                    PvText.Text = _resourceManager.GetString("sDry")
                End If
                ZeroStdText.Text = _unit.Level2Sensitivity.ToString("F1")

            ElseIf _selectedLoop = 34 Then
                If _unit.Level3 Then
                    PvText.Text = _resourceManager.GetString("sWet")
                Else
                    PvText.Text = _resourceManager.GetString("sDry")
                End If
                ZeroStdText.Text = _unit.Level3Sensitivity.ToString("F1")
            End If

            ' This branch returns before any _unit.Loops(_selectedLoop) lookup, so level
            ' selections never index the Loops collection.
            Exit Sub
        End If

        'everything else is a probe type loop so set up the controls

        '20160616 When showing PV to the user use the precision that the user has selected for the loop
        Dim decplaces As Integer = _unit.Loops(_selectedLoop).DecimalPlaces
        ' iIMod and iIDev index the per-probe calibration tables on _unit (ProbeCal*, OptoDO*) in
        ' the branches below. _selectedLoop itself only indexes Loops.
        Dim iIMod As Integer = _unit.Loops(_selectedLoop).InputModule
        Dim iIDev As Integer = _unit.Loops(_selectedLoop).InputDevice
        txtOffset.Text = _unit.Loops(_selectedLoop).InputOffset
        ' The loop's own DecimalPlaces sets the display precision. With decplaces = 2, the format
        ' is "F2", so 7.1234 shows as "7.12". The zero standard on the next lines uses the same
        ' precision.
        PvText.Text = _unit.Loops(_selectedLoop).CurrValue.ToString("F" & decplaces)
        ' RawInput is first shown unscaled. The DGPH, DGRX, DGDO, DGC2, SSDO and pH branches
        ' overwrite it with their own scaling, while REDOX, DO, AUX analog and MTSCALE keep this
        ' raw value.
        txtRaw.Text = _unit.Loops(_selectedLoop).RawInput
        lblRaw.Text = _resourceManager.GetString("sRawA")
        ZeroStdText.Text = _unit.Loops(_selectedLoop).ZeroStandard.ToString("F" & decplaces)

        'if this is a sspH loop then set the controls to allow presens
        If meLpType = clsBF315Loop.LpType.LT_SSPH Then

            ' SSPH loops show six preset parameter buttons plus save/cancel preset buttons. The
            ' sensitivity label is shown, and the slope row is hidden.
            btnCalP1.Visibility = Windows.Visibility.Visible
            btnCalP2.Visibility = Windows.Visibility.Visible
            btnCalP3.Visibility = Windows.Visibility.Visible
            btnCalP4.Visibility = Windows.Visibility.Visible
            btnCalP5.Visibility = Windows.Visibility.Visible
            ' btnCalP6 is shown only while PublicData.MaintModeTimer is above zero. btnCalP1 to
            ' btnCalP5 are always shown for this type.
            If PublicData.MaintModeTimer > 0 Then                                           'added if clause 20160708 to restrict access to the program command to the supervisor
                btnCalP6.Visibility = Windows.Visibility.Visible
            Else
                btnCalP6.Visibility = Windows.Visibility.Collapsed
            End If

            btnZero.Content = _resourceManager.GetString("sReStd")
            btnZero.Visibility = Windows.Visibility.Visible
            btnSpan.Visibility = Windows.Visibility.Collapsed
            btnStd.Visibility = Windows.Visibility.Collapsed
            txtSlope.Visibility = Windows.Visibility.Collapsed
            lblSlope.Visibility = Windows.Visibility.Collapsed
            rectSlope.Visibility = Windows.Visibility.Collapsed

            btnSpan.Visibility = Windows.Visibility.Collapsed

            txtOffset.Visibility = Windows.Visibility.Visible
            lblOffset.Visibility = Windows.Visibility.Visible
            rectOff.Visibility = Windows.Visibility.Visible
            rectZS.Visibility = Windows.Visibility.Visible
            ZeroStdText.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Visibility = Windows.Visibility.Visible
            btnSavPre.Visibility = Windows.Visibility.Visible
            btnCanPre.Visibility = Windows.Visibility.Visible

            lblSens.Visibility = Windows.Visibility.Visible

            btnCalP1.IsEnabled = True
            btnCalP2.IsEnabled = True
            btnCalP3.IsEnabled = True
            btnCalP4.IsEnabled = True
            btnCalP5.IsEnabled = True

            btnCalP6.IsEnabled = True

            PvLabel.Text = _resourceManager.GetString("sPVpH")
            ZeroStdLabel.Text = _resourceManager.GetString("sStd")

            ' While mbPreSensEdit is set, the preset text boxes are left untouched, so values
            ' being edited are not overwritten by the next periodic refresh. The labels are also
            ' skipped then and keep their earlier text.
            If Not mbPreSensEdit Then
                lblCalP1.Text = _resourceManager.GetString("sIMax")
                ' Parameters 1 to 4 are stored scaled by 100 and shown with two decimals; for
                ' example, a stored 712 displays as "7.12". All six read element 8 of their
                ' arrays.
                txtCalP1.Text = (_unit.PresensCalParam1(8) / 100).ToString("F2")
                lblCalP2.Text = _resourceManager.GetString("sIMin")
                txtCalP2.Text = (_unit.PresensCalParam2(8) / 100).ToString("F2")
                lblCalP3.Text = _resourceManager.GetString("sdpH")
                txtCalP3.Text = (_unit.PresensCalParam3(8) / 100).ToString("F2")
                lblCalP4.Text = _resourceManager.GetString("spH0")
                txtCalP4.Text = (_unit.PresensCalParam4(8) / 100).ToString("F2")
                lblCalP5.Text = _resourceManager.GetString("sCalT")
                ' Parameter 5 is shown as stored, with no decimals, and parameter 6 is divided by
                ' 10; for example, a stored 250 displays as "25.0".
                txtCalP5.Text = _unit.PresensCalParam5(8).ToString("F0")
                lblCalP6.Text = _resourceManager.GetString("sTMPC")
                txtCalP6.Text = (_unit.PresensCalParam6(8) / 10).ToString("F1")
            End If
            lblRaw.Text = _resourceManager.GetString("sRawP")
            ' Auto-cal mode is forced off for SSPH before UpdateDOCalMode is called. The PH, DGPH,
            ' DGC2, redox, AUX analog and MTSCALE branches, and the fallback, do the same.
            mbDoAutoCal = False
            UpdateDOCalMode(mbDoAutoCal)

            Exit Sub
        End If

        'if this is a ssDO loop then set the controls to allow opto DO
        If meLpType = clsBF315Loop.LpType.LT_SSDO Then

            ' SSDO loops show the opto DO calibration table for device iIDev. The slope row
            ' becomes the PHI X Tb value, the offset row becomes a stability indicator, and an
            ' extra last-error row is shown.
            btnZero.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Text = _resourceManager.GetString("sAdj")
            ' The raw field is recomputed as PV divided by CalSpanGain. For example, CurrValue 8.0
            ' with CalSpanGain 2.0 and decplaces 1 shows "4.0".
            txtRaw.Text = (_unit.Loops(_selectedLoop).CurrValue / _unit.Loops(_selectedLoop).CalSpanGain).ToString("F" & decplaces)

            btnCalP1.Visibility = Windows.Visibility.Visible
            btnCalP2.Visibility = Windows.Visibility.Visible
            btnCalP3.Visibility = Windows.Visibility.Visible
            btnCalP4.Visibility = Windows.Visibility.Visible
            btnCalP5.Visibility = Windows.Visibility.Visible
            btnCalP6.Visibility = Windows.Visibility.Visible
            lblSens.Visibility = Windows.Visibility.Collapsed

            btnSpan.Visibility = Windows.Visibility.Visible
            txtSlope.Visibility = Windows.Visibility.Visible
            lblSlope.Visibility = Windows.Visibility.Visible
            rectSlope.Visibility = Windows.Visibility.Visible
            lblSlope.Text = "PHI X Tb"
            txtSlope.Text = _unit.OptoDOPhiXTb(iIDev)
            txtOffset.Visibility = Windows.Visibility.Visible
            lblOffset.Visibility = Windows.Visibility.Visible
            rectOff.Visibility = Windows.Visibility.Visible
            lblOffset.Text = _resourceManager.GetString("sStability")
            ' Both of the two lowest status bits must be set to show sWait. For example, a status
            ' of 7 gives 7 And 3 = 3, which means wait, while a status of 1 gives 1, which means
            ' stable.
            If (CInt(_unit.OptoDOEXtStatus(iIDev)) And 3) = 3 Then
                txtOffset.Text = _resourceManager.GetString("sWait")
            Else
                txtOffset.Text = _resourceManager.GetString("sStable")
            End If

            ' The literal caption replaces the sReStd text set at the top. Other loop types get
            ' the caption back on the next refresh.
            btnStd.Content = "Process Scale"
            btnStd.Visibility = Windows.Visibility.Visible
            ZeroStdText.Visibility = Windows.Visibility.Collapsed
            ZeroStdLabel.Visibility = Windows.Visibility.Collapsed
            rectZS.Visibility = Windows.Visibility.Collapsed
            rectErr.Visibility = Windows.Visibility.Visible
            lblErr.Visibility = Windows.Visibility.Visible
            lblErr.Text = _resourceManager.GetString("sLstErr")
            txtErr.Visibility = Windows.Visibility.Visible
            ' Only an exact 0.0 last-calibration error reads as sOK; any other value reads as
            ' sFail.
            If _unit.OptoDOLastCalError(iIDev) = 0.0 Then
                txtErr.Text = _resourceManager.GetString("sOK")
            Else
                txtErr.Text = _resourceManager.GetString("sFail")
            End If


            ' The six parameter buttons are shown but disabled, so the table is display-only for
            ' this type; btnCalP7 depends on MaintModeTimer below.
            btnCalP1.IsEnabled = False
            btnCalP2.IsEnabled = False
            btnCalP3.IsEnabled = False
            btnCalP4.IsEnabled = False
            btnCalP5.IsEnabled = False
            btnCalP6.IsEnabled = False
            ' While MaintModeTimer is above zero, this enables btnCalP7 and shows the
            ' measured-temperature row, filled from OptoDOTmX to one decimal.
            If PublicData.MaintModeTimer > 0 Then
                btnCalP7.IsEnabled = True                                                   'added restriction to Tmx entry to supervisor 20160708
                btnCalP7.Visibility = Windows.Visibility.Visible
                rectMT.Visibility = Windows.Visibility.Visible
                ProbeTempLabel.Visibility = Windows.Visibility.Visible
                txtMT.Visibility = Windows.Visibility.Visible
                txtMT.Text = _unit.OptoDOTmX(iIDev).ToString("F1")
            Else
                btnCalP7.IsEnabled = False
                btnCalP7.Visibility = Windows.Visibility.Collapsed
                rectMT.Visibility = Windows.Visibility.Collapsed
                ProbeTempLabel.Visibility = Windows.Visibility.Collapsed
                txtMT.Visibility = Windows.Visibility.Collapsed
            End If


            PvLabel.Text = _resourceManager.GetString("sPVDO")
            lblCalP1.Text = _resourceManager.GetString("sPhi0Tb")
            txtCalP1.Text = _unit.OptoDOPhi0Tb(iIDev).ToString("F2")
            lblCalP2.Text = _resourceManager.GetString("sPhi100Tb")
            txtCalP2.Text = _unit.OptoDOPhi100Tb(iIDev).ToString("F2")
            lblCalP3.Text = _resourceManager.GetString("sPhi0Ref")
            txtCalP3.Text = _unit.OptoDOPhi0Tref(iIDev).ToString("F2")
            lblCalP4.Text = _resourceManager.GetString("sPhi100Ref")
            txtCalP4.Text = _unit.OptoDOPhi100Tref(iIDev).ToString("F2")
            lblCalP5.Text = _resourceManager.GetString("sCalT")
            txtCalP5.Text = _unit.OptoDOCalTm0(iIDev).ToString("F2")
            lblCalP6.Text = _resourceManager.GetString("sDate")
            txtCalP6.Text = _unit.OptoDOCalDate(iIDev)
            lblCalP7.Text = _resourceManager.GetString("sPres")
            ' While btnCalP7.Tag is "Freeze", txtCalP7 keeps what the user typed instead of being
            ' refreshed from OptoDOCalPres. The other parameter fields are still refreshed.
            If btnCalP7.Tag <> "Freeze" Then                                                'added if clause 20160706 to prevent user entries being overwritten
                txtCalP7.Text = _unit.OptoDOCalPres(iIDev).ToString("F0")
            End If
            lblRaw.Text = _resourceManager.GetString("sRawP")

            ' mbDoAutoCal is not cleared here, so an auto-cal state set elsewhere stays in effect
            ' across refreshes of an SSDO loop. DGDO and DO do the same.
            UpdateDOCalMode(mbDoAutoCal)
            Exit Sub
        End If

        'if this is a DGPH loop then set the controls to show pH
        If meLpType = clsBF315Loop.LpType.LT_DGPH Then

            ' DGPH loops show a two-point pH calibration: the offset row shows mV1, the slope row
            ' shows the mV-per-pH slope, and P1 to P6 list the stored points, temperature and date
            ' read-only.
            btnZero.Visibility = Windows.Visibility.Visible
            btnSpan.Visibility = Windows.Visibility.Visible
            ' The raw input is divided by 8 for display; for example, 1000 shows as "125.0". The
            ' DGRX and DGC2 branches use the same scaling.
            txtRaw.Text = (_unit.Loops(_selectedLoop).RawInput / 8).ToString("F1")
            lblRaw.Text = _resourceManager.GetString("sRawM")
            ZeroStdLabel.Text = _resourceManager.GetString("sAdj")
            txtOffset.Text = _unit.ProbeCalmV1(iIMod, iIDev).ToString("F1")

            txtSlope.Visibility = Windows.Visibility.Visible
            lblSlope.Visibility = Windows.Visibility.Visible
            rectSlope.Visibility = Windows.Visibility.Visible
            btnSpan.Visibility = Windows.Visibility.Visible

            txtOffset.Visibility = Windows.Visibility.Visible
            lblOffset.Visibility = Windows.Visibility.Visible
            rectOff.Visibility = Windows.Visibility.Visible
            ' Slope = (mV2 - mV1) / (pH2 - pH1). For example, mV1 0, mV2 -177, pH1 7 and pH2 10
            ' give -59. CStr shows the full unrounded value, unlike the fixed-decimal fields.
            txtSlope.Text = CStr((_unit.ProbeCalmV2(iIMod, iIDev) - _unit.ProbeCalmV1(iIMod, iIDev)) / (_unit.ProbeCalpH2(iIMod, iIDev) - _unit.ProbeCalpH1(iIMod, iIDev)))
            btnStd.Visibility = Windows.Visibility.Visible
            ZeroStdText.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Visibility = Windows.Visibility.Visible

            btnCalP1.Visibility = Windows.Visibility.Visible
            btnCalP2.Visibility = Windows.Visibility.Visible
            btnCalP3.Visibility = Windows.Visibility.Visible
            btnCalP4.Visibility = Windows.Visibility.Visible
            btnCalP5.Visibility = Windows.Visibility.Visible
            btnCalP6.Visibility = Windows.Visibility.Visible
            ' All six parameter buttons are visible but disabled, so the stored calibration is
            ' display-only in this branch.
            btnCalP1.IsEnabled = False
            btnCalP2.IsEnabled = False
            btnCalP3.IsEnabled = False
            btnCalP4.IsEnabled = False
            btnCalP5.IsEnabled = False
            btnCalP6.IsEnabled = False
            lblSens.Visibility = Windows.Visibility.Visible
            PvLabel.Text = _resourceManager.GetString("sPVpH")
            lblCalP1.Text = _resourceManager.GetString("spH1")
            txtCalP1.Text = _unit.ProbeCalpH1(iIMod, iIDev).ToString("F2")
            lblCalP2.Text = _resourceManager.GetString("spH2")
            txtCalP2.Text = _unit.ProbeCalpH2(iIMod, iIDev).ToString("F2")
            lblCalP3.Text = _resourceManager.GetString("smV1")
            txtCalP3.Text = _unit.ProbeCalmV1(iIMod, iIDev).ToString("F1")
            lblCalP4.Text = _resourceManager.GetString("smV2")
            txtCalP4.Text = _unit.ProbeCalmV2(iIMod, iIDev).ToString("F1")
            lblCalP5.Text = _resourceManager.GetString("sCalT")
            txtCalP5.Text = _unit.ProbeCalTemp(iIMod, iIDev).ToString()
            lblCalP6.Text = _resourceManager.GetString("sDate")
            txtCalP6.Text = _unit.ProbeCalDate(iIMod, iIDev).ToString()

            ' The measured probe temperature row appears only while MaintModeTimer is above zero,
            ' and it is read from ProbeMeasTemp for this module and device.
            If PublicData.MaintModeTimer > 0 Then
                rectMT.Visibility = Windows.Visibility.Visible
                ProbeTempLabel.Visibility = Windows.Visibility.Visible
                txtMT.Visibility = Windows.Visibility.Visible
                txtMT.Text = _unit.ProbeMeasTemp(iIMod, iIDev).ToString("F1")
            Else
                rectMT.Visibility = Windows.Visibility.Collapsed
                ProbeTempLabel.Visibility = Windows.Visibility.Collapsed
                txtMT.Visibility = Windows.Visibility.Collapsed
            End If

            mbDoAutoCal = False
            UpdateDOCalMode(mbDoAutoCal)
            Exit Sub
        End If

        'if this is a DGDO loop then set the controls to show DO
        If meLpType = clsBF315Loop.LpType.LT_DGDO Then

            ' DGDO loops show raw current, a pA offset and a slope, with the slope coloured by
            ' range on newer firmware. Every call also records one raw sample into the ring
            ' buffer.
            btnZero.Visibility = Windows.Visibility.Visible
            btnSpan.Visibility = Windows.Visibility.Visible
            ' The raw input is divided by 1000 and shown with three decimals; for example, 45321
            ' shows as "45.321". The offset and P1 use the same scaling on ProbeCalpAOffset.
            txtRaw.Text = (_unit.Loops(_selectedLoop).RawInput / 1000).ToString("F3")
            lblRaw.Text = _resourceManager.GetString("sRawC")
            ZeroStdLabel.Text = _resourceManager.GetString("sStd")

            txtOffset.Visibility = Windows.Visibility.Visible
            lblOffset.Visibility = Windows.Visibility.Visible
            rectOff.Visibility = Windows.Visibility.Visible
            txtOffset.Text = (_unit.ProbeCalpAOffset(iIMod, iIDev) / 1000).ToString("F3")
            btnStd.Visibility = Windows.Visibility.Visible
            ZeroStdText.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Visibility = Windows.Visibility.Visible

            txtSlope.Visibility = Windows.Visibility.Visible
            lblSlope.Visibility = Windows.Visibility.Visible
            rectSlope.Visibility = Windows.Visibility.Visible

            Dim tmpSP As Single = _unit.ProbeCalDOSlope(iIMod, iIDev)
            ' Range colouring applies only when GetISMFWRev() returns at least 1000006. Below
            ' that, both fields keep the gray set at the top of the method.
            If GetISMFWRev() >= 1000006 Then
                ' A slope below DOpASpanLoLim or above DOpASpanHighLim turns both slope fields
                ' red; any value inside the limits, the limits included, turns them green.
                If tmpSP < DOpASpanLoLim Or tmpSP > DOpASpanHighLim Then
                    txtSlope.Foreground = FindResource("bkRed")
                    txtCalP2.Foreground = FindResource("bkRed")                             'set fonts red if the slope is out of allowed range 20160616
                Else
                    txtSlope.Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 160, 69))
                    txtCalP2.Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 160, 69))
                End If
            End If

            ' Each DGDO refresh stores one scaled raw sample at miRawDataIdx and advances the
            ' index. Other loop types do not touch the buffer, so it holds the last 60 DGDO
            ' refreshes.
            Dim tmpICS As Single = _unit.Loops(_selectedLoop).RawInput / 1000
            mfRawDataArr(miRawDataIdx) = tmpICS
            miRawDataIdx += 1
            ' The index wraps from 59 back to 0, so it stays within 0 to 59 and the oldest sample
            ' is overwritten first.
            If miRawDataIdx >= 60 Then miRawDataIdx = 0


            txtSlope.Text = tmpSP.ToString("F2")

            btnCalP1.Visibility = Windows.Visibility.Visible
            btnCalP2.Visibility = Windows.Visibility.Visible
            ' Buttons P3 and P4 are not used for DGDO. P1 shows the pA offset and P2 the slope,
            ' and P5/P6 show calibration temperature and date.
            btnCalP3.Visibility = Windows.Visibility.Collapsed
            btnCalP4.Visibility = Windows.Visibility.Collapsed
            btnCalP5.Visibility = Windows.Visibility.Visible
            btnCalP6.Visibility = Windows.Visibility.Visible
            btnCalP1.IsEnabled = False
            btnCalP2.IsEnabled = False
            btnCalP3.IsEnabled = False
            btnCalP4.IsEnabled = False
            btnCalP5.IsEnabled = False
            btnCalP6.IsEnabled = False
            lblSens.Visibility = Windows.Visibility.Visible
            PvLabel.Text = _resourceManager.GetString("sPVDO")
            lblCalP1.Text = _resourceManager.GetString("spAOff")
            txtCalP1.Text = (_unit.ProbeCalpAOffset(iIMod, iIDev) / 1000).ToString("F3")
            lblCalP2.Text = _resourceManager.GetString("sSlope")
            txtCalP2.Text = _unit.ProbeCalDOSlope(iIMod, iIDev).ToString("F2")
            lblCalP5.Text = _resourceManager.GetString("sCalT")
            txtCalP5.Text = _unit.ProbeCalTemp(iIMod, iIDev).ToString()
            lblCalP6.Text = _resourceManager.GetString("sDate")
            txtCalP6.Text = _unit.ProbeCalDate(iIMod, iIDev).ToString()

            If PublicData.MaintModeTimer > 0 Then
                rectMT.Visibility = Windows.Visibility.Visible
                ProbeTempLabel.Visibility = Windows.Visibility.Visible
                txtMT.Visibility = Windows.Visibility.Visible
                txtMT.Text = _unit.ProbeMeasTemp(iIMod, iIDev).ToString("F1")
            Else
                rectMT.Visibility = Windows.Visibility.Collapsed
                ProbeTempLabel.Visibility = Windows.Visibility.Collapsed
                txtMT.Visibility = Windows.Visibility.Collapsed
            End If

            ' Hidden, unlike Collapsed, keeps the button's layout space in WPF, so the
            ' neighbouring controls do not shift when this type hides btnStd.
            btnStd.Visibility = Windows.Visibility.Hidden

            UpdateDOCalMode(mbDoAutoCal)
            Exit Sub

        End If

        'display DG REDOX and REDOX values in calibration screen (/8 conversion for mV to uV)
        If meLpType = clsBF315Loop.LpType.LT_DGRX Or meLpType = clsBF315Loop.LpType.LT_REDOX Then

            ' DGRX and REDOX share this layout: no preset buttons, the slope row showing
            ' CalSpanGain to one decimal, and zero, span and standard buttons visible.
            ZeroStdLabel.Text = _resourceManager.GetString("sStd")
            btnCalP1.Visibility = Windows.Visibility.Collapsed
            btnCalP2.Visibility = Windows.Visibility.Collapsed
            btnCalP3.Visibility = Windows.Visibility.Collapsed
            btnCalP4.Visibility = Windows.Visibility.Collapsed
            btnCalP5.Visibility = Windows.Visibility.Collapsed
            btnCalP6.Visibility = Windows.Visibility.Collapsed
            btnZero.Visibility = Windows.Visibility.Visible
            lblSens.Visibility = Windows.Visibility.Collapsed
            txtSlope.Visibility = Windows.Visibility.Visible
            lblSlope.Visibility = Windows.Visibility.Visible
            rectSlope.Visibility = Windows.Visibility.Visible
            btnSpan.Visibility = Windows.Visibility.Visible
            txtSlope.Text = _unit.Loops(_selectedLoop).CalSpanGain.ToString("F1")
            txtOffset.Visibility = Windows.Visibility.Visible
            lblOffset.Visibility = Windows.Visibility.Visible
            rectOff.Visibility = Windows.Visibility.Visible
            btnStd.Visibility = Windows.Visibility.Visible
            ZeroStdText.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Visibility = Windows.Visibility.Visible
            PvLabel.Text = _resourceManager.GetString("sPVmV")
            ' Only DGRX rescales raw by 8 and relabels it as sRawM. REDOX keeps the unscaled
            ' RawInput and the sRawA label set earlier.
            If meLpType = clsBF315Loop.LpType.LT_DGRX Then
                txtRaw.Text = (_unit.Loops(_selectedLoop).RawInput / 8).ToString("F1")
                lblRaw.Text = _resourceManager.GetString("sRawM")
            End If
            btnAutoCal.Visibility = Windows.Visibility.Collapsed
            mbDoAutoCal = False
            UpdateDOCalMode(mbDoAutoCal)
            Exit Sub
        End If

        'if this is a DG CO2 loop then set the controls to show CO2
        If meLpType = clsBF315Loop.LpType.LT_DGC2 Then

            ' DGC2 loops use btnZero as a re-standardise button, the two dedicated C2 pH buttons,
            ' and P3 to P8 to list the stored calibration. btnSpan is relabelled but stays
            ' collapsed.
            btnZero.Visibility = Windows.Visibility.Visible
            btnZero.Content = _resourceManager.GetString("sReStd")

            btnCalP1.Visibility = Windows.Visibility.Collapsed
            btnCalP2.Visibility = Windows.Visibility.Collapsed
            btnC2pHSpan.Visibility = Windows.Visibility.Visible
            btnC2pHZero.Visibility = Windows.Visibility.Visible
            btnCalP7.Visibility = Windows.Visibility.Visible
            btnCalP8.Visibility = Windows.Visibility.Visible

            btnCalP7.IsEnabled = False
            btnCalP8.IsEnabled = False

            txtRaw.Text = (_unit.Loops(_selectedLoop).RawInput / 8).ToString("F1")
            lblRaw.Text = _resourceManager.GetString("sRawM")
            ZeroStdLabel.Text = _resourceManager.GetString("sAdj")

            txtOffset.Visibility = Windows.Visibility.Visible
            lblOffset.Visibility = Windows.Visibility.Visible
            rectOff.Visibility = Windows.Visibility.Visible
            txtOffset.Text = _unit.ProbeCalmV1(iIMod, iIDev).ToString("F1")

            txtSlope.Visibility = Windows.Visibility.Visible
            lblSlope.Visibility = Windows.Visibility.Visible
            rectSlope.Visibility = Windows.Visibility.Visible
            ' The sC2Span caption is assigned while the button is collapsed. It is therefore not
            ' visible in this branch.
            btnSpan.Visibility = Windows.Visibility.Collapsed

            btnSpan.Content = _resourceManager.GetString("sC2Span")

            lblSlope.Text = _resourceManager.GetString("smBar")

            ' For this type the slope row is labelled smBar and shows the loop's
            ' PumpTotalFlowRate, not a calibration slope.
            txtSlope.Text = _unit.Loops(_selectedLoop).PumpTotalFlowRate

            btnStd.Visibility = Windows.Visibility.Collapsed
            ZeroStdText.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Visibility = Windows.Visibility.Visible

            btnCalP3.Visibility = Windows.Visibility.Visible
            btnCalP4.Visibility = Windows.Visibility.Visible
            btnCalP5.Visibility = Windows.Visibility.Visible
            btnCalP6.Visibility = Windows.Visibility.Visible

            btnCalP1.IsEnabled = False
            btnCalP2.IsEnabled = False
            btnCalP3.IsEnabled = False
            btnCalP4.IsEnabled = False
            btnCalP5.IsEnabled = False
            btnCalP6.IsEnabled = False
            btnCalP7.IsEnabled = False
            btnCalP8.IsEnabled = False

            lblSens.Visibility = Windows.Visibility.Visible
            PvLabel.Text = _resourceManager.GetString("sPVCO2")
            ' Because P1 and P2 are collapsed here, the pH1, pH2, mV1, mV2, temperature and date
            ' fields sit two slots later than in the DGPH branch (P3 to P8).
            lblCalP3.Text = _resourceManager.GetString("spH1")
            txtCalP3.Text = _unit.ProbeCalpH1(iIMod, iIDev).ToString("F2")
            lblCalP4.Text = _resourceManager.GetString("spH2")
            txtCalP4.Text = _unit.ProbeCalpH2(iIMod, iIDev).ToString("F2")
            lblCalP5.Text = _resourceManager.GetString("smV1")
            txtCalP5.Text = _unit.ProbeCalmV1(iIMod, iIDev).ToString("F1")
            lblCalP6.Text = _resourceManager.GetString("smV2")
            txtCalP6.Text = _unit.ProbeCalmV2(iIMod, iIDev).ToString("F1")
            lblCalP7.Text = _resourceManager.GetString("sCalT")
            txtCalP7.Text = _unit.ProbeCalTemp(iIMod, iIDev).ToString()
            lblCalP8.Text = _resourceManager.GetString("sDate")
            txtCalP8.Text = _unit.ProbeCalDate(iIMod, iIDev).ToString()

            If PublicData.MaintModeTimer > 0 Then
                rectMT.Visibility = Windows.Visibility.Visible
                ProbeTempLabel.Visibility = Windows.Visibility.Visible
                txtMT.Visibility = Windows.Visibility.Visible
                txtMT.Text = _unit.ProbeMeasTemp(iIMod, iIDev).ToString("F1")
            Else
                rectMT.Visibility = Windows.Visibility.Collapsed
                ProbeTempLabel.Visibility = Windows.Visibility.Collapsed
                txtMT.Visibility = Windows.Visibility.Collapsed
            End If

            mbDoAutoCal = False
            UpdateDOCalMode(mbDoAutoCal)
            Exit Sub
        End If

        'if this is a pH loop then set the controls to show pH
        If meLpType = clsBF315Loop.LpType.LT_PH Then

            ' pH loops split on meInType. IT_PH uses the standard slope/offset rows, and IT_1PH
            ' uses the dedicated calibration grid. If meInType is neither, only the common rows
            ' show before the branch exits.
            If meInType = clsBF315Loop.InType.IT_PH Then

                btnZero.Visibility = Windows.Visibility.Visible
                btnSpan.Visibility = Windows.Visibility.Visible
                txtSlope.Visibility = Windows.Visibility.Visible
                lblSlope.Visibility = Windows.Visibility.Visible
                rectSlope.Visibility = Windows.Visibility.Visible
                Dim pH As Double = _unit.Loops(_selectedLoop).CalSpanGain
                ' CalSpanGain becomes a slope via -1 / (gain * 36.9776). For example, a gain of
                ' -0.000457 gives -1 / -0.016899, about 59.2.
                pH = -1 / (pH * 36.9776)                                                                      'convert to mV per pH
                txtSlope.Text = pH.ToString("F1")
                Dim voff As Int32 = _unit.Loops(_selectedLoop).InputOffset
                ' The offset shown is (32768 - InputOffset) / 36.9776, rounded to a whole number.
                ' For example, an InputOffset of 30000 gives 2768 / 36.9776, about 74.9, which
                ' displays as "75"; an InputOffset of 32768 displays "0".
                pH = (32768 - voff) / 36.9776                                                                 '0pH raw value
                txtOffset.Text = pH.ToString("F0")
                voff = _unit.Loops(_selectedLoop).RawInput
                ' The same centring is applied to the live raw value, so a RawInput of 32768 shows
                ' "0.0" and smaller raw values show positive figures.
                pH = (32768 - voff) / 36.9776                                                                 'convert to mV
                txtRaw.Text = pH.ToString("F1")

                txtOffset.Visibility = Windows.Visibility.Visible
                lblOffset.Visibility = Windows.Visibility.Visible
                rectOff.Visibility = Windows.Visibility.Visible
                btnStd.Visibility = Windows.Visibility.Visible
                ZeroStdText.Visibility = Windows.Visibility.Visible
                ZeroStdLabel.Visibility = Windows.Visibility.Visible

                lblRaw.Text = _resourceManager.GetString("sRawM")
                ZeroStdLabel.Text = _resourceManager.GetString("sStd")
                PvLabel.Text = _resourceManager.GetString("sPVpH")

                btnCalP1.Visibility = Windows.Visibility.Collapsed
                btnCalP2.Visibility = Windows.Visibility.Collapsed
                btnCalP3.Visibility = Windows.Visibility.Collapsed
                btnCalP4.Visibility = Windows.Visibility.Collapsed
                btnCalP5.Visibility = Windows.Visibility.Collapsed
                btnCalP6.Visibility = Windows.Visibility.Collapsed
                lblSens.Visibility = Windows.Visibility.Collapsed

            ElseIf meInType = clsBF315Loop.InType.IT_1PH Then

                ' IT_1PH uses the separate calibration controls (btnDefCal, btnCalTemp, btnCalOff,
                ' btnCalSlope). The temperature-compensation grid appears only while
                ' MaintModeTimer is above zero.
                btnDefCal.Visibility = Windows.Visibility.Visible
                If PublicData.MaintModeTimer > 0 Then grdTComp.Visibility = Windows.Visibility.Visible
                btnCalTemp.Visibility = Windows.Visibility.Visible
                btnCalOff.Visibility = Windows.Visibility.Visible
                ' The checkbox and calibration temperature mirror the loop's EnableTempComp and
                ' CalTemp on every refresh.
                optTComp.IsChecked = _unit.Loops(_selectedLoop).EnableTempComp
                txtCalTemp.Text = _unit.Loops(_selectedLoop).CalTemp.ToString("F1")
                Dim voff As Integer = (32768 - _unit.Loops(_selectedLoop).InputOffset) / 36.98                '0pH raw pH value in mV
                txtCalOff.Text = voff.ToString()
                lblCalSlope.Text = "SENSITIVITY (mV/pH)"
                lblCalOff.Text = "ZERO-POINT (mV)"
                btnCalSlope.Visibility = Windows.Visibility.Visible
                ' Slope, zero-point and raw use the same arithmetic as the IT_PH case, but write
                ' to txtCalSlope and txtCalOff; the txtCalOff result here replaces the value set a
                ' few lines above.
                Dim pH As Double = _unit.Loops(_selectedLoop).CalSpanGain
                pH = -1 / (pH * 36.9776)                                                                      'convert to mV per pH
                txtCalSlope.Text = pH.ToString("F1")
                voff = _unit.Loops(_selectedLoop).InputOffset
                pH = (32768 - voff) / 36.9776                                                                 '0pH raw value
                txtCalOff.Text = pH.ToString("F0")
                voff = _unit.Loops(_selectedLoop).RawInput
                pH = (32768 - voff) / 36.9776                                                                 'convert to mV
                txtRaw.Text = pH.ToString("F1")

                rectOff.Visibility = Windows.Visibility.Collapsed
                txtOffset.Visibility = Windows.Visibility.Collapsed
                lblOffset.Visibility = Windows.Visibility.Collapsed
                txtSlope.Visibility = Windows.Visibility.Collapsed
                lblSlope.Visibility = Windows.Visibility.Collapsed
                rectSlope.Visibility = Windows.Visibility.Collapsed

                btnZero.Visibility = Windows.Visibility.Collapsed
                btnSpan.Visibility = Windows.Visibility.Collapsed
                lblSlope.Visibility = Windows.Visibility.Visible
                btnStd.Visibility = Windows.Visibility.Visible
                ZeroStdText.Visibility = Windows.Visibility.Visible
                ZeroStdLabel.Visibility = Windows.Visibility.Visible

                lblRaw.Text = _resourceManager.GetString("sRawM")
                ZeroStdLabel.Text = _resourceManager.GetString("sStd")
                PvLabel.Text = _resourceManager.GetString("sPVpH")

                btnCalP1.Visibility = Windows.Visibility.Collapsed
                btnCalP2.Visibility = Windows.Visibility.Collapsed
                btnCalP3.Visibility = Windows.Visibility.Collapsed
                btnCalP4.Visibility = Windows.Visibility.Collapsed
                btnCalP5.Visibility = Windows.Visibility.Collapsed
                btnCalP6.Visibility = Windows.Visibility.Collapsed
                lblSens.Visibility = Windows.Visibility.Collapsed

            End If
            ' Both pH input types end with auto-cal mode forced off.
            mbDoAutoCal = False
            UpdateDOCalMode(mbDoAutoCal)
            Exit Sub
        End If


        'if this is a DO loop then set the controls to show DO
        If meLpType = clsBF315Loop.LpType.LT_DO Then

            ' DO loops show the slope as the reciprocal of CalSpanGain; for example, a gain of
            ' 0.02 displays "50.0". The offset and raw rows keep the values loaded before the
            ' branch.
            btnZero.Visibility = Windows.Visibility.Visible
            btnSpan.Visibility = Windows.Visibility.Visible
            txtSlope.Visibility = Windows.Visibility.Visible
            lblSlope.Visibility = Windows.Visibility.Visible
            rectSlope.Visibility = Windows.Visibility.Visible
            txtSlope.Text = (1 / _unit.Loops(_selectedLoop).CalSpanGain).ToString("F1")

            txtOffset.Visibility = Windows.Visibility.Visible
            lblOffset.Visibility = Windows.Visibility.Visible
            rectOff.Visibility = Windows.Visibility.Visible
            btnStd.Visibility = Windows.Visibility.Visible
            ZeroStdText.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Text = _resourceManager.GetString("sStd")
            PvLabel.Text = _resourceManager.GetString("sPVDO")

            btnCalP1.Visibility = Windows.Visibility.Collapsed
            btnCalP2.Visibility = Windows.Visibility.Collapsed
            btnCalP3.Visibility = Windows.Visibility.Collapsed
            btnCalP4.Visibility = Windows.Visibility.Collapsed
            btnCalP5.Visibility = Windows.Visibility.Collapsed
            btnCalP6.Visibility = Windows.Visibility.Collapsed
            lblSens.Visibility = Windows.Visibility.Collapsed

            ' mbDoAutoCal is passed through unchanged, so auto-cal mode survives refreshes of a DO
            ' loop.
            UpdateDOCalMode(mbDoAutoCal)
            Exit Sub
        End If

        'if this is a AUX Analog loop then set the controls to show Analog
        If meLpType = clsBF315Loop.LpType.LT_AUXANALOG Then

            ' AUX analog loops offer zero and span with the offset row but no slope row. btnStd is
            ' Hidden rather than Collapsed, so its space is kept.
            btnZero.Visibility = Windows.Visibility.Visible
            txtSlope.Visibility = Windows.Visibility.Collapsed
            lblSlope.Visibility = Windows.Visibility.Collapsed
            rectSlope.Visibility = Windows.Visibility.Collapsed
            btnSpan.Visibility = Windows.Visibility.Visible
            txtOffset.Visibility = Windows.Visibility.Visible
            lblOffset.Visibility = Windows.Visibility.Visible
            rectOff.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Text = _resourceManager.GetString("sStd")
            btnCalP1.Visibility = Windows.Visibility.Collapsed
            btnCalP2.Visibility = Windows.Visibility.Collapsed
            btnCalP3.Visibility = Windows.Visibility.Collapsed
            btnCalP4.Visibility = Windows.Visibility.Collapsed
            btnCalP5.Visibility = Windows.Visibility.Collapsed
            btnCalP6.Visibility = Windows.Visibility.Collapsed
            lblSens.Visibility = Windows.Visibility.Collapsed
            mbDoAutoCal = False

            btnStd.Visibility = Windows.Visibility.Hidden
            UpdateDOCalMode(mbDoAutoCal)
            Exit Sub
        End If


        'if this is a MTSCALE loop then set the controls to show MTSCALE
        If meLpType = clsBF315Loop.LpType.LT_MTSCALE Then

            ' MTSCALE loops use the same layout as AUX analog, except btnStd stays visible and is
            ' captioned sTare.
            btnZero.Visibility = Windows.Visibility.Visible
            txtSlope.Visibility = Windows.Visibility.Collapsed
            lblSlope.Visibility = Windows.Visibility.Collapsed
            rectSlope.Visibility = Windows.Visibility.Collapsed
            btnSpan.Visibility = Windows.Visibility.Visible
            txtOffset.Visibility = Windows.Visibility.Visible
            lblOffset.Visibility = Windows.Visibility.Visible
            rectOff.Visibility = Windows.Visibility.Visible
            ZeroStdLabel.Text = _resourceManager.GetString("sStd")
            btnCalP1.Visibility = Windows.Visibility.Collapsed
            btnCalP2.Visibility = Windows.Visibility.Collapsed
            btnCalP3.Visibility = Windows.Visibility.Collapsed
            btnCalP4.Visibility = Windows.Visibility.Collapsed
            btnCalP5.Visibility = Windows.Visibility.Collapsed
            btnCalP6.Visibility = Windows.Visibility.Collapsed
            lblSens.Visibility = Windows.Visibility.Collapsed
            mbDoAutoCal = False

            btnStd.Content = _resourceManager.GetString("sTare")
            btnStd.Visibility = Windows.Visibility.Visible
            UpdateDOCalMode(mbDoAutoCal)
            Exit Sub
        End If

        'otherwise hide all calibration controls
        btnZero.Visibility = Windows.Visibility.Collapsed
        ' Any loop type not handled above ends here. This block hides the calibration buttons and
        ' every data row, including the PV and raw rows that the common section made visible.
        txtSlope.Visibility = Windows.Visibility.Collapsed
        lblSlope.Visibility = Windows.Visibility.Collapsed
        rectSlope.Visibility = Windows.Visibility.Collapsed
        btnSpan.Visibility = Windows.Visibility.Collapsed
        txtOffset.Visibility = Windows.Visibility.Collapsed
        lblOffset.Visibility = Windows.Visibility.Collapsed
        rectOff.Visibility = Windows.Visibility.Collapsed
        ZeroStdLabel.Text = _resourceManager.GetString("sStd")
        btnCalP1.Visibility = Windows.Visibility.Collapsed
        btnCalP2.Visibility = Windows.Visibility.Collapsed
        btnCalP3.Visibility = Windows.Visibility.Collapsed
        btnCalP4.Visibility = Windows.Visibility.Collapsed
        btnCalP5.Visibility = Windows.Visibility.Collapsed
        btnCalP6.Visibility = Windows.Visibility.Collapsed
        lblSens.Visibility = Windows.Visibility.Collapsed
        rectPV.Visibility = Windows.Visibility.Collapsed
        PvText.Visibility = Windows.Visibility.Collapsed
        PvLabel.Visibility = Windows.Visibility.Collapsed
        btnStd.Visibility = Windows.Visibility.Collapsed
        rectRaw.Visibility = Windows.Visibility.Collapsed
        txtRaw.Visibility = Windows.Visibility.Collapsed
        lblRaw.Visibility = Windows.Visibility.Collapsed
        rectSlope.Visibility = Windows.Visibility.Collapsed
        txtSlope.Visibility = Windows.Visibility.Collapsed
        lblSlope.Visibility = Windows.Visibility.Collapsed
        rectZS.Visibility = Windows.Visibility.Collapsed
        ZeroStdText.Visibility = Windows.Visibility.Collapsed
        ZeroStdLabel.Visibility = Windows.Visibility.Collapsed
        rectOff.Visibility = Windows.Visibility.Collapsed
        txtOffset.Visibility = Windows.Visibility.Collapsed
        lblOffset.Visibility = Windows.Visibility.Collapsed
        ' Auto-cal mode is forced off for unhandled types before UpdateDOCalMode runs, as in most
        ' probe branches.
        mbDoAutoCal = False
        UpdateDOCalMode(mbDoAutoCal)
    End Sub

End Class
