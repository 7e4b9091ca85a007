' Loads one control loop's settings from a keyed configuration source into typed fields, and uses
' fixed defaults wherever a value is missing or not numeric. Each ProcessAlarms pass picks one
' candidate alarm code and publishes it only after it has held steady over several passes. The
' loop's serial device object is created, closed, paused and resumed here, and Dispose releases
' it. ComputeProfileSetpoint reads profile strings made of "time|value|mode;" entries and returns
' a stepped or interpolated setpoint for an elapsed time. ProcessAlarms and UpdateSerialDriver
' read the type, module and device fields that InitConfig fills.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Globalization

Partial Public Class clsB310Loop
    Implements IDisposable
    '****************************************************************
    '2/12/15    - Add config OnModeScale to scale loop for ON mode operation.
    '****************************************************************
    'DESCR: This is a class description file for the QUAVOVEX B311 Chanel System.
    'This module defines a general loop's behavior.
    '
    ' 04/06/03  - Added support for Process Profiles
    ' 12/13/02  - Added code to allow for 2-channel comparercontrol
    '****************************************************************

    ''these local variables should be set to the
    ''actual db field offset value (1-based)
    ''LoopName - string
    ''LoopType - integer   0 - none, 1 - Analog, .. Serial (0-?)
    ''Units - 5 chars
    ''ConfigFile - string to com port driver ini file
    ''DevicePort - 1 - n
    ''DeviceParam - com paramter string (M19237-1210.DCF)
    ''InputType - 0 - none, analog, RTD, serial, demo
    ''InputModule - if analog 0-8, serial driver M19237,
    ''InputDevice - A-D channel 0-7
    ''OutputTypeA - TyPE A output 
    ''OutputTypeB - Type b output
    ''OutputAction - 1 channel action
    ''CalibrationMode - calibration mode, 0 direct, 1 zero based.
    ''PGain - gain for proportional band
    ''IGain - gain for integral action
    ''DGain - gain for derivative action
    ''DeadBand - dead band around setpoint
    ''OffsetBand - OffsetBand for 2-channel action
    ''OutPutMultiplier - output seding value for ADA300
    ''NormConst - Normalization Constant

    ''B305 Backward compatabilty Settings and Status

    '' *** Config File Defaults ***

    '' *** LOOP Serial Port Driver Settings ***

    '' *** Input Settings ***

    '' *** Output Settings ***
    Private msOutAssign As String               'This is the output channel assignment, leave dual

    '' *** PID and Flow Meter Gain and Setpoint Settings  ***
    ''PID Settings**
    Private miOffset As Integer             'Tank Applications only, offset margin to prevent differential band overlap
    ''Calibration Settings**
    '** cascade settings*
    '' *** Filter Settings ***

    '' *** Channel Setpoint and Alarm Settings ***

    '' *** Agitator Boost Control Settings ***
    ''*** Setpoint Profile Mananagement Settings ***

    Private moKFactor As KFactor 'class defined for holding flowmeter k factor

    ''logging and diagnostic objects generic
    Public OverFlowCounter As Integer
    Public IdleTime As Single
    Public miOnOffCount As Integer
    Public TotalSampTime As Integer
    Public ForcedPump As Boolean
    Public LoopPumpData(,) As PumpRec
    Public LoopPumpSpeedData(,) As Integer
    Public LoopPointer As Integer
    Public dtSPProfStart As System.DateTime
    Public dtCascadeProfileStart As System.DateTime
    Public sProfileData As String

    Private mbCommErrFlag As Boolean
    Private mbCommErrStatusChanged As Boolean

    'The following are experimental buffer values used to 
    ' hold values from input, measured or calculated. 
    Private mfMeasFlow As Single            'Actual flowrate in "mfCurrNTU"
    Private mfRawData As Single             'Raw data value in "mfCurrAD" (Seconds(level) or ADC(Flow Pacing))
    Private mfPrerMeas As Single            'Pre-filtered measured value in "mfCurrValue" (Flow, temp, level)
    'Local Variables to store an store the scaled prcess values
    Private meAct As Operation              'Current Action for this loop (start, stop, etc)
    Private mfSPAppliedSetPt As Single      'Set Point Value applied to PID Algorithm.
    Private mfCurrAmps As Single            'Current detector amps measured.
    Private mfPIDOut As Single              'Current PID Output    -1 to 1 min
    Private mfPumpOutput As Single          'Current pump output after adjustment for PWM time.


    Private sLpStateStr As String           'Loop state as a descriptive String.
    Private miConsError As Integer          'consequtive communications error since last good packet
    Private miOldConsError As Integer
    Private mbVOMSA As Boolean              'defines if the current loop reports a VO output through A300

    Private mbUpdated As Boolean            'defines if all local values have been updated

    'Accumulator loop support
    Private meCLState As CLState            'current state of the accumulator loop state machine
    Private mfTData() As Single             'array of tData held in accumulator 
    Private miAccPtr As Integer             'pointer to next array of yData, mdTData values

    Private miLastError As Integer          'last error id
    Private msLastErrSource As String       'last error source
    Private msLastErrDesc As String         'last error description

    ''' <summary>
    ''' Every setting is looked up by key in moLoopCfg. A numeric field is converted only when
    ''' IsNumeric accepts the text; otherwise it takes the fixed default in its Else branch, so a
    ''' missing or malformed key reverts to that default without raising an error. Enum fields are
    ''' cast straight from the Integer, and CType does not check that the number names a defined
    ''' member.
    ''' </summary>
    Public Sub InitConfig()
        Dim sTemp As String
        ' Name, alias, units and serial file or parameter strings are copied as read and have no
        ' default.
        msName = moLoopCfg("LoopName")
        msAliasName = moLoopCfg("AliasName")
        sTemp = moLoopCfg("LoopType")
        If IsNumeric(sTemp) Then
            ' CInt rounds a fractional value to the nearest integer, with halves going to the even
            ' number. "2.6" becomes 3 and "2.5" becomes 2 before the cast to LpType.
            meLpType = CType(CInt(sTemp), LpType)
        Else
            meLpType = LpType.LT_NONE
        End If
        msUnits = moLoopCfg("Units")
        msSerConfigFile = moLoopCfg("SerialDriverFile")
        sTemp = moLoopCfg("SerialDriverPort")
        If IsNumeric(sTemp) Then
            miSerDevicePort = CInt(sTemp)
        Else
            miSerDevicePort = 0
        End If
        msSerDeviceParam = moLoopCfg("SerialDriverParam")
        sTemp = moLoopCfg("InputType")
        If IsNumeric(sTemp) Then
            meInType = CType(CInt(sTemp), InType)
        Else
            meInType = InType.IT_NONE
        End If
        sTemp = moLoopCfg("InputModule")
        If IsNumeric(sTemp) Then
            miInpModule = CInt(sTemp)
        Else
            ' A value of -1 marks a module or device as unassigned. ProcessAlarms skips its
            ' active-module checks unless both module and device are 0 or above.
            miInpModule = -1
        End If
        sTemp = moLoopCfg("InputDevice")
        If IsNumeric(sTemp) Then
            miInpDev = CInt(sTemp)
        Else
            miInpDev = -1
        End If
        sTemp = moLoopCfg("OutputTypeA")
        If IsNumeric(sTemp) Then
            meOutTypeA = CType(CInt(sTemp), OutType)
        Else
            meOutTypeA = OutType.OT_NONE
        End If
        sTemp = moLoopCfg("OutputTypeB")
        If IsNumeric(sTemp) Then
            meOutTypeB = CType(CInt(sTemp), OutType)
        Else
            meOutTypeB = OutType.OT_NONE
        End If
        sTemp = moLoopCfg("AuxOutType")
        If IsNumeric(sTemp) Then
            meAuxOutType = CType(CInt(sTemp), OutType)
        Else
            meAuxOutType = OutType.OT_NONE
        End If
        sTemp = moLoopCfg("OutputAction")
        If IsNumeric(sTemp) Then
            meOutAction = CType(CInt(sTemp), Action)
        Else
            meOutAction = Action.AC_DIRECT
        End If
        sTemp = moLoopCfg("AuxOutAction")
        If IsNumeric(sTemp) Then
            meAuxAction = CType(CInt(sTemp), Action)
        Else
            meAuxAction = Action.AC_DIRECT
        End If
        sTemp = moLoopCfg("OutputModuleA")
        If IsNumeric(sTemp) Then
            miOutAModule = CInt(sTemp)
        Else
            miOutAModule = -1
        End If
        sTemp = moLoopCfg("OutputModuleB")
        If IsNumeric(sTemp) Then
            miOutBModule = CInt(sTemp)
        Else
            miOutBModule = -1
        End If
        sTemp = moLoopCfg("OutputADevice")
        If IsNumeric(sTemp) Then
            miOutADev = CInt(sTemp)
        Else
            miOutADev = -1
        End If
        sTemp = moLoopCfg("OutputBDevice")
        If IsNumeric(sTemp) Then
            miOutBDev = CInt(sTemp)
        Else
            miOutBDev = -1
        End If
        sTemp = moLoopCfg("AuxOutputModule")
        If IsNumeric(sTemp) Then
            miAuxModule = CInt(sTemp)
        Else
            miAuxModule = -1
        End If
        sTemp = moLoopCfg("AuxOutputDevice")
        If IsNumeric(sTemp) Then
            miAuxOutDev = CInt(sTemp)
        Else
            miAuxOutDev = -1
        End If
        sTemp = moLoopCfg("mAmp0To20")
        ' A boolean setting is True only when its text equals "TRUE" in any letter case. Values
        ' such as "1", "yes" or an empty string all give False.
        If UCase(sTemp) = "TRUE" Then
            mbmAmp020 = True
        Else
            mbmAmp020 = False
        End If
        sTemp = moLoopCfg("OnModeScale")
        If IsNumeric(sTemp) Then
            mfOnMdScale = CSng(sTemp)
        Else
            ' If OnModeScale is absent, the ON-mode scale defaults to 10.
            mfOnMdScale = 10
        End If
        sTemp = moLoopCfg("CalibrationMode")
        If IsNumeric(sTemp) Then
            miCalibrationMode = CInt(sTemp)
        Else
            miCalibrationMode = 0
        End If
        sTemp = moLoopCfg("OutputMult")
        If IsNumeric(sTemp) Then
            mfOutputMult = CSng(sTemp)
        Else
            ' The output multiplier and normalisation constant both default to 100 rather than 0.
            mfOutputMult = 100
        End If
        sTemp = moLoopCfg("NormConst")
        If IsNumeric(sTemp) Then
            mfNormConst = CSng(sTemp)
        Else
            mfNormConst = 100
        End If
        sTemp = moLoopCfg("PGain")
        If IsNumeric(sTemp) Then
            mfPGain = CSng(sTemp)
        Else
            mfPGain = 0
        End If
        sTemp = moLoopCfg("IGain")
        If IsNumeric(sTemp) Then
            mfIGain = CSng(sTemp)
        Else
            mfIGain = 0
        End If
        sTemp = moLoopCfg("DGain")
        If IsNumeric(sTemp) Then
            mfDGain = CSng(sTemp)
        Else
            mfDGain = 0
        End If
        sTemp = moLoopCfg("DeadBand")
        If IsNumeric(sTemp) Then
            mfDeadBand = CSng(sTemp)
        Else
            mfDeadBand = 0
        End If
        sTemp = moLoopCfg("EnableCalibration")
        If UCase(sTemp) = "TRUE" Then
            mbEnableCal = True
        Else
            mbEnableCal = False
        End If
        sTemp = moLoopCfg("InputOffset")
        If IsNumeric(sTemp) Then
            miInputOffset = CInt(sTemp)
        Else
            miInputOffset = 0
        End If
        sTemp = moLoopCfg("ZeroStandard")
        If IsNumeric(sTemp) Then
            mfCalZero = CSng(sTemp)
        Else
            mfCalZero = 0
        End If
        sTemp = moLoopCfg("CalSpanGain")
        If IsNumeric(sTemp) Then
            mfCalGain = CSng(sTemp)
        Else
            mfCalGain = 0
        End If
        sTemp = moLoopCfg("CalFlowRate")
        If IsNumeric(sTemp) Then
            ' Flow, totals, alarm limits and on-times use CDbl, so they keep double precision. The
            ' other numeric settings are read as Single or Integer.
            mdPumpFlow = CDbl(sTemp)
        Else
            mdPumpFlow = 0
        End If
        sTemp = moLoopCfg("TotalFlow")
        If IsNumeric(sTemp) Then
            mdPumpTot = CDbl(sTemp)
        Else
            mdPumpTot = 0
        End If
        sTemp = moLoopCfg("CascadeFrom")
        If IsNumeric(sTemp) Then
            miCascadeFrom = CInt(sTemp)
        Else
            miCascadeFrom = -1
        End If
        sTemp = moLoopCfg("CascadeLowLimit")
        If IsNumeric(sTemp) Then
            mfCascLoLim = CSng(sTemp)
        Else
            mfCascLoLim = 0
        End If
        sTemp = moLoopCfg("CascadeHighLimit")
        If IsNumeric(sTemp) Then
            mfCascHiLim = CSng(sTemp)
        Else
            mfCascHiLim = 0
        End If
        sTemp = moLoopCfg("CascadeOffset")
        If IsNumeric(sTemp) Then
            mfCascOffset = CSng(sTemp)
        Else
            mfCascOffset = 0
        End If
        sTemp = moLoopCfg("CascadeGain")
        If IsNumeric(sTemp) Then
            mfCascGain = CSng(sTemp)
        Else
            mfCascGain = 0
        End If
        sTemp = moLoopCfg("CascadeLinearity")
        If IsNumeric(sTemp) Then
            mfCascLinearity = CSng(sTemp)
        Else
            ' Cascade linearity and filter gain default to 1, not 0.
            mfCascLinearity = 1
        End If
        sTemp = moLoopCfg("CascadeEnable")
        If UCase(sTemp) = "TRUE" Then
            mbCascEnable = True
        Else
            mbCascEnable = False
        End If
        sTemp = moLoopCfg("ControlMode")
        If IsNumeric(sTemp) Then
            meContMode = CType(CInt(sTemp), ContMode)
        Else
            meContMode = ContMode.CM_OFF
        End If
        sTemp = moLoopCfg("FilterBand")
        If IsNumeric(sTemp) Then
            mfFilterBand = CSng(sTemp)
        Else
            mfFilterBand = 0
        End If
        sTemp = moLoopCfg("FilterGain")
        If IsNumeric(sTemp) Then
            mfFilterGain = CSng(sTemp)
        Else
            mfFilterGain = 1
        End If
        sTemp = moLoopCfg("Primary1")
        If UCase(sTemp) = "TRUE" Then
            mbPrimary = True
        Else
            mbPrimary = False
        End If
        sTemp = moLoopCfg("Prime")
        If UCase(sTemp) = "TRUE" Then
            mbPrime = True
        Else
            mbPrime = False
        End If
        sTemp = moLoopCfg("PumpAsgn")
        If IsNumeric(sTemp) Then
            miPumpAss = CInt(sTemp)
        Else
            miPumpAss = 0
        End If
        sTemp = moLoopCfg("PWMPeriod")
        If IsNumeric(sTemp) Then
            miPWMPeriod = CInt(sTemp)
        Else
            ' If PWMPeriod is missing, the PWM period defaults to 10000.
            miPWMPeriod = 10000
        End If
        sTemp = moLoopCfg("PumpMode")
        If IsNumeric(sTemp) Then
            mPumpMode = CInt(sTemp)
        Else
            mPumpMode = 0
        End If
        sTemp = moLoopCfg("Sensitivity")
        If IsNumeric(sTemp) Then
            mfSensitivity = CSng(sTemp)
        Else
            mfSensitivity = 0
        End If
        sTemp = moLoopCfg("DecimalPlaces")
        If IsNumeric(sTemp) Then
            miDecPlaces = CInt(sTemp)
        Else
            miDecPlaces = 1
        End If
        sTemp = moLoopCfg("SetpointLowLimit")
        If IsNumeric(sTemp) Then
            mfSPLoLim = CSng(sTemp)
        Else
            mfSPLoLim = 0
        End If
        sTemp = moLoopCfg("SetpointHighLimit")
        If IsNumeric(sTemp) Then
            mfSPHiLim = CSng(sTemp)
        Else
            ' Without configured limits, the setpoint range defaults to 0 through 100.
            mfSPHiLim = 100
        End If
        sTemp = moLoopCfg("Setpoint")
        If IsNumeric(sTemp) Then
            mfSetPt = CSng(sTemp)
        Else
            mfSetPt = 0
        End If
        sTemp = moLoopCfg("Active")
        If UCase(sTemp) = "TRUE" Then
            mbActive = True
        Else
            mbActive = False
        End If
        sTemp = moLoopCfg("ABSLow")
        If IsNumeric(sTemp) Then
            mdABSLoLim = CDbl(sTemp)
        Else
            mdABSLoLim = 0
        End If
        sTemp = moLoopCfg("ABSHigh")
        If IsNumeric(sTemp) Then
            mdABSHiLim = CDbl(sTemp)
        Else
            mdABSHiLim = 0
        End If
        sTemp = moLoopCfg("ABSEnable")
        If UCase(sTemp) = "TRUE" Then
            mbABSEnable = True
        Else
            mbABSEnable = False
        End If
        sTemp = moLoopCfg("ABSAudible")
        If UCase(sTemp) = "TRUE" Then
            mbABSAudible = True
        Else
            mbABSAudible = False
        End If
        sTemp = moLoopCfg("DEVLow")
        If IsNumeric(sTemp) Then
            mdDEVLoLim = CDbl(sTemp)
        Else
            mdDEVLoLim = 0
        End If
        sTemp = moLoopCfg("DEVHigh")
        If IsNumeric(sTemp) Then
            mdDEVHiLim = CDbl(sTemp)
        Else
            mdDEVHiLim = 0
        End If
        sTemp = moLoopCfg("DEVEnable")
        If UCase(sTemp) = "TRUE" Then
            mbDEVEnable = True
        Else
            mbDEVEnable = False
        End If
        sTemp = moLoopCfg("DEVAudible")
        If UCase(sTemp) = "TRUE" Then
            mbDEVAudible = True
        Else
            mbDEVAudible = False
        End If
        sTemp = moLoopCfg("AlarmShutDnMask")
        If IsNumeric(sTemp) Then
            miAlarmShutDnMask = CLng(sTemp)
        Else
            miAlarmShutDnMask = 0
        End If
        sTemp = moLoopCfg("ShutDown")
        If UCase(sTemp) = "TRUE" Then
            mbSupvShutDn = True
        Else
            mbSupvShutDn = False
        End If
        sTemp = moLoopCfg("AgitBoostStart")
        If IsNumeric(sTemp) Then
            mfAgitBoostStart = CSng(sTemp)
        Else
            mfAgitBoostStart = 0
        End If
        sTemp = moLoopCfg("AgitBoostInc")
        If IsNumeric(sTemp) Then
            mfAgitBoostInc = CSng(sTemp)
        Else
            mfAgitBoostInc = 0
        End If
        sTemp = moLoopCfg("ProfileEnabled")
        If UCase(sTemp) = "TRUE" Then
            mbProfileEnabled = True
        Else
            mbProfileEnabled = False
        End If
        ' Both profile strings are stored exactly as read. ComputeProfileSetpoint is the parser
        ' for the "time|value|mode;" format.
        msSetpointProfile = moLoopCfg("SetpointProfile")
        msCascadeProfile = moLoopCfg("CascadeProfile")
        sTemp = moLoopCfg("NotifyEnabled")
        If UCase(sTemp) = "TRUE" Then
            mbNotifyEnabled = True
        Else
            mbNotifyEnabled = False
        End If
        sTemp = moLoopCfg("CalibratePump")
        If UCase(sTemp) = "TRUE" Then
            mbCalPump = True
        Else
            mbCalPump = False
        End If
        sTemp = moLoopCfg("LoopOnTime1Enabled")
        If UCase(sTemp) = "TRUE" Then
            mbOnTime1En = True
        Else
            mbOnTime1En = False
        End If
        sTemp = moLoopCfg("LoopOnTime2Enabled")
        If UCase(sTemp) = "TRUE" Then
            mbOnTime2En = True
        Else
            mbOnTime2En = False
        End If
        sTemp = moLoopCfg("LoopOnTime1")
        If IsNumeric(sTemp) Then
            mdOnTime1 = CDbl(sTemp)
        Else
            mdOnTime1 = 0
        End If
        sTemp = moLoopCfg("LoopOnTime2")
        If IsNumeric(sTemp) Then
            mdOnTime2 = CDbl(sTemp)
        Else
            mdOnTime2 = 0
        End If
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order and build a single candidate code, not a combination of
    ''' bits. Comm failure comes first. Inactive input or output modules count only while no alarm
    ''' has been found. The heater shutdown check overrides anything found before it. Absolute and
    ''' deviation limits are tested only when no fault has been found.
    ''' </summary>
    Private Sub ProcessAlarms()
        Dim iAlarm As Integer = 0
        If meLpType = LpType.LT_SERIAL AndAlso SerialDriverStatus <> 0 Then
            iAlarm = AlarmSource.AL_CMFAIL
        End If
        ' Input modules 10 through 14 have their own exits. These exits return before miRawAlmStat
        ' and the stable counter are updated, so debouncing resumes from the old raw state once
        ' the module leaves this branch.
        If miInpModule >= 10 And miInpModule <= 14 Then
            ' When the controller's SpargeConfig is "DISCOVER" in any case, the published alarm
            ' and its repost count are cleared and no other check runs.
            If UCase(moController.SpargeConfig) = "DISCOVER" Then
                miAlmStatus = 0
                miAlmRepostCount = 0
                Exit Sub
            End If
            ' More than 4 retries latches AL_INFAIL straight away with the repost count at 300,
            ' without waiting for the debounce.
            If moController(miInpModule).RetryCount > 4 Then
                If miAlmStatus <> AlarmSource.AL_INFAIL Then
                    miAlmStatus = AlarmSource.AL_INFAIL
                    miAlmRepostCount = 300
                End If
                Exit Sub
            End If
        End If
        ' And and AndAlso share precedence and are evaluated left to right. The controller indexer
        ' is therefore reached only after the module, device and no-alarm tests all pass.
        If miInpModule >= 0 And miInpDev >= 0 And iAlarm = 0 AndAlso Not moController(miInpModule).Active Then
            ' An inactive module 9 raises no alarm; instead it forces the current value to 0,
            ' which the limit checks below then test.
            If miInpModule = 9 Then
                mfCurrVal = 0
            Else
                iAlarm = AlarmSource.AL_INFAIL
            End If
        End If
        If miOutAModule >= 0 And miOutADev >= 0 And iAlarm = 0 AndAlso Not moController(miOutAModule).Active Then
            iAlarm = AlarmSource.AL_OUTFAIL
        End If
        If miOutBModule >= 0 And miOutBDev >= 0 And iAlarm = 0 AndAlso Not moController(miOutBModule).Active Then
            iAlarm = AlarmSource.AL_OUTFAIL
        End If
        ' Because this uses And, HeaterHighSD is read for every loop type. The check has no iAlarm
        ' = 0 condition, so a heater shutdown on a temperature loop replaces any earlier code,
        ' including comm failure.
        If meLpType = LpType.LT_TEMP And moController.HeaterHighSD Then
            iAlarm = AlarmSource.AL_OUTFAIL
        End If
        If mbABSEnable And iAlarm = 0 Then
            ' The high limit is checked first. With limits 10 and 90, a value of 95 gives AL_ABSHI
            ' and 5 gives AL_ABSLO. If both limits are left at their default of 0, any positive
            ' value counts as high.
            If mfCurrVal > mdABSHiLim Then
                iAlarm = AlarmSource.AL_ABSHI
            ElseIf mfCurrVal < mdABSLoLim Then
                iAlarm = AlarmSource.AL_ABSLO
            End If
        End If
        If mbDEVEnable And iAlarm = 0 Then
            ' Deviation is measured against mfSetPt with strict comparisons. With setpoint 50 and
            ' both limits at 5, a value of 56 gives AL_DEVHI and 44 gives AL_DEVLO. A value of 55
            ' raises nothing, since 5 is not greater than 5.
            If mfCurrVal - mfSetPt > mdDEVHiLim Then
                iAlarm = AlarmSource.AL_DEVHI
            ElseIf mfSetPt - mfCurrVal > mdDEVLoLim Then
                iAlarm = AlarmSource.AL_DEVLO
            End If
        End If
        ' Debounce: any change in the candidate resets the counter, and a repeat raises it until
        ' it reaches 3. A new code X seen on four passes in a row moves the counter through 0, 1,
        ' 2 and 3, and X is published on the fourth pass. A steady zero clears a published alarm
        ' the same way.
        If iAlarm <> miRawAlmStat Then
            miAlmStableCount = 0
        Else
            If miAlmStableCount < 3 Then
                miAlmStableCount += 1
            End If
            If miAlmStableCount = 3 Then
                If miAlmStatus <> iAlarm Then
                    miAlmStatus = iAlarm
                    ' A newly published code, including a return to 0, sets the repost count to
                    ' 300. While an unchanged nonzero alarm stays published, the count only climbs
                    ' back toward 300 after something else has lowered it.
                    miAlmRepostCount = 300
                ElseIf miAlmStatus <> 0 And miAlmRepostCount < 300 Then
                    miAlmRepostCount += 1
                End If
            End If
        End If
        miRawAlmStat = iAlarm
    End Sub

    ''' <summary>
    ''' Replaces the current value directly. The next ProcessAlarms pass tests this value against
    ''' the absolute and deviation limits.
    ''' </summary>
    Friend Sub OverideCV(ByVal Value As Single)
        mfCurrVal = Value
    End Sub

    ''' <summary>
    ''' Any existing device is closed and released first, so the loop never holds two device
    ''' objects. A new one is built only for serial loops with input device 1 through 8. Its third
    ''' argument is miInpDev + 23, so device 1 gives 24 and device 8 gives 31.
    ''' </summary>
    Private Sub UpdateSerialDriver()
        If moSerDriver IsNot Nothing Then
            moSerDriver.CloseDevice()
            moSerDriver = Nothing
        End If
        If meLpType = LpType.LT_SERIAL AndAlso Not (miInpDev < 1 Or miInpDev > 8) Then
            moSerDriver = New clsSerialDevice(DrivePath("C:\") & "NBSCTL\SerialCfg\M1297-1210.DCF", 0, miInpDev + 23)
        End If
    End Sub

    ''' <summary>
    ''' After the first call the field is Nothing, so further calls do nothing.
    ''' </summary>
    Public Sub CloseSerialPortDriver()
        If moSerDriver IsNot Nothing Then
            moSerDriver.CloseDevice()
            moSerDriver = Nothing
        End If
    End Sub

    ''' <summary>
    ''' These calls only set the driver's PauseCommThread flag, and they do nothing when no driver
    ''' exists.
    ''' </summary>
    Public Sub PauseCommThread()
        If moSerDriver IsNot Nothing Then
            moSerDriver.PauseCommThread = True
        End If
    End Sub

    Public Sub ResumeCommThread()
        If moSerDriver IsNot Nothing Then
            moSerDriver.PauseCommThread = False
        End If
    End Sub

    ''' <summary>
    ''' A loop with no driver is reported as not paused.
    ''' </summary>
    Public Function GetCommPauseState() As Boolean
        Dim bPaused As Boolean
        If moSerDriver IsNot Nothing Then
            bPaused = moSerDriver.PauseCommThread
        Else
            bPaused = False
        End If
        Return bPaused
    End Function

    ''' <summary>
    ''' Being Friend limits direct calls to this assembly, but any caller holding the object as
    ''' IDisposable can still invoke it. SuppressFinalize stops the runtime from queuing this object
    ''' for finalization.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The disposing flag is never consulted, so both paths run the same cleanup. Calling it a
    ''' second time logs again but finds the driver already released.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If ActivityLog.Logger IsNot Nothing Then
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Disposing clsLoop")
        End If
        If moSerDriver IsNot Nothing Then
            moSerDriver.CloseDevice()
            moSerDriver = Nothing
        End If
        mfYData = Nothing
        moController = Nothing
        If mMutex IsNot Nothing Then
            mMutex = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Scans loops 0 through 31 for the first analog loop whose output A is module 11, device 0,
    ''' and returns that loop's mfOutPcnt. If none matches, it returns 0.
    ''' </summary>
    Private Function GetO2Output() As Single
        Dim iLoop As Integer
        For iLoop = 0 To 31
            If moController.Loops(iLoop).LoopType = LpType.LT_ANALOG And moController.Loops(iLoop).OutputModuleA = 11 And moController.Loops(iLoop).OutputADevice = 0 Then
                Return moController.Loops(iLoop).mfOutPcnt
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Works like GetO2Output but matches module 11, device 1.
    ''' </summary>
    Private Function GetN2Output() As Single
        Dim iLoop As Integer
        For iLoop = 0 To 31
            If moController.Loops(iLoop).LoopType = LpType.LT_ANALOG And moController.Loops(iLoop).OutputModuleA = 11 And moController.Loops(iLoop).OutputADevice = 1 Then
                Return moController.Loops(iLoop).mfOutPcnt
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Entries must be in ascending time order, because the first entry whose time exceeds Tm
    ''' decides the result. That entry's mode also chooses between holding the previous value
    ''' ("Step") and interpolating from it. Take "0|20|Ramp;10|40|Ramp;20|40|Step;". Tm=5 gives
    ''' 20+(40-20)*(5-0)/(10-0)=30. Tm=15 gives 40 through Step. Tm=25 runs past the end and returns
    ''' the last value, 40. A Tm before the first entry's time returns Nothing.
    ''' </summary>
    Private Function ComputeProfileSetpoint(ByVal Profile As String, ByVal Tm As Single) As Object
        Dim iPos As Integer
        Dim sTime As String = ""
        Dim sValue As String = ""
        Dim sMode As String
        Dim sRemain As String
        Dim oPrevTime As Object = Nothing
        Dim oPrevValue As Object = Nothing
        Dim fNextTime As Single
        Dim fNextValue As Single
        ' A fixed en-US culture makes "12.5" parse as twelve and a half regardless of the
        ' machine's regional decimal separator.
        Dim oCulture As New CultureInfo("en-us")

        sRemain = Profile
        iPos = InStr(sRemain, "|")
        ' An empty field puts a separator at position 1, and a missing separator gives 0. Either
        ' one ends the walk, and parsing stops there.
        Do While iPos > 1
            sTime = Left(sRemain, iPos - 1)
            sRemain = Right(sRemain, Len(sRemain) - iPos)
            iPos = InStr(sRemain, "|")
            If iPos > 1 Then
                sValue = Left(sRemain, iPos - 1)
                sRemain = Right(sRemain, Len(sRemain) - iPos)
                iPos = InStr(sRemain, ";")
                ' An entry without its closing ";" is never compared with Tm, yet its time and
                ' value strings are still what the fallback at the end returns.
                If iPos > 1 Then
                    sMode = Left(sRemain, iPos - 1)
                    ' Entries with non-numeric time or value are skipped and do not become the
                    ' previous point. IsNumericUS returns boxed Booleans, which And combines
                    ' through late binding.
                    If IsNumericUS(sTime) And IsNumericUS(sValue) Then
                        If Convert.ToSingle(sTime, oCulture) > Tm Then
                            If oPrevTime Is Nothing Then
                                Return Nothing
                            End If
                            If sMode = "Step" Then
                                Return oPrevValue
                            End If
                            fNextTime = Convert.ToSingle(sTime, oCulture)
                            fNextValue = Convert.ToSingle(sValue, oCulture)
                            ' Option Strict Off allows this late-bound arithmetic on the Object
                            ' previous values. The previous time is at most Tm and the next time
                            ' is greater than Tm, so the divisor is always positive.
                            Return oPrevValue + (fNextValue - oPrevValue) * (Tm - oPrevTime) / (fNextTime - oPrevTime)
                        End If
                        oPrevTime = Convert.ToSingle(sTime, oCulture)
                        oPrevValue = Convert.ToSingle(sValue, oCulture)
                    End If
                    sRemain = Right(sRemain, Len(sRemain) - iPos)
                    iPos = InStr(sRemain, "|")
                End If
            End If
        Loop
        ' Past the last complete entry, the most recently parsed value is held as the setpoint,
        ' provided both of its strings parse.
        If IsNumericUS(sValue) And IsNumericUS(sTime) Then
            Return Convert.ToSingle(sValue, oCulture)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' NumberStyles.Float accepts a sign, a decimal point, an exponent and surrounding white space,
    ''' but no group separators. "1e3" passes and "1,000" fails. The Boolean is returned boxed as
    ''' Object.
    ''' </summary>
    Private Function IsNumericUS(ByVal InpStr As String) As Object
        Dim oCulture As New CultureInfo("en-us")
        Dim fResult As Single
        Return Single.TryParse(InpStr, NumberStyles.Float, oCulture, fResult)
    End Function

    Public Sub saveCurrentSP()
        ' Reads through the SetPoint property rather than mfSetPt.
        mfResumeSP = SetPoint
    End Sub

    Public Sub restoreSavedSP()
        ' Writes back through the SetPoint property, so whatever that property's setter does runs
        ' again on restore.
        SetPoint = mfResumeSP
    End Sub

    ''' <summary>
    ''' InitConfig casts the OutputAction and AuxOutAction settings to these members, and a missing
    ''' or non-numeric value becomes AC_DIRECT.
    ''' </summary>
    Public Enum Action As Integer
        AC_DIRECT = 0
        AC_DIRECT_W_EN = 1
        AC_REVERSE = 2
        AC_2CH_LOWP = 3
        AC_2CH_DIRECT = 4
        AC_2CH_COMP = 5
        AC_2CH_OVERLP = 6
    End Enum

    ''' <summary>
    ''' Each member is a distinct bit, so codes can be combined in one mask; AL_ABSHI plus AL_DEVHI
    ''' is 5. ProcessAlarms itself keeps only one code at a time.
    ''' </summary>
    Public Enum AlarmSource As Integer
        AL_NONE = 0
        AL_ABSHI = 1
        AL_ABSLO = 2
        AL_DEVHI = 4
        AL_DEVLO = 8
        AL_CMFAIL = 16
        AL_INFAIL = 32
        AL_OUTFAIL = 64
        AL_LVLWET = 128
        AL_LVLDRY = 256
        AL_PWR = 512
        AL_FLCRPT = 1024
    End Enum
End Class
