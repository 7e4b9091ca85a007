Option Strict Off
Option Explicit On

Imports BF315OPCProvider
Imports BF315SVR.QUAVOVEXController

''' <summary>
''' Answers OPC reads, quality queries and writes for one controller. Each item handle is split into
''' a register (Handle \ 256) and an index (Handle Mod 256), and the register decides where the call
''' goes: loop objects in goLoops, hardware modules in objController.HdwModules, the data logger,
''' configuration and recipe files in the WRITEDRIVE Active folder, or network settings read through
''' WMI. Registers 180 to 196 split the index again, into a module code (index Mod 64) and a channel
''' (index \ 64), for a staged calibration workflow. A write to register 76 sets that channel's
''' CalInProcess flag, and while it is set, reads return the module's working calibration parameters
''' instead of the stored data. A True write to register 196 installs the module's calibration
''' buffer as the stored data and clears the flag. Most configuration writes then call
''' MainForm.RequestCfgWrite or set OPCSvr.CfgChanged, and the ISO 8601 helpers convert calibration
''' and run-time dates to and from yyyy-mm-ddTHH:MM:SS strings.
''' </summary>
Public Class clsGenericOPCInterface
    Inherits OPCDeviceInterface

    ''' <summary>
    ''' Per-channel calibration-session flags, indexed by channel (index \ 64) with four elements, 0
    ''' to 3. A register 76 write sets or clears one flag, ReadValue checks it to choose between
    ''' working and stored calibration values, and a True write to register 196 clears it. The array
    ''' is an instance field, so each interface object keeps its own flags.
    ''' </summary>
    Dim CalInProcess(3) As Boolean

    ''' <summary>
    ''' The runtime type of the returned Object depends on the register: Boolean, String, Single,
    ''' Integer, Long, Date, an array, or a Double 0.0 fallback. The calibration branches and the
    ''' loop-existence check run before the Try, so their exceptions reach the caller. Anything that
    ''' throws inside the Try returns 0.0 instead.
    ''' </summary>
    Public Overrides Function ReadValue(ByVal Handle As Long) As Object

        ' This sub handles OPC read requests for values on both local and remote controllers.
        Dim reg As Integer
        Dim ndx As Integer
        Dim CI As Integer

        ' The handle packs register and index. For Handle 46145, 46145 \ 256 = 180 and 46145 Mod
        ' 256 = 65, so reg is 180 and ndx is 65.
        reg = CInt(Handle \ 256)
        ndx = CInt(Handle Mod 256)

        If reg = 76 Then
            ' For register 76 the channel sits in the upper two bits of the index: ndx 130 gives
            ' 130 \ 64 = 2, so channel 2's session flag is returned.
            CI = ndx \ 64
            Return CalInProcess(CI)
        ElseIf reg >= 180 And reg <= 196 Then
            ' Continuing the handle example, ndx 65 gives channel 65 \ 64 = 1 and module code 65
            ' Mod 64 = 1, so the module-1 branch below serves channel 1.
            CI = ndx \ 64
            ' Only module codes 1, 8 and 9 carry calibration registers. Any other code, and any
            ' register from 180 to 196 that a branch does not list, reads as 0.0.
            Select Case ndx Mod 64
                Case 1
                    Select Case reg
                        Case 196 ' in process flag
                            ' Register 196 triggers a commit only when written, so reading it in
                            ' this branch returns False.
                            Return False
                        Case 180 ' Date
                            Dim d As Date
                            If CalInProcess(CI) Then
                                ' During a session the date sits in parameter slot 5 as an OLE
                                ' Automation double, so it is turned back into a Date with
                                ' Date.FromOADate before formatting.
                                d = Date.FromOADate(objController.HdwModules(1).GetISMCalParam(CI, 5))
                                Return DateToISO8601Date(d)
                            Else
                                ' Outside a session the stored date comes from ISMCalDate at CI +
                                ' 4, so channel 1 reads entry 5. The module-9 branch indexes its
                                ' date table by the channel directly.
                                Return DateToISO8601Date(objController.HdwModules(1).ISMCalDate(CI + 4))
                            End If

                        ' Registers 181 to 187 map to parameter indices 0 to 6 (reg - 181), so
                        ' register 183 reads index 2. The session flag picks either the working
                        ' parameter or the stored ISMProbeCalData value for the channel.
                        Case 181 To 187 ' Cal Values
                            If CalInProcess(CI) Then
                                Return objController.HdwModules(1).GetISMCalParam(CI, reg - 181)
                            Else
                                Return objController.HdwModules(1).ISMProbeCalData(CI, reg - 181)
                            End If
                        Case Else
                            Return 0.0

                    End Select
                Case 8  ' presens/Coolant flow module
                    ' Module code 8 has a single calibration set, so only channel 0 is served
                    ' here. GetQuality likewise reports 0 for this module's other channels.
                    If CI = 0 Then ' valid address only on index 0
                        Select Case reg
                            Case 196 ' in process flag
                                Return False
                            ' Registers 181 to 186 map to indices 0 to 5 of the module-8
                            ' calibration data. The session flag is checked at index 0 because
                            ' that is this module's only channel.
                            Case 181 To 186 ' Cal Values
                                If CalInProcess(0) Then
                                    Return objController.HdwModules(8).GetPresensCalParam(reg - 181)
                                Else
                                    Return objController.HdwModules(8).PresensCalData(reg - 181)
                                End If
                            Case Else
                                Return 0.0
                        End Select
                    Else
                        Return 0.0
                    End If
                ' Module code 9 follows the module-1 layout with four channels but has a wider
                ' range: registers 181 to 194 give indices 0 to 13. Its stored values are read
                ' through ISMProbeCalData on HdwModules(9).
                Case 9 ' NEW OptoDO module
                    Select Case reg
                        Case 196 ' in process flag
                            Return False
                        Case 180 ' Date
                            Dim d As Date
                            If CalInProcess(CI) Then
                                d = Date.FromOADate(objController.HdwModules(9).GetOptoDOCalParam(CI, 5))
                                Return DateToISO8601Date(d)
                            Else
                                Return DateToISO8601Date(objController.HdwModules(9).OptoDOcalDate(CI))
                            End If

                        Case 181 To 194 ' Cal Values
                            If CalInProcess(CI) Then
                                ' This branch converts each value with CSng before returning it,
                                ' both from the working parameters and from the stored data.
                                Return CSng(objController.HdwModules(9).GetOptoDOCalParam(CI, reg - 181))
                            Else
                                Return CSng(objController.HdwModules(9).ISMProbeCalData(CI, reg - 181))
                            End If
                        Case Else
                            Return 0.0
                    End Select

                Case Else
                    Return 0.0
            End Select

        ElseIf reg < 300 AndAlso IsNothing(goLoops(ndx)) Then
            'A nonexistent loop
            Return 0.0#
        Else
            ' A register below 300 only reaches this point when goLoops(ndx) is set, because the
            ' branch above returns 0.0 otherwise. That check also gates unit-level registers, so
            ' reading the version (register 21) needs goLoops(0) to exist.
            Try
                If reg < 300 Then
                    ' Registers below 300 cover unit, loop, logger, recipe and hardware items.
                    ' Many unit-level ones answer only for index 0 and return 0.0 or "Invalid
                    ' Device" for any other index.
                    Select Case reg
                        Case 86 'Reboot SBC
                            ' Reboot (86) and factory defaults (172) act only when written, and
                            ' reading either returns False.
                            Return False

                        Case 172 'Get Factory Defaults
                            Return False

                        Case 121 'Get date
                            ' The server's local clock is returned as a Date, not as the ISO
                            ' string used for calibration dates.
                            Return System.DateTime.Now

                        Case 21 'Get software version
                            If ndx = 0 Then
                                Return VERSION
                            Else
                                Return "Invalid Device"
                            End If

                        Case 205 ' get version of client software
                            If ndx = 0 Then
                                ' GetClientVersion returns the client executable's file version,
                                ' or its fallback text when that cannot be read.
                                Return GetClientVersion()
                            Else
                                Return "Invalid Device"
                            End If

                        Case 23 'Unit Number
                            If ndx = 0 Then
                                Return objController.UnitNumber
                            Else
                                Return 0.0
                            End If

                        Case 120 ' Get network info
                            ' The result is "DHCP|ip|subnet|gateway" from GetServerIPAddr, or an
                            ' empty string when no adapter data is available.
                            Return GetServerIPAddr()

                        Case 171 'Get trend parameters
                            ' Returns the whole trend parameter file as text, or an empty string
                            ' when the file is absent. A register 171 write replaces this same
                            ' file.
                            If System.IO.File.Exists(WRITEDRIVE + "Active\TrendParams.xml") Then
                                Dim TrendReader As New System.IO.StreamReader(WRITEDRIVE + "Active\TrendParams.xml")
                                Dim TrendPm As String = TrendReader.ReadToEnd
                                TrendReader.Close()
                                Return TrendPm
                            Else
                                Return ""
                            End If

                        Case 173 ' unit run time
                            If ndx = 0 Then
                                ' Run time is returned as an ISO 8601 string. The matching
                                ' register 173 write takes any value that CDate can parse.
                                Return DateToISO8601Date(objController.UnitRunTime)
                            Else
                                Return 0.0
                            End If

                        Case 209 ' states whether load factory default on OIT was done
                            If ndx = 0 Then
                                Return CInt(objController.UnitFactDefault)
                            Else
                                Return 0.0
                            End If

                        ' Registers 200 to 202 are also writable: WriteValue casts the register
                        ' number to the controller's ItemType and passes it to
                        ' ChangeCtrlConfigItem.
                        Case 200 ' Unit PM Time, wizard can read and write this item
                            If ndx = 0 Then
                                Return CSng(objController.UnitPMTime)
                            Else
                                Return 0.0
                            End If

                        Case 201 ' User PM Time, wizard can read and write this item
                            If ndx = 0 Then
                                Return CSng(objController.UserPMTime1)
                            Else
                                Return 0.0
                            End If

                        Case 202 ' User PM Time, wizard can read and write this item
                            If ndx = 0 Then
                                Return CSng(objController.UserPMTime2)
                            Else
                                Return 0.0
                            End If

                        Case 206 'Get Auto Cal time
                            If ndx = 0 Then
                                Return CInt(objController.AutoCalPhaseTime)
                            Else
                                Return 0
                            End If

                        Case 207 'Get Auto Cal All Stable
                            If ndx = 0 Then
                                Return objController.AutoCalAllStable
                            Else
                                Return 0
                            End If

                        ' Unlike the unit-level registers around it, this one is not limited to
                        ' index 0.
                        Case 203  ' prevmaint flag
                            ' prev maint
                            Return CInt(objController.PrevMaintNotifyEnabled)

                        Case 75 'EWF volume size
                            If ndx = 0 Then
                                Return objController.EWFVolSize
                            Else
                                Return 0.0
                            End If

                        Case 1 'Fermentation process variable- loop channel
                            ' Registers 1 to 20 read properties of the loop at goLoops(ndx). The
                            ' loop is known to exist here because of the existence check before
                            ' the Try.
                            Return goLoops(ndx).CurrValue

                        Case 2 'Setpoint
                            Return goLoops(ndx).SetPoint

                        Case 5 'Units of measure
                            Return goLoops(ndx).Units

                        Case 3 'Output Percent-remote loop channel
                            Return goLoops(ndx).OutPercent

                        Case 4 'Control Mode-loop channel
                            Return CInt(goLoops(ndx).ControlMode)

                        Case 6
                            Return goLoops(ndx).LpName

                        Case 7 'Loop Raw Input
                            Return goLoops(ndx).RawInput

                        Case 8 ' Loop Pump Total Flow
                            Return goLoops(ndx).PumpTotalFlowRate

                        Case 9 ' Loop alarm status
                            Return CInt(goLoops(ndx).AlarmStatus)

                        Case 10 ' Loop acknowlegement
                            Return goLoops(ndx).AckAlarm

                        Case 11
                            Return goLoops(ndx).AliasName

                        Case 12
                            Return goLoops(ndx).LoopType

                        Case 13
                            Return CSng(goLoops(ndx).PVSlope)

                        Case 14
                            Return CSng(goLoops(ndx).FactoryPGain)

                        Case 15
                            Return CSng(goLoops(ndx).FactoryIGain)

                        Case 16
                            Return CSng(goLoops(ndx).FactoryDGain)

                        Case 17
                            Return CSng(goLoops(ndx).FactoryNormConst)

                        Case 18
                            Return CSng(goLoops(ndx).FactoryDeadBand)

                        Case 19
                            Return CSng(goLoops(ndx).FactorySPLowLim)

                        Case 20
                            Return CSng(goLoops(ndx).FactorySPHighLim)

                        Case 208
                            Return CInt(goLoops(ndx).Health)

                        Case 204
                            Return CInt(goLoops(ndx).SerialDriverStatus)

                        Case 78
                            ' Registers 78 to 81 expose the logger's retrieval window and
                            ' intervals. Writes to 78, 79 and 81 take effect only for index 0.
                            Return gobjLogger.DataLogStart

                        Case 79
                            Return gobjLogger.DataLogEnd

                        Case 81
                            Return CInt(gobjLogger.RetrieveInterval)

                        Case 80 'Log Interval (in minutes)
                            Return CInt(gobjLogger.LogInterval)

                        Case 24
                            ' Returns the active controller configuration as produced by
                            ' clsXmlConfig.ReadConfigFile. A register 24 write with index 0
                            ' replaces that file and reloads it.
                            Dim ImportFile As String = WRITEDRIVE + "Active\CtrlConfig.Cfg"
                            Dim impConfig As New clsXmlConfig(ImportFile)
                            Return impConfig.ReadConfigFile

                        Case 25 'Get alarm log
                            Return objController.AlarmLog

                        Case 82 'Controller type
                            Return CInt(objController.UnitType)

                        Case 84 'Controller size
                            Return CSng(objController.VesselSize)

                        Case 83 ' controller mode
                            Return objController.ControllerMode

                        Case 113
                            ' Registers 113 and 114 both read back ActiveRecipeFile, because
                            ' loading a recipe (113) and saving one (114) each set that name.
                            Return gCtrlCfg("ActiveRecipeFile")

                        Case 114
                            Return gCtrlCfg("ActiveRecipeFile")

                        Case 115
                            Dim sTemp As String
                            sTemp = ""
                            Dim InFiles() As String
                            ' Builds a "|"-terminated list of recipe names from the Active folder,
                            ' so files A.rcp and B.rcp give "A|B|". An empty folder yields an
                            ' empty array with UBound -1, the loop is skipped, and "" is returned.
                            InFiles = IO.Directory.EnumerateFiles(WRITEDRIVE + "Active\", "*.rcp").ToArray
                            For t As Integer = 0 To UBound(InFiles)
                                Dim lpos As Integer = 1
                                Dim sFile As String
                                sFile = IO.Path.GetFileName(InFiles(t))
                                ' GetFileName has already removed the directory. This loop strips
                                ' any backslash-separated prefix that still remains and repeats
                                ' until InStr finds none.
                                While lpos > 0
                                    lpos = InStr(sFile, "\")
                                    If lpos > 0 Then
                                        sFile = Strings.Right(sFile, Len(sFile) - lpos)
                                    End If
                                End While
                                'trim off the file extension
                                sFile = Strings.Left(sFile, Len(sFile) - 4)
                                ' A file named only ".rcp" trims to "" and is left out of the
                                ' list.
                                If sFile <> "" Then
                                    sTemp = sTemp + sFile + "|"
                                End If
                            Next
                            Return sTemp

                        Case 116
                            Dim Srecipe As String
                            Srecipe = gCtrlCfg("StoredRecipeFile")
                            ' When the stored recipe name resolves inside the Active folder and
                            ' its file exists, the reply is "name|contents", the same layout a
                            ' register 116 write splits apart. Otherwise, or if reading the file
                            ' fails, only the name is returned.
                            If RecipePathInActive(Srecipe) AndAlso System.IO.File.Exists(WRITEDRIVE + "Active\" + Srecipe + ".rcp") Then
                                Try
                                    Dim ReciperReader As New System.IO.StreamReader(WRITEDRIVE + "Active\" + Srecipe + ".rcp")
                                    Dim RecpContent As String = ReciperReader.ReadToEnd
                                    ReciperReader.Close()

                                    Srecipe = Srecipe + "|" + RecpContent
                                    Return Srecipe
                                Catch ex As Exception
                                    Return gCtrlCfg("StoredRecipeFile")
                                End Try
                            Else
                                Return Srecipe
                            End If

                        Case 85
                            Return CInt(objController.GasMixMode)

                        Case 117
                            Return objController.OvlyMixMode

                        Case 104
                            Return objController.GasMixPeriod

                        Case 105
                            Return CInt(objController.GasOvlyMixPeriod)

                        Case 87
                            Return CSng(objController.MixTotalFlow)

                        Case 88
                            Return CSng(objController.MixMinFlow)

                        Case 160
                            Return CSng(objController.MaxOvlyFlow)
                        Case 161
                            Return CSng(objController.MinOvlyFlow)
                        Case 89
                            Return objController.OverlayMix

                        Case 90
                            Return objController.OverlayTMFC

                        Case 91
                            Return CLng(objController.GasMixCycleTime)

                        Case 92
                            Return CLng(objController.GasMixOffTime)

                        Case 93
                            'TMFC control type
                            Return objControlBus.TMFCType

                        Case 95 'Scale Option
                            Return objController.ScaleOpt

                        Case 94 'OIT Locked
                            Return objController.OITLocked

                        Case 96
                            Return objController.ExHtrOn

                        Case 99
                            Return objController.HdwModules(8).OptopHSampleRate

                        Case 97
                            Return objController.HdwModules(6).Active

                        Case 98
                            Return objController.RedoxMode


                        Case 100
                            Return objController.NumTMFCs


                        Case 162
                            Return objController.UserSerialPorts
                        Case 163 ' current connection list
                            Return objController.ConnectionList

                        Case 164
                            Return ""

                        Case 101 'Vessel Type- Glass/SS (stainless steel)
                            Return objController.VesselType

                        Case 102 'Drive Type- Limit Switch/Magnetic
                            Return objController.DriveType

                        Case 155 'Drive Type- Limit Switch/Magnetic /VR
                            Return objController.DriveMotor

                        Case 156
                            Return objController.SpargeConfig

                        Case 103 'Add TIC Present
                            Return objController.TempControl

                        Case 106
                            Return CStr(objController.TMFCRange)

                        Case 107
                            Return CStr(objController.OvlyRange)

                        Case 108
                            Return objController.TMFC1SerNum

                        Case 109
                            Return objController.TMFC2SerNum

                        Case 110
                            Return objController.TMFC3SerNum

                        Case 111
                            Return objController.TMFC4SerNum

                        Case 112
                            Return objController.TMFCOSerNum


                        Case 118 'Alarm Active
                            Return objController.EFTStartDate

                        Case 122
                            Return CSng(objController.EFT)

                        Case 119
                            Return CInt(objController.RunBatch)

                        Case 127
                            Return CInt(objController.EMailSecureLogon)

                        Case 123
                            Return objController.EMailServer

                        Case 124
                            Return objController.EMailUser

                        Case 128
                            Return objController.EMailSender

                        Case 129
                            Return objController.EMailToList

                        Case 125
                            Return objController.EMailPassword

                        Case 130
                            Return objController.SMSToList

                        Case 126
                            Return CInt(objController.EMailServerPort)

                        Case 131 'Alarm Level1
                            Return CInt(objController.Level1)

                        Case 132 'Alarm Level2
                            Return CInt(objController.Level2)

                        Case 133 'Alarm Level3
                            Return CInt(objController.Level3)

                        Case 157
                            Return CSng(objController.Level1Sensitivity)

                        Case 158
                            Return CSng(objController.Level2Sensitivity)

                        Case 159
                            Return CSng(objController.Level3Sensitivity)

                        Case 134 'Alarm Level1 Alarm Mode
                            Return objController.Level1AlarmMode

                        Case 135 'Alarm Level2 Alarm Mode
                            Return objController.Level2AlarmMode

                        Case 136 'Alarm Level3 Alarm Mode
                            Return objController.Level3AlarmMode

                        Case 137
                            Return CStr(objController.Level1ShutDnMask)

                        Case 138
                            Return CStr(objController.Level2ShutDnMask)

                        Case 139
                            Return CStr(objController.Level3ShutDnMask)


                        Case 143
                            Return CInt(objController.Level1Audible)

                        Case 144
                            Return CInt(objController.Level2Audible)

                        Case 145
                            Return CInt(objController.Level3Audible)

                        Case 168
                            Return objController.Level1Notify

                        Case 169
                            Return objController.Level2Notify

                        Case 170
                            Return objController.Level3Notify

                        Case 140
                            Return CInt(objController.Level1AckAlarm)

                        Case 141
                            Return CInt(objController.Level2AckAlarm)

                        Case 142
                            Return CInt(objController.Level3AckAlarm)

                        Case 146
                            Return False

                        Case 165
                            Return CSng(objController.HeaterHighLimit)

                        Case 166
                            Return CSng(objController.HeaterLowLimit)

                        Case 167
                            Return CSng(objController.HeaterLowReset)

                        Case 175
                            Return objController.AutoCal100Mode

                        Case 174
                            Return objController.AutoCalZeroMode

                        Case 197
                            Return CSng(objController.AutoCalAgitSP)

                        Case 198
                            Return CSng(objController.AutoCalFlowSP)

                        Case 199
                            Return CSng(objController.AutoCalTempSP)

                        Case 176
                            Return CSng(objController.AutoCalFactor)

                        Case 178
                            Return objController.AutoCalPolMins

                        Case 179
                            Return objController.AutoCalLpNum

                        Case 177
                            Return objController.AutoCalState

                        ' Registers 147 to 154 select raw input channel 0 to 7 (reg - 147) of the
                        ' module at bus number ndx. A missing module gives 0.
                        Case 147 To 154  'raw input
                            If objController.HdwModules(ndx) IsNot Nothing Then
                                Return objController.HdwModules(ndx).RawInput(reg - 147)
                            Else
                                Return 0
                            End If
                        ' Registers 26 to 71 treat ndx as a module bus number, and they return
                        ' "Not Available" when there is no controller object.
                        Case 26 To 71
                            '------------------------------------------
                            'Hardware. The ndx parameter used for these selects is always the module bus number
                            '------------------------------------------
                            If objController Is Nothing Then
                                Return "Not Available"
                            End If

                            ' For bus slots 16 to 30, register 28 returns calibration data
                            ' flattened to a one-dimensional array. Slot 17 maps to module 1 and
                            ' slot 25 to module 9 (ndx - 16), and every other slot in that range
                            ' returns six zeros.
                            If reg = 28 Then
                                If ndx >= 16 And ndx <= 30 Then
                                    ' These are the Control Bus Slots
                                    Dim s() As Double
                                    If ndx = 17 Or ndx = 25 Then
                                        Dim sProbeData(,) As Double = objController.HdwModules(ndx - 16).ISMProbeCalData
                                        ' The flat length is rows times columns: a 4 x 6 array
                                        ' (UBounds 3 and 5) gives ReDim s(23), which is 24
                                        ' elements.
                                        ReDim s((UBound(sProbeData, 1) + 1) * (UBound(sProbeData, 2) + 1) - 1)
                                        For i = 0 To UBound(sProbeData, 1)
                                            For ii = 0 To UBound(sProbeData, 2)
                                                ' The layout is row-major: element (i, ii) lands at
                                                ' i * columns + ii, so with six columns (2, 3) goes
                                                ' to 15. A register 28 write to slot 17 or 25
                                                ' rebuilds the two-dimensional array with the same
                                                ' formula.
                                                s((i * (UBound(sProbeData, 2) + 1)) + ii) = sProbeData(i, ii)
                                            Next
                                        Next
                                    Else
                                        ReDim s(5)
                                        For i = 0 To 5
                                            s(i) = 0.0
                                        Next
                                    End If
                                    Return s
                                End If
                            ElseIf ndx = 31 Then
                                Select Case reg
                                    Case 26 'Get TMFC module name
                                        Return objControlBus.NewHardware.HdwModules(10).ModuleName
                                    Case 29 'Get TMFC module info
                                        Return objControlBus.NewHardware.HdwModules(10).ModInfo
                                    Case 30 'Get TMFC (new) module type
                                        Return objControlBus.NewHardware.HdwModules(10).ModType
                                    Case 31 'Module Active
                                        Return objControlBus.NewHardware.HdwModules(10).Active
                                    Case 34
                                        Return "NewTMFC"
                                End Select
                            End If

                            ' From here on ndx must name a present module. Register 28 for an
                            ' index outside 16 to 30 also lands here and returns ISMProbeCalData
                            ' as a two-dimensional array, without flattening.
                            If objController.HdwModules(ndx) Is Nothing Then
                                Return "Not Available"
                            End If

                            Select Case reg
                                Case 26 'Get TMFC module name
                                    Return objController.HdwModules(ndx).ModuleName
                                Case 29 'Get TMFC module info
                                    Return objController.HdwModules(ndx).ModInfo
                                Case 30 'Get TMFC module type
                                    Return objController.HdwModules(ndx).ModType
                                Case 31 'Module Active
                                    Return objController.HdwModules(ndx).Active
                                Case 32  ' good modbus message count
                                    Return objController.HdwModules(ndx).GoodCount
                                Case 33  ' modbus message error count
                                    Return objController.HdwModules(ndx).ErrorCount
                                Case 67  ' TMFC Model number - measured
                                    Return objController.HdwModules(ndx).TMFCModelNumber
                                Case 68  ' TMFC Device ID - measured
                                    Return objController.HdwModules(ndx).TMFCDeviceID
                                Case 69  ' TMFC Turn down ratio
                                    Return CSng(objController.HdwModules(ndx).TMFCTurnDownRatio)
                                Case 70 ' TMFC Calibration pressure
                                    Return CSng(objController.HdwModules(ndx).TMFCCalPressure)
                                ' Registers 35 to 50 read output percent 0 to 15, and registers 51
                                ' to 66 read override 0 to 15, each offset by the start of its
                                ' range.
                                Case 35 To 50
                                    Return CSng(objController.HdwModules(ndx).GetOutputPct(reg - 35))
                                Case 51 To 66
                                    Return objController.HdwModules(ndx).OutputOverride(reg - 51)
                                    '-----------------------------------------------
                                Case 34 'TMFC Module Type
                                    ' The TMFC label comes from the bus number: 10 to 13 give
                                    ' "TMFC1" to "TMFC4" (ndx - 9), and 14 gives "OvlTMFC". These
                                    ' are the same strings a register 34 write recognises when it
                                    ' reassigns a slot.
                                    If ndx = 31 Then
                                        Return "NewTMFC"
                                    ElseIf ndx >= 10 And ndx <= 13 Then
                                        Return "TMFC" & CStr(ndx - 9)
                                    ElseIf ndx = 14 Then
                                        Return "OvlTMFC"
                                    Else : Return ""
                                    End If

                                Case 27  'Info string for a ISM Probe.
                                    Return objController.HdwModules(ndx).ISMProbeInfo

                                Case 28 'Cal data for an ISM Probe
                                    Return objController.HdwModules(ndx).ISMProbeCalData

                                Case 71 ' Cal Data for a Presens/coolant flow Module.
                                    Return objController.HdwModules(ndx).PresensCalData


                                Case Else
                                    Return 0.0
                            End Select
                            '------------------------------------------
                        Case Else
                            ' Any register below 300 that is not listed above reads as 0.0.
                            Return 0.0
                    End Select
                ElseIf reg < 1000 Then
                    'Loop configuration items. These are returned as the value of the item
                    Return goLoops(ndx).LoopConfig.ItemFromHandle(reg - 300)
                ElseIf reg = 1000 Then
                    ' Registers 1000 and 1001 return the logger's PV and setpoint history arrays
                    ' for loop ndx, or Nothing when there is no logger. Registers 300 to 999, just
                    ' above, map to loop configuration items through reg - 300.
                    If Not gobjLogger Is Nothing Then
                        Return gobjLogger.GetPVDLogArray(ndx) ' returns an array of double data for the PV History
                    Else
                        Return Nothing
                    End If

                ElseIf reg = 1001 Then
                    If Not gobjLogger Is Nothing Then
                        Return gobjLogger.GetSPDLogArray(ndx) ' returns an array of double data for the SP History
                    Else
                        Return Nothing
                    End If

                Else
                    ' Any register above 1001 reads as 0.0.
                    Return 0.0
                End If
            Catch ex As Exception
                Return 0.0
            End Try
        End If

    End Function

    ''' <summary>
    ''' Reads the version resource of the client executable at a fixed path under the drive that
    ''' DrivePath returns. Any failure, such as a missing file, gives "No Info Available".
    ''' </summary>
    Function GetClientVersion() As String
        Dim fvi As System.Diagnostics.FileVersionInfo
        Try
            fvi = System.Diagnostics.FileVersionInfo.GetVersionInfo(B310CTRL.DrivePath("C:\") & "NBSCTL\R320GUI\R320.exe")
            Return fvi.FileVersion
        Catch ex As Exception
            Return "No Info Available"
        End Try

    End Function

    ''' <summary>
    ''' Returns 192, the OPC Good quality code, or 0. It decodes handles the same way ReadValue
    ''' does. Register 76 is always good. Calibration registers are bad for unknown module codes and
    ''' for module-8 channels other than 0, and registers below 300 are bad when goLoops(ndx) is not
    ''' set. Every other item is good only while the control bus controller reports Active.
    ''' </summary>
    Public Overrides Function GetQuality(ByVal Handle As Long) As Short

        Dim reg As Integer
        Dim ndx As Integer
        Dim SubReg As Integer

        reg = CInt(Handle \ 256)
        ndx = CInt(Handle Mod 256)

        If reg = 76 Then
            Return 192
        ElseIf reg >= 180 And reg <= 196 Then
            SubReg = ndx \ 64
            Select Case ndx Mod 64
                ' Module code 1 accepts every channel and goes on to the controller-active check.
                Case 1
                Case 8 'presens coolant flow
                    If SubReg <> 0 Then ' only index 0 is valid for this module
                        Return 0
                    End If
                Case 9
                    If SubReg < 0 Or SubReg > 3 Then
                        Return 0
                    End If
                Case Else
                    Return 0
            End Select
        ElseIf reg < 300 AndAlso IsNothing(goLoops(ndx)) Then
            'A nonexistent loop
            Return 0
        End If

        'these should be okay
        Try
            ' Any exception while reading the controller's state, such as a missing control bus
            ' object, reports quality 0.
            If objControlBus.Controller.Active Then
                Return 192
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Applies a client write and returns whether it was accepted. Many branches do nothing for an
    ''' unexpected value yet still reach the final Return True, while any exception inside the main
    ''' Try returns False. Session-flag and calibration writes happen before that Try, so their
    ''' exceptions reach the caller.
    ''' </summary>
    Public Overrides Function WriteValue(ByVal Handle As Long, ByVal Value As Object) As Boolean


        Dim reg As Integer
        Dim ndx As Integer
        Dim CI As Integer

        reg = CInt(Handle \ 256)
        ndx = CInt(Handle Mod 256)

        If reg = 76 Then
            CI = ndx \ 64
            ' With Option Strict Off, Value is compared to True after coercion. Setting the flag
            ' only changes what later calibration reads return; it copies no data.
            If Value = True Then
                CalInProcess(CI) = True
            Else
                CalInProcess(CI) = False
            End If
            Return True
        ElseIf reg >= 180 And reg <= 196 Then
            CI = ndx \ 64
            Select Case ndx Mod 64
                Case 1
                    Select Case reg
                        Case 196 ' in process flag
                            ' Commit step. For every channel except the one being calibrated, it
                            ' passes that channel's stored slot-5 value (the date slot) to
                            ' SetISMCalParam. It then installs ISMCalBuff as the stored
                            ' ISMProbeCalData. A False value commits nothing and returns False.
                            If Value = True Then
                                Dim Channel As Integer
                                For Channel = 0 To 3
                                    If CI <> Channel Then
                                        objController.HdwModules(1).SetISMCalParam(Channel, 5, objController.HdwModules(1).ISMProbeCalData(Channel, 5))
                                    End If
                                Next
                                objController.HdwModules(1).ISMProbeCalData = objController.HdwModules(1).ISMCalBuff
                                ' CfgChanged tells the OPC server that configuration changed. If
                                ' the install above throws, the session flag stays set and the
                                ' exception reaches the caller.
                                OPCSvr.CfgChanged = True

                                CalInProcess(CI) = False

                                Return True
                            Else
                                Return False
                            End If
                        Case 180 ' dates
                            Dim d As Date
                            d = CDate(Value)
                            ' The date is stored in slot 5 as an OLE Automation double, the slot
                            ' that ReadValue register 180 turns back into a Date. This write is
                            ' accepted whether or not a session is open.
                            objController.HdwModules(1).SetISMCalParam(CI, 5, d.ToOADate)
                            Return True

                        Case 181 To 187 ' Cal Values
                            ' Registers 181 to 187 write indices 0 to 6. CDbl throws on a
                            ' non-numeric value, and since this code sits outside the Try, that
                            ' exception reaches the caller.
                            objController.HdwModules(1).SetISMCalParam(CI, reg - 181, CDbl(Value))
                            Return True
                        Case Else
                            Return False

                    End Select
                Case 8
                    If CI = 0 Then
                        Select Case reg
                            Case 196 ' in process flag
                                If Value = True Then
                                    ' The module-8 commit installs PresensCalBuff as
                                    ' PresensCalData directly, with no per-channel restore,
                                    ' because only channel 0 exists.
                                    objController.HdwModules(8).PresensCalData = objController.HdwModules(8).PresensCalBuff
                                    OPCSvr.CfgChanged = True
                                    CalInProcess(CI) = False
                                    Return True
                                Else
                                    Return False
                                End If
                            Case 181 To 186 ' Cal Values
                                objController.HdwModules(8).SetPresensCalParam(reg - 181, CDbl(Value))
                                Return True
                            Case Else
                                Return False

                        End Select
                    Else
                        Return False
                    End If
                Case 9  ' new OptoDO module
                    Select Case reg
                        Case 196 ' in process flag
                            ' Uses the same commit sequence as module 1: the other channels'
                            ' slot-5 values go through SetOptoDOCalParam, then OptoDOCalBuff is
                            ' installed.
                            If Value = True Then
                                Dim Channel As Integer
                                For Channel = 0 To 3
                                    If CI <> Channel Then
                                        objController.HdwModules(9).SetOptoDOCalParam(Channel, 5, objController.HdwModules(9).ISMProbeCalData(Channel, 5))
                                    End If
                                Next
                                objController.HdwModules(9).ISMProbeCalData = objController.HdwModules(9).OptoDOCalBuff
                                OPCSvr.CfgChanged = True

                                CalInProcess(CI) = False

                                Return True
                            Else
                                Return False
                            End If
                        Case 180 ' Date
                            Dim d As Date
                            d = CDate(Value)
                            objController.HdwModules(9).SetOptoDOCalParam(CI, 5, d.ToOADate)
                            Return True

                        Case 181 To 194 ' Cal Values
                            ' Registers 181 to 194 write indices 0 to 13.
                            objController.HdwModules(9).SetOptoDOCalParam(CI, reg - 181, CDbl(Value))
                            Return True

                        Case Else
                            Return False

                    End Select
                Case Else
                    Return False
            End Select

        ElseIf reg < 300 AndAlso IsNothing(goLoops(ndx)) Then
            ' Writes to registers below 300 are rejected when the loop index has no loop object.
            Return False
        Else
            ' Inside this Try any exception returns False through the empty Catch. Branches that
            ' do not return on their own end at Return True.
            Try
                If reg = 86 Then
                    ' A reboot happens only for a truthy value. A False value does nothing but
                    ' still reaches the final Return True.
                    If CBool(Value) Then
                        MainForm.RebootSBC()
                        Return True
                    End If
                ElseIf reg = 172 Then
                    If Value = True Then
                        ' Resets loop ndx through objController.Loops, then RequestCfgWrite(5)
                        ' asks MainForm to persist the configuration. Most configuration changes
                        ' below are followed by the same call with 5.
                        objController.Loops(ndx).SetFactoryDefaults()
                        MainForm.RequestCfgWrite(5)
                        Return True
                    Else
                        Return False
                    End If

                ElseIf reg = 173 Then

                    Dim d As Date
                    d = CDate(Value)
                    ' The register number itself is cast to the controller's ItemType, so
                    ' registers 173 and 200 to 203 depend on those enum values matching the
                    ' register numbers.
                    objController.ChangeCtrlConfigItem(CType(reg, B310CTRL.clsB310Controller.ItemType), d)
                    MainForm.RequestCfgWrite(5)
                    Return True
                ElseIf reg = 200 Or reg = 201 Or reg = 202 Then
                    objController.ChangeCtrlConfigItem(CType(reg, B310CTRL.clsB310Controller.ItemType), Value)
                    MainForm.RequestCfgWrite(5)
                    Return True
                ElseIf reg = 203 Then
                    'prev maint
                    objController.ChangeCtrlConfigItem(CType(reg, B310CTRL.clsB310Controller.ItemType), Value)
                    MainForm.RequestCfgWrite(5)
                    Return True
                ElseIf reg = 120 Then ' IP Address
                    ' Changing the IP address reboots the unit. After a half-second pause
                    ' RebootSBC is called and the thread spins in the empty loop, so this call
                    ' never returns a result.
                    objController.ChangeCtrlConfigItem(B310CTRL.clsB310Controller.ItemType.IPADDR, Value)
                    Threading.Thread.Sleep(500)
                    MainForm.RebootSBC()
                    While True : End While
                ElseIf reg = 121 Then
                    'Set OIT Date and Time
                    Dim d As Date
                    d = CDate(Value)
                    ' Setting DateString and TimeString changes the system date and time to the
                    ' given value.
                    DateString = d.Date
                    TimeString = d.ToShortTimeString

                ElseIf reg = 171 Then
                    ' Replaces the trend parameter file with the string value (append False
                    ' truncates it first). ReadValue register 171 returns this file.
                    Dim TrendSaver As New System.IO.StreamWriter(WRITEDRIVE + "Active\TrendParams.xml", False)
                    TrendSaver.Write(CStr(Value))
                    TrendSaver.Flush()
                    TrendSaver.Close()

                ElseIf reg = 2 Then 'Set Point
                    Try
                        ' The setpoint is compared as a Single, and only a changed value goes to
                        ' ChangeConfigItem and requests a write. This inner Try returns False for
                        ' a value that cannot be converted.
                        If goLoops(ndx).SetPoint <> CSng(Value) Then
                            goLoops(ndx).ChangeConfigItem("Setpoint", CStr(Value))
                            MainForm.RequestCfgWrite(5)
                        End If

                        Return True
                    Catch ex As Exception
                        Return False
                    End Try

                ElseIf reg = 4 Then 'Control Mode 
                    ' Control mode (register 4) and total flow (register 8) follow the same
                    ' compare-then-write pattern, so repeating the current value triggers no
                    ' configuration write.
                    If goLoops(ndx).ControlMode <> CInt(Value) Then
                        goLoops(ndx).ChangeConfigItem("ControlMode", CInt(Value))
                        MainForm.RequestCfgWrite(5)
                    End If
                ElseIf reg = 8 Then ' total flow change
                    Dim dblTotalFlow As Double
                    dblTotalFlow = CDbl(Value)
                    If goLoops(ndx).PumpTotalFlowRate <> dblTotalFlow Then
                        goLoops(ndx).ChangeConfigItem("TotalFlow", dblTotalFlow)
                        MainForm.RequestCfgWrite(5)
                    End If

                ElseIf reg = 10 Then
                    ' Acknowledging alarms updates the loop only and requests no configuration
                    ' write.
                    goLoops(ndx).AckAlarm = CBool(Value)

                ElseIf reg = 11 Then
                    ' Alias and loop type changes request a configuration write and also flag the
                    ' OPC server's configuration as changed.
                    goLoops(ndx).AliasName = CStr(Value)
                    MainForm.RequestCfgWrite(5)
                    OPCSvr.CfgChanged = True

                ElseIf reg = 12 Then
                    goLoops(ndx).LoopType = CInt(Value)
                    MainForm.RequestCfgWrite(5)
                    OPCSvr.CfgChanged = True

                ElseIf reg = 78 And ndx = 0 Then
                    ' Start Date
                    gobjLogger.DataLogStart = CDate(Value)

                ElseIf reg = 79 And ndx = 0 Then
                    ' End Date
                    gobjLogger.DataLogEnd = CDate(Value)

                ElseIf reg = 81 And ndx = 0 Then
                    ' Retrieve Interval
                    gobjLogger.RetrieveInterval = CLng(Value)

                ElseIf reg = 164 And ndx = 0 Then
                    ' Register 164 with index 0 refreshes a connection by name. With any other
                    ' index it falls through to the generic controller-item branch below.
                    ' Registers 78, 79 and 81 with a nonzero index match no branch and just return
                    ' True.
                    objController.RefreshConnection(CStr(Value))


                ElseIf reg = 146 Then
                    ' Purge Alarms
                    If CBool(Value) Then objController.PurgeAlarms()

                ElseIf reg = 34 Then
                    ' NEW TMFC 
                    ' Assign Loop 1 as a NEW TMFC

                    If ndx >= 10 And ndx <= 14 Then
                        ' Register 34 reassigns a TMFC slot, and only when the target module is
                        ' inactive. From legacy slots 10 to 14, the value "NewTMFC" moves the slot
                        ' to the new hardware. From slot 31, the labels "TMFC1" to "TMFC4" and
                        ' "OvlTMFC" choose legacy slots 10 to 14. Any other value does nothing.
                        If CStr(Value) = "NewTMFC" And objControlBus.NewHardware.HdwModules(10).Active = False Then
                            objControlBus.AssignDigitalTMFC(8, ndx)
                        End If
                    ElseIf ndx = 31 Then
                        If CStr(Value) = "TMFC1" And objController.HdwModules(10).Active = False Then
                            objControlBus.AssignDigitalTMFC(0, 10)
                        ElseIf CStr(Value) = "TMFC2" And objController.HdwModules(11).Active = False Then
                            objControlBus.AssignDigitalTMFC(0, 11)
                        ElseIf CStr(Value) = "TMFC3" And objController.HdwModules(12).Active = False Then
                            objControlBus.AssignDigitalTMFC(0, 12)
                        ElseIf CStr(Value) = "TMFC4" And objController.HdwModules(13).Active = False Then
                            objControlBus.AssignDigitalTMFC(0, 13)
                        ElseIf CStr(Value) = "OvlTMFC" And objController.HdwModules(14).Active = False Then
                            objControlBus.AssignDigitalTMFC(0, 14)
                        End If
                    End If

                ElseIf reg = 28 Then
                    '-------------------------------------
                    ' set ism probe cal data
                    ' value should be array of double
                    If ndx < 15 Then
                        ' Indices below 15 take a two-dimensional Double array and install it
                        ' unchanged.
                        objController.HdwModules(ndx).ISMProbeCalData = CType(Value, Double(,))
                        OPCSvr.CfgChanged = True
                    ElseIf ndx = 17 Then
                        Dim dVal() As Double
                        ' Slot 17 expects a flat array of at least 24 values, which is rebuilt
                        ' row-major into a 4 x 6 array for module 1. Value i * 6 + ii goes to (i,
                        ' ii), so index 13 lands at (2, 1).
                        Dim ProbeData(3, 5) As Double
                        dVal = CType(Value, Double())
                        For i = 0 To 3
                            For ii = 0 To 5
                                ProbeData(i, ii) = dVal(i * 6 + ii)
                            Next
                        Next
                        objController.HdwModules(1).ISMProbeCalData = ProbeData
                        OPCSvr.CfgChanged = True
                    ElseIf ndx = 25 Then
                        Dim dVal() As Double
                        Dim ProbeData(,) As Double
                        dVal = CType(Value, Double())
                        ' Slot 25 accepts 56 values (UBound 55) as a 4 x 14 array or 60 values
                        ' (UBound 59) as a 4 x 15 array for module 9. Any other length is ignored,
                        ' and the write still returns True.
                        If UBound(dVal) = 55 Then
                            ReDim ProbeData(3, 13)
                            For i = 0 To 3
                                For ii = 0 To 13
                                    ProbeData(i, ii) = dVal(i * 14 + ii)
                                Next
                            Next
                            objController.HdwModules(9).ISMProbeCalData = ProbeData
                            OPCSvr.CfgChanged = True
                        ElseIf UBound(dVal) = 59 Then
                            ReDim ProbeData(3, 14)
                            For i = 0 To 3
                                For ii = 0 To 14
                                    ProbeData(i, ii) = dVal(i * 15 + ii)
                                Next
                            Next
                            objController.HdwModules(9).ISMProbeCalData = ProbeData
                            OPCSvr.CfgChanged = True
                        End If
                    End If

                ElseIf reg = 71 Then
                    '-------------------------------------
                    ' set Presens cool flow cal data
                    ' value should be array of double
                    objController.HdwModules(ndx).PresensCalData = CType(Value, Double())
                    ' Register 71 installs a one-dimensional calibration array on module ndx, then
                    ' flags the configuration as changed.
                    OPCSvr.CfgChanged = True

                ElseIf reg = 24 And ndx = 0 Then
                    Dim ImportFile As String = WRITEDRIVE + "Active\CtrlConfig.Cfg"
                    Dim impConfig As New clsXmlConfig(ImportFile)
                    ' Writes the supplied text as the configuration file, then reloads it with
                    ' ReadXMLConfigFile so the running configuration matches the file.
                    impConfig.WriteConfigFile(CStr(Value))
                    ReadXMLConfigFile(WRITEDRIVE + "Active\CtrlConfig.Cfg")
                    OPCSvr.CfgChanged = True

                ElseIf reg >= 51 And reg <= 66 Then
                    'Output Override.  Consists of 16 PVs (3 TMFCS and 1 Pump)
                    ' For ControlBus Slots, ndx = 16 to 30
                    If Not objController.HdwModules(ndx) Is Nothing Then
                        ' Registers 51 to 66 set override 0 to 15 on module ndx, and a missing
                        ' module is skipped without error.
                        objController.HdwModules(ndx).OutputOverride(reg - 51) = CLng(Value)
                    End If

                ElseIf reg = 113 Then
                    'Load Active Recpie File. if dephault config string, then set to factory default
                    If Value = "<Default_Config/>" Then

                        Try
                            Dim I As Integer
                            ' The unit number is captured before the configuration file is
                            ' replaced and reloaded, then written back and shown on the unit LED.
                            ' Loading defaults or a recipe therefore keeps the unit number.
                            I = objController.UnitNumber
                            gCtrlCfg("ActiveRecipeFile") = ""
                            Dim DefaultCfg As New clsXmlConfig("")
                            ' Loading defaults copies gsDefFile over the active configuration and
                            ' clears ActiveRecipeFile. Any exception is swallowed, and the write
                            ' still returns True.
                            DefaultCfg.CfgFileCopy(gsDefFile, WRITEDRIVE + "Active\CtrlConfig.Cfg")
                            ReadXMLConfigFile(WRITEDRIVE + "Active\CtrlConfig.Cfg")
                            objController.ChangeCtrlConfigItem(B310CTRL.clsB310Controller.ItemType.UNITNUM, I)
                            objUnitLED.UnitNum = I
                            objUnitLED.DecPtOn = False
                            Dim SaveXMLFile As New clsXmlConfig(WRITEDRIVE + "Active\CtrlConfig.Cfg")
                            SaveXMLFile.WriteConfig()
                            OPCSvr.CfgChanged = True
                        Catch ex As Exception

                        End Try
                    ElseIf Value <> "" AndAlso RecipePathInActive(CStr(Value)) Then
                        Try
                            Dim I As Integer
                            I = objController.UnitNumber
                            ' Loading a recipe copies Active\<name>.rcp over the configuration
                            ' file. An empty name, or one that resolves outside the Active folder,
                            ' does nothing, and a failure inside this block returns False.
                            gCtrlCfg("ActiveRecipeFile") = CStr(Value)
                            Dim C As New clsXmlConfig("")
                            C.CfgFileCopy(WRITEDRIVE + "Active\" + CStr(Value) + ".rcp", WRITEDRIVE + "Active\CtrlConfig.Cfg")
                            ReadXMLConfigFile(WRITEDRIVE + "Active\CtrlConfig.Cfg")
                            objController.ChangeCtrlConfigItem(B310CTRL.clsB310Controller.ItemType.UNITNUM, I)
                            objUnitLED.UnitNum = I
                            objUnitLED.DecPtOn = False
                            Dim SaveXMLFile As New clsXmlConfig(WRITEDRIVE + "Active\CtrlConfig.Cfg")
                            SaveXMLFile.WriteConfig()
                            OPCSvr.CfgChanged = True
                        Catch ex As Exception
                            Return False
                        End Try
                    End If

                ElseIf reg = 114 Then
                    'Save Recpie File
                    If Value <> "" AndAlso RecipePathInActive(CStr(Value)) Then
                        ' Saving writes the current configuration first, with the updated recipe
                        ' names, and then copies it to Active\<name>.rcp. Copy errors are ignored.
                        gCtrlCfg("SaveRecipeFile") = CStr(Value)
                        gCtrlCfg("ActiveRecipeFile") = CStr(Value)
                        Dim SaveXMLFile As New clsXmlConfig(WRITEDRIVE + "Active\CtrlConfig.Cfg")
                        SaveXMLFile.WriteConfig()
                        Try
                            Dim C As New clsXmlConfig("")
                            C.CfgFileCopy(WRITEDRIVE + "Active\CtrlConfig.Cfg", WRITEDRIVE + "Active\" + CStr(Value) + ".rcp")
                            OPCSvr.CfgChanged = True
                        Catch ex As Exception
                            'Ingored
                        End Try
                    End If

                ElseIf reg = 116 Then
                    'Write the contents of STRecipeFile to the current file if user hasn't deleted it and exists
                    Dim sSTRfileName As String
                    Dim sContents As String
                    sContents = CStr(Value)
                    If sContents <> "" Then
                        Dim I As Integer
                        ' The value has the form "name|contents". For "Batch|<data>", InStr
                        ' returns 6, so the name is the five characters before it and the contents
                        ' are everything after. I > 1 requires a non-empty name; with no "|" or a
                        ' leading "|", the whole string is stored as the name.
                        I = InStr(sContents, "|")
                        If I > 1 Then
                            sSTRfileName = Strings.Left(sContents, I - 1) 'The file name itself
                            sContents = Strings.Right(sContents, Len(sContents) - I) 'The contents of the file
                            gCtrlCfg("StoredRecipeFile") = sSTRfileName
                            ' Contents of "<Delete Recipe/>" delete the named recipe file instead
                            ' of writing it. Both deleting and writing are skipped when the name
                            ' resolves outside the Active folder.
                            If sContents = "<Delete Recipe/>" Then ' delete this recipe file
                                Try
                                    If RecipePathInActive(sSTRfileName) AndAlso System.IO.File.Exists(WRITEDRIVE + "Active\" + sSTRfileName + ".rcp") Then
                                        System.IO.File.Delete(WRITEDRIVE + "Active\" + sSTRfileName + ".rcp")
                                    End If
                                Catch ex As Exception

                                End Try
                            Else

                                Try 'Overwrite or create the recipe file if it exists
                                    If RecipePathInActive(sSTRfileName) Then
                                        Dim RCPFileSaver As New System.IO.StreamWriter(WRITEDRIVE + "Active\" + sSTRfileName + ".rcp", False)
                                        RCPFileSaver.Write(sContents)
                                        RCPFileSaver.Flush()
                                        RCPFileSaver.Close()
                                    End If
                                Catch ex As Exception
                                    'ignored
                                End Try
                            End If
                        Else 'Otherwise, just save the name
                            gCtrlCfg("StoredRecipeFile") = sContents
                        End If
                        ' Every non-empty value requests a configuration write and flags a change,
                        ' even when the recipe file step failed without error.
                        MainForm.RequestCfgWrite(5) 'pending file write
                        OPCSvr.CfgChanged = True
                    End If


                ElseIf reg >= 82 And reg < 300 Or reg = 80 Or reg = 23 Then
                    ' Because And binds tighter than Or, this branch takes registers 82 to 299
                    ' plus 80 and 23. Registers matched earlier in the chain, such as 113, 114 and
                    ' 116, never reach it.
                    If reg = 80 Then
                        gobjLogger.LogInterval = CLng(Value)
                    End If
                    If reg = 23 Then
                        objUnitLED.UnitNum = CInt(Value)
                        objUnitLED.DecPtOn = False
                    End If

                    ' goCfgMutex serialises changes to the controller configuration. It is
                    ' released both on the failure path, which returns False, and on the success
                    ' path, and the write request is made only after release.
                    goCfgMutex.WaitOne()
                    Try
                        objController.ChangeCtrlConfigItem(CType(reg, B310CTRL.clsB310Controller.ItemType), Value)
                        OPCSvr.CfgChanged = True
                    Catch
                        goCfgMutex.ReleaseMutex()
                        Return False
                    End Try
                    goCfgMutex.ReleaseMutex()
                    MainForm.RequestCfgWrite(5)
                ElseIf reg >= 300 And reg < 1000 Then
                    ' Write loop configuration files
                    Dim sKey As String
                    goCfgMutex.WaitOne()
                    Try
                        ' Registers 300 to 999 map to loop configuration keys through reg - 300.
                        ' Errors are swallowed, yet the mutex is still released, a write is
                        ' requested, and True is returned.
                        sKey = goLoops(ndx).LoopConfig.KeyFromHandle(reg - 300)
                        goLoops(ndx).ChangeConfigItem(sKey, CStr(Value))
                    Catch ex As Exception

                    End Try
                    goCfgMutex.ReleaseMutex()
                    MainForm.RequestCfgWrite(5)
                End If
                Return True
            Catch
            End Try
            Return False
        End If
    End Function

    ''' <summary>
    ''' Accepts a recipe name only if WRITEDRIVE + Active\&lt;name&gt;.rcp, after full path
    ''' resolution, still lies under the Active folder, comparing without regard to case. A name
    ''' such as "..\X" resolves one level up and is rejected, and characters that make the path
    ''' invalid throw and give False.
    ''' </summary>
    Private Function RecipePathInActive(ByVal sName As String) As Boolean
        Try
            Dim sBase As String = System.IO.Path.GetFullPath(WRITEDRIVE + "Active\")
            Dim sFull As String = System.IO.Path.GetFullPath(WRITEDRIVE + "Active\" + sName + ".rcp")
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queries WMI for IP-enabled adapters and returns a four-element array: IP address, default
    ''' gateway, subnet mask, and "True" or "False" for DHCP. Each multi-valued property contributes
    ''' its first entry. With no adapters, or on a ManagementException, it returns Nothing, and
    ''' other exception types reach the caller.
    ''' </summary>
    Private Function GetMgmtTCPIPInfo() As String()
        'This only works on an OS that supports ManagementObject (Any version of WIN2kPRO, and some version of XP)
        Try
            Dim result(3) As String
            Using wmi As New System.Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True")
            Using queryCollection As System.Management.ManagementObjectCollection = wmi.Get
            Dim m As System.Management.ManagementObject
            For Each m In queryCollection
                If m("IPAddress") Is Nothing Then
                    result(0) = CStr(m("IPAddress"))
                Else
                    Dim s() As String
                    s = CType(m("IPAddress"), String())
                    result(0) = s(0)
                End If

                If m("DefaultIPGateway") Is Nothing Then
                    result(1) = CStr(m("DefaultIPGateway"))
                Else
                    Dim s() As String
                    s = CType(m("DefaultIPGateway"), String())
                    result(1) = s(0)
                End If

                If m("IPSubnet") Is Nothing Then
                    result(2) = CStr(m("IPSubnet"))
                Else
                    Dim s() As String
                    s = CType(m("IPSubnet"), String())
                    result(2) = s(0)
                End If

                If m("DHCPEnabled") Is Nothing Then
                    'No DHCP info- assume its false
                    result(3) = "False"
                Else
                    If CBool(m("DHCPEnabled")) Then
                        result(3) = "True"
                    Else
                        result(3) = "False"
                    End If
                End If
                ' Returning inside the loop means only the first adapter in the query result is
                ' used.
                Return result
            Next
            End Using
            End Using
        Catch ex As System.Management.ManagementException
        End Try
        Return Nothing
    End Function

    Private Function GetServerIPAddr() As String
        'Returns, if available, the DHCP, IP, SUBNET, and GATEWAY address from WMI or WIN32_NetworkAdapterConfiguration, otherwise reports nothing.
        Dim sResult As String
        Dim s() As String
        sResult = ""

        Try
            s = GetMgmtTCPIPInfo()
            If Not s(3) Is Nothing Then
                If s(3) = "True" Then
                    sResult = "DHCP|"
                End If
                If Not s(0) Is Nothing Then
                    sResult = sResult & s(0) & "|"
                Else
                    sResult = sResult & "0.0.0.0|"
                End If
                If Not s(2) Is Nothing Then
                    sResult = sResult & s(2) & "|"
                Else
                    sResult = sResult & "0.0.0.0|"
                End If
                If Not s(1) Is Nothing Then
                    sResult = sResult & s(1)
                Else
                    sResult = sResult & "0.0.0.0"
                End If
            End If
        Catch ex As Exception
            Return ""
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Every field is zero-padded, the hour uses the 24-hour Date.Hour, and there is no time zone
    ''' or fraction of a second. The result is always 19 characters, and ISO8601DateToDate reads it
    ''' back by position.
    ''' </summary>
    Function DateToISO8601Date(ByVal D As Date) As String
        'Return the given date as a string in the ISO 8601 general format which takes the form of yyyy-mm-ddTHH:MM:SS
        Dim S As String
        S = Format$(D.Year, "0000") & "-" & Format$(D.Month, "00") & "-" & Format$(D.Day, "00")
        S = S & "T" & Format$(D.Hour, "00") & ":" & Format$(D.Minute, "00") & ":" & Format$(D.Second, "00")
        Return S
    End Function
    ''' <summary>
    ''' Parses by fixed character positions rather than by separators: year at 1 to 4, month at 6 to
    ''' 7, day at 9 to 10, "T" at 11, hour at 12 to 13, minute at 15 to 16 and second at 18 to 19. A
    ''' non-numeric field is skipped and leaves the base value in place.
    ''' </summary>
    Function ISO8601DateToDate(ByVal S As String) As Date
        'interprets an ISO date, yyyy-mm-ddTHH:MM:SS and returns a date.
        Dim d As Date
        ' Each field is added as an offset from this base rather than set directly, so a year not
        ' above 2000 stays 2000 and an out-of-range day rolls over. For example, month 04 with day
        ' 31 adds three months and then 30 days, landing on the first of the following month.
        d = "1/1/2000 00:00"
        Dim sTemp As String
        Dim i As Integer

        sTemp = Strings.Left(S, 4)
        If IsNumeric(sTemp) Then
            i = CInt(sTemp)
            If i > 2000 Then d = d.AddYears(i - 2000)
        End If

        sTemp = Mid(S, 6, 2)
        If IsNumeric(sTemp) Then
            i = CInt(sTemp)
            If i > 1 Then d = d.AddMonths(i - 1)
        End If

        sTemp = Mid(S, 9, 2)
        If IsNumeric(sTemp) Then
            i = CInt(sTemp)
            If i > 1 Then d = d.AddDays(i - 1)
        End If

        ' Time fields are read only when the eleventh character is "T", and seconds also need the
        ' string to be at least 19 characters long.
        If Mid(S, 11, 1) = "T" Then
            sTemp = Mid(S, 12, 2)
            If IsNumeric(sTemp) Then
                i = CInt(sTemp)
                If i > 0 Then d = d.AddHours(i)
            End If

            sTemp = Mid(S, 15, 2)
            If IsNumeric(sTemp) Then
                i = CInt(sTemp)
                If i > 0 Then d = d.AddMinutes(i)
            End If
            ' add seconds if available
            If S.Length >= 19 Then
                sTemp = Mid(S, 18, 2)
                If IsNumeric(sTemp) Then
                    i = CInt(sTemp)
                    If i > 0 Then d = d.AddSeconds(i)
                End If
            End If
        End If
        Return d
    End Function

    ''' <summary>
    ''' Begins with no calibration session open on any of the four channels.
    ''' </summary>
    Public Sub New()
        Dim i As Integer
        For i = 0 To 3
            CalInProcess(i) = False
        Next
    End Sub


End Class
