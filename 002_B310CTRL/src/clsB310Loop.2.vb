Partial Public Class clsB310Loop

#Region " Declares "
    'the same as the phosphate loop on PO4 mode

    'Private variables for CalZero and CalGain properties
        'Holds last raw input value from ISM

    ' New datalog and alarm parameters to support lab auditor
    ' These are added to allow the controller to keep track and datalog these values

    'Private variables for Loop on time and pm time feature

#End Region 'Declares

#Region " Properties "
    Public Property ABSHighLimit() As Double
        Get
            Return mdABSHiLim
        End Get
        Set(ByVal value As Double)
            mdABSHiLim = value
            ' The field and the config dictionary are both set so the saved config matches. No
            ' check is made against the matching low limit.
            moLoopCfg("ABSHigh") = value
        End Set
    End Property

    Public Property ABSLowLimit() As Double
        Get
            Return mdABSLoLim
        End Get
        Set(ByVal value As Double)
            mdABSLoLim = value
            ' The field and the config dictionary are both set. No check is made that low stays
            ' below high.
            moLoopCfg("ABSLow") = value
        End Set
    End Property

    Public Property DEVHighLimit() As Double
        Get
            Return mdDEVHiLim
        End Get
        Set(ByVal value As Double)
            mdDEVHiLim = value
            moLoopCfg("DEVHigh") = value
        End Set
    End Property

    Public Property DEVLowLimit() As Double
        Get
            Return mdDEVLoLim
        End Get
        Set(ByVal value As Double)
            mdDEVLoLim = value
            moLoopCfg("DEVLow") = value
        End Set
    End Property


    Public Property PumpCalFlowRate() As Double
        Get
            Return mdPumpFlow
        End Get
        Set(ByVal value As Double)
            mdPumpFlow = value
            ' Mirrors the field into the config key CalFlowRate; the value is not range checked.
            moLoopCfg("CalFlowRate") = value
        End Set
    End Property

    Public Property PumpTotalFlowRate() As Double
        Get
            Return mdPumpTot
        End Get
        Set(ByVal value As Double)
            mdPumpTot = value
            ' Mirrors the field into the config key TotalFlow.
            moLoopCfg("TotalFlow") = value
        End Set
    End Property

    Public ReadOnly Property RawInput() As Integer
        Get
            ' Locked so a reading is not taken while RunControl is updating the raw input.
            mMutex.WaitOne()
            RawInput = miRawInput
            mMutex.ReleaseMutex()
        End Get
    End Property

    Public Property Sensitivity() As Single
        Get
            Sensitivity = mfSensitivity
        End Get
        Set(ByVal value As Single)
            mMutex.WaitOne()
            ' Loops of type SSPH and SSDO store any value. Others are clamped to 0 to 100, so 150
            ' becomes 100 and -5 becomes 0.
            If (meLpType = LpType.LT_SSPH Or meLpType = LpType.LT_SSDO) Then
                mfSensitivity = value
            Else
                If value > 100 Then
                    mfSensitivity = 100
                ElseIf value < 0 Then
                    mfSensitivity = 0
                Else
                    mfSensitivity = value
                End If
            End If
            mMutex.ReleaseMutex()
            ' Written after the release and from the stored value, so the config holds the clamped
            ' number, not the argument.
            moLoopCfg("Sensitivity") = mfSensitivity
        End Set
    End Property
    Public Property SerialConfigFile() As String
        Get
            SerialConfigFile = msSerConfigFile
        End Get
        Set(ByVal value As String)
            msSerConfigFile = value
            ' Every assignment rebuilds the driver, even when the file name is unchanged.
            UpdateSerialDriver()
        End Set
    End Property

    Public ReadOnly Property SerialDriverStatus() As Integer
        Get
            If Not (moSerDriver Is Nothing) Then
                SerialDriverStatus = moSerDriver.Status
            Else
                ' Returns -1 when no serial driver has been created.
                SerialDriverStatus = -1
            End If
        End Get
    End Property

    Public Property ProfileEnabled() As Boolean
        Get
            Return mbProfileEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Unlike the limit setters, these profile and notify values stay in their fields only;
            ' nothing is written to moLoopCfg.
            mbProfileEnabled = value
        End Set
    End Property

    Public Property NotifyEnabled() As Boolean
        Get
            Return mbNotifyEnabled
        End Get
        Set(ByVal value As Boolean)
            mbNotifyEnabled = value
        End Set
    End Property

    Public Property SetpointProfile() As String
        Get

            Return msSetpointProfile
        End Get
        Set(ByVal value As String)
            msSetpointProfile = value

        End Set
    End Property

    Public Property CascadeProfile() As String
        Get
            Return msCascadeProfile
        End Get
        Set(ByVal value As String)
            msCascadeProfile = value
        End Set
    End Property

    Public Property LoopOnTime1() As Double
        Get
            Return mdOnTime1
        End Get
        Set(ByVal value As Double)
            mMutex.WaitOne()
            ' The field changes under the lock, and the config write happens after release.
            mdOnTime1 = value
            mMutex.ReleaseMutex()
            moLoopCfg("LoopOnTime1") = value
        End Set
    End Property

    Public Property LoopOnTime2() As Double
        Get
            Return mdOnTime2
        End Get
        Set(ByVal value As Double)
            mMutex.WaitOne()
            mdOnTime2 = value
            mMutex.ReleaseMutex()
            moLoopCfg("LoopOnTime2") = value
        End Set
    End Property

    Public Property LoopOnTime1Enable() As Boolean
        Get
            Return mbOnTime1En
        End Get
        Set(ByVal value As Boolean)
            mMutex.WaitOne()
            mbOnTime1En = value
            mMutex.ReleaseMutex()
            moLoopCfg("LoopOnTime1Enabled") = value
        End Set
    End Property

    Public Property LoopOnTime2Enable() As Boolean
        Get
            Return mbOnTime2En
        End Get
        Set(ByVal value As Boolean)
            mMutex.WaitOne()
            mbOnTime2En = value
            mMutex.ReleaseMutex()
            moLoopCfg("LoopOnTime2Enabled") = value
        End Set
    End Property

    Public Property LoopPMTime() As Int32
        Get
            Return miPMTime
        End Get
        Set(ByVal value As Int32)
            mMutex.WaitOne()
            ' Stored as given; zero or negative values are not rejected.
            miPMTime = value
            mMutex.ReleaseMutex()
            moLoopCfg("LoopPMTime") = value
        End Set
    End Property

    Public ReadOnly Property Health() As Integer
        Get
            ' getSensorHealth runs outside the mutex, so its property reads can interleave with
            ' RunControl. Only the copy into the return value is locked.
            miHealth = getSensorHealth()
            mMutex.WaitOne()
            Health = miHealth
            mMutex.ReleaseMutex()
        End Get
    End Property
#End Region

#Region " Functions "
    Private Function getSensorHealth() As Integer

        ' Start value 1 is returned by any branch that sets nothing. The Catch logs an exception
        ' part way through and returns 3.
        Dim siCurrStatus As Integer = 1
        Dim siInpMdl As Integer = InputModule
        Dim siInpDev As Integer = InputDevice
        Dim siEyemV1, siEyemV2, siEyepH1, siEyepH2, sdEyeTemp, sdEyeIdeal, sdEyeSlope As Double

        ' These property reads sit before the Try, so an exception here goes to the caller and is
        ' not logged below.
        Dim sfCurrValue As Single = CurrValue
        Dim sfModSPLo As Single = SPLowLimit
        Dim sfModSPHi As Single = SPHighLimit

        Try

            Select Case LoopType
                Case LpType.LT_DGRX
                    'Make sure we are still linked to the Redox probe.
                    If (moController(siInpMdl).ISMProbeTemplateID(siInpDev - 4) <> 1) Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3
                    Else
                        'Check probe calibration
                        Dim dEyeSlope As Double = CalSpanGain

                        'Check the calibration slope first, slope must be within +/-10% of ideal
                        If (dEyeSlope > 1.1) Then siCurrStatus = 2
                        If (dEyeSlope < 0.9) Then siCurrStatus = 2

                        'Check current ORP value
                        If (CurrValue > sfModSPHi) Then siCurrStatus = 2
                        If (CurrValue < sfModSPLo) Then siCurrStatus = 2

                        'Error if cal or signal is too far out of range
                        If (dEyeSlope > 1.2) Then siCurrStatus = 3
                        ' Checks run from warning (2) to error (3), so a later 3 overwrites an
                        ' earlier 2. A slope of 1.15 ends at 2 and a slope of 1.25 ends at 3.
                        If (dEyeSlope < 0.8) Then siCurrStatus = 3
                        If (CurrValue > 2000) Then siCurrStatus = 3
                        If (CurrValue < -2000) Then siCurrStatus = 3
                    End If
                Case LpType.LT_DGC2
                    'Make sure we are still linked to the Cl2 probe.
                    If (moController(siInpMdl).ISMProbeTemplateID(siInpDev - 4) <> 9) Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3
                    Else
                        ' A matching Cl2 probe returns 0, not the default 1, and no cal or range
                        ' checks are made.
                        siCurrStatus = 0
                    End If
                Case LpType.LT_DO
                    'Make sure we are still linked to the DO controller
                    'Or loop is in a failed state
                    If moController(siInpMdl).Active = False Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to DO Controller
                        siCurrStatus = 3

                    Else
                        'Process reading should be between SP lo and hi lims
                        If (CurrValue < SPLowLimit) Or (CurrValue > SPHighLimit) Then
                            siCurrStatus = 2
                        End If

                        'Current input reading should be between 0 and 200
                        If (CurrValue < 0.0) Or (CurrValue > 200) Then
                            siCurrStatus = 3
                        End If
                    End If
                Case LpType.LT_DGDO 'Don't need to check for cal/drift aborts here, look at ISM probe value
                    'Make sure we are still linked to the HDO probe
                    'Or loop is in a failed state

                    If (moController(siInpMdl).ISMProbeTemplateID(siInpDev - 4) <> 3) Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3

                    Else
                        'Check probe calibration
                        Dim dEyeSlope As Double

                        ' The cal slope is read with the device number unchanged, while the
                        ' template check above uses the device number less 4. Keep the two indexes
                        ' as they are.
                        dEyeSlope = moController(siInpMdl).ISMCalDOSlope(siInpDev)

                        ' The slope passes from -110 to -70. A slope of -60 sets 2 here, and -45
                        ' is raised to 3 by the later check.
                        If dEyeSlope > -70 Then 'Check max threshhold
                            siCurrStatus = 2
                        End If
                        If dEyeSlope < -110 Then 'Check min threshold
                            siCurrStatus = 2
                        End If

                        'Check current DO value
                        If (CurrValue < SPLowLimit) Or (CurrValue > SPHighLimit) Then
                            siCurrStatus = 2
                        End If

                        'Error if cal or signal is too far out of range
                        If dEyeSlope > -50 Then siCurrStatus = 3
                        If dEyeSlope < -130 Then siCurrStatus = 3
                        If (CurrValue < 0.0) Or (CurrValue > 200) Then
                            siCurrStatus = 3
                        End If
                    End If
                Case LpType.LT_PH
                    'Make sure we are still linked to the DO controller
                    'Or loop is in a failed state
                    If moController(siInpMdl).Active = False Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3
                    Else
                        'Process reading should be between SP lo and hi lims
                        If (CurrValue < SPLowLimit) Or (CurrValue > SPHighLimit) Then
                            siCurrStatus = 2
                        End If

                        'Current input reading can never be less than 2 or more than 12
                        If (CurrValue < 2.0) Or (CurrValue > 12) Then
                            ' The absolute range check comes after the setpoint check, so 3
                            ' overrides 2.
                            siCurrStatus = 3
                        End If
                    End If

                Case LpType.LT_REDOX
                    'Make sure we are still linked to the DO controller
                    'Or loop is in a failed state
                    If moController(siInpMdl).Active = False Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3
                    Else
                        'Check current ORP value
                        If (CurrValue > sfModSPHi) Then siCurrStatus = 2
                        If (CurrValue < sfModSPLo) Then siCurrStatus = 2

                        'Error if cal or signal is too far out of range
                        If (CurrValue > 2000) Then siCurrStatus = 3
                        If (CurrValue < -2000) Then siCurrStatus = 3
                    End If

                Case LpType.LT_DGPH
                    'Make sure we are still linked to the pH probe.
                    If (moController(siInpMdl).ISMProbeTemplateID(siInpDev - 4) <> 1) Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3
                    Else
                        'Check probe calibration
                        'Get the last calibration data from the ISM
                        siEyemV1 = moController(siInpMdl).ISMCalmV1(siInpDev)
                        siEyemV2 = moController(siInpMdl).ISMCalmV2(siInpDev)
                        siEyepH1 = moController(siInpMdl).ISMCalpH1(siInpDev)
                        siEyepH2 = moController(siInpMdl).ISMCalpH2(siInpDev)
                        ' If both cal pH points are equal, the slope divides by zero. A mV
                        ' difference gives an infinite slope and status 3, and 0/0 gives NaN,
                        ' which fails every slope comparison.
                        sdEyeTemp = moController(siInpMdl).ISMCalTemp(siInpDev)

                        'Calculate the actual from the calibration
                        sdEyeSlope = (siEyemV2 - siEyemV1) / (siEyepH2 - siEyepH1)

                        'Calculate the expected from the temperature
                        sdEyeIdeal = 54.2 + 0.1984 * (sdEyeTemp)

                        'Check the calibration slope first
                        If (sdEyeSlope * -1) < sdEyeIdeal * 0.9 Then siCurrStatus = 2
                        ' The slope is negated because mV falls as pH rises. At 25 degrees the
                        ' ideal is 54.2 + 4.96 = 59.16, so 53.24 to 65.08 passes and outside 47.33
                        ' to 70.99 gives 3.
                        If (sdEyeSlope * -1) > sdEyeIdeal * 1.1 Then siCurrStatus = 2

                        'Check current pH value
                        If (CurrValue > sfModSPHi) Then siCurrStatus = 2
                        If (CurrValue < sfModSPLo) Then siCurrStatus = 2

                        'Error if cal or signal is too far out of range
                        If (sdEyeSlope * -1) < sdEyeIdeal * 0.8 Then siCurrStatus = 3
                        If (sdEyeSlope * -1) > sdEyeIdeal * 1.2 Then siCurrStatus = 3
                        If (CurrValue > 12) Then siCurrStatus = 3
                        If (CurrValue < 2) Then siCurrStatus = 3
                    End If

                Case LpType.LT_SSDO 'Added to populate colored status icons
                    'Make sure we are still linked to the DO controller
                    'Or loop is in a failed state
                    'Check DO Controller readings once its health status icon has code to detect sensor issues
                    If moController(siInpMdl).Active = False Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to DO Controller
                        siCurrStatus = 3
                    Else
                        'Process reading should be between SP lo and hi lims
                        If (CurrValue < SPLowLimit) Or (CurrValue > SPHighLimit) Then
                            siCurrStatus = 2
                        End If

                        If (CurrValue < 0.0) Or (CurrValue > 200) Then
                            siCurrStatus = 3
                        End If
                        'check sensor abort register...
                        If moController(siInpMdl).ISMProbeCalData(siInpDev, 14) <> 0 Then   'Any non zero value indicates a problem
                            siCurrStatus = 3
                        End If

                    End If

                Case LpType.LT_MTSCALE
                    'Make sure we are still linked to the Level Sensor and controller
                    'Or loop is in a failed state
                    If Active = False Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3
                    Else

                        Dim s_vesselsize As Single = moController.VesselSize

                        ' The accepted range scales with vessel size. Size 10 accepts -1 to 20.
                        ' The ElseIf lets the out-of-range 3 win over the setpoint 2.
                        If (CurrValue < (-0.1 * s_vesselsize) Or CurrValue > (2 * s_vesselsize)) Then
                            ''arbitrary values for now. 
                            siCurrStatus = 3
                        ElseIf (CurrValue < SPLowLimit) Or (CurrValue > SPHighLimit) Then
                            'Process reading should be between SP lo and hi lims
                            siCurrStatus = 2

                        End If
                      
                    End If

                Case LpType.LT_TEMP
                    'Make sure we are still linked to the Level Sensor and controller
                    'Or loop is in a failed state
                    If moController(siInpMdl).Active = False Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3
                    Else
                        'Make sure temp is in range
                        If (CurrValue < 0) Or (CurrValue > 100) Then
                           ' The 0 to 100 range is tested first, so a reading outside it gives 3
                           ' even when the setpoint limits would give 2.
                           siCurrStatus = 3
                        ElseIf (CurrValue < SPLowLimit) Or (CurrValue > SPHighLimit) Then
                            'Process reading should be between SP lo and hi lims
                            siCurrStatus = 2

                        End If

                    End If

                Case LpType.LT_AGIT
                    'Make sure we are still linked to the Agitator Failure Input and controller
                    'Or loop is in a failed state
                    If Active = False Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3
                    Else
                        ' Uses a fixed module and input rather than siInpMdl and siInpDev. A set
                        ' bit gives 1 and a clear bit gives 3.
                        If (moController(4).RawInput(4) And 4) <> 0 Then
                            siCurrStatus = 1
                        Else
                            siCurrStatus = 3
                        End If

                    End If

                Case LpType.LT_SSPH
                    If moController(8).Active = False Or AlarmStatus = AlarmSource.AL_CMFAIL _
                        Or AlarmStatus = AlarmSource.AL_INFAIL Or AlarmStatus = AlarmSource.AL_OUTFAIL Then

                        'Yellow - Unable to communicate to Setpoint Model
                        siCurrStatus = 3
                    Else
                        If moController(8).Active = False Then
                            siCurrStatus = 3
                        ElseIf sfCurrValue < sfModSPLo Or sfCurrValue > sfModSPHi Then
                            siCurrStatus = 2

                        Else
                            siCurrStatus = 1
                        End If
                    End If

                Case Else   'All other loops return green for status
                    ' Loop types not listed always report 0.
                    siCurrStatus = 0
            End Select


        Catch ex As Exception
            siCurrStatus = 3
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

        Return siCurrStatus

    End Function

    Public Sub SetZero(ZeroStd As Single)
        'Verifies that cal is enabled for this loop, locks the mutex and sets the 
        'CalZero to the standard passed in.  It also remembers the current raw 
        'input value and stores it as the input offset.

        Try
            ' With calibration disabled, the zero and offset keep their old values silently.
            If mbEnableCal = True Then
                mMutex.WaitOne()
                mfCalZero = ZeroStd
                ' Stores the raw reading at the zero standard as the offset. Run SetZero before
                ' SetSpan, because SetSpan divides by the distance from this offset.
                miInputOffset = miRawInput
                mMutex.ReleaseMutex()
            End If
        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If

            mMutex.ReleaseMutex()
        End Try

    End Sub

    Public Sub SetSpan(Span As Single)
        'Verifies that cal is enabled for this loop, locks the mutex and sets the
        'CalGain equal to (Span - CalZero)/(CurrentInput - InputOffset).

        Try
            ' With calibration disabled, nothing is changed and no error is raised.
            If mbEnableCal = True Then
                mMutex.WaitOne()
                ' When the raw input still equals the offset, the gain is left unchanged rather
                ' than divided by zero. With zero 0, offset 1000 and span 100 at raw 3000, the
                ' gain is 100 / 2000 = 0.05.
                If (miRawInput <> miInputOffset) Then
                    If (meLpType = LpType.LT_ANALOG) Then 'Need to account for the conbtrol param for on time modulation
                        ' Analog loops also divide by mfOnMdScale, so their gain is 0.05 /
                        ' mfOnMdScale in the example above.
                        mfCalGain = ((Span - mfCalZero) / (miRawInput - miInputOffset) / mfOnMdScale)
                    Else
                        mfCalGain = ((Span - mfCalZero) / (miRawInput - miInputOffset))
                    End If
                End If
                mMutex.ReleaseMutex()
            End If
        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If

            mMutex.ReleaseMutex()
        End Try

    End Sub

    Public Sub SetFactoryDefaults()
        ' Set the control parameters in the moLoopCfg dictionary to their factory values

        ChangeConfigItem("SetpointLowLimit", FactorySPLowLim)
        ' Only these seven keys are reset. Alarm limits, sensitivity, pump and on-time settings
        ' keep their current values.
        ChangeConfigItem("SetpointHighLimit", FactorySPHighLim)
        ChangeConfigItem("PGain", FactoryPGain)
        ChangeConfigItem("IGain", FactoryIGain)
        ChangeConfigItem("DGain", FactoryDGain)
        ChangeConfigItem("DeadBand", FactoryDeadBand)
        ChangeConfigItem("NormConst", FactoryNormConst)

    End Sub

    Private Function CalcDOTCompRatio(ByVal MeasTemp As Single) As Single
        Dim sfLocalTemp As Single
        Dim SfDOTCompRatio As Single

        ' The polynomial is taken about 25 degrees, so at 25 the ratio is exactly 1.
        sfLocalTemp = MeasTemp - 25.0

        ' Written in nested form so each power of the offset takes one multiply and add.
        SfDOTCompRatio = ((((-5.1546E-12 * sfLocalTemp - 3.2246E-10) * sfLocalTemp + 7.8504E-07) * sfLocalTemp _
                            + 0.00022807) * sfLocalTemp + 0.024974) * sfLocalTemp + 1

        Return SfDOTCompRatio

    End Function

    Private Function CalcWaterVaporPres(ByVal MeasTemp As Single) As Single
        Dim sfLocalOperand As Single
        Dim sfLocalFactor As Single
        Dim sfWaterVaporPres As Single

        ' At 25 degrees: 1730.6 / 258.4 = 6.697, and 8.0713 - 6.697 = 1.374.
        sfLocalOperand = 8.0713 - 1730.6 / (233.4 + MeasTemp)
        sfLocalFactor = 10 ^ sfLocalOperand

        ' Continuing at 25 degrees: 10 ^ 1.374 = 23.66, and times 1.333 the result is about 31.5.
        sfWaterVaporPres = 1.333 * sfLocalFactor

        Return sfWaterVaporPres

    End Function

    Friend Sub RunControl()
        'check active flag
        'Lock the mutex
        'If system logging level permits then log that control loop is running
        'Call CalcSetpoint()
        'Call ScaleInput()
        'Call Control()
        'Call TranslateOutputs()
        'Call SendOutputs()
        'Call ProcessAlarms()
        'Release the mutex

        Try
            ' The active flag is tested before the lock, so an inactive loop never waits on the
            ' mutex.
            If (mbActive = False) Then Exit Sub

            ' The whole cycle holds the mutex, so setters that lock wait until alarms finish and
            ' never see a half-run step.
            mMutex.WaitOne()

            ' Debug logging is skipped when no logger exists; the control steps still run.
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run CalcSetpoint")
            End If

            ' Order matters: the setpoint and scaled input must exist before Control, outputs are
            ' translated before they are sent, and alarms see this cycle's results.
            CalcSetpoint()  'pkgCalcSP

            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run ScaleInput")
            End If

            ScaleInput() 'pkgScaleInput

            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run Control")
            End If

            Control()  'pkgPidCtrl

            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run TranslateOutputs")
            End If

            TranslateOutputs() 'pkgResponse

            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run SendOutputs")
            End If

            SendOutputs()  'pkgOutputSend

            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Run ProcessAlarms")
            End If

            ProcessAlarms() 'pkgRunAlarms

            mMutex.ReleaseMutex()

        Catch ex As Exception
            If (ActivityLog.Logger IsNot Nothing) Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If

            mMutex.ReleaseMutex()
        End Try

    End Sub
#End Region 'Functions

End Class
