' Builds loop configuration records. Each routine writes the name, units, input and loop-type
' settings for one loop number into a clsLoopCfgBuilder, choosing the input from the device
' assignment. It then does one of two things. If the alias, the bVesselChg flag and the stored
' loop type still agree, it carries over the alarm, tuning and calibration values already held in
' _bf315Unit.Loops for that loop. Otherwise it writes fixed defaults plus the unit's
' factory-default limits and gains. AliasName is written first in every routine because the
' carry-over test reads it back from the builder.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports R320.clsBF315Loop
Imports Bio2000.clsBio2000
Imports Bio2000.clsWPFCursor
Imports Microsoft.Win32
Imports R320.PublicData

Partial Public Class MaintenancePanel
    Inherits UserControl

    ''' <summary>
    ''' Fills moLpCfg with a pH loop for slot LpNum. DevAsgn below 4 selects an IT_PH input with
    ''' LT_PH; 4 and above selects an IT_ISM input with LT_DGPH. Prefix goes in front of both
    ''' display names, and Primary is stored as the text "True" or "False" under Primary1.
    ''' </summary>
    Private Sub BuildpHConfig(ByVal moLpCfg As clsLoopCfgBuilder, ByVal LpNum As Integer, ByVal Prefix As String, _
        ByVal DevAsgn As Integer, ByVal Primary As Boolean)
        With moLpCfg
            ' This must be written before the carry-over test below, which reads it back with
            ' GetItemVal and compares it with the loop's stored alias. Any change of Prefix
            ' therefore forces defaults.
            .SetItemVal("AliasName", Prefix & LocRM.GetString("sDispPH")) 'pH
            .SetItemVal("LoopName", Prefix & LocRM.GetString("sDispPHS")) 'pH Loop
            .SetItemVal("Active", "True")
            .SetItemVal("Units", "pH")
            .SetItemVal("DecimalPlaces", "2")
            .SetItemVal("EnableCalibration", "True")
            .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_2CH_DIRECT))
            If Primary = True Then
                .SetItemVal("Primary1", "True")
            Else
                .SetItemVal("Primary1", "False")
            End If
            ' Both branches write module 1, the same InputDevice and cascade limits 12 and 2. Only
            ' LoopType and InputType differ.
            If DevAsgn < 4 Then
                .SetItemVal("LoopType", CStr(CInt(LpType.LT_PH))) 'pH 
                .SetItemVal("InputType", CStr(InType.IT_PH))
                .SetItemVal("InputModule", "1")
                .SetItemVal("InputDevice", CStr(DevAsgn))
                .SetItemVal("CascadeHighLimit", "12")
                .SetItemVal("CascadeLowLimit", "2")
            Else
                ' DevAsgn 8 or more also lands here, but the carry-over test accepts LT_DGPH only
                ' for 4 to 7, so such a loop always gets defaults.
                .SetItemVal("LoopType", CStr(CInt(LpType.LT_DGPH))) 'pH DG
                .SetItemVal("InputType", CStr(InType.IT_ISM))
                .SetItemVal("InputModule", "1")
                .SetItemVal("InputDevice", CStr(DevAsgn))
                .SetItemVal("CascadeHighLimit", "12")
                .SetItemVal("CascadeLowLimit", "2")
            End If
            'Will be used instead of any defaults if the vessel hasn't changed 
            If (_bf315Unit.Loops(LpNum).AliasName = .GetItemVal("AliasName")) And _
              Not bVesselChg And _
              (((_bf315Unit.Loops(LpNum).LoopType = LpType.LT_PH) And (DevAsgn < 4)) Or _
                ((_bf315Unit.Loops(LpNum).LoopType = LpType.LT_DGPH) And (DevAsgn >= 4) _
                    And (DevAsgn < 8))) Then
                ' Reached only when the stored alias matches, bVesselChg is False, and the stored
                ' type fits DevAsgn: LT_PH for 0 to 3, or LT_DGPH for 4 to 7. For example, DevAsgn
                ' 5 with a stored LT_PH fails and takes defaults. And does not short-circuit, so
                ' every part of the test is evaluated. Each value is copied back as text with
                ' CStr.
                .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(LpNum).AlarmShutDnMask))
                .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(LpNum).ABSHighLimit))
                .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(LpNum).ABSLowLimit))
                .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(LpNum).ABSEnable))
                .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(LpNum).ABSAudible))
                .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(LpNum).DEVHighLimit))
                .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(LpNum).DEVLowLimit))
                .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(LpNum).DEVEnable))
                .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(LpNum).DEVAudible))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(LpNum).SetPoint))
                .SetItemVal("PGain", CStr(_bf315Unit.Loops(LpNum).PGain))
                .SetItemVal("IGain", CStr(_bf315Unit.Loops(LpNum).IGain))
                .SetItemVal("DGain", CStr(_bf315Unit.Loops(LpNum).DGain))
                .SetItemVal("NormConst", CStr(_bf315Unit.Loops(LpNum).NormConst))
                .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(LpNum).FilterBand))
                .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(LpNum).FilterGain))
                .SetItemVal("InputOffset", CStr(_bf315Unit.Loops(LpNum).InputOffset))
                .SetItemVal("ZeroStandard", CStr(_bf315Unit.Loops(LpNum).ZeroStandard))
                .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(LpNum).CalSpanGain))
                .SetItemVal("DeadBand", CStr(_bf315Unit.Loops(LpNum).DeadBand))
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(LpNum).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(LpNum).NotifyEnabled))
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(LpNum).SPHighLimit))
                .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(LpNum).SPLowLimit))
                .SetItemVal("EnableTempComp", CStr(_bf315Unit.Loops(LpNum).EnableTempComp))
                .SetItemVal("CalTemp", CStr(_bf315Unit.Loops(LpNum).CalTemp))
            Else
                'Set all to the defaults
                .SetItemVal("AlarmShutDnMask", "0")
                ' DGain, FilterBand, FilterGain, SetpointProfile and NotifyEnabled are written
                ' only on the carry-over path, not on this one.
                .SetItemVal("ABSHigh", "14")
                .SetItemVal("ABSLow", "0")
                .SetItemVal("ABSEnable", "False")
                .SetItemVal("ABSAudible", "False")
                .SetItemVal("DEVHigh", "0.5")
                .SetItemVal("DEVLow", "0.5")
                .SetItemVal("DEVEnable", "False")
                .SetItemVal("DEVAudible", "False")
                .SetItemVal("Setpoint", "7.0")
                ' Limits, gains and the normalization constant come from the unit's factory tables
                ' keyed by LT_PH and LpNum. The same key is used whether LoopType above was LT_PH
                ' or LT_DGPH.
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.FactoryDefSPHighLim(LpType.LT_PH, LpNum)))
                .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.FactoryDefSPLowLim(LpType.LT_PH, LpNum)))
                .SetItemVal("PGain", CStr(_bf315Unit.FactoryDefPGain(LpType.LT_PH, LpNum)))
                .SetItemVal("IGain", CStr(_bf315Unit.FactoryDefIGain(LpType.LT_PH, LpNum)))
                .SetItemVal("NormConst", CStr(_bf315Unit.FactoryDefNormConst(LpType.LT_PH, LpNum)))
                .SetItemVal("DeadBand", "0")
                ' Calibration defaults depend on the input. Devices 0 to 3 get an offset, a zero
                ' standard and a span gain. Devices 4 to 7 get only a zero standard of 0.0. Device
                ' 8 or more gets none of the three.
                If DevAsgn < 4 Then
                    .SetItemVal("InputOffset", "32768")
                    .SetItemVal("ZeroStandard", "7.0")
                    .SetItemVal("CalSpanGain", "0.00103")
                ElseIf DevAsgn < 8 Then
                    .SetItemVal("ZeroStandard", "0.0")
                End If
                ' Temperature compensation defaults to off here, whereas BuildpH1Config defaults
                ' it to on.
                .SetItemVal("EnableTempComp", "False")
                .SetItemVal("CalTemp", "25.0")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same as BuildpHConfig except for the IT_1PH input type and a default EnableTempComp of True.
    ''' The carry-over test, the LT_PH factory keys and the DevAsgn ranges are identical, so edits
    ''' to shared fields must be made in both methods to keep them matching.
    ''' </summary>
    Private Sub BuildpH1Config(ByVal moLpCfg As clsLoopCfgBuilder, ByVal LpNum As Integer, ByVal Prefix As String, _
        ByVal DevAsgn As Integer, ByVal Primary As Boolean)
        With moLpCfg
            .SetItemVal("AliasName", Prefix & LocRM.GetString("sDispPH")) 'pH
            .SetItemVal("LoopName", Prefix & LocRM.GetString("sDispPHS")) 'pH Loop
            .SetItemVal("Active", "True")
            .SetItemVal("Units", "pH")
            .SetItemVal("DecimalPlaces", "2")
            .SetItemVal("EnableCalibration", "True")
            .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_2CH_DIRECT))
            If Primary = True Then
                .SetItemVal("Primary1", "True")
            Else
                .SetItemVal("Primary1", "False")
            End If
            If DevAsgn < 4 Then
                .SetItemVal("LoopType", CStr(CInt(LpType.LT_PH))) 'pH 
                ' IT_1PH is the only input-side difference from BuildpHConfig. The DG branch below
                ' is unchanged.
                .SetItemVal("InputType", CStr(InType.IT_1PH))
                .SetItemVal("InputModule", "1")
                .SetItemVal("InputDevice", CStr(DevAsgn))
                .SetItemVal("CascadeHighLimit", "12")
                .SetItemVal("CascadeLowLimit", "2")
            Else
                .SetItemVal("LoopType", CStr(CInt(LpType.LT_DGPH))) 'pH DG
                .SetItemVal("InputType", CStr(InType.IT_ISM))
                .SetItemVal("InputModule", "1")
                .SetItemVal("InputDevice", CStr(DevAsgn))
                .SetItemVal("CascadeHighLimit", "12")
                .SetItemVal("CascadeLowLimit", "2")
            End If
            'Will be used instead of any defaults if the vessel hasn't changed
            If (_bf315Unit.Loops(LpNum).AliasName = .GetItemVal("AliasName")) And _
              Not bVesselChg And _
              (((_bf315Unit.Loops(LpNum).LoopType = LpType.LT_PH) And (DevAsgn < 4)) Or _
                ((_bf315Unit.Loops(LpNum).LoopType = LpType.LT_DGPH) And (DevAsgn >= 4) _
                    And (DevAsgn < 8))) Then
                ' Same carry-over test as BuildpHConfig: the alias must match, bVesselChg must be
                ' False, and the stored type must be LT_PH for 0 to 3 or LT_DGPH for 4 to 7.
                .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(LpNum).AlarmShutDnMask))
                .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(LpNum).ABSHighLimit))
                .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(LpNum).ABSLowLimit))
                .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(LpNum).ABSEnable))
                .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(LpNum).ABSAudible))
                .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(LpNum).DEVHighLimit))
                .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(LpNum).DEVLowLimit))
                .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(LpNum).DEVEnable))
                .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(LpNum).DEVAudible))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(LpNum).SetPoint))
                .SetItemVal("PGain", CStr(_bf315Unit.Loops(LpNum).PGain))
                .SetItemVal("IGain", CStr(_bf315Unit.Loops(LpNum).IGain))
                .SetItemVal("DGain", CStr(_bf315Unit.Loops(LpNum).DGain))
                .SetItemVal("NormConst", CStr(_bf315Unit.Loops(LpNum).NormConst))
                .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(LpNum).FilterBand))
                .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(LpNum).FilterGain))
                .SetItemVal("InputOffset", CStr(_bf315Unit.Loops(LpNum).InputOffset))
                .SetItemVal("ZeroStandard", CStr(_bf315Unit.Loops(LpNum).ZeroStandard))
                .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(LpNum).CalSpanGain))
                .SetItemVal("DeadBand", CStr(_bf315Unit.Loops(LpNum).DeadBand))
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(LpNum).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(LpNum).NotifyEnabled))
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(LpNum).SPHighLimit))
                .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(LpNum).SPLowLimit))
                .SetItemVal("EnableTempComp", CStr(_bf315Unit.Loops(LpNum).EnableTempComp))
                .SetItemVal("CalTemp", CStr(_bf315Unit.Loops(LpNum).CalTemp))
            Else
                'Set all to the defaults
                .SetItemVal("AlarmShutDnMask", "0")
                .SetItemVal("ABSHigh", "14")
                .SetItemVal("ABSLow", "0")
                .SetItemVal("ABSEnable", "False")
                .SetItemVal("ABSAudible", "False")
                .SetItemVal("DEVHigh", "0.5")
                .SetItemVal("DEVLow", "0.5")
                .SetItemVal("DEVEnable", "False")
                .SetItemVal("DEVAudible", "False")
                .SetItemVal("Setpoint", "7.0")
                ' Factory values are keyed by LT_PH for both analog and DG loops, as in
                ' BuildpHConfig.
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.FactoryDefSPHighLim(LpType.LT_PH, LpNum)))
                .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.FactoryDefSPLowLim(LpType.LT_PH, LpNum)))
                .SetItemVal("PGain", CStr(_bf315Unit.FactoryDefPGain(LpType.LT_PH, LpNum)))
                .SetItemVal("IGain", CStr(_bf315Unit.FactoryDefIGain(LpType.LT_PH, LpNum)))
                .SetItemVal("NormConst", CStr(_bf315Unit.FactoryDefNormConst(LpType.LT_PH, LpNum)))
                .SetItemVal("DeadBand", "0")
                ' Devices 0 to 3 get all three calibration defaults, 4 to 7 only the zero
                ' standard, and 8 or more none of them.
                If DevAsgn < 4 Then
                    .SetItemVal("InputOffset", "32768")
                    .SetItemVal("ZeroStandard", "7.0")
                    .SetItemVal("CalSpanGain", "0.00103")
                ElseIf DevAsgn < 8 Then
                    .SetItemVal("ZeroStandard", "0.0")
                End If
                ' Defaults to on here, the one default that differs from BuildpHConfig.
                .SetItemVal("EnableTempComp", "True")
                .SetItemVal("CalTemp", "25.0")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills moLpCfg with a DO loop in % units with one decimal place. InpMod and DevAsgn together
    ''' pick the type: module 1 with device 0 to 3 gives LT_DO, module 1 with 4 to 7 gives LT_DGDO
    ''' on an ISM input, and module 9 with 0 to 3 gives LT_SSDO. Unlike the pH builders, this one
    ''' does not write OutputAction.
    ''' </summary>
    Private Sub BuildDOConfig(ByVal moLpCfg As clsLoopCfgBuilder, ByVal LpNum As Integer, ByVal Prefix As String, _
        ByVal InpMod As Integer, ByVal DevAsgn As Integer, ByVal Primary As Boolean)

        With moLpCfg
            .SetItemVal("AliasName", Prefix & LocRM.GetString("sDispsDO")) 'sDO
            .SetItemVal("LoopName", Prefix & LocRM.GetString("sDispsDOS")) 'sDO Loop
            .SetItemVal("Active", "True")
            .SetItemVal("Units", "%")
            .SetItemVal("DecimalPlaces", "1")
            .SetItemVal("EnableCalibration", "True")
            If Primary = True Then
                .SetItemVal("Primary1", "True")
            Else
                .SetItemVal("Primary1", "False")
            End If
            ' Any other pair, such as module 9 with device 4, matches none of these branches, so
            ' no LoopType, InputType, InputModule or InputDevice is written for it.
            If InpMod = 1 And DevAsgn < 4 Then
                .SetItemVal("LoopType", CStr(CInt(LpType.LT_DO))) 'sDO 
                .SetItemVal("InputType", CStr(InType.IT_DO))
                .SetItemVal("InputModule", "1")
                .SetItemVal("InputDevice", CStr(DevAsgn))
                .SetItemVal("SetpointHighLimit", "200")
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
            ElseIf InpMod = 1 And DevAsgn < 8 Then
                ' The ElseIf only runs once the first branch has failed, so with InpMod 1 this
                ' covers devices 4 to 7.
                .SetItemVal("LoopType", CStr(CInt(LpType.LT_DGDO))) 'sDO DG
                .SetItemVal("InputType", CStr(InType.IT_ISM))
                .SetItemVal("InputModule", "1")
                .SetItemVal("InputDevice", CStr(DevAsgn))
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("CascadeLowLimit", "0")
            ElseIf InpMod = 9 And DevAsgn < 4 Then
                ' For module 9, only device numbers below 4 are handled, and InputModule records 9
                ' rather than 1.
                .SetItemVal("LoopType", CStr(CInt(LpType.LT_SSDO))) 'sDO SS
                .SetItemVal("InputType", CStr(InType.IT_SSDO))
                .SetItemVal("InputModule", "9")
                .SetItemVal("InputDevice", CStr(DevAsgn))
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("CascadeLowLimit", "0")
            End If
            'Will be used instead of any defaults if the vessel hasn't changed
            If (_bf315Unit.Loops(LpNum).AliasName = .GetItemVal("AliasName")) And _
              Not bVesselChg And _
              (((_bf315Unit.Loops(LpNum).LoopType = LpType.LT_DO) And (DevAsgn < 4)) Or _
                ((_bf315Unit.Loops(LpNum).LoopType = LpType.LT_DGDO) And (DevAsgn >= 4) _
                            And (DevAsgn < 8)) Or
                ((_bf315Unit.Loops(LpNum).LoopType = LpType.LT_SSDO) And (DevAsgn < 4) And (InpMod = 9))) Then
                ' Kept only when the alias matches, bVesselChg is False and the stored type fits
                ' DevAsgn. InpMod is compared only for LT_SSDO, so a stored LT_DO below 4 is
                ' accepted for either module.
                .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(LpNum).AlarmShutDnMask))
                ' The stored alarm band is copied as is, so a loop kept across rebuilds retains
                ' whatever limits were last saved.
                .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(LpNum).ABSHighLimit))
                .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(LpNum).ABSLowLimit))
                .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(LpNum).ABSEnable))
                .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(LpNum).ABSAudible))
                .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(LpNum).DEVHighLimit))
                .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(LpNum).DEVLowLimit))
                .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(LpNum).DEVEnable))
                .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(LpNum).DEVAudible))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(LpNum).SetPoint))
                .SetItemVal("PGain", CStr(_bf315Unit.Loops(LpNum).PGain))
                .SetItemVal("IGain", CStr(_bf315Unit.Loops(LpNum).IGain))
                .SetItemVal("DGain", CStr(_bf315Unit.Loops(LpNum).DGain))
                .SetItemVal("NormConst", CStr(_bf315Unit.Loops(LpNum).NormConst))
                .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(LpNum).FilterBand))
                .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(LpNum).FilterGain))
                .SetItemVal("InputOffset", CStr(_bf315Unit.Loops(LpNum).InputOffset))
                .SetItemVal("ZeroStandard", CStr(_bf315Unit.Loops(LpNum).ZeroStandard))
                .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(LpNum).CalSpanGain))
                ' The stored-type test above does not compare InpMod for LT_DO, so a loop stored as LT_DO
                ' can reach here with InpMod 9. A kept gain outside 0.1 to 10, such as the LT_DO
                ' default 0.00301, is replaced with 1.0.
                If InpMod = 9 Then
                    'Because if the SSDO module has been properly setup, the CalSpanGain must
                    'have a value between 0.1 and 10, set it back to default if it isn't
                    Dim CalSpanGain As Single = CSng(.GetItemVal("CalSpanGain"))
                    ' Reads back the gain copied on the line above, so this check must stay after
                    ' that copy. For example, 2.5 is kept, while 12.0 is replaced with 1.0. Module
                    ' 1 loops skip the check entirely.
                    If CalSpanGain < 0.1 Or CalSpanGain > 10.0 Then .SetItemVal("CalSpanGain", "1.0")
                End If
                .SetItemVal("DeadBand", CStr(_bf315Unit.Loops(LpNum).DeadBand))
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(LpNum).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(LpNum).NotifyEnabled))
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(LpNum).SPHighLimit))
                .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(LpNum).SPLowLimit))
                ' OnModeScale and AgitBoostInc are handled only by this DO builder. EnableTempComp
                ' and CalTemp, which the pH builders write, are not written here.
                .SetItemVal("OnModeScale", CStr(_bf315Unit.Loops(LpNum).OnModeScale))
                .SetItemVal("AgitBoostInc", CStr(_bf315Unit.Loops(LpNum).AgitBoostInc))
            Else
                'Set all to the defaults
                .SetItemVal("AlarmShutDnMask", "0")
                ' Defaults are an absolute band of 0 to 200, a deviation of 5 each way and a
                ' setpoint of 50.0, all in the % units written above.
                .SetItemVal("ABSHigh", "200")
                .SetItemVal("ABSLow", "0")
                .SetItemVal("ABSEnable", "False")
                .SetItemVal("ABSAudible", "False")
                .SetItemVal("DEVHigh", "5")
                .SetItemVal("DEVLow", "5")
                .SetItemVal("DEVEnable", "False")
                .SetItemVal("DEVAudible", "False")
                .SetItemVal("Setpoint", "50.0")
                ' All three DO loop types take their factory limits and gains from the LT_DO key,
                ' including LT_DGDO and LT_SSDO.
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.FactoryDefSPHighLim(LpType.LT_DO, LpNum)))
                .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.FactoryDefSPLowLim(LpType.LT_DO, LpNum)))
                .SetItemVal("PGain", CStr(_bf315Unit.FactoryDefPGain(LpType.LT_DO, LpNum)))
                .SetItemVal("IGain", CStr(_bf315Unit.FactoryDefIGain(LpType.LT_DO, LpNum)))
                .SetItemVal("NormConst", CStr(_bf315Unit.FactoryDefNormConst(LpType.LT_DO, LpNum)))
                .SetItemVal("DeadBand", "0")
                ' These two are always written on the default path, whatever the device or module.
                .SetItemVal("OnModeScale", "0.3")
                .SetItemVal("AgitBoostInc", "0.03")
                ' Devices 0 to 3 get an offset of 0 and a zero standard of 0.0. Devices 4 to 7 get
                ' only the zero standard, and 8 or more get none of these.
                If DevAsgn < 4 Then
                    .SetItemVal("InputOffset", "0")
                    .SetItemVal("ZeroStandard", "0.0")
                    ' Module 9 gets a span gain of 1.000, inside the 0.1 to 10 range checked on
                    ' the carry-over path. Module 1 gets 0.00301, which that check would replace
                    ' if the loop were later rebuilt on module 9.
                    If InpMod = 9 Then
                        .SetItemVal("CalSpanGain", "1.000")
                    Else
                        .SetItemVal("CalSpanGain", "0.00301")
                    End If
                ElseIf DevAsgn < 8 Then
                    .SetItemVal("ZeroStandard", "0.0")
                End If
            End If
        End With
    End Sub

End Class
