' Applies one named configuration change to a loop at run time. The raw string is stored in the
' loop's configuration dictionary, and the matching typed field or member is updated so the
' running loop sees the change without reloading its configuration. Numeric text is converted with
' CInt, CSng, CDbl or CLng, and text that is not numeric falls back to a fixed default. Flags
' become True only for a case-insensitive "TRUE", and text values are copied as they are. A few
' keys do more: a new input device on a serial loop refreshes the serial driver, an active control
' mode marks the loop as primary for its measurement type, and setpoint limits are clamped to
' controller defaults and written back to the dictionary.
Imports System.Runtime.InteropServices

Partial Public Class clsB310Loop : Implements IDisposable

#Region "Parts Class for Setting Up Serial Boards"

    ''' <summary>
    ''' Returns True whenever Name is already a key in moLoopCfg, even if Val was not numeric and
    ''' the field received a fallback. A key that exists in the dictionary but has no Case below is
    ''' only stored as a string, and no field changes.
    ''' </summary>
    Public Function ChangeConfigItem(ByVal Name As String, ByVal Val As String) As Boolean

        ' Names the loop configuration does not already hold are rejected here. Nothing is stored
        ' or parsed, and the function falls through to Return False.
        If moLoopCfg.ContainsKey(Name) Then
            ' The dictionary keeps Val exactly as given, so it can differ from the field. For
            ' example, "abc" for PGain stays in moLoopCfg while mfPGain becomes 0. Only the two
            ' setpoint-limit cases below overwrite this stored text again.
            moLoopCfg(Name) = Val

            '5/18/04 Things have changed - in commands.ini - Not everything is imediatly set in configure.ini so the this routine needs to set
            'these globals as well.
            Select Case Name
                Case "LoopName"
                    Me.msName = Val
                Case "AliasName"
                    Me.msAliasName = Val
                Case "LoopType"
                    ' IsNumeric guards each CInt so bad text cannot throw. CInt rounds half to
                    ' even, so "2.5" gives 2 and "3.5" gives 4. The result is assigned to the enum
                    ' field without any range check.
                    If IsNumeric(Val) Then
                        Me.meLpType = CInt(Val)
                    Else
                        ' Text that is not numeric leaves the loop with no type rather than
                        ' keeping the previous one.
                        Me.meLpType = LpType.LT_NONE
                    End If
                Case "Units"
                    Me.msUnits = Val
                Case "SerialDriverFile"
                    Me.msSerConfigFile = Val
                Case "SerialDriverPort"
                    If IsNumeric(Val) Then
                        Me.miSerDevicePort = CInt(Val)
                    Else
                        ' A port that is not numeric becomes 0, while module and device indices
                        ' below fall back to -1.
                        Me.miSerDevicePort = 0
                    End If
                Case "SerialDriverParam"
                    Me.msSerDeviceParam = Val
                Case "InputType"
                    If IsNumeric(Val) Then
                        Me.meInType = CInt(Val)
                    Else
                        Me.meInType = InType.IT_NONE
                    End If
                Case "InputModule"
                    If IsNumeric(Val) Then
                        Me.miInpModule = CInt(Val)
                    Else
                        ' -1 is the fallback used for every input, output and aux module and
                        ' device index in this method, and for CascadeFrom.
                        Me.miInpModule = -1
                    End If
                Case "InputDevice"
                    If IsNumeric(Val) Then
                        ' The serial driver is refreshed only when the device number actually
                        ' changes, so sending the same value again does not touch the driver.
                        If CInt(Val) <> Me.miInpDev Then ' if value will be changed
                            Me.miInpDev = CInt(Val)
                            ' Only serial loops refresh the driver. For other loop types, just the
                            ' field changes.
                            If Me.LoopType = LpType.LT_SERIAL Then
                                Me.miInpDev = CInt(Val)
                                ' UpdateSerialDriver is reached after miInpDev already holds the
                                ' new device number.
                                UpdateSerialDriver()
                            End If
                        End If
                    Else
                        ' Text that is not numeric sets the device to -1 without calling
                        ' UpdateSerialDriver, even on a serial loop.
                        Me.miInpDev = -1
                    End If
                Case "OutputTypeA"
                    If IsNumeric(Val) Then
                        Me.meOutTypeA = CInt(Val)
                    Else
                        Me.meOutTypeA = OutType.OT_NONE
                    End If
                Case "OutputTypeB"
                    If IsNumeric(Val) Then
                        Me.meOutTypeB = CInt(Val)
                    Else
                        Me.meOutTypeB = OutType.OT_NONE
                    End If
                Case "AuxOutType"
                    If IsNumeric(Val) Then
                        Me.meAuxOutType = CInt(Val)
                    Else
                        Me.meAuxOutType = OutType.OT_NONE
                    End If
                Case "OutputAction"
                    If IsNumeric(Val) Then
                        Me.meOutAction = CInt(Val)
                    Else
                        Me.meOutAction = Action.AC_DIRECT
                    End If
                Case "AuxOutAction"
                    If IsNumeric(Val) Then
                        Me.meAuxAction = CInt(Val)
                    Else
                        Me.meAuxAction = Action.AC_DIRECT
                    End If
                Case "OutputModuleA"
                    If IsNumeric(Val) Then
                        Me.miOutAModule = CInt(Val)
                    Else
                        Me.miOutAModule = -1
                    End If
                Case "OutputModuleB"
                    If IsNumeric(Val) Then
                        Me.miOutBModule = CInt(Val)
                    Else
                        Me.miOutBModule = -1
                    End If
                Case "OutputADevice"
                    If IsNumeric(Val) Then
                        Me.miOutADev = CInt(Val)
                    Else
                        Me.miOutADev = -1
                    End If
                Case "OutputBDevice"
                    If IsNumeric(Val) Then
                        Me.miOutBDev = CInt(Val)
                    Else
                        Me.miOutBDev = -1
                    End If
                Case "AuxOutputModule"
                    If IsNumeric(Val) Then
                        Me.miAuxModule = CInt(Val)
                    Else
                        Me.miAuxModule = -1
                    End If
                Case "AuxOutputDevice"
                    If IsNumeric(Val) Then
                        Me.miAuxOutDev = CInt(Val)
                    Else
                        Me.miAuxOutDev = -1
                    End If
                Case "mAmp0To20"
                    ' UCase makes "true", "True" and "TRUE" all set the flag. Any other text,
                    ' including "1" or "yes", clears it. Every boolean key in this method follows
                    ' this rule.
                    If UCase(Val) = "TRUE" Then
                        Me.mAmp0To20 = True
                    Else
                        Me.mAmp0To20 = False
                    End If
                Case "OnModeScale"
                    If IsNumeric(Val) Then
                        Me.mfOnMdScale = CSng(Val)
                    Else
                        ' Non-numeric text gives an on-mode scale of 10 instead of 0.
                        Me.mfOnMdScale = 10.0!
                    End If
                Case "CalibrationMode"
                    If IsNumeric(Val) Then
                        Me.miCalibrationMode = CInt(Val)
                    Else
                        Me.miCalibrationMode = 0
                    End If


                Case "OutputMult"
                    If IsNumeric(Val) Then
                        ' This value goes through the OutputMult member rather than a backing
                        ' field, and it falls back to 100 like NormConst.
                        Me.OutputMult = CSng(Val)
                    Else
                        Me.OutputMult = 100.0!
                    End If
                Case "NormConst"
                    If IsNumeric(Val) Then
                        Me.mfNormConst = CSng(Val)
                    Else
                        Me.mfNormConst = 100.0!
                    End If
                Case "PGain"
                    If IsNumeric(Val) Then
                        Me.mfPGain = CSng(Val)
                    Else
                        Me.mfPGain = 0.0!
                    End If
                Case "IGain"
                    If IsNumeric(Val) Then
                        Me.mfIGain = CSng(Val)
                    Else : Me.mfIGain = 0.0!
                    End If
                Case "DGain"
                    If IsNumeric(Val) Then
                        Me.mfDGain = CSng(Val)
                    Else
                        Me.mfDGain = 0.0!
                    End If
                Case "DeadBand"
                    If IsNumeric(Val) Then
                        Me.mfDeadBand = CSng(Val)
                    Else
                        Me.mfDeadBand = 0.0!
                    End If
                Case "EnableCalibration"
                    If UCase(Val) = "TRUE" Then
                        Me.mbEnableCal = True
                    Else
                        Me.mbEnableCal = False
                    End If
                Case "InputOffset"
                    If IsNumeric(Val) Then
                        Me.miInputOffset = CInt(Val)
                    Else
                        Me.miInputOffset = 0
                    End If
                Case "ZeroStandard"
                    If IsNumeric(Val) Then
                        Me.mfCalZero = CSng(Val)
                    Else
                        Me.mfCalZero = 0.0!
                    End If
                Case "CalSpanGain"
                    If IsNumeric(Val) Then
                        Me.mfCalGain = CSng(Val)
                    Else
                        Me.mfCalGain = 0.0!
                    End If
                Case "CalFlowRate"
                    If IsNumeric(Val) Then
                        ' Flow rate and total flow are parsed as Double, unlike the Single gains
                        ' and limits.
                        Me.mdPumpFlow = CDbl(Val)
                    Else
                        Me.mdPumpFlow = 0.0#
                    End If
                Case "TotalFlow"
                    If IsNumeric(Val) Then
                        Me.mdPumpTot = CDbl(Val)
                    Else
                        Me.mdPumpTot = 0.0#
                    End If
                Case "CascadeFrom"
                    If IsNumeric(Val) Then
                        Me.miCascadeFrom = CInt(Val)
                    Else
                        Me.miCascadeFrom = -1
                    End If
                Case "CascadeLowLimit"
                    If IsNumeric(Val) Then
                        Me.mfCascLoLim = CSng(Val)
                    Else
                        Me.mfCascLoLim = 0.0!
                    End If
                Case "CascadeHighLimit"
                    If IsNumeric(Val) Then
                        Me.mfCascHiLim = CSng(Val)
                    Else
                        Me.mfCascHiLim = 0.0!
                    End If
                Case "CascadeOffset"
                    If IsNumeric(Val) Then
                        Me.mfCascOffset = CSng(Val)
                    Else
                        Me.mfCascOffset = 0.0!
                    End If
                Case "CascadeGain"
                    If IsNumeric(Val) Then
                        Me.mfCascGain = CSng(Val)
                    Else
                        Me.mfCascGain = 0.0!
                    End If
                Case "CascadeLinearity"
                    If IsNumeric(Val) Then
                        Me.mfCascLinearity = CSng(Val)
                    Else
                        ' Cascade linearity falls back to 1, whereas the other cascade values fall
                        ' back to 0.
                        Me.mfCascLinearity = 1.0!
                    End If
                Case "CascadeEnable"
                    If UCase(Val) = "TRUE" Then
                        Me.mbCascEnable = True
                    Else
                        Me.mbCascEnable = False
                    End If
                Case "ControlMode"
                    If IsNumeric(Val) Then
                        ' Loop number 0 routes the mode through the ControlMode member. Every
                        ' other loop writes meContMode directly.
                        If miLpNumber = 0 Then
                            Me.ControlMode = CInt(Val)
                        Else
                            Me.meContMode = CInt(Val)
                        End If

                    Else
                        ' Non-numeric text writes CM_OFF straight into meContMode, whatever the
                        ' loop number.
                        Me.meContMode = ContMode.CM_OFF
                    End If

                    'Added 8/17/04
                    If Me.meContMode <> ContMode.CM_OFF And (Me.meLpType = LpType.LT_DGPH Or Me.meLpType = LpType.LT_PH Or Me.meLpType = LpType.LT_SSPH) Then
                        SetPrimarypH()
                    End If
                    ' Same rule as for pH: an active mode on any of the three DO loop types calls
                    ' SetPrimaryDO.
                    If Me.meContMode <> ContMode.CM_OFF And (Me.meLpType = LpType.LT_DGDO Or Me.meLpType = LpType.LT_DO Or Me.meLpType = LpType.LT_SSDO) Then
                        SetPrimaryDO()
                    End If
                    ' Both redox loop types share SetPrimaryRX.
                    If Me.meContMode <> ContMode.CM_OFF And (Me.meLpType = LpType.LT_DGRX Or Me.meLpType = LpType.LT_REDOX) Then
                        SetPrimaryRX()
                    End If
                    ' C2 has a single loop type, so only LT_DGC2 triggers SetPrimaryC2.
                    If Me.meContMode <> ContMode.CM_OFF And Me.meLpType = LpType.LT_DGC2 Then
                        SetPrimaryC2()
                    End If ' added 3/13/06
                Case "FilterBand"
                    If IsNumeric(Val) Then
                        Me.mfFilterBand = CSng(Val)
                    Else
                        Me.mfFilterBand = 0.0!
                    End If
                Case "FilterGain"
                    If IsNumeric(Val) Then
                        Me.mfFilterGain = CSng(Val)
                    Else
                        ' Filter gain falls back to 1, whereas filter band falls back to 0.
                        Me.mfFilterGain = 1.0!
                    End If
                Case "Primary1"
                    If UCase(Val) = "TRUE" Then
                        Me.mbPrimary = True
                    Else
                        Me.mbPrimary = False
                    End If
                Case "Prime"
                    If UCase(Val) = "TRUE" Then
                        Me.mbPrime = True
                    Else
                        Me.mbPrime = False
                    End If
                Case "PumpAsgn"
                    If IsNumeric(Val) Then
                        Me.miPumpAss = CInt(Val)
                    Else
                        Me.miPumpAss = 0
                    End If
                Case "PWMPeriod"
                    If IsNumeric(Val) Then
                        Me.PWMPeriod = CInt(Val)
                    Else
                        ' Goes through the PWMPeriod member, with 10000 as the fallback period.
                        Me.PWMPeriod = 10000
                    End If
                Case "PumpMode"
                    If IsNumeric(Val) Then
                        Me.mPumpMode = CInt(Val)
                    Else
                        Me.mPumpMode = 0
                    End If
                Case "Sensitivity"
                    If IsNumeric(Val) Then
                        Me.mfSensitivity = CSng(Val)
                    Else
                        Me.mfSensitivity = 0.0!
                    End If
                Case "DecimalPlaces"
                    If IsNumeric(Val) Then
                        Me.miDecPlaces = CInt(Val)
                    Else
                        ' Non-numeric text leaves one decimal place.
                        Me.miDecPlaces = 1
                    End If
                Case "Setpoint"
                    If IsNumeric(Val) Then
                        ' The setpoint is assigned through the SetPoint member rather than a
                        ' field, and falls back to 0.
                        Me.SetPoint = CSng(Val)
                    Else
                        Me.SetPoint = 0.0!
                    End If
                Case "SetpointLowLimit"
                    Dim lowLimit As Single
                    If IsNumeric(Val) Then
                        lowLimit = CSng(Val)
                    Else
                        lowLimit = 0.0!
                    End If
                    ' The requested low limit is raised to the controller's "SL" default for this
                    ' loop type and loop number. For example, if GetDefault returns "0" and Val is
                    ' "-5", then -5 < 0, so lowLimit becomes 0. Values at or above the default
                    ' pass through unchanged.
                    If lowLimit < CSng(moController.GetDefault("SL", LoopType, miLpNumber)) Then
                        lowLimit = CSng(moController.GetDefault("SL", LoopType, miLpNumber))
                        ' After clamping, the stored string is rewritten, so the dictionary holds
                        ' the clamped value instead of the raw text stored above.
                        moLoopCfg("SetpointLowLimit") = CStr(lowLimit)
                    End If
                    Me.mfSPLoLim = lowLimit
                Case "SetpointHighLimit"
                    Dim hiLimit As Single
                    If IsNumeric(Val) Then
                        hiLimit = CSng(Val)
                    Else
                        ' Non-numeric text starts the high limit at 100 before the clamp below is
                        ' applied.
                        hiLimit = 100.0!
                    End If
                    ' The high limit is lowered to the controller's "SH" default when it exceeds
                    ' it. For example, with a default of 14 and Val "20", hiLimit becomes 14, and
                    ' "14" is written back to moLoopCfg. Values at or below the default pass
                    ' through unchanged.
                    If hiLimit > CSng(moController.GetDefault("SH", LoopType, miLpNumber)) Then
                        hiLimit = CSng(moController.GetDefault("SH", LoopType, miLpNumber))
                        moLoopCfg("SetpointHighLimit") = CStr(hiLimit)
                    End If
                    Me.mfSPHiLim = hiLimit
                Case "Active"
                    If UCase(Val) = "TRUE" Then
                        Me.mbActive = True
                    Else
                        Me.mbActive = False
                    End If

                Case "ABSLow"
                    If IsNumeric(Val) Then
                        Me.mdABSLoLim = CDbl(Val)
                    Else
                        ' The absolute and deviation alarm limits are parsed as Double and fall
                        ' back to 0.
                        Me.mdABSLoLim = 0.0#
                    End If
                Case "ABSHigh"
                    If IsNumeric(Val) Then
                        Me.mdABSHiLim = CDbl(Val)
                    Else
                        Me.mdABSHiLim = 0.0#
                    End If
                Case "ABSEnable"
                    If UCase(Val) = "TRUE" Then
                        Me.mbABSEnable = True
                    Else
                        Me.mbABSEnable = False
                    End If
                Case "ABSAudible"
                    If UCase(Val) = "TRUE" Then
                        Me.mbABSAudible = True
                    Else
                        Me.mbABSAudible = False
                    End If
                Case "DEVLow"
                    If IsNumeric(Val) Then
                        Me.mdDEVLoLim = CDbl(Val)
                    Else
                        Me.mdDEVLoLim = 0.0#
                    End If
                Case "DEVHigh"
                    If IsNumeric(Val) Then
                        Me.mdDEVHiLim = CDbl(Val)
                    Else
                        Me.mdDEVHiLim = 0.0#
                    End If
                Case "DEVEnable"
                    If UCase(Val) = "TRUE" Then
                        Me.mbDEVEnable = True
                    Else
                        Me.mbDEVEnable = False
                    End If
                Case "DEVAudible"
                    If UCase(Val) = "TRUE" Then
                        Me.mbDEVAudible = True
                    Else
                        Me.mbDEVAudible = False
                    End If
                Case "AlarmShutDnMask"
                    If IsNumeric(Val) Then
                        ' The shutdown mask is converted with CLng, so fractional text is rounded
                        ' before it is stored. For example, "3.7" gives 4.
                        Me.miAlarmShutDnMask = CLng(Val)
                    Else
                        Me.miAlarmShutDnMask = 0
                    End If
                Case "ShutDown"
                    If UCase(Val) = "TRUE" Then
                        Me.mbSupvShutDn = True
                    Else
                        Me.mbSupvShutDn = False
                    End If
                Case "AgitBoostStart"
                    If IsNumeric(Val) Then
                        Me.mfAgitBoostStart = CSng(Val)
                    Else
                        Me.mfAgitBoostStart = 0.0!
                    End If
                Case "AgitBoostInc"
                    If IsNumeric(Val) Then
                        Me.mfAgitBoostInc = CSng(Val)
                    Else
                        Me.mfAgitBoostInc = 0.0!
                    End If
                Case "ProfileEnabled"
                    If UCase(Val) = "TRUE" Then
                        Me.mbProfileEnabled = True
                    Else
                        Me.mbProfileEnabled = False
                    End If
                Case "SetpointProfile"
                    ' Profile names are stored verbatim, with no check on content or existence.
                    Me.msSetpointProfile = Val
                Case "CascadeProfile"
                    Me.msCascadeProfile = Val
                Case "NotifyEnabled"
                    If UCase(Val) = "TRUE" Then
                        Me.mbNotifyEnabled = True
                    Else
                        Me.mbNotifyEnabled = False
                    End If
                Case "CalibratePump"
                    If UCase(Val) = "TRUE" Then
                        Me.mbCalPump = True
                    Else
                        Me.mbCalPump = False
                    End If
                Case "LoopOnTime1Enabled" 'Added 2/26/2016 for B620
                    If UCase(Val) = "TRUE" Then
                        mbOnTime1En = True
                    Else
                        mbOnTime1En = False
                    End If
                Case "LoopOnTime2Enabled" 'Added 2/26/2016 for B620
                    If UCase(Val) = "TRUE" Then
                        mbOnTime2En = True
                    Else
                        mbOnTime2En = False
                    End If
                Case "LoopOnTime1" 'Added 2/26/2016 for B620
                    If IsNumeric(Val) Then
                        ' The on-time values are written through the LoopOnTime1 and LoopOnTime2
                        ' members as Double, falling back to 0.
                        LoopOnTime1 = CDbl(Val)
                    Else
                        LoopOnTime1 = 0.0
                    End If
                Case "LoopOnTime2" 'Added 2/26/2016 for B620
                    If IsNumeric(Val) Then
                        LoopOnTime2 = CDbl(Val)
                    Else
                        LoopOnTime2 = 0.0
                    End If
                Case "LoopPMTime" 'Added 2/26/2016 for B620
                    If IsNumeric(Val) Then
                        LoopPMTime = CInt(Val)
                    Else
                        ' The PM time goes through the LoopPMTime member as an integer, with 2000
                        ' as the fallback.
                        LoopPMTime = 2000
                    End If
                Case "EnableTempComp" 'Added 10/17/16 for cal pH
                    If UCase(Val) = "TRUE" Then
                        Me.mbEnableTempComp = True
                    Else
                        Me.mbEnableTempComp = False
                    End If
                Case "CalTemp" 'Added 10/17/16 for cal pH
                    If IsNumeric(Val) Then
                        Me.mfCalTemp = CSng(Val)
                    Else
                        ' The calibration temperature falls back to 0 when the text is not
                        ' numeric.
                        Me.mfCalTemp = 0.0!
                    End If

            End Select
            ' Reached for every key present in moLoopCfg, whether or not a Case matched it and
            ' whether or not a fallback was used.
            Return True
        End If
        ' The name was not a configuration key, so the dictionary and all fields are left as they
        ' were.
        Return False

    End Function
#End Region

End Class
