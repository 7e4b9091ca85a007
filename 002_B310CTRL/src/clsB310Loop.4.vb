Imports System.Threading

Partial Public Class clsB310Loop

#Region " Properties "

    ' pump prime flags

    ' manual pump calibration flags

#End Region

#Region " Control Logic "


    ' perform control calculations
    Private Sub Control()

        Dim lfTemp As Single
        Dim lfMinOut As Single
        Dim lfMaxOut As Single
        Dim liIntervalSec As Integer

        Try

            ' Aux module, light strip, proto type only
            If miAuxModule >= 0 And miAuxOutDev >= 0 Then
                If Me.meLpType = LpType.LT_AGIT Then
                    ' Light errors are logged and do not stop the control pass.
                    Try
                        If mbPrimary Then
                            moController(miAuxModule).SetSPWM(miAuxOutDev, 1000, 0)
                        Else
                            moController(miAuxModule).SetSPWM(miAuxOutDev, 1000, 1000)
                        End If
                    Catch ex As Exception
                        If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                    End Try
                End If
            End If
            ' another prototype hack to recover old functionality
            If miAuxModule >= 0 And miAuxOutDev >= 0 Then
                If Me.meLpType = LpType.LT_TEMP Then
                    Try
                        ' light dims when the controller is off (shutdown) or supervisory shutdown
                        If meContMode = ContMode.CM_OFF Then
                            moController(miAuxModule).SetSPWM(miAuxOutDev, 2000, 0)
                        ElseIf mbSupvShutDn Then
                            moController(miAuxModule).SetSPWM(miAuxOutDev, 2000, 0)
                        Else
                            moController(miAuxModule).SetSPWM(miAuxOutDev, 2000, 2000)
                        End If
                    Catch ex As Exception
                        If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                    End Try
                End If
            End If


            ' Gas loops hand off and return before the module-activity, zero-setpoint, supervisory
            ' and start-up checks below, so none of those apply to them.
            If meLpType = LpType.LT_GASOVLY Then
                Me.OverlayMix()
                Exit Sub
            End If
            If meLpType = LpType.LT_GAS Then
                Me.SolenoidMix()
                Exit Sub
            End If

            If meLpType = LpType.LT_AUXOUT Then
                ' aux output, if cascade from is defined, just proportionateion
                ' control, otherwise ignore the loop.

                If miCascadeFrom >= 0 Then
                    ' This maps the source loop value linearly across the setpoint limits. With
                    ' limits 20..40 and a source value of 30 the result is 0.5, so the output is
                    ' 50%. It is clamped to 0..1 before scaling.
                    lfTemp = (moController.Loops(miCascadeFrom).CurrValue - mfSPLoLim) / (mfSPHiLim - mfSPLoLim)
                    If lfTemp < 0 Then
                        lfTemp = 0
                    ElseIf lfTemp > 1.0 Then
                        lfTemp = 1.0F
                    End If
                    mfSetPt = 100.0F * lfTemp
                    Me.mfCurrVal = mfSetPt
                    mfOutPcnt = mfSetPt
                    mfOutputMult = 100.0
                End If
                ' Aux outputs always return here. Without a cascade source their values are left
                ' untouched.
                Exit Sub
            End If
            If meLpType = LpType.LT_DO Or meLpType = LpType.LT_DGDO Or meLpType = LpType.LT_SSDO Then
                ' The slope is updated on every DO pass, before any of the exits below.
                Me.ComputePVSlope()
            End If

            ' these definitions allow us to shift the control zero to anything 
            ' we want for the control loop.
            If meOutAction = Action.AC_DIRECT Or meOutAction = Action.AC_DIRECT_W_EN Then
                ' This range bounds the manual, on and PID outputs and the integral. Direct is
                ' 0..100, reverse −100..0, 2CH_LOWP −50..50, and anything else −100..100.
                lfMinOut = 0
                lfMaxOut = 100
            ElseIf meOutAction = Action.AC_REVERSE Then
                lfMinOut = -100
                lfMaxOut = 0
            ElseIf meOutAction = Action.AC_2CH_LOWP Then
                lfMinOut = -50
                lfMaxOut = +50
            Else
                lfMinOut = -100
                lfMaxOut = 100
            End If


            Dim loHdw As clsB310HdwModule
            ' Only modules 0..14 are looked up. Any other index skips the activity check and
            ' control goes on.
            If miInpModule >= 0 And miInpModule < 15 Then
                loHdw = moController(miInpModule)
            Else
                loHdw = Nothing
            End If

            If loHdw IsNot Nothing AndAlso Not loHdw.Active Then
                ' handle an unresponsive transmitter)
                mfOutPcnt = 0
                mfIntegral = 0
                mfDerivative = 0
                Exit Sub
            End If
            ' shut down controllers with set point of zero, they are not used,
            ' just set the ouptut to zero and get outta here
            ' careful with this one, the potmeter may be set a zero for level control
            ' likewise there are times when the ph should be off.
            If mfSetPt = 0 And (mfSetPt < mfSPLoLim Or mfSetPt > mfSPHiLim) Then
                ' A zero setpoint stops the loop only when 0 also lies outside the setpoint
                ' limits. If the limits include 0, as for a level pot, control continues. Mix mode
                ' is never stopped here.
                If meContMode <> ContMode.CM_MIX Then
                    mfOutPcnt = 0
                    mfIntegral = 0
                    mfDerivative = 0
                    Exit Sub
                End If
            End If

            ' if supervisory program thinks we should be off, then turn it off
            ' some temp, ph and level controllers needs to be off from time to time
            ' because something is wrong
            If mbSupvShutDn Then
                ' A supervisory shutdown holds the output at 0 for as long as the flag stays set.
                mfOutPcnt = 0
                mfIntegral = 0
                mfDerivative = 0
                Exit Sub
            End If
            ' Don't allow any controllers to control for one minute to allow all safety checks to disable
            ' the controller if required to do so
            If DateDiff(DateInterval.Second, moController.ControlBus.StartUpTime, Date.Now) < 60 Then
                mfOutPcnt = 0
                mfIntegral = 0
                mfDerivative = 0
                Exit Sub
            End If

            ' compute all the major control factors
            ' use the original setpoint error calculation (needed for conductivity control)
            mfSPErr = mfSetPt - mfCurrVal
            ' comput the setpoint normalied error along with propoartional control
            mfNormErr = ((mfSPErr / mfNormConst) * 100.0)

            ' pump fun and games goes here
            If meLpType = LpType.LT_FS_PUMP OrElse meLpType = LpType.LT_VSPUMP Then
                ' fixed speed pump, manual control only, either on or off.
                ' special case, when the priming flag is set, this has to run for ten seconds,
                ' then turn off, and wait for control.
                If mbPrime = True Then
                    ' this is a one time manually activated ten second prime of the pump
                    mfOutPcnt = 100.0
                    ' Nothing here ends the prime. The output stays at 100% for as long as mbPrime
                    ' is set.
                    Exit Sub
                End If
                ' manual pump calibration lies here
                If mbCalPump = True And mbCalOn = False Then
                    ' turn the pump on and start the calibraiton track;ing timer to turn it off after 3 minutes
                    mdCalStart = Date.Now
                    ' mbCalPump is the request and mbCalOn marks a run in progress. The 100%
                    ' output set on the first pass is not rewritten while the run lasts.
                    mbCalOn = True
                    mbCalOnLow = False
                    mfOutPcnt = 100.0
                    Exit Sub
                ElseIf mbCalOn = True And mbCalPump = False Then
                    ' the user cancelled the calibration cycle, restore the normal operating parameters for the pump
                    mbCalOn = False
                    mbCalOnLow = False
                    mfOutPcnt = 0.0
                    Exit Sub
                ElseIf mbCalOn = True And mbCalPump = True Then
                    ' we are in calibration loop then run check for expiry of calibration time
                    ' and turn pump off and clear manual calibration flag

                    If DateDiff(DateInterval.Second, mdCalStart, Date.Now) >= 180 Then
                        ' The "CalibratePump" config entry is cleared as well as the field, so the
                        ' stored setting does not read as a pending request.
                        mbCalPump = False
                        moLoopCfg.Item("CalibratePump") = "False"
                        mbCalOn = False
                        mbCalOnLow = False
                        mfOutPcnt = 0.0
                    End If
                    ' This returns on every pass while calibrating, so no control mode runs until
                    ' the 180 s run ends or is cancelled.
                    Exit Sub
                End If
            End If
            ' variable speed pump calibrate on high

            If meLpType = LpType.LT_VSPUMP Then
                ' special case, calibration for variable speed mixer pump

                If mbmAmp020 = True And mbCalOnLow = False Then
                    ' turn the pump on and start the calibraiton track;ing timer to turn it off after 3 minutes
                    mdCalStart = Date.Now
                    ' Low-point calibration of the variable-speed pump uses mbmAmp020 as its
                    ' request and runs at mfOnMdScale percent. It shares mdCalStart with the high
                    ' calibration. The block above is checked first, so a high calibration takes
                    ' precedence.
                    mbCalOn = False
                    mbCalOnLow = True
                    mfOutPcnt = mfOnMdScale
                    Exit Sub
                ElseIf mbCalOnLow = True And mbmAmp020 = False Then
                    ' the user cancelled the calibration cycle, restore the normal operating parameters for the pump
                    mbCalOn = False
                    mbCalOnLow = False
                    mfOutPcnt = 0.0
                    Exit Sub
                ElseIf mbCalOnLow = True And mbmAmp020 = True Then
                    ' we are in calibration loop then run check for expiry of calibration time
                    ' and turn pump off and clear manual calibration flag
                    If DateDiff(DateInterval.Second, mdCalStart, Date.Now) >= mfAgitBoostInc Then
                        ' The run length here is mfAgitBoostInc seconds, not a fixed 180.
                        mbmAmp020 = False
                        moLoopCfg.Item("mAmp0To20") = "False"
                        mbCalOn = False
                        mbCalOnLow = False
                        mfOutPcnt = 0.0
                    End If
                    Exit Sub
                End If
            End If


            ' compute output value based on controller type
            Select Case meContMode
                Case ContMode.CM_OFF
                    ' compute output value based on controller type
                    If meLpType = LpType.LT_AGIT Then
                        mfIntegral = 0
                        mfDerivative = 0
                        miTempPrimeDelay = 0
                        ' With the loop off the agitator ramps down instead of stopping. Above 20%
                        ' it drops 12 per pass, below that 4 per pass: 50 → 38 → 26 → 14 → 10 → 6
                        ' → 2 → 0.
                        If mfOutPcnt > 20 Then mfOutPcnt -= 8.0 ' come down to saftey speed quickly
                        If mfOutPcnt > 4.0 Then ' agitations control coming down
                            mfOutPcnt -= 4.0
                        Else
                            mfOutPcnt = 0
                        End If
                    Else
                        ' shut down other controller output
                        mfOutPcnt = 0
                        mfIntegral = 0
                        mfDerivative = 0
                        miTempPrimeDelay = 0
                    End If
                    ' set current value for transmitter purposes
                    If Me.meInType = InType.IT_ANALOG Then
                        ' An analog-input loop reports 0 while off.
                        mfCurrVal = 0
                    End If
                Case ContMode.CM_MANUAL
                    If meLpType = LpType.LT_FS_PUMP Then
                        mfOutPcnt = mfSetPt / (60 * mdPumpFlow)
                    ElseIf meLpType = LpType.LT_VSPUMP Then
                        If miCalibrationMode = CalMode.CO_FULLSTROKE Then
                            ' With setpoint 300 and mdPumpFlow 0.1 this gives 300/600 × 100 = 50%.
                            mfOutPcnt = mfSetPt / (6000 * mdPumpFlow) * 100
                        Else
                            ' Two-segment calibration. Flows below 60 × mfCalGain map onto
                            ' 0..mfOnMdScale, and higher flows map onto mfOnMdScale..100, reaching
                            ' 100 at 6000 × mdPumpFlow. With CalGain 1, OnMdScale 20 and PumpFlow
                            ' 0.1, setpoint 30 gives 10% and setpoint 330 gives (270/540) × 80 +
                            ' 20 = 60%.
                            If mfSetPt < 60 * mfCalGain Then
                                mfOutPcnt = mfSetPt / (60 * mfCalGain) * mfOnMdScale
                            Else
                                mfOutPcnt = ((mfSetPt - 60 * mfCalGain) / (6000 * mdPumpFlow - 60 * mfCalGain)) * (100 - mfOnMdScale) + mfOnMdScale
                            End If
                        End If
                        ' Clamps the variable-speed pump output to 0..100.
                        If mfOutPcnt > 100 Then mfOutPcnt = 100 Else If mfOutPcnt < 0 Then mfOutPcnt = 0
                    Else
                        ' old hack for agitation settings , will retire once we move to PWM agitation controllers
                        mfOutPcnt = mfSetPt
                        ' reuired limit on manual control here
                        If mfOutPcnt > lfMaxOut And meLpType <> LpType.LT_SERIAL Then
                            mfOutPcnt = lfMaxOut
                        ElseIf mfOutPcnt < lfMinOut Then
                            mfOutPcnt = lfMinOut
                        End If
                        If Me.meInType = InType.IT_ANALOG Then
                            ' set current values for transmitter purposes
                            mfCurrVal = mfOutPcnt
                        End If
                    End If
                Case ContMode.CM_ON
                    ' this only should nbe used by non-PID controllers
                    If meLpType = LpType.LT_ANALOG Then
                        ' set pressure control to max after initial on time
                        mfOutPcnt = mfSetPt / Me.mfOnMdScale * 100.0
                    Else
                        mfOutPcnt = mfSetPt
                    End If
                    ' enforce more than zero control limit for temp control
                    If mfOutPcnt > lfMaxOut Then
                        mfOutPcnt = lfMaxOut
                    ElseIf mfOutPcnt < lfMinOut Then
                        mfOutPcnt = lfMinOut
                    End If
                    ' set current values for transmitter purposes
                    If Me.meInType = InType.IT_ANALOG Then
                        mfCurrVal = mfOutPcnt
                    End If
                Case ContMode.CM_MIX
                    ' enforce mixer off for a specified period after start of cycle
                    If moController.CycleMixTimer < moController.GasMixOffTime Then
                        mfOutPcnt = 0
                    Else
                        TMFCMix()
                    End If
                Case ContMode.CM_AUTO
                    ' isolate read only auxiliary loops from the controlling part of the code
                    If (meLpType = LpType.LT_AUXANALOG And miInpDev < 0) Then
                        mfOutPcnt = mfSetPt
                        mfCurrVal = mfSetPt
                        mfIntegral = 0
                        ' handle RTD reading cases, like DO where the PV is the old setpoint allow the control to proceed
                    ElseIf (Me.InputType = clsB310Loop.InType.IT_RTD And mfCurrVal < 0) Then
                        mfOutPcnt = 0
                        mfIntegral = 0
                    Else

                        If meLpType = LpType.LT_TEMP Then
                            ' The counter stops at 60 and is reset only in CM_OFF. The output is
                            ' held at lfMinOut for the first 29 auto passes after a reset, unless
                            ' TempControl is "Heat Blanket".
                            If miTempPrimeDelay < 60 Then miTempPrimeDelay += 1
                            If miTempPrimeDelay < 30 And moController.TempControl <> "Heat Blanket" Then
                                mfOutPcnt = lfMinOut
                                mfIntegral = 0
                                Exit Select
                            End If
                        End If

                        ' compute proportional. integral and derivative control
                        ' set the output to the contribution of proportional control error each increment
                        lfTemp = (mfPGain * mfNormErr)

                        ' Special case for the condutivity controller,
                        ' prevent off scale conductivity controller from chasing 100%
                        If Me.InputType = InType.IT_COND Then
                            ' This is on/off only. Any positive conductivity reading gives 100%
                            ' and zero or below gives 0%, whatever the gains or error.
                            If mfCurrVal > 0.0 Then
                                mfOutPcnt = 100.0
                            Else
                                mfOutPcnt = 0.0
                            End If
                            mfIntegral = 0.0
                        Else

                            ' Begin ineqality dedbanded algorithm with integral control
                            If (mfDeadBand > 0) And (Math.Abs(mfSPErr) < mfDeadBand) Then
                                ' in dead band, zero out the proportionate portion of the controller
                                lfTemp = 0
                            End If
                            ' Setting any dead band, or an integral gain of 0, clears the integral
                            ' on every pass. Such a loop is proportional only.
                            If mfIGain = 0 Or mfDeadBand <> 0 Then
                                mfIntegral = 0
                            End If
                            ' compute integral control if gain is non zero,
                            ' and not in a dead band
                            If lfTemp > 100 Then
                                ' lfTemp is mfPGain times the error as a percent of mfNormConst.
                                ' With setpoint 37, value 36, NormConst 10 and PGain 5, NormErr is
                                ' 10 and lfTemp is 50, still inside the band. Past ±100 the output
                                ' is pinned to the range end.
                                mfOutPcnt = lfMaxOut ' out of proprtionate latitude,
                                ' set the ouput and reset the integral conttrol                            
                                ' set the integral control to full end stop without
                                ' integrating (prevents the control from windup)
                                ' if we are not already on the out of pb limb.
                                If mbPBandFlag = True Then
                                    mfIntegral = 0
                                    mfDerivative = 0
                                Else
                                    mbPBandFlag = True
                                End If
                            ElseIf lfTemp < -100 Then
                                mfOutPcnt = lfMinOut ' out of proportiona latitude at the top
                                ' set the ouput and reset the integral control
                                ' set the integral control to full end stop without
                                ' integrating (prevents the control from windup)
                                ' if we are not already on the out of pb limb.
                                If mbPBandFlag = True Then
                                    mfIntegral = 0
                                    mfDerivative = 0
                                Else
                                    mbPBandFlag = True
                                End If
                            Else
                                ' we are inside the proportionate band of operation
                                mbPBandFlag = False

                                ' remember to reset the integral control when the proportional gain is changed or
                                ' domain swapped
                                ' or when the batch number is changed after a startup (on the edge of the change)

                                ' compute integral control if integral gain is non zero,
                                ' and out of a dead band or on the edge of coming into a dead band from a non zero state.
                                ' reset to zero only  in the deadzone,
                                ' computing derivative control
                                If mfDGain <> 0.0 Then
                                    ComputeDerivative()
                                Else
                                    mfDerivative = 0.0
                                End If

                                ' correction per min for interval and turn in to change for this control interval
                                If mfDeadBand = 0 Then
                                    ' The integer division drops fractions of a second, so a 2500
                                    ' ms timer counts as 2 s. Any interval under 1000 ms gives 0,
                                    ' and the integral then never changes.
                                    liIntervalSec = moController.ControlTimerInterval \ 1000
                                    ' 0.01667 is about 1/60, so mfIGain acts per minute of
                                    ' normalised error. With IGain 2, NormErr 5 and a 5 s interval
                                    ' the integral gains 2 × 0.01667 × 5 × 5 ≈ 0.83 each pass.
                                    mfIntegral += mfIGain * 0.01667 * mfNormErr * liIntervalSec
                                    ' don't let the i component go wild
                                    If mfIntegral > lfMaxOut Then
                                        mfIntegral = lfMaxOut
                                    ElseIf mfIntegral < lfMinOut Then
                                        mfIntegral = lfMinOut
                                    End If

                                    If Me.meInType = InType.IT_TACH And miRawInput = 0 Then
                                        ' for agitator control special case
                                        ' normal agitation operation,                         
                                        If mfIntegral < mfAgitBoostStart Then
                                            mfIntegral = mfAgitBoostStart
                                        End If
                                        mfIntegral = mfIntegral + (mfAgitBoostInc * liIntervalSec)
                                        ' limit the near controlling part of the solution
                                        If mfIntegral > 50.0 Then
                                            mfIntegral = 50.0
                                        ElseIf mfIntegral < -50.0 Then
                                            mfIntegral = -50.0
                                        End If
                                    End If
                                End If
                                ' end standard
                                ' calculate output percent
                                mfOutPcnt = (lfTemp + mfIntegral + mfDerivative)
                                ' restrict to range
                                If mfOutPcnt > lfMaxOut Then
                                    mfOutPcnt = lfMaxOut
                                ElseIf mfOutPcnt < lfMinOut Then
                                    mfOutPcnt = lfMinOut
                                End If
                            End If ' end deadband control                           
                        End If
                    End If
                Case ContMode.CM_FOAM, ContMode.CM_WET_ON, ContMode.CM_WET_OFF, ContMode.CM_LVL2_DRY, ContMode.CM_LVL3_WET
                    ' generates digital pulses for foam control
                    ' if single in auto mode and current digital pulse timer is canceled
                    ' set the on or off values of of the control based on loop type
                    Dim loFoam As clsB310HdwModule
                    ' Foam and level switches are always read from module 2. If it is absent the
                    ' pass ends with the previous output, integral and derivative left as they
                    ' were.
                    loFoam = moController(2)
                    If loFoam Is Nothing Then
                        Exit Sub
                    End If

                    Dim lbDig As Boolean
                    If Me.meContMode = ContMode.CM_FOAM Then
                        ' Digital input 0 is foam, 1 is wet-on or level-2 dry, and 2 is wet-off or
                        ' level-3 wet.
                        lbDig = (loFoam.DigitalIn(0) > 0)
                    End If
                    If Me.meContMode = ContMode.CM_WET_ON OrElse Me.meContMode = ContMode.CM_LVL2_DRY Then
                        lbDig = (loFoam.DigitalIn(1) > 0)
                    End If
                    If Me.meContMode = ContMode.CM_WET_OFF OrElse Me.meContMode = ContMode.CM_LVL3_WET Then
                        lbDig = (loFoam.DigitalIn(2) > 0)
                    End If


                    ' mode determines conditions under which the fould goes on or of
                    If Me.meInType = InType.IT_ANALOG Then
                        ' FOAM, WET_ON and LVL3_WET pump while their switch is set. LVL2_DRY and
                        ' WET_OFF pump while it is clear. Non-analog inputs keep the previous
                        ' output, clamped below.
                        If meContMode = ContMode.CM_FOAM OrElse meContMode = ContMode.CM_WET_ON OrElse meContMode = ContMode.CM_LVL3_WET Then
                            ' set current values for transmitter purposes                        
                            If lbDig Then
                                mfOutPcnt = mfSetPt / (60 * mdPumpFlow)
                            Else
                                mfOutPcnt = 0.0
                            End If
                        ElseIf meContMode = ContMode.CM_LVL2_DRY OrElse meContMode = ContMode.CM_WET_OFF Then
                            If lbDig Then
                                mfOutPcnt = 0.0
                            Else
                                mfOutPcnt = mfSetPt / (60 * mdPumpFlow)
                            End If
                        End If
                    End If
                    If mfOutPcnt > 100 Then mfOutPcnt = 100 Else If mfOutPcnt < 0 Then mfOutPcnt = 0
                    mfIntegral = 0
                    mfDerivative = 0
                Case ContMode.CM_VOLADD, ContMode.CM_VOLHRV
                    ' Loop 12 is the volume reference. VOLADD pumps until it reaches its setpoint
                    ' and VOLHRV until it falls to it. Everything stops if loop 12 is inactive or
                    ' off.
                    If moController.Loops(12).Active Then
                        If moController.Loops(12).ControlMode = ContMode.CM_OFF Then
                            mfOutPcnt = 0.0F
                        ElseIf meContMode = ContMode.CM_VOLADD Then
                            ' if you go above the set point the pump will shut off
                            If moController.Loops(12).CurrValue >= moController.Loops(12).SetPoint Then
                                mfOutPcnt = 0.0
                            Else
                                mfOutPcnt = mfSetPt / (60 * mdPumpFlow)
                            End If
                        ElseIf meContMode = ContMode.CM_VOLHRV Then
                            If moController.Loops(12).CurrValue <= moController.Loops(12).SetPoint Then
                                mfOutPcnt = 0.0
                            Else
                                mfOutPcnt = mfSetPt / (60 * mdPumpFlow)
                            End If
                        End If
                    Else
                        mfOutPcnt = 0.0F
                    End If
                    If mfOutPcnt > 100 Then mfOutPcnt = 100 Else If mfOutPcnt < 0 Then mfOutPcnt = 0
                    mfIntegral = 0
                    mfDerivative = 0
            End Select

            ' All LT_good'o transmitters for the primary architecture are handled here
            If (Me.meLpType = LpType.LT_PH OrElse Me.meLpType = LpType.LT_SSPH OrElse Me.meLpType = LpType.LT_DGPH) AndAlso Me.mbPrimary Then
                ' Only primary loops publish. TMFCMix reads these values through pHOut and DOOut,
                ' so mix loops use whatever value was last published.
                moController.SetpHOut(Me.mfOutPcnt)
            ElseIf (Me.meLpType = LpType.LT_DO OrElse Me.meLpType = LpType.LT_SSDO OrElse Me.meLpType = LpType.LT_DGDO) AndAlso Me.mbPrimary Then
                moController.SetDOOut(Me.mfOutPcnt)
            ElseIf (Me.meLpType = LpType.LT_DGRX OrElse Me.meLpType = LpType.LT_REDOX) AndAlso Me.mbPrimary Then
                moController.SetRDOut(Me.mfOutPcnt)
            ElseIf Me.meLpType = LpType.LT_DGC2 AndAlso Me.mbPrimary Then
                moController.SetC2Out(Me.mfOutPcnt)
            End If


        Catch ex As Exception
            ' Any exception ends the pass. Outputs keep whatever was assigned before the throw.
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try


    End Sub


    ''' <summary>
    ''' Splits the published pH and DO outputs into flow setpoints for the mass flow loops. Loop 14
    ''' is air, 15 oxygen, 16 nitrogen and 17 CO2, going by the outputs each one sets.
    ''' </summary>
    Private Sub TMFCMix()
        ' problems with this technique
        ' saturation due to overfeed of CO2. if a loop cannot respond, it should recalibrate the flow lavel
        ' based on the measured amount according to the current controller, pressure adjusted
        Try


            Dim lfPHPctFlow As Single = moController.pHOut
            Dim lfDOPctFlow As Single = moController.DOOut
            ' gas fraction targets
            Dim lfCO2FracTarget As Single
            Dim lfN2FracTarget As Single
            Dim lfO2FracTarget As Single
            Dim lfAirFracTarget As Single
            Dim lfTempVal As Single
            Dim liMixMode As Integer

            liMixMode = moController.GasMixMode


            ' these do not get changed by pH or DO contorl based on the mixing mode
            ' perform actual mix command calculations now
            ' convert co2 request to a target fraction
            ' Indexing
            ' 1-CO2-N2, 2-CO2-O2, 3-CO2-Ar, 4-Air-O2, 5-Air-Ar, 6-Air-O2-Ar, 7-Air-CO2

            ' covert the request for CO2 into the flows for the otehr gases.
            ' converts PH first
            ' pH to CO2 first - this computes the final carbon dioxide request
            If liMixMode = clsB310Controller.GasMixMd.Gas3 Or liMixMode = clsB310Controller.GasMixMd.Gas4 Then
                ' pH output acts in reverse. Only its negative part asks for CO2, so −30 gives 30
                ' and +30 gives 0.
                lfCO2FracTarget = -1 * lfPHPctFlow
                If lfCO2FracTarget < 0 Then lfCO2FracTarget = 0
            Else
                lfCO2FracTarget = 0.0
            End If
            ' peforms DO to Nitrogen correlation - this covers only the second case of the nitrogen loop
            ' all other loops will always peform the high o2 decrease action
            If liMixMode = clsB310Controller.GasMixMd.N2Enrh Or liMixMode = clsB310Controller.GasMixMd.Gas4 Then ' oxygen and Nitrogen only mix (Permits carbon dioxide addition)
                ' In modes 2 and 5 only the negative part of the DO output asks for nitrogen.
                lfN2FracTarget = -1 * lfDOPctFlow
                If lfN2FracTarget < 0 Then lfN2FracTarget = 0
            Else
                lfN2FracTarget = 0.0
            End If
            ' this computes the final oxygen request (VO2)
            If liMixMode = clsB310Controller.GasMixMd.O2Enrh Then ' oxygen enrichment only mode
                ' linear, zero to 85% pure at 20% to 100% output, keeps control steps smaller
                lfO2FracTarget = (Me.moController.DOOut - 20) * 1.25
                ' DOOut 20 gives 0, 60 gives 50 and 100 gives 100. Values are clamped to 0..100.
                If lfO2FracTarget < 0.0 Then
                    lfO2FracTarget = 0.0
                ElseIf lfO2FracTarget > 100.0 Then
                    lfO2FracTarget = 100.0
                End If
            ElseIf liMixMode = clsB310Controller.GasMixMd.Gas3 Or liMixMode = clsB310Controller.GasMixMd.Gas4 Then
                lfTempVal = lfDOPctFlow
                If lfTempVal < 0 Then lfTempVal = 0.0
                ' The DO output is shaped by O2Linearity. DO 50 with an exponent of 2 gives 25.
                lfTempVal = (lfTempVal / 100) ^ moController.O2Linearity * 100.0
                If lfTempVal >= 0.0 Then
                    lfO2FracTarget = lfTempVal
                Else
                    lfO2FracTarget = 0.0
                End If
            Else
                lfO2FracTarget = 0.0
            End If
            ' method when all three gas loops are in play - mixed gas mode head
            If liMixMode = clsB310Controller.GasMixMd.Gas4 Then ' we control everything by setting thircd dioxide, restricting nitrogen and oxygen to the first two acting loops
                ' Air takes the remainder. CO2 10, N2 0 and O2 25 leave 65, and the remainder is
                ' floored at 0.
                lfAirFracTarget = 100.0 - lfCO2FracTarget - lfN2FracTarget - lfO2FracTarget
                If lfAirFracTarget < 0.0 Then
                    lfAirFracTarget = 0.0
                End If
            ElseIf liMixMode = clsB310Controller.GasMixMd.Gas3 Then ' special case for nitrogen oxygen only mixing
                lfAirFracTarget = lfDOPctFlow
            ElseIf liMixMode = clsB310Controller.GasMixMd.O2Enrh Then ' special case for oxygen enrichment only mixing
                ' Air reaches full flow at DOOut 20, which is the point where oxygen starts to
                ' open in mode 3.
                lfAirFracTarget = Me.moController.DOOut * 5.0
                If lfAirFracTarget < 0.0 Then
                    lfAirFracTarget = 0.0
                ElseIf lfAirFracTarget > 100.0 Then
                    lfAirFracTarget = 100.0
                End If
            Else
                lfAirFracTarget = 0.0
            End If

            ' set setpoints for the gases
            ' CO2 Only first

            ' oxygen enrichment mdoe
            If liMixMode = clsB310Controller.GasMixMd.O2Enrh Then
                ' just deal with the oxygen gas for this mode, nothing else on the menu.
                ' make sure aunything else is in fact shut down.
                Me.moController.SetCO2Out(0.0)
                Me.moController.SetN2Out(0.0)

                If miLpNumber = 15 Then ' Oxygen is the Main gas regulator in Oxygen enrichmnet mode
                    mfSetPt = (lfO2FracTarget / 100) * moController.MixTotalFlow
                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If
                    ' Setpoints below 0.2% of mfOnMdScale are sent as 0. For a scale of 5 that is
                    ' anything under 0.01.
                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then mfSetPt = 0
                    moController.SetO2Out(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                ElseIf miLpNumber = 14 Then ' air is regulated via close loop for CO2 = 0 for all modes but CO2 only mode and mixed gas mode
                    ' ramp from Minimum to full flow with oxygen
                    mfSetPt = moController.MixMinFlow + ((lfAirFracTarget / 100.0F) * (moController.MixTotalFlow - moController.MixMinFlow))
                    ' Air ramps from MixMinFlow to MixTotalFlow. With min 0.1, total 1 and 50% it
                    ' is 0.55, then it is cut so that air plus O2Out does not exceed the total.
                    If mfSetPt + moController.O2Out > moController.MixTotalFlow Then mfSetPt = moController.MixTotalFlow - moController.O2Out

                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If
                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then mfSetPt = 0
                    moController.SetAirOut(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                ElseIf miLpNumber = 16 OrElse miLpNumber = 17 Then
                    ' zero out CO2 and Nitrogen for Oxygen enirchment mode
                    moController.SetCO2Out(0.0)
                    moController.SetN2Out(0.0)
                    mfOutPcnt = 0.0
                End If

            ElseIf liMixMode = clsB310Controller.GasMixMd.N2Enrh Then ' Nitrogen only gas mixing
                ' With fewer than three flow controllers the nitrogen loop sets nothing in this
                ' mode.
                If miLpNumber = 16 AndAlso moController.NumTMFCs >= 3 Then ' Nitrogen is the Main gas regulator in Nitrogen only mode
                    ' Nitrogen ramps from MixMinFlow to MixTotalFlow, the same way as air.
                    mfSetPt = lfN2FracTarget / 100 * (moController.MixTotalFlow - moController.MixMinFlow) + moController.MixMinFlow
                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If

                    ' all other gasses are zeroed out automatically in Nitrogen only mode


                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then mfSetPt = 0
                    moController.SetN2Out(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                ElseIf miLpNumber = 14 OrElse miLpNumber = 15 OrElse miLpNumber = 17 Then
                    ' oxygen, air and CO2 are zero for Nitrogen only enirchment mode
                    moController.SetCO2Out(0.0)
                    moController.SetO2Out(0.0)
                    moController.SetAirOut(0.0)
                    mfSetPt = 0.0
                    mfOutPcnt = 0.0
                End If
            ElseIf liMixMode = clsB310Controller.GasMixMd.Gas4 Then ' carbon dioxide is the master set point for the mixed gas mode
                If miLpNumber = 17 Then
                    mfSetPt = lfCO2FracTarget / 100.0F * moController.MixTotalFlow
                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If
                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then
                        mfSetPt = 0
                    End If
                    moController.SetCO2Out(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                ElseIf miLpNumber = 16 Then
                    mfSetPt = lfN2FracTarget / 100.0F * moController.MixTotalFlow
                    ' we ahve to subtract from this setpoint any carbon dioxide currently delivered
                    If moController.CO2Out > mfSetPt Then
                        mfSetPt = 0
                    Else
                        mfSetPt -= moController.CO2Out
                    End If
                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If
                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then
                        mfSetPt = 0
                    End If                                               'if setpt less then .002 slm, set to 0.0 slm for control
                    moController.SetN2Out(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                ElseIf miLpNumber = 15 Then
                    mfSetPt = lfO2FracTarget / 100.0F * moController.MixTotalFlow
                    ' we have to subtract from this setpoint any Co2 currently delivered
                    If mfSetPt + moController.CO2Out > moController.MixTotalFlow Then mfSetPt = moController.MixTotalFlow - moController.CO2Out
                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If
                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then
                        mfSetPt = 0
                    End If
                    moController.SetO2Out(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                ElseIf miLpNumber = 14 Then
                    ' Air fills whatever total is left after the CO2, N2 and O2 flows those loops
                    ' last set.
                    mfSetPt = moController.MixTotalFlow - moController.CO2Out - moController.N2Out - moController.O2Out
                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If
                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then
                        mfSetPt = 0
                    End If
                    moController.SetAirOut(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                End If
            ElseIf liMixMode = clsB310Controller.GasMixMd.Gas3 Then ' we run carbon dioxide and nitrogen machine
                ' nitrogen is the master control for the mixed gas mode
                If miLpNumber = 17 Then
                    mfSetPt = lfCO2FracTarget / 100.0F * moController.MixTotalFlow
                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If
                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then
                        mfSetPt = 0
                    End If
                    moController.SetCO2Out(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                ElseIf miLpNumber = 15 Then
                    mfSetPt = lfO2FracTarget / 100.0F * moController.MixTotalFlow
                    ' we have to subtract the CO2 FLOW here
                    If mfSetPt + moController.CO2Out > moController.MixTotalFlow Then mfSetPt = moController.MixTotalFlow - moController.CO2Out
                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If
                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then
                        mfSetPt = 0
                    End If
                    moController.SetO2Out(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                ElseIf miLpNumber = 14 Then
                    mfSetPt = moController.MixTotalFlow * (lfAirFracTarget / 100.0F)
                    ' we have to subtract both co2 and nitrogen flows here
                    If mfSetPt + moController.CO2Out + moController.O2Out > moController.MixTotalFlow Then mfSetPt = moController.MixTotalFlow - moController.CO2Out - moController.O2Out
                    If mfSetPt + moController.O2Out + moController.CO2Out < moController.MixMinFlow Then mfSetPt = moController.MixMinFlow - moController.O2Out - moController.CO2Out
                    If mfSetPt > Me.mfSPHiLim Then
                        mfSetPt = Me.mfSPHiLim
                    ElseIf mfSetPt < Me.mfSPLoLim Then
                        mfSetPt = Me.mfSPLoLim
                    End If
                    If (Math.Round(mfSetPt, 2) < 0.002 * mfOnMdScale) Then
                        mfSetPt = 0
                    End If
                    moController.SetAirOut(mfSetPt)
                    mfOutPcnt = (mfSetPt / Me.mfOnMdScale) * 100.0
                ElseIf miLpNumber = 16 Then
                    ' no loop for nitrogen for this mode, it loops internally to the oxygen setpoint
                    mfOutPcnt = 0.0
                    ' Nitrogen is forced off in mode 1.
                    moController.SetN2Out(0.0)
                End If
                ' arcane features for version 1.0.0.5, but may be usefull in 1.0.0.6
                ' want CO2 internall loop to hold the flow level
                ' CO2 only is 100%, but prioritized to CO2 first then nitrogen second.
                ' want oxygen to "auto" respond to the CO2 flow as well
                ' want the CO2 loop to restrain to the zero nitrogen level
                ' need to ramp the Nitrogen slowly against the fixed levels in the program, set around
                ' the raw CO2 mix for tha CO2 temp only loop mixing (like it is currently)
            End If

        Catch ex As Exception

        End Try


    End Sub

#End Region

End Class
