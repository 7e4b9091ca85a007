' Turns a loop's raw input into its current and filtered values, and works out the loop's
' setpoint. ScaleInput reads the hardware module, serial driver or scale named by the loop's input
' fields and writes mfCurrVal, mfFilterValue and miRawInput. When a loop has no input hardware,
' ScaleInput rebuilds the value from the output percent or copies mfSetPt, so there it reflects
' the setpoint CalcSetpoint last stored. CalcSetpoint picks one setpoint source from a priority
' chain, clamps it to the loop limits, and then applies mass-flow calibration overrides; its
' cascade sources go through CalcCascadeSP's table interpolation. Each method catches its own
' exceptions and logs them, so fields keep whatever was assigned before the failure.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class clsB310Loop
    Implements IDisposable
    '- Local, Process Variables

    Private Sub ScaleInput()
        ' Module that holds this loop's I/O; it stays Nothing when the module index is out of
        ' range, which sends the method into the no-hardware branch below.
        Dim oThisModule As clsB310HdwModule

        Try


            ' Only indexes 0 to 14 are looked up on the controller; any other value, including a
            ' negative one, is treated as having no module.
            If miInpModule >= 0 And miInpModule < 15 Then 'left in for safety will not create extra analog modules
                oThisModule = moController(miInpModule)
            Else
                oThisModule = Nothing
            End If


            'This function will update current value of loop based on
            'loop type and input type.


            'The logic for handling raw NUMBERS coming in assume
            'the following fields are loaded for this loop:
            'meLpType, meInType, miInpModule, miInputOffset,miInpDev
            '- also miLpNumber (since it is also the same as where I/O
            '  data is stored in the controller's modules.

            If meLpType <> clsB310Loop.LpType.LT_AUXOUT Then
                ' Serial and scale inputs get their values from other sources, so they skip the
                ' module checks and go straight to the Select.
                If meInType = clsB310Loop.InType.IT_SERIAL Or meInType = clsB310Loop.InType.IT_MTSCALE Then
                    'no action
                Else
                    ' An existing but inactive module zeroes both the current and filtered values
                    ' and returns before the filter step, so the next active read starts the
                    ' filter from 0.
                    If oThisModule IsNot Nothing Then
                        If Not oThisModule.Active Then
                            mfCurrVal = 0.0
                            mfFilterValue = 0.0
                            Exit Sub
                        End If
                    Else
                        ' With no module, only loops with no input type get a value; for any other
                        ' input type the Exit Sub below leaves every value unchanged.
                        If meInType = clsB310Loop.InType.IT_NONE Then
                            miRawInput = 0
                            If mbPrime Then
                                ' Priming is reported as a 100 percent output, so the value is 100
                                ' * mdPumpFlow * 60, the same formula as a full-stroke pump at
                                ' full output.
                                mfCurrVal = CSng(100.0 * mdPumpFlow * 60.0)
                            ElseIf meLpType = clsB310Loop.LpType.LT_FS_PUMP Then
                                ' Fixed-speed pump flow is proportional to output; e.g. mfOutPcnt
                                ' 50 and mdPumpFlow 0.2 give 50 * 0.2 * 60 = 600.
                                mfCurrVal = CSng(mfOutPcnt * mdPumpFlow * 60.0)
                            ElseIf meLpType = clsB310Loop.LpType.LT_VSPUMP Then
                                If miCalibrationMode = clsB310Loop.CalMode.CO_FULLSTROKE Then
                                    mfCurrVal = CSng(mfOutPcnt * mdPumpFlow * 60.0)
                                Else
                                    ' Two-segment curve with the breakpoint at mfOnMdScale
                                    ' percent. E.g. mfOnMdScale 10, mfCalGain 5, mdPumpFlow 1:
                                    ' output 5 gives 5*5*60/10 = 150; output 10 gives 300 on both
                                    ' segments; output 55 gives (45/90)*(6000-300)+300 = 3150.
                                    If mfOutPcnt <= mfOnMdScale Then
                                        mfCurrVal = CSng(mfOutPcnt * mfCalGain * 60.0 / mfOnMdScale)
                                    Else
                                        mfCurrVal = CSng((mfOutPcnt - mfOnMdScale) / (100.0 - mfOnMdScale) _
                                                    * (mdPumpFlow * 6000.0 - mfCalGain * 60.0) _
                                                    + mfCalGain * 60.0)
                                    End If
                                End If
                            Else
                                ' A supervisory shutdown forces zero before the control mode is
                                ' checked.
                                If mbSupvShutDn Then  ' if currVal is off or this is a pulsed pump output
                                    mfCurrVal = 0.0
                                Else
                                    ' A loop whose control mode is off reads zero.
                                    If meContMode = clsB310Loop.ContMode.CM_OFF Then
                                        mfCurrVal = 0.0
                                    Else
                                        'if this is the FOAMOUT or FEEDOUT and the pulse output is considered an On/Off dev without amount
                                        If meContMode <> clsB310Loop.ContMode.CM_FOAM And meContMode <> clsB310Loop.ContMode.CM_FOAM _
                                                    And meContMode <> clsB310Loop.ContMode.CM_LVL2_DRY _
                                                    And meContMode <> clsB310Loop.ContMode.CM_WET_ON _
                                                    And meContMode <> clsB310Loop.ContMode.CM_WET_OFF _
                                                    And meContMode <> clsB310Loop.ContMode.CM_LVL3_WET _
                                                    And meContMode <> clsB310Loop.ContMode.CM_WET_OFF _
                                                    And meContMode <> clsB310Loop.ContMode.CM_WET_ON _
                                                    And meContMode <> clsB310Loop.ContMode.CM_VOLADD _
                                                    And meContMode <> clsB310Loop.ContMode.CM_VOLHRV _
                                                    And meLpType <> clsB310Loop.LpType.LT_GAS Then
                                            ' For the listed level, wet, foam, volume and gas
                                            ' modes no line here runs, so mfCurrVal keeps its
                                            ' previous value; every other mode reports the
                                            ' setpoint as the reading.
                                            mfCurrVal = mfSetPt
                                        End If
                                    End If
                                End If
                            End If
                            ' The filtered value is copied rather than smoothed, because this
                            ' branch exits before the filter step.
                            mfFilterValue = mfCurrVal
                        End If
                        ' Leaving here skips the Select and the filter, so no module read is tried
                        ' when there is no module.
                        Exit Sub
                    End If
                End If

                ' Reached only with an active module or a serial or scale input; each case sets
                ' miRawInput and mfCurrVal, then the shared filter below runs.
                Select Case meInType
                    ' With a module present, a loop with no input type reports 100 while priming,
                    ' 0 under shutdown, and otherwise its setpoint.
                    Case clsB310Loop.InType.IT_NONE
                        miRawInput = 0
                        If mbPrime Then
                            mfCurrVal = 100.0
                        ElseIf mbSupvShutDn Then 'if currVal is off or this is a pulsed pump output
                            mfCurrVal = 0.0
                        Else
                            mfCurrVal = mfSetPt
                        End If

                    ' The serial driver's value is used only while its Status is 0; a nonzero
                    ' status or a missing driver reads zero and calls UpdateSerialDriver each pass
                    ' until the driver recovers.
                    Case clsB310Loop.InType.IT_SERIAL 'checking or updating on delegate call (not done here)
                        miRawInput = 0
                        If moSerDriver IsNot Nothing Then
                            If moSerDriver.Status <> 0 Then
                                mfCurrVal = 0.0
                                'initiate restart of comm port thread
                                UpdateSerialDriver()
                            Else
                                mfCurrVal = moSerDriver.PV
                            End If
                        Else
                            mfCurrVal = 0.0
                            'initiate restart of comm port thread
                            UpdateSerialDriver()
                        End If

                    ' Weight is read twice: CInt rounds it to an integer for miRawInput, while
                    ' mfCurrVal keeps the fractional weight.
                    Case clsB310Loop.InType.IT_MTSCALE '  added mettler toledo scale as an option to any loop
                        miRawInput = CInt(oThisModule.Weight(miInpDev))
                        mfCurrVal = oThisModule.Weight(miInpDev)
                    ' The count is scaled to vXVar, and the calibration count to vYVar, which
                    ' picks a correction band; the corrected vXVar then goes into a cubic
                    ' polynomial.
                    Case clsB310Loop.InType.IT_RTD
                        miRawInput = oThisModule.RTDCount
                        ' Scaled value before correction; the correction below is added to it only
                        ' when vYVar is in range.
                        Dim vXVar As Double = miRawInput * 0.0023842
                        Dim vYVar As Double = oThisModule.CalCount * 0.0096
                        Dim vDelX As Double
                        ' The correction applies only for vYVar above 0 and up to 611.5; outside
                        ' that range vXVar is used unchanged.
                        If (vYVar <= 611.5) And vYVar <> 0.0 Then
                            ' Bands are checked from the top down, so the first threshold that
                            ' vYVar exceeds wins; e.g. vYVar 600 gives +0.06579 and vYVar 530
                            ' gives +0.00778.
                            If (vYVar > 597.0) Then
                                vDelX = 0.06579
                            ElseIf (vYVar > 583.0) Then
                                vDelX = 0.05418
                            ElseIf (vYVar > 569.0) Then
                                vDelX = 0.04258
                            ElseIf (vYVar > 555.5) Then
                                vDelX = 0.03098
                            ElseIf (vYVar > 542.5) Then
                                vDelX = 0.01938
                            ElseIf (vYVar > 529.5) Then
                                vDelX = 0.00778
                            ElseIf (vYVar > 517.0) Then
                                vDelX = -0.00382
                            ElseIf (vYVar > 499.0) Then
                                vDelX = -0.01542
                            ElseIf (vYVar > 475.5) Then
                                vDelX = -0.02702
                            ElseIf (vYVar > 453.0) Then
                                vDelX = -0.03862
                            ElseIf (vYVar > 432.0) Then
                                vDelX = -0.05021
                            ElseIf (vYVar > 412.0) Then
                                vDelX = -0.06181
                            ElseIf (vYVar > 392.5) Then
                                vDelX = -0.07341
                            ElseIf (vYVar > 374.0) Then
                                vDelX = -0.08501
                            ElseIf (vYVar > 365.5) Then
                                vDelX = -0.09661
                            ElseIf (vYVar > 340.0) Then
                                vDelX = -0.10821
                            ElseIf (vYVar > 317.0) Then
                                vDelX = -0.11981
                            ElseIf (vYVar > 288.0) Then
                                vDelX = -0.13141
                            ElseIf (vYVar > 262.0) Then
                                vDelX = -0.14301
                            ElseIf (vYVar > 241.0) Then
                                vDelX = -0.15461
                            ElseIf (vYVar > 224.0) Then
                                vDelX = -0.1662
                            ElseIf (vYVar > 208.0) Then
                                vDelX = -0.1778
                            ElseIf (vYVar > 194.0) Then
                                vDelX = -0.1894
                            ElseIf (vYVar > 181.0) Then
                                vDelX = -0.201
                            ElseIf (vYVar > 168.0) Then
                                vDelX = -0.2126
                            ElseIf (vYVar > 156.0) Then
                                vDelX = -0.2242
                            ElseIf (vYVar > 145.0) Then
                                vDelX = -0.23579
                            ElseIf (vYVar > 135.0) Then
                                vDelX = -0.24739
                            ElseIf (vYVar > 126.0) Then
                                vDelX = -0.25899
                            ElseIf (vYVar > 117.0) Then
                                vDelX = -0.27059
                            ElseIf (vYVar > 109.0) Then
                                vDelX = -0.28218
                            ElseIf (vYVar > 101.5) Then
                                vDelX = -0.29378
                            ElseIf (vYVar > 94.5) Then
                                vDelX = -0.30538
                            ElseIf (vYVar > 88.0) Then
                                vDelX = -0.31698
                            ElseIf (vYVar > 82.0) Then
                                vDelX = -0.32857
                            ElseIf (vYVar > 76.0) Then
                                vDelX = -0.34017
                            ElseIf (vYVar > 71.0) Then
                                vDelX = -0.35177
                            ElseIf (vYVar > 66.0) Then
                                vDelX = -0.36336
                            ElseIf (vYVar > 32.0) Then
                                ' At 32 or below no band matches, and vDelX keeps its default of
                                ' 0, so no correction is added.
                                vDelX = -0.37496
                            End If
                            vXVar = vXVar + vDelX
                        End If
                        ' Cubic written in nested (Horner) form, ((a*x + b)*x + c)*x + d, which
                        ' needs only three multiplications.
                        mfCurrVal = CSng(((2.628965E-06 * vXVar + 5.9119181E-05) * vXVar + 2.469503234) * vXVar - 250.1691243)
                        ' The calibration zero is added after the polynomial as a plain offset.
                        mfCurrVal += mfCalZero
                    ' Tach frequency goes through the common linear scaling; e.g. raw 1200, offset
                    ' 200, gain 0.5, zero 1 give (1200-200)*0.5+1 = 501.
                    Case clsB310Loop.InType.IT_TACH
                        miRawInput = CInt(oThisModule.TachFreq)
                        mfCurrVal = CSng((miRawInput - miInputOffset) * mfCalGain + mfCalZero)
                    ' Both pH input types share one linear scaling, whose gain may be adjusted for
                    ' temperature.
                    Case clsB310Loop.InType.IT_PH, clsB310Loop.InType.IT_1PH
                        miRawInput = oThisModule(miInpDev)
                        Dim vGain As Single = mfCalGain
                        If mbEnableTempComp Then
                            Dim vCalTemp As Single = mfCalTemp
                            ' The compensation temperature comes from loop 1's current value, not
                            ' from this module.
                            Dim vCurTemp As Single = moController.Loops(1).CurrValue
                            ' Compensation applies only when the calibration temperature is in 0
                            ' to 100 and the current temperature in 5 to 95; otherwise the raw
                            ' gain is used.
                            If (vCalTemp >= 0.0 And vCalTemp <= 100.0 And vCurTemp >= 5.0 And vCurTemp <= 95.0) Then
                                ' Gain scales by the ratio of the temperatures shifted by 273.15;
                                ' e.g. 25 at calibration and 37 now give 298.15/310.15, about
                                ' 0.961.
                                vGain = CSng(vGain * (vCalTemp + 273.15) / (vCurTemp + 273.15))
                            End If
                        End If
                        mfCurrVal = CSng((miRawInput - miInputOffset) * vGain + mfCalZero)
                    ' The DO frequency for this device uses the same offset, gain and zero scaling
                    ' as the tach input.
                    Case clsB310Loop.InType.IT_DO
                        miRawInput = oThisModule.DOFreq(miInpDev)
                        mfCurrVal = CSng((miRawInput - miInputOffset) * mfCalGain + mfCalZero)
                    ' Any count of 1 or more reads as 100 and zero reads as 0, so the value is
                    ' only on or off.
                    Case clsB310Loop.InType.IT_COND
                        miRawInput = oThisModule.DigitalIn(miInpDev)
                        If miRawInput >= 1 Then
                            mfCurrVal = 100.0
                        Else
                            mfCurrVal = 0.0
                        End If

                    ' Same on/off mapping as the conductivity case.
                    Case clsB310Loop.InType.IT_DIGITAL   ' it_digital is used for the Level inputs.
                        miRawInput = oThisModule.DigitalIn(miInpDev)
                        If miRawInput >= 1 Then
                            mfCurrVal = 100.0
                        Else
                            mfCurrVal = 0.0
                        End If

                    ' The analog count is read first; the scale branch replaces it with channel 6
                    ' of the module's raw inputs.
                    Case clsB310Loop.InType.IT_ANALOG
                        miRawInput = oThisModule.AnalogIn(miInpDev)
                        'modified to use the OnMd value for the span
                        'the following supports vacuum control loops on mod 4 and 6
                        If meLpType = clsB310Loop.LpType.LT_ANALOG Then
                            ' For analog loops mfOnMdScale multiplies the calibrated value, acting
                            ' as the span.
                            mfCurrVal = CSng((miRawInput - miInputOffset) * mfCalGain * mfOnMdScale + mfCalZero)  ' original code
                        ElseIf meLpType = clsB310Loop.LpType.LT_MTSCALE Then
                            miRawInput = oThisModule.RawInput(6)
                            mfCurrVal = CSng((miRawInput - miInputOffset) * mfCalGain + mfCalZero)
                        Else
                            mfCurrVal = CSng((miRawInput - miInputOffset) * mfCalGain + mfCalZero)
                        End If
                    ' Counts are divided by 100 and offset by the zero; mfCalGain is not used for
                    ' this input.
                    Case clsB310Loop.InType.IT_SSPH
                        miRawInput = oThisModule.Raw_OpH
                        mfCurrVal = CSng(CSng(miRawInput - miInputOffset) / 100.0 + mfCalZero)
                    Case clsB310Loop.InType.IT_SSDO
                        miRawInput = oThisModule.Raw_ODO(miInpDev)
                        ' A gain outside 0.1 to 10 is reset to 1.0 and written back to the field,
                        ' so the reset lasts past this call.
                        If mfCalGain > 10.0 Then
                            mfCalGain = 1.0
                        ElseIf mfCalGain < 0.1 Then
                            mfCalGain = 1.0
                        End If
                        ' The module supplies an already computed value, which is only multiplied
                        ' by the gain; miRawInput is kept for display only.
                        mfCurrVal = oThisModule.ODOValue(miInpDev) * mfCalGain
                    ' The probe template is indexed at miInpDev - 4 while the readings use
                    ' miInpDev. IDs 1, 3 and 9 are handled; any other ID leaves mfCurrVal
                    ' unchanged.
                    Case clsB310Loop.InType.IT_ISM
                        If oThisModule.ISMProbeTemplateID(miInpDev - 4) = 1 Then ' pH or ORP
                            If meLpType = clsB310Loop.LpType.LT_DGPH Then
                                miRawInput = oThisModule.ISMpHmV(miInpDev)
                                ' The module's millivolt count is divided by 8 before it is used.
                                Dim vSngVar As Single = CSng(CSng(miRawInput) / 8.0)
                                Dim vSlope As Single
                                Dim vCalTemp As Single = oThisModule.ISMCalTemp(miInpDev)
                                Dim vCurTemp As Single = oThisModule.ISMTemp(miInpDev)
                                ' Equal calibration millivolts would make the slope's divisor
                                ' zero, so the value is forced to 0 instead.
                                If oThisModule.ISMCalmV2(miInpDev) = oThisModule.ISMCalmV1(miInpDev) Then
                                    mfCurrVal = 0.0
                                Else
                                    ' Two-point slope in pH per mV. E.g. pH 7 at 0 mV and pH 4 at
                                    ' 177 mV give about -0.01695; a 59 mV reading at equal
                                    ' temperatures then gives about 6.0 before mfCalZero.
                                    vSlope = CSng((oThisModule.ISMCalpH2(miInpDev) - oThisModule.ISMCalpH1(miInpDev)) / (oThisModule.ISMCalmV2(miInpDev) - oThisModule.ISMCalmV1(miInpDev)))
                                    ' Slope is adjusted by the ratio of calibration to current
                                    ' temperature, each shifted by 273.15.
                                    vSlope = CSng(vSlope * (vCalTemp + 273.15) / (vCurTemp + 273.15))
                                    mfCurrVal = (vSngVar - oThisModule.ISMCalmV1(miInpDev)) * vSlope + oThisModule.ISMCalpH1(miInpDev) + mfCalZero
                                End If
                            ElseIf meLpType = clsB310Loop.LpType.LT_DGRX Then
                                miRawInput = oThisModule.ISMORPmV(miInpDev)
                                ' The ORP millivolt count, divided by 8, uses the common offset,
                                ' gain and zero scaling.
                                mfCurrVal = CSng((CSng(miRawInput) / 8.0 - miInputOffset) * mfCalGain + mfCalZero)
                            End If
                        ElseIf oThisModule.ISMProbeTemplateID(miInpDev - 4) = 3 Then 'DO
                            Dim vSlope As Single
                            Dim vCalTemp As Single
                            Dim vCurTemp As Single
                            Dim vRawNum As Single
                            Dim vCalRatio As Single
                            Dim vReadRatio As Single
                            Dim vPres As Single
                            ' The probe reading is corrected by the ratio of CalcDOTCompRatio at
                            ' calibration and current temperatures, then the calibration offset is
                            ' removed.
                            miRawInput = oThisModule.ISMDOpA(miInpDev)
                            ' The stored calibration slope is multiplied by a fixed factor before
                            ' it is used as a divisor.
                            vSlope = CSng(oThisModule.ISMCalDOSlope(miInpDev) * 1.0190233913293025)
                            vCalTemp = oThisModule.ISMCalTemp(miInpDev)
                            vCurTemp = oThisModule.ISMTemp(miInpDev)
                            vCalRatio = CalcDOTCompRatio(vCalTemp)
                            vReadRatio = CalcDOTCompRatio(vCurTemp)
                            vRawNum = miRawInput * vCalRatio / vReadRatio - oThisModule.ISMCalpAOffset(miInpDev)
                            vPres = CalcWaterVaporPres(vCurTemp)
                            ' A zero slope would divide by zero, so the value is forced to 0.
                            If vSlope = 0.0 Then
                                mfCurrVal = 0.0
                            Else
                                ' The corrected reading is divided by the slope times a pressure
                                ' term less the water vapour pressure from CalcWaterVaporPres,
                                ' then multiplied by 100 and offset by mfCalZero.
                                mfCurrVal = vRawNum * 100 / (CSng(vSlope * (1013 - vPres))) + mfCalZero
                            End If
                        ElseIf oThisModule.ISMProbeTemplateID(miInpDev - 4) = 9 Then 'pCO2
                            Dim vCurTemp As Single
                            Dim vPres As Single
                            vCurTemp = oThisModule.ISMTemp(miInpDev)
                            vPres = CalcWaterVaporPres(vCurTemp)
                            miRawInput = oThisModule.ISMpHmV(miInpDev)
                            ' The reading divided by 10 is kept in mdPumpTot, so that field holds
                            ' this value after the call; miRawInput above is not used in the
                            ' result.
                            mdPumpTot = oThisModule.ISMpCO2(miInpDev) / 10.0
                            ' Scaled by 100 over the same pressure term, less the water vapour
                            ' pressure at the probe temperature, used in the DO case.
                            mfCurrVal = CSng(mdPumpTot) * 100 / (1013 - vPres) + mfCalZero
                        End If
                    Case clsB310Loop.InType.IT_DTMFC
                        ' With the output at zero the reading is ignored and both values read 0.
                        If mfOutPcnt = 0.0 Then
                            miRawInput = 0
                            mfCurrVal = 0.0
                        Else
                            Dim vVar As Single = oThisModule.DigTMFCIn
                            ' The reading is multiplied by 10 and rounded by CInt; e.g. 50.0 with
                            ' offset 0, mfOnMdScale 20 and zero 0 gives 500 raw and 500*0.001*20 =
                            ' 10.
                            miRawInput = CInt(vVar * 10)
                            mfCurrVal = CSng(CSng(miRawInput - miInputOffset) * 0.001 * mfOnMdScale + mfCalZero)
                        End If

                End Select
                ' A step larger than mfFilterBand jumps straight to the new value; smaller changes
                ' are smoothed. E.g. gain 0.2 and band 5 from 10: a new 12 gives 10.4, a new 20
                ' gives 20.
                If Abs(mfFilterValue - mfCurrVal) > mfFilterBand Then
                    mfFilterValue = mfCurrVal
                Else
                    mfFilterValue = CSng(mfCurrVal * mfFilterGain + mfFilterValue * (1.0 - mfFilterGain))
                End If

            Else
                ' Auxiliary output loops read no input; the filtered value just follows whatever
                ' mfCurrVal holds.
                mfFilterValue = mfCurrVal
            End If
        Catch ex As Exception
            ' Errors are only logged, so values assigned before the exception stay in place.
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR,
                                            clsQUAVOVEXEventLogger.LogTargets.FILE,
                                            ex.ToString() + " " + ex.StackTrace)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Profile is a list of "input|output;" pairs in rising input order; the result is found by
    ''' linear interpolation on OutPct between pairs and clamped to SPLow..SPHigh.
    ''' </summary>
    Private Function CalcCascadeSP(Profile As String, OutPct As Single, SPLow As Single, SPHigh As Single) As Single
        Dim vPrevIn As Single
        ' Starts at 0 so a first pair with no ";" gives an output of 0.
        Dim vPrevOut As Single = 0.0
        Dim vNextIn As Single
        Dim vNextOut As Single
        Dim vTemp As String
        Dim vXVar As Single
        Dim vPos As Integer

        Try

            vTemp = Profile
            vPos = InStr(vTemp, "|")
            ' A profile with no "|", or one starting with it, has no usable first pair and returns
            ' SPLow.
            If vPos > 1 Then
                vPrevIn = CSng(Left(vTemp, vPos - 1))
                ' Right with Len minus the position drops everything up to and including the
                ' delimiter, leaving the rest of the table.
                vTemp = Right(vTemp, Len(vTemp) - vPos)
                vPos = InStr(vTemp, ";")
                If vPos > 1 Then
                    vPrevOut = CSng(Left(vTemp, vPos - 1))
                    vTemp = Right(vTemp, Len(vTemp) - vPos)
                End If
            Else
                Return SPLow
            End If

            'search for the entry in the table that corresponds to the outpct of the from loop
            If OutPct <= vPrevIn Then
                If vPrevOut < SPLow Then
                    Return SPLow
                ElseIf vPrevOut > SPHigh Then
                    Return SPHigh
                Else
                    Return vPrevOut
                End If
            End If

            ' Each pass reads the next pair and either interpolates or moves forward one pair; the
            ' loop ends only through a Return.
            Do ' until the table is used up or the SP is found
                vPos = InStr(vTemp, "|")
                ' When the table runs out, the last output is held for any OutPct past the final
                ' input.
                If vPos > 1 Then
                    vNextIn = CSng(Left(vTemp, vPos - 1))
                    vTemp = Right(vTemp, Len(vTemp) - vPos)
                    vPos = InStr(vTemp, ";")
                    If vPos > 1 Then
                        vNextOut = CSng(Left(vTemp, vPos - 1))
                        vTemp = Right(vTemp, Len(vTemp) - vPos)
                    End If
                Else
                    If vPrevOut < SPLow Then
                        Return SPLow
                    ElseIf vPrevOut > SPHigh Then
                        Return SPHigh
                    Else
                        Return vPrevOut
                    End If
                End If

                ' Interpolates inside the current pair. E.g. "0|10;50|30;100|40;" with OutPct 25
                ' gives 10 + 20*25/50 = 20, then clamps it.
                If OutPct >= vPrevIn And OutPct <= vNextIn Then
                    vXVar = vPrevOut + (vNextOut - vPrevOut) * (OutPct - vPrevIn) / (vNextIn - vPrevIn)
                    If vXVar < SPLow Then
                        Return SPLow
                    ElseIf vXVar > SPHigh Then
                        Return SPHigh
                    Else
                        Return vXVar
                    End If
                Else
                    ' The current pair becomes the lower bound for the next pass.
                    vPrevIn = vNextIn
                    vPrevOut = vNextOut
                End If
            Loop

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR,
                                            clsQUAVOVEXEventLogger.LogTargets.FILE,
                                            "Error in Profile evaluation " + ex.ToString() + " " + ex.StackTrace)
            End If
            ' A parse failure, such as a non-numeric entry, falls back to the low limit.
            Return SPLow
        End Try

    End Function
    ''' <summary>
    ''' The first matching branch of the ElseIf chain sets mfSetPt, or leaves it unchanged. The
    ''' limit clamp and then the mass-flow calibration overrides run after it.
    ''' </summary>
    Private Sub CalcSetpoint()

        'Setpoints may be established by profiles while running a batch program.
        'If no profile is specified for a particular loop, the existing value is used instead.
        'Cascade profiles set the setpoint from another loop's output when not running a batch.

        Dim oFromLoop As clsB310Loop
        ' The calibration state comparisons below rely on the numeric order of the CalState
        ' values; active calibration means strictly between idle and done.
        Dim vCalState As Integer
        Try
            '- Update Setpoint for this loop- based on controller override modes
            '-  if in AutoCal mode and cal i/p is used for a 1TMFC controller
            '-         (normally used loops are disabled so need to force other to be the "cal" i/p)

            If (Not moController.AutoCalCtrl Is Nothing) Then
                ' Without an auto-calibration controller the state is idle, so no calibration
                ' branch can match.
                vCalState = moController.AutoCalCtrl.GetCalState
            Else
                vCalState = clsB310Controller.CalState.CAL_IDLE
            End If

            Dim vZeroMode As String = moController.AutoCalZeroMode
            Dim v100Mode As String = moController.AutoCal100Mode

            ' With one TMFC, loop 13 is the calibration input, except in the "Atmospheric" 100
            ' mode; it gets the calibration flow only from zero-wait through the 100 step with
            ' "N2" zero mode, and 0 otherwise.
            If moController.NumTMFCs = 1 And miLpNumber = 13 And vCalState > clsB310Controller.CalState.CAL_IDLE And vCalState < clsB310Controller.CalState.CAL_DONE And v100Mode <> "Atmospheric" Then  'This is the TMFC loop
                If vCalState >= clsB310Controller.CalState.CAL_ZEROWAIT And vCalState <= clsB310Controller.CalState.CAL_100 Then
                    If vZeroMode = "N2" Then
                        mfSetPt = moController.AutoCalFlowSP
                    Else
                        mfSetPt = 0.0
                    End If
                Else
                    mfSetPt = 0.0
                End If
            ElseIf miLpNumber = 0 And vCalState > clsB310Controller.CalState.CAL_IDLE And vCalState < clsB310Controller.CalState.CAL_DONE And v100Mode = "InVessel" Then ' agit loop is cal i/p if agit cal is associated with this controller
                ' Loop 0 follows the calibration agitation setpoint, and loop 1 below the
                ' calibration temperature setpoint, only in the "InVessel" 100 mode.
                mfSetPt = moController.AutoCalAgitSP
            ElseIf miLpNumber = 1 And vCalState > clsB310Controller.CalState.CAL_IDLE And vCalState < clsB310Controller.CalState.CAL_DONE And v100Mode = "InVessel" Then ' temp loop is cal i/p if temp cal is associated with this controller
                mfSetPt = moController.AutoCalTempSP
            ElseIf moController.NumTMFCs = 1 And miLpNumber = 13 And moController.GasMixMode = clsB310Controller.GasMixMd.O2Enrh Then
                ' O2 enrichment ramps from MixMinFlow at DOOut 0 to MixTotalFlow at DOOut 20 and
                ' above; e.g. min 0.1, total 1.0 and DOOut 10 give 0.55.
                If moController.DOOut >= 20.0 Then
                    mfSetPt = moController.MixTotalFlow
                Else
                    mfSetPt = moController.MixMinFlow + (moController.MixTotalFlow - moController.MixMinFlow) * moController.DOOut / 20
                End If
                ' Guards against a negative result when the minimum flow exceeds the total or the
                ' output is negative.
                If mfSetPt < 0.0 Then mfSetPt = 0.0

            ElseIf moController.NumTMFCs = 1 And miLpNumber = 13 And moController.GasMixMode = clsB310Controller.GasMixMd.N2Enrh Then
                ' N2 enrichment ramps linearly over the full 0 to 100 range of N2Out.
                mfSetPt = moController.MixMinFlow + (moController.MixTotalFlow - moController.MixMinFlow) * moController.N2Out / 100
                If mfSetPt < 0.0 Then mfSetPt = 0.0

            ElseIf moController.NumTMFCs = 1 And miLpNumber = 13 And moController.GasMixMode = clsB310Controller.GasMixMd.Gas3 Then
                ' Uses the mean of the DO and CO2 outputs as the fraction; e.g. 40 and 20 give
                ' 60/200, 30 percent of the span above the minimum.
                mfSetPt = moController.MixMinFlow + (moController.MixTotalFlow - moController.MixMinFlow) * ((moController.DOOut + moController.CO2Out) / 200)
                If mfSetPt < 0.0 Then mfSetPt = 0.0

            ElseIf moController.NumTMFCs = 1 And miLpNumber = 13 And moController.GasMixMode = clsB310Controller.GasMixMd.Gas4 Then
                ' Gas4 mode always asks for the full mix flow.
                mfSetPt = moController.MixTotalFlow
                If mfSetPt < 0.0 Then mfSetPt = 0.0

            ElseIf miLpNumber = 18 And vCalState > clsB310Controller.CalState.CAL_IDLE And vCalState < clsB310Controller.CalState.CAL_DONE Then ' ovly loop is cal i/p if ovly cal is associated with this controller
                ' During any active calibration loop 18 is held at 0 before its mix modes are
                ' considered.
                mfSetPt = 0.0
            ElseIf miLpNumber = 18 And moController.OvlyMixMode = clsB310Controller.GasMixMd.O2Enrh Then
                ' The overlay loop repeats the same four mix rules using the overlay minimum,
                ' maximum and output fields.
                If moController.DOOut >= 20.0 Then
                    mfSetPt = moController.MaxOvlyFlow
                Else
                    mfSetPt = moController.MinOvlyFlow + (moController.MaxOvlyFlow - moController.MinOvlyFlow) * moController.DOOut / 20
                End If
                If mfSetPt < 0.0 Then mfSetPt = 0.0

            ElseIf miLpNumber = 18 And moController.OvlyMixMode = clsB310Controller.GasMixMd.N2Enrh Then
                mfSetPt = moController.MinOvlyFlow + (moController.MaxOvlyFlow - moController.MinOvlyFlow) * moController.OvlyN2Out / 100
                If mfSetPt < 0.0 Then mfSetPt = 0.0

            ElseIf miLpNumber = 18 And moController.OvlyMixMode = clsB310Controller.GasMixMd.Gas3 Then
                mfSetPt = moController.MinOvlyFlow + (moController.MaxOvlyFlow - moController.MinOvlyFlow) * ((moController.OvlyO2Out + moController.OvlyCO2Out) / 200)
                If mfSetPt < 0.0 Then mfSetPt = 0.0

            ElseIf miLpNumber = 18 And moController.OvlyMixMode = clsB310Controller.GasMixMd.Gas4 Then
                mfSetPt = moController.MaxOvlyFlow
                If mfSetPt < 0.0 Then mfSetPt = 0.0

            ElseIf meLpType = clsB310Loop.LpType.LT_GAS And vCalState > clsB310Controller.CalState.CAL_IDLE And vCalState < clsB310Controller.CalState.CAL_DONE Then
                ' Gas loops default to 0 during calibration; the checks below turn specific valves
                ' fully on only in their steps.
                mfSetPt = 0.0 ' if in a cal. state maybe a setpoint is being provided by the newcal processing loop.

                ' Loop 14 is on from the 100-wait step through the 100 step.
                If miLpNumber = 14 And vCalState >= clsB310Controller.CalState.CAL_100WAIT And vCalState <= clsB310Controller.CalState.CAL_100 Then
                    mfSetPt = 100.0 ' valve needs to be on for water cal.
                ElseIf miLpNumber = 16 And vCalState >= clsB310Controller.CalState.CAL_ZEROWAIT And vCalState <= clsB310Controller.CalState.CAL_ZERO Then
                    mfSetPt = 100.0  ' valve must be on for N2 flow
                ElseIf (vCalState = clsB310Controller.CalState.CAL_POLARIZE Or vCalState = clsB310Controller.CalState.CAL_STABLE) AndAlso miLpNumber = 14 Then
                    mfSetPt = 100.0
                End If

            ElseIf meLpType = clsB310Loop.LpType.LT_GAS And moController.GasMixMode <> clsB310Controller.GasMixMd.GMOn Then
                ' don't do anything if it's CO2 or N2 mix mode control
            ElseIf meLpType = clsB310Loop.LpType.LT_GAS And miLpNumber = 14 Then
                ' don't do anything for the VSS loop as it's setpoint is set by the profile
            ElseIf meLpType = clsB310Loop.LpType.LT_GASOVLY And moController.OvlyMixMode <> clsB310Controller.GasMixMd.GMOn Then
                ' don't do anything if it's CO2 or N2 mix mode control
            ElseIf meLpType = clsB310Loop.LpType.LT_GASOVLY And miLpNumber = 19 Then
                ' don't do anything for the VVS loop as it's setpoint is set by the profile
            ElseIf moController.RunBatch And mbProfileEnabled And msSetpointProfile <> "" Then
                ' The empty branches above end the chain early, so gas loops in those modes keep
                ' their setpoint instead of taking a profile or cascade value.
                Dim vXVar As Single
                Dim vResult As Object
                vXVar = moController.EFT
                ' The profile is evaluated at the controller's EFT; a Nothing result leaves the
                ' previous setpoint.
                vResult = ComputeProfileSetpoint(msSetpointProfile, vXVar)
                If vResult IsNot Nothing Then
                    mfSetPt = CSng(vResult)
                End If
            ElseIf miCascadeFrom >= 0 And miCascadeFrom < 32 And mbCascEnable And msCascadeProfile <> "" Then
                ' Sources 0 to 31 are other loops, whose output percent drives the table.
                oFromLoop = moController.Loops(miCascadeFrom)
                mfSetPt = CalcCascadeSP(msCascadeProfile, oFromLoop.OutPercent, mfSPLoLim, mfSPHiLim) ' can set the SP to be the same value as the FROM Loop's O/P

            ElseIf miCascadeFrom = 128 And mbCascEnable And msCascadeProfile <> "" Then
                ' Sources 128 to 131 pick the controller's DO, pH, RD and C2 outputs instead of a
                ' loop.
                mfSetPt = CalcCascadeSP(msCascadeProfile, moController.DOOut, mfSPLoLim, mfSPHiLim) ' can set the SP through a table from the other loop
            ElseIf miCascadeFrom = 129 And mbCascEnable And msCascadeProfile <> "" Then
                mfSetPt = CalcCascadeSP(msCascadeProfile, moController.pHOut, mfSPLoLim, mfSPHiLim)
            ElseIf miCascadeFrom = 130 And mbCascEnable And msCascadeProfile <> "" Then
                mfSetPt = CalcCascadeSP(msCascadeProfile, moController.RDOut, mfSPLoLim, mfSPHiLim)
            ElseIf miCascadeFrom = 131 And mbCascEnable And msCascadeProfile <> "" Then
                mfSetPt = CalcCascadeSP(msCascadeProfile, moController.C2Out, mfSPLoLim, mfSPHiLim)
            End If

            ' Clamping runs after every branch, so a calibration value of 0 on a non-analog loop
            ' is raised to mfSPLoLim, while an analog loop may keep exactly 0.
            If mfSetPt = 0.0 And meLpType = clsB310Loop.LpType.LT_ANALOG Then
                ' allow to keep zero setpoint if ANALOG loop - don't let min setpoint
            ElseIf meContMode = clsB310Loop.ContMode.CM_MANUAL Then
                'allow operator to set setpoint outside of range
            Else
                If mfSetPt < mfSPLoLim Then
                    mfSetPt = mfSPLoLim
                ElseIf mfSetPt > mfSPHiLim Then
                    mfSetPt = mfSPHiLim
                End If
            End If

            ' Additional code to override SP for the mass gas controllers during calibration
            If meLpType = clsB310Loop.LpType.LT_ANALOG AndAlso miLpNumber >= 13 And miLpNumber <= 18 Then
                ' Runs after the clamp, so these calibration values may fall outside the loop
                ' limits; loops 14 to 18 are first reset to 0, while loop 13 keeps the value set
                ' above.
                If vCalState > clsB310Controller.CalState.CAL_IDLE And vCalState < clsB310Controller.CalState.CAL_DONE And v100Mode <> "Atmospheric" Then
                    ' in mass loops 13 thru 18, in cal mode reset to zero and then set to OnMdRange
                    If miLpNumber <> 13 Then mfSetPt = 0.0
                    ' Loops 13 and 14 get the calibration flow during the 100 steps, loops 13 and
                    ' 16 during the zero steps with "N2" zero mode, and loops 13 and 14 the
                    ' minimum mix flow while polarizing or stable.
                    If (miLpNumber = 14 Or miLpNumber = 13) And vCalState >= clsB310Controller.CalState.CAL_100WAIT And vCalState <= clsB310Controller.CalState.CAL_100 Then
                        mfSetPt = moController.AutoCalFlowSP
                    ElseIf (miLpNumber = 16 Or miLpNumber = 13) And vCalState >= clsB310Controller.CalState.CAL_ZEROWAIT And vCalState <= clsB310Controller.CalState.CAL_ZERO And vZeroMode = "N2" Then
                        mfSetPt = moController.AutoCalFlowSP
                    ElseIf (vCalState = clsB310Controller.CalState.CAL_POLARIZE Or vCalState = clsB310Controller.CalState.CAL_STABLE) AndAlso (miLpNumber = 14 Or miLpNumber = 13) Then
                        mfSetPt = moController.MixMinFlow
                    End If
                End If

                ' Module for this mass-flow loop: 13 uses 10, 18 uses 14, and 14 to 17 use 10 + n
                ' - 14, so 14 also maps to module 10.
                Dim vTMFCModule As clsB310HdwModule

                If miLpNumber = 13 Then
                    vTMFCModule = moController(10)
                ElseIf miLpNumber = 18 Then
                    vTMFCModule = moController(14)
                Else
                    vTMFCModule = moController(10 + miLpNumber - 14)
                End If

                ' A non-positive turndown ratio turns this cutoff off. Otherwise setpoints below
                ' full scale divided by the ratio become 0; e.g. scale 10 and ratio 50 give 0.2,
                ' so 0.15 is forced to 0.
                If vTMFCModule.TMFCTurnDownRatio > 0.0 Then
                    Dim vTemp As Single = mfOnMdScale / vTMFCModule.TMFCTurnDownRatio
                    If mfSetPt < vTemp Then mfSetPt = 0.0
                End If
            End If
            '- Done with setpt updates
        Catch ex As Exception
            ' On an error mfSetPt keeps whatever value it was last given in this call.
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR,
                                            clsQUAVOVEXEventLogger.LogTargets.FILE,
                                            ex.ToString() + " " + ex.StackTrace)
            End If
        End Try
    End Sub

End Class
