' Refreshes the auto-calibration panel from the shared `_unit` state and lets the user edit
' individual calibration values. `refreshAutoCal` reads the calibration mode, zero mode, state
' word and loop types. It then sets the radio buttons, setpoint texts, status text and which
' controls are enabled. Each button handler opens a `WinNum` keypad and writes the accepted value
' into the selected loop of `_unit`. Most handlers then call `refreshAutoCal` again so the panel
' matches the new state. `_selectedLoop` must already index a valid loop before any handler runs,
' because they index `_unit.Loops` with it unchecked.
Imports System.Windows
Imports R320.clsBF315Loop.LpType

Partial Public Class CalibrationPanel
    Inherits System.Windows.Controls.UserControl

#Region " AUTO CAL "

    Private Sub refreshAutoCal()
        Try
            ' The mode string selects one of three layouts. Any value other than "OutVessel" or
            ' "Atmospheric", including an empty one, is shown as in-vessel. The Atmospheric branch
            ' also writes Electronic back to the unit as the zero mode and disables the N2 option.
            Dim calMode As String = _unit.AutoCal100Mode
            Select Case calMode
                Case "OutVessel"
                    Me.optInV.IsChecked = False
                    Me.optOutV.IsChecked = True
                    Me.optAtm.IsChecked = False
                    Me.optN2.IsEnabled = True
                Case "Atmospheric"
                    Me.optInV.IsChecked = False
                    Me.optOutV.IsChecked = False
                    Me.optAtm.IsChecked = True
                    Me.optN2.IsChecked = False
                    Me.optElec.IsChecked = True
                    Me.optN2.IsEnabled = False
                    _unit.AutoCalZeroMode = "Electronic"

                Case Else
                    Me.optInV.IsChecked = True
                    Me.optOutV.IsChecked = False
                    Me.optAtm.IsChecked = False
                    Me.optN2.IsEnabled = True
            End Select

            ' Display agitation SP
            txtAgit.Text = _unit.AutoCalAgitSP

            ' This text is a fallback. The state Select Case below overwrites it whenever the
            ' state matches one of its cases.
            lstStatus.Text = "Auto Cal Status" & vbNewLine & vbNewLine & "Idle"

            ' Display cal data and rxn defaults only if in maint mode:
            If _selectedLoop > -1 Then
                ' Calibration factors are shown only while the maintenance timer is running and a
                ' calibration is requested or in progress. Because `And` and `Or` here do not
                ' short-circuit, every operand is read each refresh.
                If PublicData.MaintModeTimer > 0 And (mbDoAutoCal Or _unit.AutoCalState > 0) Then
                    btnCalFac.Visibility = Windows.Visibility.Visible
                    btnCalFacL.Visibility = Windows.Visibility.Visible
                    rectPVDer.Visibility = Windows.Visibility.Visible
                    txtPVDer.Visibility = Windows.Visibility.Visible
                    lblPVDer.Visibility = Windows.Visibility.Visible

                    ' cal dosing factor
                    Dim dVal As Double = _unit.Loops(_selectedLoop).OnModeScale
                    ' A factor of zero is treated as unset. It is replaced with the default 0.3,
                    ' and that default is written back into the loop, so just opening the panel
                    ' persists it.
                    If dVal = 0 Then
                        dVal = 0.3
                        _unit.Loops(_selectedLoop).OnModeScale = dVal
                    End If
                    Me.txtCalFac.Text = dVal.ToString("#0.00")

                    ' cal agit boost factor
                    dVal = _unit.Loops(_selectedLoop).AgitBoostInc
                    ' The same unset-is-zero rule applies here, with a default of 0.03 that is
                    ' also written back to the loop.
                    If dVal = 0 Then
                        dVal = 0.03
                        _unit.Loops(_selectedLoop).AgitBoostInc = dVal
                    End If
                    Me.txtCalFacL.Text = dVal.ToString("#0.00")

                    ' Cal pv derivative (slope)
                    Dim s As String
                    s = FormatNumber(_unit.Loops(_selectedLoop).PVSlope, 2)
                    Me.txtPVDer.Text = s

                    'display default cald mult button
                    btnDefCalFac.Visibility = Windows.Visibility.Visible
                Else
                    btnCalFac.Visibility = Windows.Visibility.Hidden
                    btnCalFacL.Visibility = Windows.Visibility.Hidden
                    rectPVDer.Visibility = Windows.Visibility.Hidden
                    txtPVDer.Visibility = Windows.Visibility.Hidden
                    lblPVDer.Visibility = Windows.Visibility.Hidden
                    btnDefCalFac.Visibility = Windows.Visibility.Hidden
                End If
            End If

            Dim calState As Integer = _unit.AutoCalState
            Select Case calState
                Case AutoCalState.CAL_IDLE
                    lstStatus.Text = _resourceManager.GetString("sIdle")
                Case AutoCalState.CAL_POLARIZE
                    lstStatus.Text = _resourceManager.GetString("sWaiting") & vbNewLine & _resourceManager.GetString("sPolarize")
                Case AutoCalState.CAL_STABLE
                    lstStatus.Text = _resourceManager.GetString("sWaiting") & vbNewLine &
                        _resourceManager.GetString("sTStable")

                Case AutoCalState.CAL_ZEROWAIT
                    lstStatus.Text = _resourceManager.GetString("sWaiting") & vbNewLine &
                           _resourceManager.GetString("sZPoint")

                Case AutoCalState.CAL_100WAIT, AutoCalState.CAL_100
                    lstStatus.Text = _resourceManager.GetString("sWaiting") & vbNewLine &
                        _resourceManager.GetString("sP100")
                Case AutoCalState.CAL_DONE
                    lstStatus.Text = _resourceManager.GetString("sFinished") & vbNewLine &
                                        _resourceManager.GetString("sAllGood") & vbNewLine & vbNewLine &
                                        _resourceManager.GetString("sClcOK")
                    If btnOK.IsEnabled = False Then
                        btnOK.IsEnabled = True
                        btnCancel.IsEnabled = False
                    End If
                Case AutoCalState.CAL_ERR_TEMP
                    lstStatus.Text = _resourceManager.GetString("sFinished") & vbNewLine &
                                        _resourceManager.GetString("sTSFailed") & vbNewLine & vbNewLine &
                                        _resourceManager.GetString("sClcOK")
                    If btnOK.IsEnabled = False Then
                        btnOK.IsEnabled = True
                        btnCancel.IsEnabled = False
                    End If

                ' Select Case tests its cases in order, so the named states are matched first.
                ' Only values at or above this threshold reach the error decoding below. Each
                ' failing sensor's error code sits in its own 4-bit group.
                Case Is >= &H100000 ' i.e. error bits set

                    Dim s As String = _resourceManager.GetString("sFinished") & vbNewLine
                    Dim errNum As Integer
                    ' For a single-loop calibration the sensor number is AutoCalLpNum - 1, so loop
                    ' 3 is reported as "Sensor 2". In this case the code is always read from bits
                    ' 4–7. For a calibrate-all run, the first nonzero nibble wins. For example, a
                    ' state of &H1000A0 has &HF0 set, giving errNum = &HA = 10, which maps to
                    ' "ZeroPt Slope".
                    If _unit.AutoCalLpNum <> NUM_LOOPS Then
                        s = "Sensor " & (_unit.AutoCalLpNum - 2 + 1).ToString() & " Failed" & vbNewLine
                        errNum = (calState >> 4) And &HF
                        s = s & getErrorText(errNum) & vbNewLine
                    ElseIf (calState And &HF0) Then
                        s = "Cal Sensor1 Failed" & vbNewLine
                        errNum = (calState >> 4) And &HF
                        s = s & getErrorText(errNum) & vbNewLine
                    ElseIf (calState And &HF00) Then
                        s = "Cal Sensor2 Failed" & vbNewLine
                        errNum = (calState >> 8) And &HF
                        s = s & getErrorText(errNum) & vbNewLine
                    ElseIf (calState And &HF000) Then
                        s = "Cal Sensor3 Failed" & vbNewLine
                        errNum = (calState >> 12) And &HF
                        s = s & getErrorText(errNum) & vbNewLine
                    ElseIf (calState And &HF0000) Then
                        s = "Cal Sensor4 Failed" & vbNewLine
                        errNum = (calState >> 16) And &HF
                        s = s & getErrorText(errNum) & vbNewLine
                    End If

                    ' The OK button is enabled unconditionally here, unlike the DONE and ERR_TEMP
                    ' cases, which change the buttons only when OK is currently disabled.
                    s = s & vbNewLine & vbNewLine & _resourceManager.GetString("sClcOK")
                    lstStatus.Text = s
                    btnOK.IsEnabled = True
                    btnCancel.IsEnabled = False

            End Select

            Dim s2 As String
            Dim d As Double
            Dim i, numDecimals As Integer
            Dim u As String
            If calMode <> "Atmospheric" Then

                ' The gas setpoint borrows its decimal places and units from loop 13 when there is
                ' one TMFC, and from loop 14 otherwise.
                If _unit.NumTMFCs = 1 Then
                    numDecimals = _unit.Loops(13).DecimalPlaces
                    u = _unit.Loops(13).Units
                Else
                    numDecimals = _unit.Loops(14).DecimalPlaces
                    u = _unit.Loops(14).Units
                End If

                ' Display gas SP
                d = _unit.AutoCalFlowSP
                txtGas.Text = FormatNumber(d, numDecimals)
                lblGasUnit.Text = u

                btnGasSP.IsEnabled = True

                ' Agitation and temperature setpoints apply only in-vessel. Out-of-vessel shows
                ' "---" and disables those buttons.
                If calMode <> "OutVessel" Then

                    ' Display agitation SP
                    d = _unit.AutoCalAgitSP
                    s2 = Microsoft.VisualBasic.Format(d, 0)
                    txtAgit.Text = s2
                    lblAgitUnit.Text = "RPM"
                    btnAgitSP.IsEnabled = True

                    ' Display temp SP
                    If _unit.VesselType = "Flexible SU" Then
                        s2 = "BioBlU 50c"
                    Else
                        s2 = FormatNumber(_unit.VesselSize, 0)
                    End If

                    d = _unit.AutoCalTempSP
                    s2 = FormatNumber(d, 1)
                    txtTemp.Text = s2
                    lblTempUnit.Text = "DEG C"
                    btnTempSP.IsEnabled = True
                Else
                    ' Outside vessel
                    txtAgit.Text = "---"
                    lblAgitUnit.Text = ""
                    btnAgitSP.IsEnabled = False
                    txtTemp.Text = "---"
                    lblTempUnit.Text = ""
                    btnTempSP.IsEnabled = False
                End If
            Else
                ' Atmospheric
                txtGas.Text = "---"
                lblGasUnit.Text = ""
                btnGasSP.IsEnabled = False

                txtAgit.Text = "---"
                lblAgitUnit.Text = ""
                btnAgitSP.IsEnabled = False

                txtTemp.Text = "---"
                lblTempUnit.Text = ""
                btnTempSP.IsEnabled = False
            End If

            ' Display polarization time
            Dim QisDo As Boolean = False
            Dim t As clsBF315Loop.LpType
            ' When calibrating all loops, loops 2 to 5 are scanned. Any DO or DGDO loop turns on
            ' the polarization-time display and sets polProbeTypeCalAll. This method only ever
            ' sets that flag True and never clears it.
            If _unit.AutoCalLpNum = NUM_LOOPS Then
                For i = 0 To 3
                    t = _unit.Loops(i + 2).LoopType
                    If t = LT_DO Or t = LT_DGDO Then
                        QisDo = True
                        polProbeTypeCalAll = True
                    End If
                Next i
            ElseIf _selectedLoop >= 0 And _selectedLoop < NUM_LOOPS Then
                Me.optCalAll.IsChecked = False
                t = _unit.Loops(_selectedLoop).LoopType
                If t = LT_DO Or t = LT_DGDO Then
                    QisDo = True
                End If
            End If

            If QisDo Then
                i = _unit.AutoCalPolMins
                s2 = i.ToString
                txtPol.Text = s2
                lblPolUnit.Text = "MINUTES"
                btnPolTime.IsEnabled = True
            Else
                txtPol.Text = "---"
                lblPolUnit.Text = ""
                btnPolTime.IsEnabled = False
            End If

            ' control if electronic zero can be selected
            Dim QAllPolDo As Boolean? = IsDigitalDoPresent() And polProbeTypeCalAll And optCalAll.IsChecked
            If meLpType = LT_SSDO Or meLpType = LT_DGDO Then QAllPolDo = True
            ' When electronic zero is disallowed, it is greyed out. A stored Electronic zero mode
            ' is switched to N2 on the unit so the two stay consistent.
            If QAllPolDo = True Then
                Me.optElec.IsEnabled = False
                Me.lblElec.Background = Me.FindResource("mDarkGray")
                Me.grdElec.Background = Me.FindResource("mDarkGray")
                If _unit.AutoCalZeroMode = "Electronic" Then
                    _unit.AutoCalZeroMode = "N2"
                    Me.optN2.IsChecked = True
                    Me.optElec.IsChecked = False
                End If
            Else
                Me.optElec.IsEnabled = True
                Me.lblElec.Background = Me.FindResource("mWhite")
                Me.grdElec.Background = Me.FindResource("mWhite")
            End If

            ' The zero-mode radio buttons are synced last because the steps above may have changed
            ' AutoCalZeroMode. An unrecognised mode leaves both options unchecked.
            Select Case _unit.AutoCalZeroMode
                Case "Electronic"
                    Me.optN2.IsChecked = False
                    Me.optElec.IsChecked = True
                Case "N2"
                    Me.optN2.IsChecked = True
                    Me.optElec.IsChecked = False
                Case Else
                    Me.optN2.IsChecked = False
                    Me.optElec.IsChecked = False
            End Select

            ' Only while idle can the user change modes or factors. Any other state, including
            ' finished and error states, locks the options and greys their backgrounds. This
            ' overrides the enabled flags set earlier in this method.
            If calState = AutoCalState.CAL_IDLE Then
                optN2.IsEnabled = (calMode <> "Atmospheric")
                Me.N2Label.Background = Me.FindResource("mWhite")
                Me.grdN2.Background = Me.FindResource("mWhite")
                Me.AtmosphLabel.Background = Me.FindResource("mWhite")
                optInV.IsEnabled = True
                Me.InVesselLabel.Background = Me.FindResource("mWhite")
                Me.grdInv.Background = Me.FindResource("mWhite")
                Me.optOutV.IsEnabled = True
                Me.lblOutV.Background = Me.FindResource("mWhite")
                Me.grdOutV.Background = Me.FindResource("mWhite")
                optAtm.IsEnabled = True
                optCalAll.IsEnabled = True
                btnCalFac.IsEnabled = True
                btnCalFacL.IsEnabled = True
                btnDefCalFac.IsEnabled = True
                btnOK.IsEnabled = True
                btnCalAll.Background = Me.FindResource("mWhite")
            Else
                optElec.IsEnabled = False
                Me.lblElec.Background = Me.FindResource("mDarkGray")
                Me.grdElec.Background = Me.FindResource("mDarkGray")
                optN2.IsEnabled = False
                Me.N2Label.Background = Me.FindResource("mDarkGray")
                Me.grdN2.Background = Me.FindResource("mDarkGray")
                optInV.IsEnabled = False
                Me.InVesselLabel.Background = Me.FindResource("mDarkGray")
                Me.grdInv.Background = Me.FindResource("mDarkGray")
                optOutV.IsEnabled = False
                Me.lblOutV.Background = Me.FindResource("mDarkGray")
                Me.grdOutV.Background = Me.FindResource("mDarkGray")
                optAtm.IsEnabled = False
                Me.AtmosphLabel.Background = Me.FindResource("mDarkGray")
                optCalAll.IsEnabled = False
                btnAgitSP.IsEnabled = False
                btnTempSP.IsEnabled = False
                btnGasSP.IsEnabled = False
                btnCalFac.IsEnabled = False
                btnPolTime.IsEnabled = False
                btnCalFacL.IsEnabled = False
                btnDefCalFac.IsEnabled = False
                btnCalAll.Background = Me.FindResource("mDarkGray")
                ' The AutoCal button is hidden when the running calibration targets the selected
                ' loop or all loops.
                If _selectedLoop = _unit.AutoCalLpNum Or _unit.AutoCalLpNum = NUM_LOOPS Then
                    btnAutoCal.Visibility = Visibility.Hidden
                End If
            End If

        Catch ex As Exception
            ' Any exception is only logged. The controls keep whatever state was set before the
            ' failure.
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the 4-bit error codes taken from the calibration state word. Only 10 to 13 have text,
    ''' and every other value, including 0, returns "unknown error".
    ''' </summary>
    Private Function getErrorText(ByVal code As Integer) As String
        Select Case code
            Case 10
                Return "ZeroPt Slope"
            Case 11
                Return "Zero Value"
            Case 12
                Return "100Pt Slope"
            Case 13
                Return "100Pt Value"
            Case Else
                Return "unknown error"
        End Select
    End Function

    ''' <summary>
    ''' The toggle stays checked while the keypad is open. Afterwards the panel is refreshed and
    ''' miRefreshDelay is set to 3, the same sequence the Temp and Offset handlers use.
    ''' </summary>
    Private Sub BtnCalSlope_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalSlope.Click

        btnCalSlope.IsChecked = True
        Dim w As New WinNum(sender, False, False)
        w.SetExistingValue("Slope", txtCalSlope.Text)

        ' Set limits
        ' Slope. Limit = 40 -> 70 mV / decade
        w.SetLimits(-70, -40)

        Dim dVal As Double
        If w.ShowDialog Then
            ' The slope entered, limited to between -70 and -40, is converted into the loop's span
            ' gain. For example, -59 gives -1 / (-59 × 36.98) = 1 / 2181.82 ≈ 0.000458. The pH
            ' default of 0.000457 in BtnDefCal_Click corresponds to about -59.2 under this
            ' formula. Cancelling the dialog leaves the gain unchanged.
            dVal = -1 / (w.ReturnValue * 36.98)
            _unit.Loops(_selectedLoop).CalSpanGain = dVal
        End If
        btnCalSlope.IsChecked = False
        refreshAutoCal()
        miRefreshDelay = 3
    End Sub

    Private Sub BtnCalTemp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalTemp.Click

        btnCalTemp.IsChecked = True
        Dim w As New WinNum(sender, False, False)
        w.SetExistingValue("Cal Temperature", txtCalTemp.Text)

        ' Set limits
        w.SetLimits(0, 100)

        If w.ShowDialog Then
            ' The text is rebuilt from the value read back from the loop, not from the keypad's
            ' entry, and is shown with one decimal place.
            _unit.Loops(_selectedLoop).CalTemp = w.ReturnValue
            Me.txtCalTemp.Text = _unit.Loops(_selectedLoop).CalTemp.ToString("F1")
        End If

        btnCalTemp.IsChecked = False
        refreshAutoCal()
        miRefreshDelay = 3
    End Sub

    Private Sub BtnCalOff_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalOff.Click
        btnCalOff.IsChecked = True
        Dim w As New WinNum(sender, False, False)
        w.SetExistingValue("Offset", txtCalOff.Text)
        w.SetLimits(-100, 100)
        If w.ShowDialog Then
            Dim dVal As Double
            ' The offset, limited to between -100 and 100, is mapped onto a scale centred on
            ' 32768. Half is then added away from zero before storing. For example, an entry of 10
            ' gives 32768 - 369.8 = 32398.2, then 32398.7.
            dVal = 32768 - (w.ReturnValue * 36.98)
            If dVal > 0 Then dVal += 0.5 Else dVal -= 0.5
            _unit.Loops(_selectedLoop).InputOffset = dVal
        End If
        btnCalOff.IsChecked = False
        refreshAutoCal()
        miRefreshDelay = 3
    End Sub

    ''' <summary>
    ''' Restores default calibration after the user confirms. Only pH loops are changed; for other
    ''' loop types just the toggle is reset. Unlike the other handlers, this one does not call
    ''' refreshAutoCal.
    ''' </summary>
    Private Sub BtnDefCal_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDefCal.Click
        ' Reset cal slope and input offset
        If PublicData.MsgBox(_resourceManager.GetString("sSetCalDef"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.Cancel Then
            btnDefCal.IsChecked = False
            Exit Sub
        End If


        If Me.meLpType = LT_PH Then
            Dim dVal As Double
            dVal = 32768
            _unit.Loops(_selectedLoop).InputOffset = dVal
            dVal = 7
            _unit.Loops(_selectedLoop).ZeroStandard = dVal
            dVal = 0.000457
            _unit.Loops(_selectedLoop).CalSpanGain = dVal
        End If
        btnDefCal.IsChecked = False
    End Sub

    Private Sub OptTComp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optTComp.Click
        ' Writes the checkbox state straight to the selected loop on every click, with no
        ' confirmation.
        _unit.Loops(_selectedLoop).EnableTempComp = CBool(optTComp.IsChecked)
    End Sub

    ''' <summary>
    ''' Scans loops 2 to 5, skipping those of type LT_NONE. It returns True at the first loop whose
    ''' input is SSDO or ISM, and False if none is found.
    ''' </summary>
    Private Function IsDigitalDoPresent() As Boolean
        Dim t As clsBF315Loop.InType
        Dim lp As clsBF315Loop
        For i As Integer = 2 To 5
            lp = _unit.Loops(i)
            If Not lp.LoopType = LT_NONE Then
                t = lp.InputType
                If t = clsBF315Loop.InType.IT_SSDO Or t = clsBF315Loop.InType.IT_ISM Then
                    Return True
                End If
            End If
        Next i
        Return False
    End Function

#End Region

End Class
