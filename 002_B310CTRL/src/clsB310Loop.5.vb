Option Explicit On
Option Compare Binary

Partial Public Class clsB310Loop
    Implements System.IDisposable

    ''' <summary>
    ''' Computes this loop's share of the sparge gas mix according to the controller's GasMixMode.
    ''' miOutADev selects the solenoid: 0 air, 1 O2, 2 N2, 3 CO2. Modes or channels not listed leave
    ''' this loop's values unchanged.
    ''' </summary>
    Private Sub SolenoidMix()
        Dim s_ph_sp, s_do_sp As Single
        Dim o2_sp, n2_sp, co2_sp As Single
        Dim s_o2_sp As Single

        If mbSupvShutDn = True Then
            'set all current values and set points to zero if supervisor shutdown active:
            mfCurrVal = 0
            mfSetPt = 0
            mfOutPcnt = 0
            Exit Sub
        End If

        Select Case moController.GasMixMode
            Case clsB310Controller.OvlyMixModes.MM_MIX_OFF
                mfCurrVal = 0
                mfSetPt = 0
                mfOutPcnt = 0
            Case clsB310Controller.OvlyMixModes.MM_MIX_QUAVOVEX_LINK
                'Gas mix same as QUAVOVEX gas loop control mode.
                If meContMode = ContMode.CM_ON Then
                    Select Case miOutADev
                        Case 1
                            If meContMode = ContMode.CM_ON Then
                                ' Trims the O2 set point so that O2 plus the CO2 loop set point
                                ' stays at or below 100. For example, CO2 30 and O2 80 gives O2
                                ' 70.
                                If mfSetPt > 100.0 - moController.Loops(clsB310Controller.SolLpCnst.SC_CO2).SetPoint Then
                                    mfSetPt = CSng(100.0 - moController.Loops(clsB310Controller.SolLpCnst.SC_CO2).SetPoint)
                                End If
                                moController.SetO2Out(mfSetPt)
                                ' Air takes whatever remains after the O2, N2 and CO2 loop set
                                ' points.
                                moController.SetAirOut(CSng(100.0 - moController.Loops(clsB310Controller.SolLpCnst.SC_O2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_N2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_CO2).SetPoint))
                            Else
                                mfOutPcnt = 0 : mfCurrVal = 0 : mfSetPt = 0 : moController.SetO2Out(0)
                            End If
                        Case 2
                            If meContMode = ContMode.CM_ON Then
                                If mfSetPt > 100.0 - moController.Loops(clsB310Controller.SolLpCnst.SC_O2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_CO2).SetPoint Then
                                    mfSetPt = CSng(100.0 - moController.Loops(clsB310Controller.SolLpCnst.SC_O2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_CO2).SetPoint)
                                End If
                                moController.SetN2Out(mfSetPt)
                                moController.SetAirOut(CSng(100.0 - moController.Loops(clsB310Controller.SolLpCnst.SC_O2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_N2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_CO2).SetPoint))
                            Else
                                mfOutPcnt = 0 : mfCurrVal = 0 : mfSetPt = 0 : moController.SetN2Out(0)
                            End If
                        Case 3
                            If meContMode = ContMode.CM_ON Then
                                moController.SetCO2Out(mfSetPt)
                                If 100.0 - moController.Loops(clsB310Controller.SolLpCnst.SC_O2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_N2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_CO2).SetPoint > 0 Then
                                    moController.SetAirOut(CSng(100.0 - moController.Loops(clsB310Controller.SolLpCnst.SC_O2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_N2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_CO2).SetPoint))
                                Else
                                    moController.SetAirOut(0)
                                End If
                            Else
                                mfOutPcnt = 0 : mfCurrVal = 0 : mfSetPt = 0 : moController.SetCO2Out(0)
                            End If
                        Case 0
                            If meContMode = ContMode.CM_ON Then
                                ' The air loop's set point is always derived from the other three
                                ' loops and floored at 0. For example, 21 + 10 + 5 gives 64.
                                mfSetPt = CSng(100.0 - moController.Loops(clsB310Controller.SolLpCnst.SC_O2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_N2).SetPoint - moController.Loops(clsB310Controller.SolLpCnst.SC_CO2).SetPoint)
                                If mfSetPt < 0 Then mfSetPt = 0
                                moController.SetAirOut(mfSetPt)
                            Else
                                mfOutPcnt = 0 : mfCurrVal = 0 : mfSetPt = 0 : moController.SetAirOut(0)
                            End If
                    End Select
                    ' The loop's current value and output mirror the set point as it stands after
                    ' any trimming.
                    mfCurrVal = mfSetPt : mfOutPcnt = mfSetPt
                Else
                    mfCurrVal = 0
                    mfSetPt = 0
                    mfOutPcnt = 0
                    Select Case miOutADev
                        Case 0 : moController.SetAirOut(0)
                        Case 1 : moController.SetO2Out(0)
                        Case 2 : moController.SetN2Out(0)
                        Case 3 : moController.SetCO2Out(0)
                    End Select
                End If
            Case clsB310Controller.OvlyMixModes.MM_MIX_O2_ENRICH
                'do output above 20% expanded to o2 solenoid flow, remainder air
                s_do_sp = (moController.DoOut - 20) * 1.25
                If s_do_sp < 0 Then s_do_sp = 0

                Select Case miOutADev
                    Case 1
                        mfSetPt = s_do_sp
                        If mfSetPt < 0 Then mfSetPt = 0
                        mfOutPcnt = mfSetPt
                        mfCurrVal = mfSetPt
                        moController.SetO2Out(mfSetPt)
                    Case 0
                        mfSetPt = 100 - s_do_sp
                        mfOutPcnt = mfSetPt
                        mfCurrVal = mfOutPcnt
                        moController.SetAirOut(mfOutPcnt)
                    ' Both the N2 and CO2 loops zero both of those solenoids in this mode.
                    Case 2, 3
                        mfSetPt = 0 : mfCurrVal = 0 : mfOutPcnt = 0
                        moController.SetCO2Out(0)
                        moController.SetN2Out(0)
                End Select
            Case clsB310Controller.OvlyMixModes.MM_MIX_NH3_NON_CASC
                'do uses n2 solenoid directly
                Select Case miOutADev
                    Case 2
                        ' Only a negative DO output drives N2. For example, DoOut -40 gives 40%
                        ' N2, and a positive DO output gives 0.
                        n2_sp = -1 * moController.DoOut
                        If n2_sp < 0 Then n2_sp = 0

                        ' The loop's own values are fixed at 100 while the solenoid receives
                        ' n2_sp, so the two differ.
                        mfSetPt = 100 'do = n2 % highest priority
                        mfOutPcnt = mfSetPt
                        mfCurrVal = mfSetPt
                        moController.SetN2Out(n2_sp)
                    Case 0, 1, 3
                        mfSetPt = 0 : mfCurrVal = 0 : mfOutPcnt = 0
                        moController.SetCO2Out(0)
                        moController.SetO2Out(0)
                        moController.SetAirOut(0)
                End Select
            Case clsB310Controller.OvlyMixModes.MM_MIX_PH_CASC_TO_PID_N2
                'pH measurement inversely coupled to co2 and n2 solenoid flow
                'do inversely coupled to o2 solenoid flow
                'pH pid output (%) ramped
                'do output (%) same value as o2 solenoid
                'n2 pid output (%) ramped
                'co2 pid output (%) same value as co2 solenoid
                'for quick response use output var, torn for steady state
                s_ph_sp = moController.PhOut
                s_do_sp = moController.DoOut

                ' A negative pH output is read as CO2 demand. For example, PhOut -30 gives 30%
                ' CO2, capped at Co2SpHiLim. A positive output gives no CO2.
                If s_ph_sp < 0 Then 'calu_ph also in calibrate mode
                    co2_sp = -1 * s_ph_sp
                    If co2_sp > moController.Co2SpHiLim Then co2_sp = moController.Co2SpHiLim
                Else
                    co2_sp = 0
                End If

                'calc o2_sp (expanded o2 signal from do pid):
                'improve control over 0-90% by expanding do control
                'to 0-100% do "sees" 0-90% as 0-100% flow change
                'correct define of do out from pid takes into account
                'inverse coupling with co2 (e.g. if co2 = 50% then do (based on do pid)
                'is scaled (0-90 ->0-100)
                'in above co2 is essentially always positive (or zero)
                'note:best if output from datpid is always positive (%1)
                'and output action and conversion is here...then signals can be
                'transmitted with high significance around 0 instead of needing
                'entire 0 to max range.
                'only one pid output has significance in tunewin...simplicity.
                If s_do_sp > 0 Then
                    ' A quarter of the CO2 flow is added to O2. For example, DoOut 40 and CO2 20
                    ' gives 45. With a negative DO output, DoOut -10 and CO2 20 gives 0.25 * 10 =
                    ' 2.5.
                    o2_sp = 0.25 * co2_sp + s_do_sp
                Else
                    o2_sp = 0.25 * (s_do_sp + co2_sp)
                    If o2_sp < 0 Then o2_sp = 0
                End If

                ' The power is applied to the 0-1 fraction, so O2Linearity reshapes the curve but
                ' keeps 0 and 100 fixed. For example, 50% with O2Linearity 2 gives 0.5^2 * 100 =
                ' 25%. Both branches above leave o2_sp at zero or above, so the base is never
                ' negative.
                o2_sp = (o2_sp / 100) ^ moController.O2Linearity * 100
                ' O2 is trimmed to leave room for CO2 first, then capped at O2SpHiLim. N2 is not
                ' part of this check.
                If co2_sp + o2_sp > 100 Then o2_sp = 100 - co2_sp

                If o2_sp > moController.O2SpHiLim Then o2_sp = moController.O2SpHiLim

                'calc n2out (n2 arg before PID):
                If meContMode = ContMode.CM_NH3OA Or meContMode = ContMode.CM_COA Or meContMode = ContMode.CM_COASPG Then
                    n2_sp = 0
                Else
                    ' N2 rises as the DO output falls and is reduced by the CO2 flow. For example,
                    ' DoOut -50 and CO2 20 gives 30, capped at N2SpHiLim.
                    n2_sp = -1.0 * s_do_sp - co2_sp

                    If n2_sp < 0 Then
                        n2_sp = 0
                    Else
                        'apply high limit
                        If n2_sp > moController.N2SpHiLim Then
                            n2_sp = moController.N2SpHiLim
                        End If
                    End If
                End If


                ' Each case stores the value for this loop and also writes the matching solenoid.
                Select Case miOutADev
                    Case 3 : mfOutPcnt = co2_sp : mfCurrVal = mfOutPcnt : mfSetPt = mfOutPcnt : moController.SetCO2Out(mfOutPcnt)
                    Case 1 : mfOutPcnt = o2_sp : mfCurrVal = mfOutPcnt : mfSetPt = mfOutPcnt : moController.SetO2Out(mfOutPcnt)
                    Case 2 : mfOutPcnt = n2_sp : mfCurrVal = mfOutPcnt : mfSetPt = mfOutPcnt : moController.SetN2Out(mfOutPcnt)
                    ' Air is the remainder, floored at 0 because O2, N2 and CO2 together can
                    ' exceed 100. For example, CO2 20, O2 2.5 and N2 30 gives 47.5.
                    Case 0 : mfOutPcnt = 100 - co2_sp - o2_sp - n2_sp
                        If mfOutPcnt < 0 Then mfOutPcnt = 0
                        mfCurrVal = mfOutPcnt
                        mfSetPt = mfOutPcnt
                        moController.SetAirOut(mfOutPcnt)
                End Select
            Case clsB310Controller.OvlyMixModes.MM_MIX_PH_CASC_TO_PID
                'pH measurement inversely coupled to co2 solenoid flow
                'do inversely coupled to o2 solenoid flow
                'pH pid output (%) ramped
                'do output (%) same value as o2 solenoid
                'cO2 pid output (%) same value as co2 solenoid
                'for quick response use output var, torn for steady state
                s_ph_sp = moController.PhOut
                s_do_sp = moController.DoOut

                If s_ph_sp < 0 Then 'calu_ph also in calibrate mode
                    co2_sp = -1 * s_ph_sp
                    If co2_sp > moController.Co2SpHiLim Then co2_sp = moController.Co2SpHiLim
                Else
                    co2_sp = 0
                End If

                'calc o2_sp (expanded o2 signal from do pid):
                'improve control over 0-90% by expanding do control
                'to 0-100% do "sees" 0-90% as 0-100% flow change
                'correct define of do out from pid takes into account
                'inverse coupling with co2 (e.g. if co2 = 50% then do (based on do pid)
                'is scaled (0-90 ->0-100)
                'in above co2 is essentially always positive (or zero)
                'note:best if output from datpid is always positive (%1)
                'and output action and conversion is here...then signals can be
                'transmitted with high significance around 0 instead of needing
                'entire 0 to max range.
                'only one pid output has significance in tunewin...simplicity.
                If s_do_sp > 0 Then
                    ' Here O2 is capped at 100 before the linearity power. A DO output of zero or
                    ' below gives no O2, unlike the N2 variant.
                    s_o2_sp = s_do_sp + 0.25 * co2_sp
                    If s_o2_sp > 100 Then s_o2_sp = 100
                Else
                    s_o2_sp = 0
                End If

                s_o2_sp = (s_o2_sp / 100) ^ moController.O2Linearity * 100
                If s_o2_sp + co2_sp > 100 Then s_o2_sp = 100 - co2_sp

                If s_o2_sp > moController.O2SpHiLim Then s_o2_sp = moController.O2SpHiLim

                Select Case miOutADev
                    Case 3 : mfOutPcnt = co2_sp : mfCurrVal = mfOutPcnt : mfSetPt = mfOutPcnt : moController.SetCO2Out(mfOutPcnt)
                    Case 1 : mfOutPcnt = s_o2_sp : mfCurrVal = mfOutPcnt : mfSetPt = mfOutPcnt : moController.SetO2Out(mfOutPcnt)
                    ' This mode never uses N2.
                    Case 2 : mfOutPcnt = 0 : mfCurrVal = 0 : mfSetPt = 0 : moController.SetN2Out(0)
                    Case 0 : mfOutPcnt = 100 - co2_sp - s_o2_sp
                        If mfOutPcnt < 0 Then mfOutPcnt = 0
                        mfCurrVal = mfOutPcnt
                        mfSetPt = mfOutPcnt
                        moController.SetAirOut(mfOutPcnt)
                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Computes this loop's share of the headspace overlay mix according to OvlyMixMode. The link
    ''' mode selects by miLpNumber. The other modes select by miOutADev: 4 air, 5 O2, 6 N2, 7 CO2.
    ''' </summary>
    Private Sub OverlayMix()
        Dim s_ph_sp, s_do_sp As Single
        Dim s_o2_sp, s_n2_sp, s_co2_sp As Single
        Dim air_sp As Single

        'this is a dummy pid
        If mbSupvShutDn = True Then
            'set all current values and set points to zero if supervisor shutdown active:
            moController.SetOvlTMFC(False)
            mfCurrVal = 0
            mfSetPt = 0
            mfOutPcnt = 0
            Exit Sub
        End If

        Select Case moController.OvlyMixMode
            Case clsB310Controller.OvlyMixModes.MM_MIX_OFF
                mfCurrVal = 0
                mfSetPt = 0
                mfOutPcnt = 0
                moController.SetOvlyO2Out(0)
                moController.SetOvlyN2Out(0)
                moController.SetOvlyCO2Out(0)
                moController.SetOvlyAirOut(0)

            Case clsB310Controller.OvlyMixModes.MM_MIX_QUAVOVEX_LINK
                'Gas mix same as QUAVOVEX gas loop control mode.
                Select Case miLpNumber
                    Case clsB310Controller.GasLpCnst.GC_O2
                        If meContMode = ContMode.CM_ON Then
                            If mfSetPt > 100.0 - moController.Loops(clsB310Controller.GasLpCnst.GC_CO2).SetPoint Then
                                mfSetPt = CSng(100.0 - moController.Loops(clsB310Controller.GasLpCnst.GC_CO2).SetPoint)
                            End If
                            moController.SetOvlyO2Out(mfSetPt)
                            moController.SetOvlyAirOut(CSng(100.0 - moController.Loops(clsB310Controller.GasLpCnst.GC_O2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_N2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_CO2).SetPoint))
                        Else
                            mfOutPcnt = 0 : mfCurrVal = 0 : mfSetPt = 0 : moController.SetOvlyO2Out(0)
                        End If
                    Case clsB310Controller.GasLpCnst.GC_N2
                        If meContMode = ContMode.CM_ON Then
                            If mfSetPt > 100.0 - moController.Loops(clsB310Controller.GasLpCnst.GC_O2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_CO2).SetPoint Then
                                mfSetPt = CSng(100.0 - moController.Loops(clsB310Controller.GasLpCnst.GC_O2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_CO2).SetPoint)
                            End If
                            moController.SetOvlyN2Out(mfSetPt)
                            moController.SetOvlyAirOut(CSng(100.0 - moController.Loops(clsB310Controller.GasLpCnst.GC_O2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_N2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_CO2).SetPoint))
                        Else
                            mfOutPcnt = 0 : mfCurrVal = 0 : mfSetPt = 0 : moController.SetOvlyN2Out(0)
                        End If
                    Case clsB310Controller.GasLpCnst.GC_CO2
                        If meContMode = ContMode.CM_ON Then
                            ' The CO2 set point is sent without trimming. Air is floored at 0.
                            moController.SetOvlyCO2Out(mfSetPt)
                            If 100.0 - moController.Loops(clsB310Controller.GasLpCnst.GC_O2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_N2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_CO2).SetPoint > 0 Then
                                moController.SetOvlyAirOut(CSng(100.0 - moController.Loops(clsB310Controller.GasLpCnst.GC_O2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_N2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_CO2).SetPoint))
                            Else
                                moController.SetOvlyAirOut(0)
                            End If
                        Else
                            mfOutPcnt = 0 : mfCurrVal = 0 : mfSetPt = 0 : moController.SetOvlyCO2Out(0)
                        End If
                    Case clsB310Controller.GasLpCnst.GC_AIR
                        If meContMode = ContMode.CM_ON Then
                            mfSetPt = CSng(100.0 - moController.Loops(clsB310Controller.GasLpCnst.GC_O2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_N2).SetPoint - moController.Loops(clsB310Controller.GasLpCnst.GC_CO2).SetPoint)
                            If mfSetPt < 0 Then mfSetPt = 0
                            moController.SetOvlyAirOut(mfSetPt)
                        Else
                            mfOutPcnt = 0 : mfCurrVal = 0 : mfSetPt = 0 : moController.SetOvlyAirOut(0)
                        End If

                End Select
                ' As in the sparge path, the loop values mirror the possibly trimmed set point.
                mfCurrVal = mfSetPt : mfOutPcnt = mfSetPt

            Case clsB310Controller.OvlyMixModes.MM_MIX_PH_CASC_TO_PID
                'pH measurement inversely coupled to co2 solenoid flow
                'dO2 inversely coupled to o2 solenoid flow
                s_ph_sp = moController.PhOut
                s_do_sp = moController.DoOut

                'calc co2_sp based on this pH control
                s_co2_sp = -1 * s_ph_sp
                ' In this overlay mode CO2 has no Co2SpHiLim cap, and O2 has no linearity power or
                ' O2SpHiLim cap.
                If s_co2_sp < 0 Then s_co2_sp = 0

                If s_do_sp > 0 Then
                    s_o2_sp = s_do_sp + 0.25 * s_co2_sp
                Else
                    s_o2_sp = 0.25 * (s_do_sp + s_co2_sp)
                    If s_o2_sp < 0 Then s_o2_sp = 0
                End If

                'make sure do does not exceed limits
                If s_o2_sp + s_co2_sp > 100 Then s_o2_sp = 100 - s_co2_sp

                air_sp = 100 - s_o2_sp - s_co2_sp
                If air_sp < 0 Then air_sp = 0

                'sets output solenoid set points
                Select Case miOutADev
                    Case 4 : mfSetPt = air_sp : mfCurrVal = air_sp : mfOutPcnt = air_sp : moController.SetOvlyAirOut(air_sp)
                    Case 5 : mfSetPt = s_o2_sp : mfCurrVal = s_o2_sp : mfOutPcnt = s_o2_sp : moController.SetOvlyO2Out(s_o2_sp)
                    Case 6 : mfSetPt = 0 : mfCurrVal = 0 : mfOutPcnt = 0 : moController.SetOvlyN2Out(0)
                    Case 7 : mfSetPt = s_co2_sp : mfCurrVal = s_co2_sp : mfOutPcnt = s_co2_sp : moController.SetOvlyCO2Out(s_co2_sp)
                End Select

            Case clsB310Controller.OvlyMixModes.MM_MIX_PH_CASC_TO_PID_N2
                'use n2 as dissolved oxygen work around:
                'pH measurement inversely coupled to co2 solenoid flow
                'dO2 inversely coupled to o2 solenoid flow
                'pH pid output (%) ramped
                'dO2 output (%) same value as o2 solenoid
                'cO2 pid output (%) same value as co2 solenoid
                s_ph_sp = moController.PhOut
                s_do_sp = moController.DoOut

                'calc co2_sp and n2_sp
                'based on this pH control
                s_co2_sp = -1 * s_ph_sp
                If s_co2_sp < 0 Then s_co2_sp = 0

                ' N2 = -DoOut - CO2, floored at 0. For example, DoOut -40 and CO2 10 gives 30.
                s_n2_sp = -1.0 * s_do_sp - s_co2_sp
                If s_n2_sp < 0 Then s_n2_sp = 0

                If s_do_sp > 0 Then
                    s_o2_sp = s_do_sp + 0.25 * s_co2_sp
                Else
                    s_o2_sp = 0.25 * (s_do_sp + s_co2_sp)
                    If s_o2_sp < 0 Then s_o2_sp = 0
                End If

                'make sure do does not exceed limits
                If s_o2_sp + s_co2_sp > 100 Then s_o2_sp = 100 - s_co2_sp

                ' N2 is included in the air remainder but not in the O2 trim above, hence the
                ' floor.
                air_sp = 100 - s_o2_sp - s_n2_sp - s_co2_sp
                If air_sp < 0 Then air_sp = 0

                'sets output solenoid set points
                Select Case miOutADev
                    Case 4 : mfSetPt = air_sp : mfCurrVal = air_sp : mfOutPcnt = air_sp : moController.SetOvlyAirOut(air_sp)
                    Case 5 : mfSetPt = s_o2_sp : mfCurrVal = s_o2_sp : mfOutPcnt = s_o2_sp : moController.SetOvlyO2Out(s_o2_sp)
                    Case 6 : mfSetPt = s_n2_sp : mfCurrVal = s_n2_sp : mfOutPcnt = s_n2_sp : moController.SetOvlyN2Out(s_n2_sp)
                    Case 7 : mfSetPt = s_co2_sp : mfCurrVal = s_co2_sp : mfOutPcnt = s_co2_sp : moController.SetOvlyCO2Out(s_co2_sp)
                End Select

            Case clsB310Controller.OvlyMixModes.MM_MIX_O2_ENRICH
                'do output above 20% expanded to o2 flow, remainder air
                s_do_sp = (moController.DoOut - 20) * 1.25
                If s_do_sp < 0 Then s_do_sp = 0

                s_o2_sp = s_do_sp
                ' Air is the complement of O2 only. N2 and CO2 are held at 0 in this mode.
                air_sp = 100 - s_o2_sp

                Select Case miOutADev
                    Case 4 : mfSetPt = air_sp : mfCurrVal = air_sp : mfOutPcnt = air_sp : moController.SetOvlyAirOut(air_sp)
                    Case 5 : mfSetPt = s_o2_sp : mfCurrVal = s_o2_sp : mfOutPcnt = s_o2_sp : moController.SetOvlyO2Out(s_o2_sp)
                    Case 6 : mfSetPt = 0 : mfCurrVal = 0 : mfOutPcnt = 0 : moController.SetOvlyN2Out(0)
                    Case 7 : mfSetPt = 0 : mfCurrVal = 0 : mfOutPcnt = 0 : moController.SetOvlyCO2Out(0)
                End Select

            Case clsB310Controller.OvlyMixModes.MM_MIX_NH3_NON_CASC
                'dO2 uses n2 solenoid to directly control do
                'dO2 pid output (%) same value as n2 solenoid

                s_do_sp = moController.DoOut

                s_n2_sp = -1 * s_do_sp
                If s_n2_sp < 0 Then s_n2_sp = 0

                Select Case miOutADev
                    Case 4 : mfSetPt = 0 : mfCurrVal = 0 : mfOutPcnt = 0 : moController.SetOvlyAirOut(0)
                    Case 5 : mfSetPt = 0 : mfCurrVal = 0 : mfOutPcnt = 0 : moController.SetOvlyO2Out(0)
                    ' As in the sparge path, the loop shows 100 while the N2 solenoid gets
                    ' s_n2_sp.
                    Case 6 : mfSetPt = 100 : mfCurrVal = 100 : mfOutPcnt = 100 : moController.SetOvlyN2Out(s_n2_sp)
                    Case 7 : mfSetPt = 0 : mfCurrVal = 0 : mfOutPcnt = 0 : moController.SetOvlyCO2Out(0)
                End Select

        End Select

    End Sub

    Private Sub TranslateOutputs()
        'input:	fOutPcnt as Single
        'output int, 0 to 100
        ' and extended range for cur outputs also
        Try
            ' For loop types other than gas, gas overlay and analog, the output is scaled by
            ' mfOutputMult / 100. For example, 50 with a multiplier of 1000 gives 500. The result
            ' replaces mfOutPcnt, so a second call without recomputing it scales the value again.
            If Not meLpType = LpType.LT_GAS And Not meLpType = LpType.LT_GASOVLY And Not meLpType = LpType.LT_Analog Then
                mfOutPcnt = CSng(mfOutPcnt * mfOutputMult * 0.01)
            End If

        Select Case meOutAction
            Case Action.AC_DIRECT
                If mfOutPcnt >= 0 Then
                    mfTransOutA = mfOutPcnt
                Else
                    mfTransOutA = 0
                End If
            Case Action.AC_DIRECT_W_EN
                If mfOutPcnt >= 0 Then
                    mfTransOutA = mfOutPcnt
                Else
                    mfTransOutA = 0
                End If

                ' B acts as an on/off enable. It is 0 when either the output or the set point is
                ' zero, and 100 otherwise.
                If mfOutPcnt = 0 Or mfSetPt = 0 Then
                    mfTransOutB = 0
                Else
                    mfTransOutB = 100
                End If
            Case Action.AC_REVERSE
                If mfOutPcnt >= 0 Then
                    mfTransOutA = mfOutPcnt
                Else
                    mfTransOutA = 0
                End If
            ' The sign of the output picks the channel. For example, -30 gives A 0 and B 30.
            Case Action.AC_2CH_LOWP
                If mfOutPcnt >= 0 Then
                    mfTransOutA = mfOutPcnt : mfTransOutB = 0
                Else
                    mfTransOutA = 0 : mfTransOutB = -1 * mfOutPcnt
                End If
            Case Action.AC_2CH_DIRECT
                If mfOutPcnt >= 0 Then
                    mfTransOutA = mfOutPcnt : mfTransOutB = 0
                Else
                    mfTransOutA = 0 : mfTransOutB = -1 * mfOutPcnt
                End If
            Case Action.AC_2CH_COMP
                ' Only the two complementary actions check the control mode here. In the other
                ' actions a zero output already yields zero channels.
                If meContMode = ContMode.CM_OFF Then
                    'if cont mode set off: force both outputs off (up or down)
                    mfTransOutA = 0 : mfTransOutB = 0
                Else
                    ' Maps -100..100 onto complementary channels that always sum to 100. An output
                    ' of 0 gives 50/50, and 20 gives A 60 and B 40.
                    mfTransOutA = CSng((mfOutPcnt + 100) * 0.5)
                    mfTransOutB = CSng((100 - mfOutPcnt) * 0.5)
                End If
            Case Action.AC_2CH_OVERLP
                If meContMode = ContMode.CM_OFF Then
                    'if cont mode set off: force both outputs off (up or down)
                    mfTransOutA = 0 : mfTransOutB = 0
                Else
                    ' A ramps from 0 at -25 up to 100 at +100. B ramps from 0 at +25 up to 100 at
                    ' -100. Between -25 and +25 both channels are active, and at 0 each is 20.
                    If mfOutPcnt >= -25 Then mfTransOutA = CSng((mfOutPcnt + 25) * 0.8) Else mfTransOutA = 0
                    If mfOutPcnt <= 25 Then mfTransOutB = CSng((25 - mfOutPcnt) * 0.8) Else mfTransOutB = 0
                End If
        End Select
        Catch ex As Exception
            ' Errors are only logged when a logger exists. Any translated output assigned before
            ' the throw keeps its new value.
            If (ActivityLog.Logger IsNot Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.File, ex.ToString & " " & ex.StackTrace)
        End Try 'i/o cards...convert output to two non-interactive outputs

    End Sub

#Region "Initialize pHTunning"
    ''' <summary>
    ''' Packs the six values as 16-bit words, low byte first, into 12 bytes. CInt rounds to the
    ''' nearest integer, with halves going to even, so 2.5 becomes 2. For example, IMax 1000 gives
    ''' bytes 232 and 3, because 3 * 256 + 232 = 1000. Each value must round into 0-65535 to fit in
    ''' its two bytes.
    ''' </summary>
    Public Sub SendSSpHCalParams(IMax As Single, IMin As Single, dpH As Single, pH0 As Single, Optional CalTemp As Single = 20, Optional MeasTemp As Single = 370)
        Dim SendBuff(11) As Byte
        Try
            SendBuff(0) = CType(CInt(IMax) Mod 256, Byte)
            SendBuff(1) = CType(CInt(IMax) \ 256, Byte)

            SendBuff(2) = CType(CInt(IMin) Mod 256, Byte)
            SendBuff(3) = CType(CInt(IMin) \ 256, Byte)

            SendBuff(4) = CType(CInt(dpH) Mod 256, Byte)
            SendBuff(5) = CType(CInt(dpH) \ 256, Byte)

            SendBuff(6) = CType(CInt(pH0) Mod 256, Byte)
            SendBuff(7) = CType(CInt(pH0) \ 256, Byte)

            SendBuff(8) = CType(CInt(CalTemp) Mod 256, Byte)
            SendBuff(9) = CType(CInt(CalTemp) \ 256, Byte)

            SendBuff(10) = CType(CInt(MeasTemp) Mod 256, Byte)
            SendBuff(11) = CType(CInt(MeasTemp) \ 256, Byte)

            ' Nothing is sent when the module does not exist. The buffer is loaded before the SendCal
            ' flag is raised.
            If Not moController.HdwModules(clsB310Controller.AnalogLpCnst.AC_ANALOG) Is Nothing Then
                moController.HdwModules(clsB310Controller.AnalogLpCnst.AC_ANALOG).SetOutputs(SendBuff)

                moController.HdwModules(clsB310Controller.AnalogLpCnst.AC_ANALOG).SendCal(clsB310Controller.AnalogLp_Cal_Type.pH) = True
            End If

        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.File, "Error in SendSSpHCalParams " & ex.ToString & " " & ex.StackTrace)
        End Try

    End Sub

#End Region

End Class
