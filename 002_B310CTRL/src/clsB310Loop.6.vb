Imports MCA
Imports System.Threading

Partial Public Class clsB310Loop
    Implements IDisposable

#Region "   Private constant declarations"

#End Region

#Region "   Private Class Declarations"

#End Region

#Region "   Private Variable Declarations"

    'dictionaries of loop configuration data

    'loop active/inactive flag

    'flag that indicates that this loop is primary(T) or secondary(F)
    ' modifies the 2 responses

    'addition info as to the type of loop:  closed or open cascaded.

    'loop number (1..8:);  e.g, LOOP3

    'contains the loop specification type

    'loop current value from the control input (PV)

    'loop variables

    'gains applied to the control loop (obtained from the db); represent  %change

    'control loop parameters obtained from the db

    'other data obtained from the db

    'general hardware info; modify routing 1

    'information flag that indicates the loop that is being cascaded from

    'digital filtering technique;  in development
    ''' <summary>
    ''' A ring buffer written at miYIndex, whose total must always equal mfYSum.
    ''' </summary>
    Private mfYData(0 To 9) As Double   'y-values (control inputs)
    Private mfPVSYData(0 To 9) As Double 'ten PV y values

    'loop parameters

    'Group 1; fields saved in the database and presented in the GUI
    'mfCascLinearity;  declared above


    'general variables


    'alarm control variables
    Private miAlmStableCount As Integer = 0 'counter of stable control cycles
    Private miAlmRepostCount As Integer = 0 'number of cycles before the control loop reposting the alarm again

    'calibration variables

#End Region

#Region "   Public Properties/Data members"

#End Region

#Region "   Control Methods"


#End Region

#Region "       Private Utility Methods"

    'this method makes the output(s) changes
    Private Sub SendOutputs()
        Dim iVal As Integer
        Dim hwMod As clsB310HdwModule

        Try
            hwMod = moController.HdwModules(Me.miOutAModule)
            Select Case Me.meOutTypeA
                Case OutType.OT_SERIAL
                    'this routine moves and controls the so0ftware.
                    If Me.moSerDriver IsNot Nothing Then
                        Me.moSerDriver.SendCmd(mfTransOutA)
                    Else
                        ' With no driver, nothing is sent on this call.
                        UpdateSerialDriver()
                    End If
                Case OutType.OT_FPWM
                    ' Assigning a Single to an Integer rounds to the nearest whole number, with
                    ' halves going to the even neighbour, rather than truncating. The same holds
                    ' for the other scalings here.
                    iVal = mfTransOutA * 16
                    ' On a primary loop a nonzero count is inverted, e.g. 50 gives 800 and then
                    ' 64736, while 0 stays 0.
                    If mbPrimary = True And iVal > 0 Then iVal = 65536 - iVal
                    hwMod.SetFPWM(Me.miOutADev, iVal)

                Case OutType.OT_ANALOG_V10v
                    ' 100 gives 4095, while the 5 V case below reaches 2048 at 100.
                    iVal = mfTransOutA * 40.95
                    hwMod.SetAnalogOut(Me.miOutADev, iVal)

                Case OutType.OT_ANALOG_V5v
                    iVal = mfTransOutA * 20.48
                    hwMod.SetAnalogOut(Me.miOutADev, iVal)
                Case OutType.OT_DTMFC
                    ' Values in this narrow band around 0.2 are replaced by 0.201. The field
                    ' itself is overwritten, so anything reading mfTransOutA afterwards sees
                    ' 0.201.
                    If mfTransOutA > 0.1999 And mfTransOutA < 0.201 Then
                        mfTransOutA = 0.201
                    End If
                    Dim szSpgType As String = ""
                    szSpgType = Left(Me.moController.SpargeConfig, 4)
                    ' Nothing is sent to the mass-flow controller when the sparge configuration
                    ' starts with CCFG, SCFG or DISC. Left returns the whole string when it is
                    ' shorter than four characters.
                    If szSpgType <> "CCFG" And szSpgType <> "SCFG" And szSpgType <> "DISC" Then

                        ' These module numbers are not channels of hwMod. Each maps to a fixed
                        ' SPWM channel on module 3 or 4 that is set before the flow command.
                        If miOutAModule = 10 Then
                            moController.HdwModules(4).SetSPWM(13, 1000, 1000)
                        ElseIf miOutAModule = 11 Then
                            moController.HdwModules(3).SetSPWM(3, 0, 2000)
                        ElseIf miOutAModule = 12 Then
                            moController.HdwModules(3).SetSPWM(2, 0, 2000)
                        ElseIf miOutAModule = 13 Then
                            moController.HdwModules(3).SetSPWM(1, 0, 2000)
                        ElseIf miOutAModule = 14 Then
                            moController.HdwModules(4).SetSPWM(14, 1000, 1000)
                        End If
                        'B310_3(10) = STIR CONTROL (MASTER = 6 SLAVE=12)
                        'B310_4(10) = SLAVE = 13 MASTER = 7
                        'SET CCFG B310_3(11) = STIR CONTROL (MASTER = 21 SLAVE=22)
                        'SET CCFG B310_4(10) = STIR CONTROL (MASTER = 19 SLAVE=20)
                        If moController.NumTMFCs <> 3 Then
                            hwMod.SetDigTMFCOut(mfTransOutA)
                        Else
                            If miLpNumber = 15 Then
                                If moController.Loops(16).OutPercent = 0 Then
                                    hwMod.SetDigTMFCOut(mfTransOutA)
                                    If mfTransOutA > 0 Then
                                        moController.HdwModules(3).SetSPWM(1, 0, 2000)

                                    Else
                                        moController.HdwModules(3).SetSPWM(1, 0, 0)
                                    End If
                                    moController.HdwModules(3).SetSPWM(0, 0, 0)
                                End If
                            ElseIf miLpNumber = 16 Then
                                If moController.Loops(15).OutPercent = 0 Then
                                    hwMod.SetDigTMFCOut(mfTransOutA)
                                    If mfTransOutA > 0 Then
                                        moController.HdwModules(3).SetSPWM(0, 0, 2000)

                                    Else
                                        moController.HdwModules(3).SetSPWM(0, 0, 0)
                                    End If
                                    moController.HdwModules(3).SetSPWM(1, 0, 0)
                                End If
                            Else
                                hwMod.SetDigTMFCOut(mfTransOutA)
                            End If
                        End If
                    End If 'do not set this stuff if in cal or tune.

                Case OutType.OT_ANALOG_I
                    If mfTransOutA < 0.0001 Then
                        iVal = 0
                    Else
                        ' Anything below 0.0001 sends 0 rather than the 819 offset. 50 gives 1638
                        ' + 819 = 2457 and 100 gives 4095.
                        iVal = CInt(mfTransOutA * 32.76) + 819  '5%=5.11; 100%=20.04 ma
                    End If
                    hwMod.SetAnalogOut(Me.miOutADev, iVal)

                Case OutType.OT_SPWM
                    'fixed period SPWM in all cases except for the boiler inputs
                    If Me.meLpType = LpType.LT_GAS Then
                        'calculate the gas mix air PWM
                        iVal = CInt(mfTransOutA) * moController.GasMixPeriod \ 100
                        ' Only channels 0 to 3 set a gas-mix duty, and any other channel sends
                        ' nothing. The overlay case below uses channels 4 to 7.
                        Select Case Me.miOutADev
                            Case 0
                                moController.SetAirDuty(iVal)
                            Case 1
                                moController.SetO2Duty(iVal)
                            Case 2
                                moController.SetN2Duty(iVal)
                            Case 3
                                moController.SetCO2Duty(iVal)
                        End Select
                    ElseIf Me.meLpType = LpType.LT_GASOVLY Then
                        'calculate the gas mix air PWM
                        iVal = CInt(mfTransOutA) * moController.GasOvlyMixPeriod \ 100
                        Select Case Me.miOutADev
                            Case 4
                                moController.SetAirOvlyDuty(iVal)
                            Case 5
                                moController.SetO2OvlyDuty(iVal)
                            Case 6
                                moController.SetN2OvlyDuty(iVal)
                            Case 7
                                moController.SetCO2OvlyDuty(iVal)
                        End Select
                    Else
                        If Me.meLpType = LpType.LT_VSPUMP Then
                            'calculate the new pump speed settings
                            If miOutADev >= 2 And miOutADev < 6 Then
                                ' Channels 2 to 5 scale by 16, and channels 6 and 7 map 0..100 to
                                ' 655..3276. Any other channel leaves iVal at 0.
                                iVal = mfTransOutA * 16.0
                                'this part modifies output A of the Heater/Agitator...
                                If miOutAModule = 0 And UBound(hwMod.Outputs) >= 43 Then
                                    'starts the boost timer for the VS pumps PMP#3 and PMP#4
                                    Dim iAgitBoost As Integer


                                    iAgitBoost = moController.Loops(6).AgitBoostStart

                                    If iAgitBoost > 0 Then
                                        moController.HdwModules(0).SetSPWM(9, 26265, 0)
                                        If iAgitBoost = 1 Then 'min

                                            hwMod.SetPMP13MinMax(128, 1059)
                                            hwMod.SetPMP4MinMax(172, 1403)
                                        ElseIf iAgitBoost = 2 Then 'max

                                            hwMod.SetPMP13MinMax(172, 1403)
                                            hwMod.SetPMP4MinMax(172, 1403)
                                        ElseIf iAgitBoost = 3 Then 'custom

                                            hwMod.SetPMP13MinMax(307, 1133)
                                            hwMod.SetPMP4MinMax(172, 1403)
                                        End If
                                    Else
                                        moController.HdwModules(0).SetSPWM(9, 0, 0)
                                    End If
                                ElseIf Me.moController.Loops(9).AgitBoostStart = 2 Then
                                    moController.HdwModules(0).SetSPWM(9, 21930, 0)
                                Else
                                    moController.HdwModules(0).SetSPWM(9, 0, 0)
                                End If
                            ElseIf miOutADev = 6 Or miOutADev = 7 Then
                                iVal = (mfTransOutA * 0.64 + 16) * 40.95
                            End If
                            ' Variable-speed pumps invert when the loop is not primary, the
                            ' opposite of the FPWM case, and a count of 0 becomes 65536.
                            If Me.mbPrimary = False Then iVal = 65536 - iVal
                            hwMod.SetSPWM(Me.miOutADev, 0, iVal)
                        Else
                            ' Duty is a fraction of miPWMPeriod, e.g. 50 with a period of 1000
                            ' gives 500.
                            iVal = mfTransOutA * 0.01 * miPWMPeriod
                            If meLpType = LpType.LT_FS_PUMP Then
                                ' Fixed-speed pumps also invert when not primary, as
                                ' variable-speed pumps do.
                                If Me.mbPrimary = False Then iVal = 65536 - iVal

                                If miOutAModule = 0 And UBound(hwMod.Outputs) >= 43 Then
                                    'B310_4
                                    Dim iAgitBoost As Integer


                                    iAgitBoost = moController.Loops(6).AgitBoostStart

                                    If iAgitBoost > 0 Then
                                        moController.HdwModules(0).SetSPWM(9, 26265, 0)
                                        If iAgitBoost = 1 Then 'min

                                            hwMod.SetPMP13MinMax(128, 1059)
                                            hwMod.SetPMP4MinMax(172, 1403)
                                        ElseIf iAgitBoost = 2 Then 'max
                                            hwMod.SetPMP13MinMax(172, 1403)
                                            hwMod.SetPMP4MinMax(172, 1403)
                                        ElseIf iAgitBoost = 3 Then 'custom

                                            hwMod.SetPMP13MinMax(173, 1127)
                                            hwMod.SetPMP4MinMax(172, 1403)
                                        End If
                                    Else
                                        moController.HdwModules(0).SetSPWM(9, 0, 0)
                                    End If
                                ElseIf Me.moController.Loops(9).AgitBoostStart = 2 Then
                                    moController.HdwModules(0).SetSPWM(9, 21930, 0)
                                Else
                                    moController.HdwModules(0).SetSPWM(9, 0, 0)
                                End If
                            End If


                            If meLpType = LpType.LT_TEMP Then
                                ' UCase makes the match case-insensitive. Channel 3 is written on
                                ' every heater update before the shutdown check, so it is set even
                                ' while the heater duty is forced to 0.
                                If UCase(moController.TempControl) = "JACKETED" Or UCase(moController.TempControl) = "SS DISH" Then
                                    hwMod.SetSPWM(3, 2000, 2000)
                                Else
                                    hwMod.SetSPWM(3, 2000, 0)
                                End If


                                If moController.HeaterHighSD = True Or moController.HeaterLowSD = True Then
                                    iVal = 0
                                End If

                            End If

                            hwMod.SetSPWM(Me.miOutADev, Me.miPWMPeriod, iVal)
                        End If
                    End If

            End Select

            'this next code selects the hardware module and sends output B
            hwMod = moController.HdwModules(Me.miOutBModule)
            Select Case Me.meOutTypeB
                Case OutType.OT_FPWM
                    ' Output B scales FPWM by 10.23 (100 gives 1023) and never inverts, unlike
                    ' output A. Output B has no serial, mass-flow or gas-mix cases, so those types
                    ' send nothing here.
                    iVal = mfTransOutB * 10.23
                    hwMod.SetFPWM(Me.miOutBDev, iVal)

                Case OutType.OT_ANALOG_V10v
                    iVal = mfTransOutB * 40.95
                    hwMod.SetAnalogOut(Me.miOutBDev, iVal)

                Case OutType.OT_ANALOG_V5v
                    iVal = mfTransOutB * 20.48
                    hwMod.SetAnalogOut(Me.miOutBDev, iVal)

                Case OutType.OT_ANALOG_I
                    If mfTransOutB < 0.0001 Then
                        iVal = 0
                    Else
                        iVal = CInt(mfTransOutB * 32.76) + 819
                    End If
                    hwMod.SetAnalogOut(Me.miOutBDev, iVal)

                Case OutType.OT_SPWM
                    'fixed period SPWM in all cases except for the boiler inputs
                    If Me.meLpType = LpType.LT_VSPUMP Then
                        'calculate the new pump speed settings
                        If miOutBDev >= 2 And miOutBDev < 6 Then
                            iVal = mfTransOutB * 16.0
                        ElseIf miOutBDev = 6 Or miOutBDev = 7 Then
                            iVal = (mfTransOutB * 0.64 + 16) * 40.95
                        End If
                        If Me.mbPrimary = False Then iVal = 65536 - iVal
                        hwMod.SetSPWM(Me.miOutBDev, 0, iVal)
                    Else
                        iVal = mfTransOutB * 0.01 * miPWMPeriod
                        If meLpType = LpType.LT_FS_PUMP Then
                            If Me.mbPrimary = False Then iVal = 65536 - iVal
                        End If
                        hwMod.SetSPWM(Me.miOutBDev, Me.miPWMPeriod, iVal)
                    End If

            End Select

        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    'this method limits the integral
    Friend Sub LimitIntegral(ByVal LoLim As Single)
        'in this implementation, we limit the integral to the outputs
        If LoLim > Me.mfIntegral Then mfIntegral = LoLim
    End Sub

    'this method computes the derivative term as averaged over 10 samples at
    'and time
    Private Sub ComputeDerivative()
        Dim iLpTime As Integer
        Try
            ' A sample is taken only when the counter is 0, so the first call samples at once and
            ' later samples come every third call. The ten-sample window covers thirty calls, and
            ' mfDerivative holds its last value in between.
            If miDerCnt = 0 Then
                'the derivative is the least-squares slope over the last ten samples
                mfYSum = mfYSum + mfNormErr - mfYData(miYIndex)
                mfYData(miYIndex) = mfNormErr
                miYIndex += 1
                If miYIndex > 9 Then miYIndex = 0
                ' The x positions run from 0 for the oldest sample to 9 for the newest, so each
                ' shift lowers every kept sample's x by one. Adding ten times the new value and
                ' subtracting the updated sum keeps mfXYSum equal to the sum of x times y. This
                ' only works because mfYSum is updated first.
                mfXYSum = mfXYSum + mfNormErr * 10.0 - mfYSum

                'get the time and compute the derivative
                iLpTime = moController.ControlTimerInterval \ 1000
                ' This is the least-squares slope (n*Sxy - Sx*Sy)/(n*Sxx - Sx^2) with n = 10, Sx =
                ' 45 and Sxx = 285, so the denominator is 825. 0.0242424 is 20/825, which makes
                ' the result twenty times the per-sample slope, scaled by the gain and divided by
                ' the loop time.
                mfDerivative = CSng((10 * mfXYSum - 45 * mfYSum) * 0.0242424 * mfDGain / iLpTime)
            End If

            'this forces the derivative algorithm to wait for 3 cycles before computing a derivative
            miDerCnt += 1
            If miDerCnt >= 3 Then miDerCnt = 0
        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    'this next method computes the PV slope value
    Private Sub ComputePVSlope()
        Dim iLpTime As Integer

        Try
            ' This keeps its own counter, buffer and sums, separate from the derivative's, and
            ' samples on the first call and every third call after it.
            If miPVSCnt = 0 Then
                'this routine uses the same type of algorithm as used to compute the derivative
                mfPVSYSum = mfPVSYSum + mfCurrVal - mfPVSYData(miPVSYIndex)
                mfPVSYData(miPVSYIndex) = mfCurrVal
                miPVSYIndex += 1
                If miPVSYIndex > 9 Then miPVSYIndex = 0
                mfPVSXYSum = mfPVSXYSum + mfCurrVal * 10.0 - mfPVSYSum

                iLpTime = moController.ControlTimerInterval \ 1000
                ' This is the same fit as the derivative, applied to the raw process value and
                ' without a gain, so mfPVSlope is twenty times the per-sample change of mfCurrVal
                ' divided by the loop time.
                mfPVSlope = CSng((10 * mfPVSXYSum - 45 * mfPVSYSum) * 0.0242424 / iLpTime)
            End If

            'this forces the slope algorithm to wait for 3 cycles before computing a slope
            miPVSCnt += 1
            If miPVSCnt >= 3 Then miPVSCnt = 0

        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

#End Region


#Region "   Constructors/Destructors/Overloaded Methods"


    'this is the constructor; it creates the db manager and also allocates the array
    Public Sub New(ByVal LPNum As Integer, ByVal objController As clsB310Controller)
        Dim n As Integer

        Try
            'create db interface object
            Me.moLoopCfg = New clsLpCfgDictionary
            mMutex = New Mutex

            'set objController as a pointer to the active controller object
            Me.moController = objController

            'set the loop number
            Me.miLpNumber = LPNum
            Me.meLpType = LpType.LT_NONE
            Me.meContMode = ContMode.CM_OFF
            Me.miCascadeFrom = -1
            ' Module and channel indexes start at -1, outside the 0..5 and 0..15 ranges, until
            ' configuration sets them.
            Me.miInpModule = -1
            Me.miInpDev = -1
            Me.miOutAModule = -1
            Me.miOutBModule = -1
            Me.miOutADev = -1
            Me.miOutBDev = -1
            Me.miAuxModule = -1
            Me.miAuxOutDev = -1
            Me.mbActive = False
            Me.miYIndex = 0
            Me.miDerCnt = 0
            Me.mfYSum = 0
            Me.mfXYSum = 0
            Me.mfPGain = 0
            Me.mfIGain = 0
            Me.mfDGain = 0
            Me.mfDeadBand = 0
            Me.mfNormConst = 1
            Me.mfOutputMult = 100
            Me.mfFilterValue = 0
            Me.mfAgitBoostStart = 8
            Me.mfAgitBoostInc = 0.5
            Me.mbmAmp020 = False
            Me.mdDispHiLim = 100
            Me.mdDispLoLim = 0
            Me.miDecPlaces = 1
            Me.mbCascEnable = False
            Me.mfCascLinearity = 1
            Me.miDispNum = 0
            Me.miPumpAss = 0
            Me.mdPumpFlow = 0
            Me.mdPumpTot = 0
            Me.miTrendColor = 0
            Me.mdTrendHiLim = 100
            Me.mdTrendLoLim = 0
            Me.mdABSLoLim = 0
            Me.mdABSHiLim = 100
            Me.mdDEVLoLim = 0
            Me.mdDEVHiLim = 0
            Me.mfResumeSP = 0
            Me.mbABSEnable = False
            Me.mbABSAudible = False
            Me.mbDEVEnable = False
            Me.mbDEVAudible = False
            Me.mbPrime = False
            Me.miTempPrimeDelay = 0
            Me.mbSupvShutDn = False
            Me.msSerConfigFile = ""
            Me.miSerDevicePort = 0
            Me.msSerDeviceParam = ""
            Me.mbCalPump = False
            Me.mbCalOn = False
            Me.mbCalOnLow = False
            Me.mdCalStart = "1/1/2000"
            Me.mfCalTemp = 25
            Me.mbEnableTempComp = False
            miCalibrationMode = 0
            'initialize the yValue array
            For n = 0 To 9
                mfYData(n) = 0
            Next

        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub


#End Region

End Class
