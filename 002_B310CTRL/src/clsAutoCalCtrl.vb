''' <summary>
''' Called once per main-loop pass. The controller's AutoCalState selects the phase: 1, 2, 3, 5 and
''' 6 run; 0 is idle; 7 or above means finished or failed. Setpoints of loops 13 to 17 are saved
''' when a run starts and restored when it ends.
''' </summary>
Public Class clsAutoCalCtrl
    ' Class to control the AutoCal state machine

    Private moController As clsB310Controller

    Private calFactor As Single
    ''' <summary>
    ''' Each slot holds the loop number of a D/O loop being calibrated, or -1 when the slot is
    ''' unused.
    ''' </summary>
    Private DOLoops(3) As Integer
    ''' <summary>
    ''' Per-slot failure code: 0 is a pass, 11 a bad zero, 13 a bad span. setErrorResult packs these
    ''' into one state value.
    ''' </summary>
    Private calFail(3) As Integer
    Private calZeroMode As String
    Private cal100Mode As String
    ''' <summary>
    ''' Counts RunAutoCal calls since the phase began. The limits read it as seconds, so 10 * 60 is
    ''' ten minutes and 10800 is three hours.
    ''' </summary>
    Private phaseTime As Long
    ''' <summary>
    ''' Agitation and temperature errors from the last five-minute check in phase 2. They are seeded
    ''' at 1000 and 100 so the first check cannot trip.
    ''' </summary>
    Private agitErr As Single
    Private tempErr As Single

    ''' <summary>
    ''' State seen on the previous call. Comparing it with the current state detects the start and
    ''' end of a run.
    ''' </summary>
    Private prevCalState As Integer
    ''' <summary>
    ''' Published through AutoCalAllStable. It holds the phase number plus marker values (16, 32,
    ''' 48, 256 and up) for the branch taken on this call.
    ''' </summary>
    Private calStable As Integer

    Public Sub New(ctrllr As clsB310Controller)

        moController = ctrllr
        phaseTime = 0
        prevCalState = 0
        calStable = 0
        If ActivityLog.Logger IsNot Nothing Then
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, _
                                        clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                        "AutoCalCtrl class created")
        End If
    End Sub

    ''' <summary>
    ''' Returns the state read at the start of the last RunAutoCal call, not any new state that call
    ''' wrote.
    ''' </summary>
    Public Function GetCalState() As Integer

        Return prevCalState
    End Function

    Public Function GetCalPhaseTime() As Long

        Return phaseTime
    End Function

    Public Sub RunAutoCal()
        ' This subroutine is run every iteration of the main loop in the main controller.
        ' It checks the state of the AutoCal state machine.  If the state machine is
        ' running, it decides whether to remain in the current phase or jump to the
        ' next, logs data if appropriate, and sets loop or module setpoints.

        Dim ctrlstate As Integer
        Dim ctrlLoop As Integer

        Try
            ' Check state of the state machine
            ctrlstate = moController.AutoCalState

            ' Error codes from setErrorResult are 7 or at least 1048576, and state 8 marks an
            ' unstable loop, so all of them land here and end the run.
            If (ctrlstate = clsB310Controller.CalState.CAL_IDLE) Or (ctrlstate >= clsB310Controller.CalState.CAL_DONE) Then
                ' AutoCal is inactive or is complete or error - make sure all loops on control
                If (prevCalState >= clsB310Controller.CalState.CAL_POLARIZE) And (prevCalState <= clsB310Controller.CalState.CAL_100) Then
                    ' If previous state was running, restore loops to pre-calibration setpoint
                    For ctrlLoop = 13 To 17
                        moController.Loops(ctrlLoop).restoreSavedSP()
                    Next ctrlLoop
                End If

                ' Save previous state
                prevCalState = ctrlstate
                ' calStable is cleared only when idle, so a finished or failed run leaves its last
                ' code visible.
                If ctrlstate = clsB310Controller.CalState.CAL_IDLE Then
                    calStable = 0
                    moController.AutoCalAllStable = calStable
                End If

                ' Clear fail status and phase time
                For ctrlLoop = 0 To 3
                    calFail(ctrlLoop) = 0
                Next ctrlLoop
                phaseTime = 0
            Else
                ' We are running
                If (prevCalState = clsB310Controller.CalState.CAL_IDLE) Or (prevCalState >= clsB310Controller.CalState.CAL_DONE) Then
                    ' Previous state was OFF - save current setpoints
                    For ctrlLoop = 13 To 17
                        moController.Loops(ctrlLoop).saveCurrentSP()
                    Next ctrlLoop
                    ' A run that resumes at a later state keeps its existing phase time.
                    If ctrlstate = clsB310Controller.CalState.CAL_POLARIZE Then
                        phaseTime = 0
                    End If
                End If

                ' Save previous state
                prevCalState = ctrlstate
                ' Incremented before the phase checks, so the first pass of a phase sees 1.
                phaseTime += 1

                Dim runPhase As Boolean
                Dim P1 As Single
                Dim P2 As Single
                Dim ctrlModule As Integer
                Dim ctrlDevice As Integer

                For ctrlLoop = 0 To 3
                    ' Rebuilt every call, so a change to AutoCalLpNum or to a loop type takes
                    ' effect at once.
                    DOLoops(ctrlLoop) = -1
                Next ctrlLoop
                calZeroMode = moController.AutoCalZeroMode
                cal100Mode = moController.AutoCal100Mode
                ctrlLoop = moController.AutoCalLpNum
                ' Loop number 32 selects every D/O-type loop among loops 2 to 5, with slot n
                ' holding loop n + 2. Any other value calibrates that one loop in slot 0.
                If ctrlLoop = 32 Then
                    For controlLoop = 0 To 3
                        Select Case moController.Loops(controlLoop + 2).LoopType
                            Case clsB310Loop.LpType.LT_DO, clsB310Loop.LpType.LT_DGDO, clsB310Loop.LpType.LT_SSDO
                                DOLoops(controlLoop) = controlLoop + 2
                        End Select
                    Next
                Else
                    DOLoops(0) = ctrlLoop
                End If

                runPhase = False

                ' Case statement to run the phases
                Select Case ctrlstate
                    Case clsB310Controller.CalState.CAL_POLARIZE
                        ' First phase - set pump speed to polarize setpoints, monitor for
                        ' stability.  Time out as appropriate.
                        ' Set flag to say pumps are polarizing setpoints.  This will lock all
                        ' the pump loops to auto mode
                        calStable = 1

                        ' Polarizing is needed only when a non-SSDO D/O loop is present. With
                        ' none, the phase ends on its first pass.
                        For controlLoop = 0 To 3
                            If Not (DOLoops(controlLoop) = -1 OrElse _
                                    moController.Loops(DOLoops(controlLoop)).LoopType = _
                                    clsB310Loop.LpType.LT_SSDO) Then
                                runPhase = True
                            End If
                        Next controlLoop

                        If runPhase Then
                            calStable += 16
                        End If

                        If (runPhase = False) OrElse (phaseTime >= moController.AutoCalPolMins * 60) Then
                            phaseTime = 0
                            ' Seeds the phase 2 oscillation baseline; see agitErr and tempErr.
                            agitErr = 1000
                            tempErr = 100
                            moController.AutoCalState = clsB310Controller.CalState.CAL_STABLE
                            moController.SignalControlCfgChanged()
                        End If

                        ' Set flag to say all pump and agitator setpoints are polarized
                        moController.AutoCalAllStable = calStable

                    Case clsB310Controller.CalState.CAL_STABLE
                        ' Second phase - set up PID pump speed and run D/O sensor cals.
                        calStable = 2

                        ' Settling of loops 0 and 1 is waited for only when the span is taken in
                        ' the vessel. Otherwise phase 2 passes straight to phase 3.
                        If cal100Mode <> "InVessel" Then
                            ' Set up PID speed parameters and start pump.  Error param 0, 1 and PID 0, 1 in real code.
                            ' For lab code, do it all in phase 0

                            phaseTime = 0
                            moController.AutoCalState = clsB310Controller.CalState.CAL_ZEROWAIT
                            moController.SignalControlCfgChanged()

                            calStable += 16
                            ' Set flag to say all pump and agitator setpoints are stable
                            moController.AutoCalAllStable = calStable
                            Exit Select
                        End If

                        ctrlLoop = 1
                        ctrlModule = 0
                        ' The loop 1 error must be under 0.2 and the loop 0 error under 4 (0.04 *
                        ' 100) before the zero phase starts.
                        P1 = moController.Loops(ctrlLoop).SetPoint - moController.Loops(ctrlLoop).CurrValue
                        P2 = moController.Loops(ctrlModule).SetPoint - moController.Loops(ctrlModule).CurrValue
                        If (Math.Abs(P1) < 0.2) And (Math.Abs(P2) < 0.04 * 100.0) Then
                            phaseTime = 0
                            moController.AutoCalState = clsB310Controller.CalState.CAL_ZEROWAIT
                            moController.SignalControlCfgChanged()

                            calStable += 32
                            ' Set flag to say all pump and agitator setpoints are stable
                            moController.AutoCalAllStable = calStable
                            Exit Select
                        End If

                        ' Every 300 ticks the errors are compared with the previous check. Growth
                        ' beyond the bands above ends the run in state 8.
                        If (phaseTime Mod (5 * 60)) = 0 Then
                            ' Oscillating loop stop condition - every 5 minutes;
                            ' if change in Agit speed or Temp is > previous change (agitErr|tempErr),
                            ' assume control is not stable
                            If (Math.Abs(P2) > agitErr + 0.04 * 100.0) OrElse (Math.Abs(P1) > tempErr + 0.2) Then
                                phaseTime = 0
                                moController.AutoCalState = 8
                                moController.SignalControlCfgChanged()

                                calStable += 48
                                ' Set flag to say all pump and agitator setpoints are stable
                                moController.AutoCalAllStable = calStable
                                Exit Select
                            End If
                            ' This check's errors become the baseline for the next one.
                            tempErr = Math.Abs(P1)
                            agitErr = Math.Abs(P2)
                        End If

                        ' Set flag to say all pump and agitator setpoints are stable
                        moController.AutoCalAllStable = calStable

                    Case clsB310Controller.CalState.CAL_ZEROWAIT
                        ' N2 zero: wait at least ten minutes, then until every D/O reading has
                        ' settled, then take the zero. After three hours the zero is taken anyway.
                        If calZeroMode = "N2" Then
                            calStable = 3
                            calFail(0) = 0
                            calFail(1) = 0
                            calFail(2) = 0
                            calFail(3) = 0

                            runPhase = True
                            If phaseTime < 10 * 60 Then
                                moController.AutoCalAllStable = calStable
                                Exit Select
                            End If

                            For controlLoop = 0 To 3
                                If DOLoops(controlLoop) <> -1 Then
                                    ' Get sensor stop modes from control file.  If none exists, set
                                    ' defaults and write to file
                                    calFactor = moController.Loops(DOLoops(controlLoop)).AgitBoostInc
                                    If calFactor = 0F Then
                                        calFactor = 0.03 ' % / min
                                        moController.Loops(DOLoops(controlLoop)).AgitBoostInc = calFactor
                                    End If

                                    ' Loop while the slope / min is above the selected value
                                    If Math.Abs(moController.Loops(DOLoops(controlLoop)).PVSlope) > calFactor Then
                                        calStable += 16
                                        runPhase = False
                                    Else

                                        Select Case moController.Loops(DOLoops(controlLoop)).LoopType

                                            Case clsB310Loop.LpType.LT_DGDO
                                                ' Divided by 1000, the raw value is in the units of
                                                ' the 3 limit that doZeroPointCal also applies, so a
                                                ' loop held back here would fail the zero there.
                                                If Math.Abs(moController.Loops(DOLoops(controlLoop)).RawInput / 1000.0F) > 3 Then 'microstep
                                                    ' Cal error - more than 3 (**Pts) off zero
                                                    runPhase = False
                                                    calStable += 32
                                                End If
                                            Case clsB310Loop.LpType.LT_SSDO
                                                ctrlModule = moController.Loops(DOLoops(controlLoop)).InputModule
                                                ctrlDevice = moController.Loops(DOLoops(controlLoop)).InputDevice
                                                Dim caltype As Integer = moController(ctrlModule).ISMProbeCalData(ctrlDevice, 13)
                                                ' Column 13 of the probe cal data holds the cal
                                                ' type. do100PointCal writes 3 there after an N2
                                                ' zero.
                                                If caltype = 3 Then ' cal type 3 is "N2 flush" cal
                                                    ' This is SSDO and we have not run phase 3 cal
                                                    runPhase = False
                                                End If
                                        End Select
                                    End If
                                End If
                            Next controlLoop

                            If runPhase Then
                                ' Run the zero point cal
                                calStable += 48
                                ' doZeroPointCal sets calFail for bad loops. One good loop is
                                ' enough to go on to the span phase.
                                doZeroPointCal()
                                For controlLoop = 0 To 3
                                    If (calFail(controlLoop) = 0) And _
                                       (DOLoops(controlLoop) <> -1) Then
                                        phaseTime = 0
                                        moController.AutoCalState = clsB310Controller.CalState.CAL_100WAIT
                                        moController.SignalControlCfgChanged()
                                        calStable += 256
                                        ' Set flag to say all pump and agitator setpoints are stable
                                        moController.AutoCalAllStable = calStable
                                        Exit Select
                                    End If
                                Next controlLoop

                                ' If we get here all offsets were bad
                                phaseTime = 0
                                ' Every used slot failed, so the run ends with the packed failure
                                ' code.
                                setErrorResult()
                                moController.SignalControlCfgChanged() 'to update PC that status has changed 
                                calStable += 512
                                ' Set flag to say all pump and agitator setpoints are stable
                                moController.AutoCalAllStable = calStable
                                Exit Select
                            End If

                            ' After 10800 ticks the zero is taken even though readings have not
                            ' settled.
                            If phaseTime > 10800 Then
                                ' Run the zero point cal
                                calStable += 64
                                doZeroPointCal()
                                For controlLoop = 0 To 3
                                    If (calFail(controlLoop) = 0) And (DOLoops(controlLoop) <> -1) Then
                                        phaseTime = 0
                                        moController.AutoCalState = clsB310Controller.CalState.CAL_100WAIT
                                        moController.SignalControlCfgChanged()
                                        calStable += 768
                                        ' Set flag to say all pump and agitator setpoints are stable
                                        moController.AutoCalAllStable = calStable
                                        Exit Select
                                    End If
                                Next controlLoop

                                ' If we get here all offsets were bad
                                phaseTime = 0
                                setErrorResult()
                                moController.SignalControlCfgChanged()
                                'to update PC that status has changed 
                                calStable += 1024
                                ' Set flag to say all pump and agitator setpoints are stable
                                moController.AutoCalAllStable = calStable
                                Exit Select
                            End If

                        Else
                            ' AutoCalZeroMode is NOT "N2" - set all offsets to zero                       
                            For controlLoop = 0 To 3
                                ' Only plain D/O loops get a zero offset here. D/G and SSDO probe
                                ' calibration data is left unchanged.
                                If (DOLoops(controlLoop) <> -1) AndAlso _
                                   (moController.Loops(DOLoops(controlLoop)).LoopType = clsB310Loop.LpType.LT_DO) Then
                                    moController.Loops(DOLoops(controlLoop)).InputOffset = 0
                                    moController.Loops(DOLoops(controlLoop)).ZeroStandard = 0
                                End If
                            Next controlLoop
                            phaseTime = 0
                            moController.AutoCalState = clsB310Controller.CalState.CAL_100WAIT
                            moController.SignalControlCfgChanged()
                            calStable += 80
                            ' Set flag to say all pump and agitator setpoints are stable
                            moController.AutoCalAllStable = calStable
                            Exit Select

                        End If
                        ' Set flag to say all pump and agitator setpoints are stable
                        moController.AutoCalAllStable = calStable

                    Case clsB310Controller.CalState.CAL_100WAIT
                        ' Only wait for slope with D/O cal
                        calStable = 5
                        ' Same wait rule as the N2 zero: ten minutes first, then settled readings,
                        ' with a three-hour limit.
                        runPhase = True
                        If phaseTime < 10 * 60 Then
                            moController.AutoCalAllStable = calStable
                            Exit Select
                        End If

                        For controlLoop = 0 To 3
                            If DOLoops(controlLoop) <> -1 Then
                                ' Get sensor stop modes from control file.  If none exists, set
                                ' defaults and write to file
                                calFactor = moController.Loops(DOLoops(controlLoop)).OnModeScale
                                If calFactor = 0F Then
                                    calFactor = 0.3 ' % of saturation / min
                                    moController.Loops(DOLoops(controlLoop)).OnModeScale = calFactor
                                End If

                                ' Wait for Slope / min < selected value
                                If Math.Abs(moController.Loops(DOLoops(controlLoop)).PVSlope) > calFactor Then
                                    runPhase = False
                                    calStable += 16
                                Else

                                    Select Case moController.Loops(DOLoops(controlLoop)).LoopType
                                        ' Being really careful for now.
                                        Case clsB310Loop.LpType.LT_SSDO
                                            ctrlModule = moController.Loops(DOLoops(controlLoop)).InputModule
                                            ctrlDevice = moController.Loops(DOLoops(controlLoop)).InputDevice

                                            Dim caltype As Integer = moController(ctrlModule).ISMProbeCalData(ctrlDevice, 13)
                                            If caltype = 3 Then ' cal type 3 is "N2 flush" cal
                                                runPhase = False
                                                calStable += 32
                                            End If

                                        Case clsB310Loop.LpType.LT_DGDO
                                            ' A D/G reading below 10 after dividing by 1000 has
                                            ' not moved far enough from zero to give a span.
                                            ' do100PointCal applies the same limit.
                                            If Math.Abs(moController.Loops(DOLoops(controlLoop)).RawInput / 1000.0F) _
                                               < 10 Then
                                                ' Not enough step change
                                                runPhase = False
                                                calStable += 48
                                            End If
                                        Case Else

                                    End Select
                                End If
                            End If
                        Next controlLoop

                        ' Once three hours have passed, the span is taken even if readings never
                        ' settle.
                        If runPhase OrElse phaseTime > 10800 Then
                            ' Run the 100 point cal here
                            calStable += 256
                            initiateCal100()
                            phaseTime = 0
                            moController.AutoCalState = clsB310Controller.CalState.CAL_100
                            moController.SignalControlCfgChanged()
                        End If
                        ' Set flag to say all pump and agitator setpoints are stable
                        moController.AutoCalAllStable = calStable

                    Case clsB310Controller.CalState.CAL_100
                        ' Force Phase 6 to take a minute only
                        calStable = 6
                        ' After 60 ticks the span is taken and setErrorResult sets the state to 7
                        ' or a failure code. That state ends the run on the next call.
                        If phaseTime > 60 Then
                            calStable += 16
                            do100PointCal()
                            setErrorResult()
                            moController.SignalControlCfgChanged()
                            phaseTime = 0
                        End If
                        ' Set flag to say all pump and agitator setpoints are stable
                        moController.AutoCalAllStable = calStable
                End Select
            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed. The state is left as it was, so the next call
            ' retries the same phase.
            If ActivityLog.Logger IsNot Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, _
                                            clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                            ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Records the zero for each used slot. A D/G reading more than 3 off zero fails with code 11.
    ''' </summary>
    Private Sub doZeroPointCal()
        For loopnum As Integer = 0 To 3
            If DOLoops(loopnum) <> -1 Then
                Dim ctrlModule As Integer = moController.Loops(DOLoops(loopnum)).InputModule
                Dim ctrlDevice As Integer = moController.Loops(DOLoops(loopnum)).InputDevice
                Select Case moController.Loops(DOLoops(loopnum)).LoopType
                    Case clsB310Loop.LpType.LT_DO
                        ' Save D/O input reading as current raw value
                        Dim zero As Integer = moController.Loops(DOLoops(loopnum)).RawInput
                        ' The offset is the raw count at zero oxygen. The span gain later divides
                        ' by the raw value minus this offset.
                        moController.Loops(DOLoops(loopnum)).InputOffset = zero
                        moController.Loops(DOLoops(loopnum)).ZeroStandard = 0
                        calStable += 4096

                    Case clsB310Loop.LpType.LT_DGDO
                        ' Save D/G input reading as current Pt. A offset
                        Dim measVol As Single = moController.Loops(DOLoops(loopnum)).RawInput
                        measVol = measVol / 1000.0 + 0.0
                        If Math.Abs(measVol) > 3 Then
                            ' Cal error - more than 3 (**Pts) off zero
                            calFail(loopnum) = clsB310Controller.CalState.CAL_ERR_ZERO
                            calStable += 8192
                        Else
                            ' D/G rows are indexed by device number minus 4, so the device must be
                            ' at least 4. The array is edited and then assigned back to the
                            ' property.
                            Dim IFA_Arr As Double(,) = moController(ctrlModule).ISMProbeCalData
                            IFA_Arr(ctrlDevice - 4, 0) = measVol * 1000.0F
                            ' Column 4 records loop 1's current value at the zero, and column 5
                            ' the time as an OLE Automation date.
                            IFA_Arr(ctrlDevice - 4, 4) = moController.Loops(1).CurrValue
                            IFA_Arr(ctrlDevice - 4, 5) = System.DateTime.Now.ToOADate
                            moController(ctrlModule).ISMProbeCalData = IFA_Arr
                            moController.Loops(DOLoops(loopnum)).ZeroStandard = 0
                            calStable += 12288
                        End If
                    Case clsB310Loop.LpType.LT_SSDO
                        ' SSDO phases are only staged here. do100PointCal range-checks and stores
                        ' them, then sets them back to zero.
                        moController.OptoDOPhi0Cor(ctrlDevice) = moController(ctrlModule).ODOPhiTb(ctrlDevice)
                        moController.OptoDOPhi0Ref(ctrlDevice) = moController(ctrlModule).ODOPhiTref(ctrlDevice)
                        calStable += 16384
                End Select
            End If
        Next loopnum
    End Sub

    Private Sub initiateCal100()
        Dim loopnum As Integer
        For loopnum = 0 To 3
            If DOLoops(loopnum) <> -1 Then
            End If
        Next loopnum
    End Sub

    ''' <summary>
    ''' Records the span for each used slot and sets calFail to 13 on a bad span.
    ''' </summary>
    Private Sub do100PointCal()
        For loopnum As Integer = 0 To 3
            If DOLoops(loopnum) <> -1 Then
                Dim ctrlModule As Integer = moController.Loops(DOLoops(loopnum)).InputModule
                Dim ctrlDevice As Integer = moController.Loops(DOLoops(loopnum)).InputDevice
                Dim temp As Single
                Dim measVol As Single
                Dim measVolGain As Single
                Dim measPres As Single
                Dim measTemp As Single
                Dim delta As Double
                Dim saveOT As Double
                Select Case moController.Loops(DOLoops(loopnum)).LoopType
                    Case clsB310Loop.LpType.LT_DO
                        ' Save D/O span, adjust span gain based on current gain, span, and 100%
                        calStable += 4096
                        Dim raw As Single = moController.Loops(DOLoops(loopnum)).RawInput
                        Dim sp As Single = 100
                        Dim delraw As Single = raw - moController.Loops(DOLoops(loopnum)).InputOffset
                        ' Fewer than 15000 counts between zero and span is too small. Example: raw
                        ' 40000 with offset 5000 gives delraw 35000 and a gain of (100 - 0) /
                        ' 35000, about 0.00286 per count.
                        If Math.Abs(delraw) < 15000 Then
                            calFail(loopnum) = clsB310Controller.CalState.CAL_ERR_100
                            Exit Select
                        End If
                        moController.Loops(DOLoops(loopnum)).CalSpanGain = (sp - moController.Loops(DOLoops(loopnum)).ZeroStandard) / delraw
                    Case clsB310Loop.LpType.LT_DGDO
                        calStable += 8192
                        ' Save D/G span, adjust span gain based on measured and Pt. A offset
                        measVol = moController.Loops(DOLoops(loopnum)).RawInput / 1000.0
                        ' The reading must differ from the stored zero and exceed 10 after
                        ' dividing by 1000, the same limit phase 5 waits for.
                        If (measVol * 1000.0F <> moController(ctrlModule).ISMCalpAOffset(ctrlDevice)) And (Math.Abs(measVol) > 10) Then
                            'calibrate
                            measTemp = moController(ctrlModule).ISMCalTemp(ctrlDevice)
                            ' At 25 °C calcWaterVaporPres returns about 31.5, so delta is divided
                            ' by about 1013 - 31.5 = 981.5.
                            temp = calcWaterVaporPres(measTemp)
                            delta = measVol * 1000.0 - moController(ctrlModule).ISMCalpAOffset(ctrlDevice)
                            measPres = 1.0 ' is in mv

                            measVolGain = delta / measPres / (1013 - temp) * 0.9813317422434368

                            Dim IFA_Arr As Double(,) = moController(ctrlModule).ISMProbeCalData

                            ' Column 1 of the D/G row holds the span gain; column 0 keeps the zero
                            ' from doZeroPointCal.
                            IFA_Arr(ctrlDevice - 4, 1) = measVolGain
                            IFA_Arr(ctrlDevice - 4, 5) = System.DateTime.Now.ToOADate

                            moController(ctrlModule).ISMProbeCalData = IFA_Arr
                            moController.Loops(DOLoops(loopnum)).ZeroStandard = 0

                        Else

                            'bad calibration
                            calStable += 12288
                            calFail(loopnum) = clsB310Controller.CalState.CAL_ERR_100
                            Exit Select
                        End If
                    Case clsB310Loop.LpType.LT_SSDO
                        ' Save N2 ODO last phi0 and phi0ref
                        If moController.AutoCalZeroMode = "N2" Then
                            calStable += 16384
                            ' Cal error if the N2 gives low amplitude and temp corrected
                            ' phi0cor or phirefcor are out of range
                            Dim phi0cor As Double = moController.OptoDOPhi0Cor(ctrlDevice)
                            Dim phiref0cor As Double = moController.OptoDOPhi0Ref(ctrlDevice)
                            ' most plausible range of original out of the box phi0cor = 50 - 65 !
                            If phi0cor < 50 Or phi0cor > 65 Or phiref0cor < 50 Or phiref0cor > 65 Then
                                ' error if phases are out of normal range
                                calFail(loopnum) = clsB310Controller.CalState.CAL_ERR_100

                            ElseIf (moController(ctrlModule).ODOPhiTb(ctrlDevice) < 20) Or (moController(ctrlModule).ODOPhiTb(ctrlDevice) > 38) Then
                                ' check for validity of temperature measurement
                                calFail(loopnum) = clsB310Controller.CalState.CAL_ERR_100
                            ElseIf (moController(ctrlModule).ODOPhiTref(ctrlDevice) < 20) Or (moController(ctrlModule).ODOPhiTref(ctrlDevice) > 38) Then
                                ' check for validity of temperature measurement
                                calFail(loopnum) = clsB310Controller.CalState.CAL_ERR_100
                            Else
                                ' values valid
                                Dim IFA_Arr As Double(,) = moController(ctrlModule).ISMProbeCalData
                                IFA_Arr(ctrlDevice, 0) = phi0cor
                                IFA_Arr(ctrlDevice, 2) = phiref0cor

                                saveOT = moController(ctrlModule).ODOPhiTb(ctrlDevice)
                                IFA_Arr(ctrlDevice, 1) = saveOT
                                saveOT = moController(ctrlModule).ODOPhiTref(ctrlDevice)
                                IFA_Arr(ctrlDevice, 3) = saveOT
                                saveOT = moController(ctrlModule).ODOTb(ctrlDevice)
                                IFA_Arr(ctrlDevice, 4) = saveOT
                                saveOT = moController(ctrlModule).ODOTm(ctrlDevice)
                                IFA_Arr(ctrlDevice, 6) = saveOT
                                IFA_Arr(ctrlDevice, 7) = saveOT
                                IFA_Arr(ctrlDevice, 8) = 1013
                                IFA_Arr(ctrlDevice, 12) = 100
                                ' Cal type 3 is the value phases 3 and 5 read from column 13.
                                IFA_Arr(ctrlDevice, 13) = 3
                                IFA_Arr(ctrlDevice, 5) = System.DateTime.Now.ToOADate
                                moController(ctrlModule).ISMProbeCalData = IFA_Arr

                                ' Cleared so a later span cannot reuse phases staged by an earlier
                                ' zero.
                                moController.OptoDOPhi0Cor(ctrlDevice) = 0.0F
                                moController.OptoDOPhi0Ref(ctrlDevice) = 0.0F

                            End If

                        Else
                            calStable += 20480
                            ' Rescales the gain so the present reading becomes 100. Example: a
                            ' gain of 1.0 at a reading of 80 becomes 1.25. Readings under 10 fail
                            ' with code 13 instead.
                            If moController.Loops(DOLoops(loopnum)).CurrValue < 10 Then
                                calFail(loopnum) = clsB310Controller.CalState.CAL_ERR_100
                            Else
                                measVolGain = moController.Loops(DOLoops(loopnum)).CalSpanGain * 100 / moController.Loops(DOLoops(loopnum)).CurrValue
                                moController.Loops(DOLoops(loopnum)).CalSpanGain = measVolGain
                            End If
                        End If

                    Case Else
                        ' We don't do span for pH or non-calibratable loops
                End Select
            End If
        Next loopnum
    End Sub

    Private Function calcDOTCompRatio(ByVal measTemp As Single) As Single

        ' Calculate the temperature compensation factor (0 = P=0, 1 = 101.3 KPa)
        Dim tempval As Single = measTemp - 25.0
        ' Polynomial in the difference from 25 °C; at exactly 25 °C it returns 1.0.
        Return (((((-0.0000000000051546 * tempval) - 0.00000000032246) * tempval + 0.00000078504) * tempval + 0.00022807) * tempval + 0.024974) * tempval + 1.0

    End Function


    Private Function calcWaterVaporPres(ByVal measTemp As Single) As Single
        ' water vapor pressure  = 10^(8.0713-1730.6/(233.4+T°C))
        Dim temp As Single
        ' At 25 °C the exponent is 8.0713 - 1730.6 / 258.4, about 1.374, giving about 23.7 mmHg.
        ' The factor 1.333 converts mmHg to hPa, giving about 31.5.
        temp = CSng(8.0713 - 1730.6 / (CSng(233.4 + measTemp)))
        temp = CSng(10 ^ temp)
        temp = CSng(1.333 * temp)
        Return temp
    End Function

    ''' <summary>
    ''' Packs each failing slot's code into four bits starting at bit 4 + 4 * slot, and adds bit 20
    ''' (1048576) to mark failure.
    ''' </summary>
    Private Sub setErrorResult()
        Dim errorCode As Integer = 0
        For loopnum As Integer = 0 To 3
            If (DOLoops(loopnum) <> -1) AndAlso (calFail(loopnum) <> 0) Then
                ' In VB, + binds tighter than <<, so the shift is 4 + loopnum * 4. Example: code
                ' 13 in slot 1 gives 13 << 8 = 3328, and a state of 3328 + 1048576 = 1051904.
                errorCode += (calFail(loopnum) << 4 + loopnum * 4)
            End If
        Next loopnum

        ' With no failing slot the state becomes 7, which RunAutoCal treats as finished. This is
        ' also the result after a clean phase 6.
        If errorCode = 0 Then
            ' Should not get here without a failure code from an individual loop
            errorCode = clsB310Controller.CalState.CAL_DONE
        Else
            errorCode += clsB310Controller.CalState.CAL_ERR_PRB
        End If
        moController.AutoCalState = errorCode
    End Sub


End Class
