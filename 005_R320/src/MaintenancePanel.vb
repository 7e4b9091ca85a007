' Regenerates the BF315 unit's configuration file from the live unit object and the panel's
' selections, then passes the text to WriteConfigFile. The string is built in file order: an
' XmlTextWriter supplies the declaration, the open BF315_CONFIG root and a SYSTEM_CONFIG group;
' the FACTORY_DEFAULTS span is copied from the unit's existing file; a controller block and
' thirty-two loop blocks come from builder objects; the captured closing root tag goes last.
' Button Tags, text compared with menu headers or localized strings, and the flags bVesselEdit and
' bVesselChg decide the layout and whether slots keep live values. Some choices are also written
' back into the unit object.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Threading

Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

#Region "BF315 Config File Handlers"

    ''' <summary>
    ''' Takes no arguments and returns nothing. Its inputs are _bf315Unit, the panel's buttons and
    ''' text boxes, and the class flags bVesselEdit and bVesselChg. Its only output is the single
    ''' WriteConfigFile call at the end, plus the unit properties it assigns along the way. sText
    ''' grows step by step and its order is the file's order, so any new block must be appended at
    ''' the point where it belongs in the document.
    ''' </summary>
    Private Sub BuildConfigFile()

        ' Scratch stream for the XML writer. It is read twice: once for the document head, and
        ' again after being rewound and truncated, when it holds only the closing root tag.
        Dim ms As New IO.MemoryStream
        ' Text of the unit's current configuration file. Only the span from the FACTORY_DEFAULTS
        ' start tag up to the CONTROLLER_CONFIG start tag is reused from it.
        Dim sFactCfg As String
        ' Receives only the closing BF315_CONFIG tag produced by the writer. It is appended last
        ' so that the root element wraps every block assembled in between.
        Dim sOITCfg As String
        ' Accumulates the whole file text. After the first capture it holds an opened root element
        ' that stays unclosed until sOITCfg is added at the end.
        Dim sText As String = ""
        ' Stays False until the first pH-type sensor slot is built. That first builder call passes
        ' True as its last argument, and every later pH builder call in this method passes False.
        Dim pHAssigned As Boolean = False
        ' Works like pHAssigned, but for the dissolved-oxygen builder calls. The first
        ' BuildDOConfig call gets True and any later DO slot gets False.
        Dim DOAssigned As Boolean = False
        ' Holds the position of the first "|" in the selected recipe string when StoredRecipeFile
        ' is trimmed.
        Dim i As Integer

        ' With no unit attached, the method returns before reading or writing anything. No file is
        ' produced and no unit property changes.
        If _bf315Unit Is Nothing Then Exit Sub
        ' The unit's current file supplies the factory defaults block that is carried over below.
        sFactCfg = _bf315Unit.ReadConfigFile()

        ' UTF-8 writer over the scratch stream. Only the head and tail come from it; the factory
        ' block, controller block and loop blocks are plain strings joined onto sText.
        Dim tw As New XmlTextWriter(ms, System.Text.Encoding.UTF8)
        tw.Formatting = Formatting.Indented

        ' The XML declaration written here ends up at the very start of sText, and so at the start
        ' of the file.
        tw.WriteStartDocument()
        ' The root is opened now but closed only after the head has been captured. Closing it any
        ' earlier would put the end tag inside the head text, and then the later blocks would fall
        ' outside the root.
        tw.WriteStartElement("BF315_CONFIG")
        ' Only this group is produced through the writer's element methods. The writer comment and
        ' the Date and Version items land inside it because it is still the open element.
        tw.WriteStartElement("SYSTEM_CONFIG")
        tw.WriteComment("BF315 controller generated configuration file.")
        ' CStr(Now) formats the local time with the current culture, so the text of this item
        ' depends on the machine's regional settings.
        AddXMLItem(tw, "Date", CStr(Now))
        ' The version recorded is the unit's SoftwareVersion property as it stands when the file
        ' is generated.
        AddXMLItem(tw, "Version", _bf315Unit.SoftwareVersion)

        'end the base system config item group
        tw.WriteEndElement()
        'write remaining unwritten data to the stream
        tw.Flush()
        ' The flush has pushed the buffered text into ms. Rewinding to zero lets the reader see
        ' the declaration, the open root and the complete SYSTEM_CONFIG group.
        ms.Position = 0
        ' A single reader is created over ms and used for both captures. The second capture
        ' depends on this reader's buffer being empty after the first ReadToEnd.
        Dim sr As New IO.StreamReader(ms)
        ' sText now holds the head: declaration, root start tag and the finished SYSTEM_CONFIG
        ' group, with no closing root tag yet.
        sText = sr.ReadToEnd()
        ' Rewinding before the next write is what isolates the tail. The writer's next bytes go to
        ' offset zero and overwrite the head already copied into sText, instead of following it in
        ' the stream.
        ms.Position = 0
        'close the BF315_CONFIG element
        tw.WriteEndElement()
        ' Closes out the document after the root. The tail bytes written here start at offset
        ' zero, on top of the old head.
        tw.WriteEndDocument()
        'Flush
        tw.Flush()

        'Mark the current end of the stream
        ms.SetLength(ms.Position)

        'Set the stream cur to zero and read it back
        ms.Position = 0
        ' The earlier ReadToEnd drained the reader, so this read starts from the rewound,
        ' truncated stream and returns only the tail. Example: with a 400-byte head and a 20-byte
        ' tail, the tail overwrites bytes 0 to 19, SetLength cuts the stream to 20 bytes, and
        ' sOITCfg receives just those 20.
        sOITCfg = sr.ReadToEnd()

        ' InStr is 1-based and returns 0 when the tag is absent. It also returns 0 for a Nothing
        ' source string.
        Dim p1 As Integer = InStr(sFactCfg, "<FACTORY_DEFAULTS>")
        ' The start of the CONTROLLER_CONFIG element marks the end of the span to copy. Whatever
        ' controller block the old file had is therefore dropped and replaced by the one built
        ' below.
        Dim p2 As Integer = InStr(sFactCfg, "<CONTROLLER_CONFIG>")

        ' The copy happens only when both tags exist and CONTROLLER_CONFIG comes after
        ' FACTORY_DEFAULTS. If p1 is 0, or p2 is 0 or earlier than p1, nothing is copied and the
        ' new file has no factory defaults block at all.
        If p1 > 0 And p2 > p1 Then
            ' Mid takes p2 - p1 characters starting at p1: the FACTORY_DEFAULTS start tag up to
            ' the character just before CONTROLLER_CONFIG, including its closing tag and any
            ' whitespace. Example: p1 = 120 and p2 = 980 copies characters 120 through 979. The
            ' vbCrLf starts the block on a fresh line after the head.
            sText &= vbCrLf & Mid(sFactCfg, p1, p2 - p1)
        End If

        ' Name/value builder for the controller-wide settings. Nothing is emitted until
        ' ToXmlString is called after the last item is set.
        Dim cntlrcfg As New clsControlCfgBuilder

        ' UnitNum is converted with CStr and stored under the key UnitNumber.
        cntlrcfg.SetItemVal("UnitNumber", CStr(_bf315Unit.UnitNum))

        ' Tag is an Object, so under Option Strict Off the comparison with 0 is resolved at run
        ' time. A Tag of 0 picks the first text, and any other value, not only 1, picks the
        ' second.
        If btnVesselType.Tag = 0 Then
            cntlrcfg.SetItemVal("VesselType", "Autoclavable")
        Else : cntlrcfg.SetItemVal("VesselType", "Single-Use")
        End If

        ' The unit property is read back from the builder instead of being assigned separately.
        ' This keeps the unit and the file holding the same string.
        _bf315Unit.VesselType = cntlrcfg.GetItemVal("VesselType")

        ' The drive Tag has two roles in this method. Here it picks the drive type, and when
        ' bVesselEdit is set it also picks the reactor mode further down.
        If btnDrive.Tag = 0 Then
            cntlrcfg.SetItemVal("DriveType", "Direct")
        Else : cntlrcfg.SetItemVal("DriveType", "Magnetic")
        End If

        ' Same read-back pattern as VesselType, so the unit's DriveType matches the written item.
        _bf315Unit.DriveType = cntlrcfg.GetItemVal("DriveType")

        ' VSize is a class member read into a string here. The temperature loop block below
        ' compares the same member with 2.5.
        Dim V As String = VSize
        ' A non-numeric or empty size leaves both the builder item and the unit's VesselSize
        ' unchanged. The file then carries whatever the builder already holds for VesselSize.
        If IsNumeric(V) Then
            ' save the number as a string
            cntlrcfg.SetItemVal("VesselSize", V)
            ' and convert to Single for our config value
            _bf315Unit.VesselSize = V
        End If
        ' The motor type is written as the raw text-box contents, with no validation.
        cntlrcfg.SetItemVal("DriveMotor", txtMotorType.Text)

        ' Three-way choice: Tag 0 gives Jacketed, Tag 2 gives SS Dish, and any other value gives
        ' Heat Blanket. The temperature loop block later treats 0 and 2 alike and gives both a
        ' second output channel.
        If btnTempControl.Tag = 0 Then
            cntlrcfg.SetItemVal("TempControl", "Jacketed")
        ElseIf btnTempControl.Tag = 2 Then
            cntlrcfg.SetItemVal("TempControl", "SS Dish")
        Else : cntlrcfg.SetItemVal("TempControl", "Heat Blanket")
        End If

        ' Read back from the builder, so the unit holds exactly the text chosen above.
        _bf315Unit.TempControl = cntlrcfg.GetItemVal("TempControl")

        ' Blocks the calling thread for two seconds before the remaining items are collected. If
        ' this runs on the UI thread, the panel cannot repaint or respond during the pause.
        Thread.Sleep(2000)

        ' bVesselEdit is a class-level flag. When it is set, reactor mode and the heater low limit
        ' and reset are rebuilt from the drive choice and factory defaults; otherwise the unit's
        ' current values are kept.
        If bVesselEdit Then
            ' Drive Tag 0 (Direct) maps to Fermentation and any other Tag to Cell Culture. The
            ' unit is updated to the same string so the file and memory stay in step.
            If btnDrive.Tag = 0 Then
                cntlrcfg.SetItemVal("ReactorMode", "Fermentation")
                _bf315Unit.ReactorMode = "Fermentation"
            Else
                cntlrcfg.SetItemVal("ReactorMode", "Cell Culture")
                _bf315Unit.ReactorMode = "Cell Culture"
            End If
            ' The heater high limit comes from the unit's current value in both branches. Only the
            ' low limit and low reset switch to factory defaults during a vessel edit.
            cntlrcfg.SetItemVal("HeaterHighLimit", CStr(_bf315Unit.HeaterHighLimit))
            ' Factory defaults are looked up by loop type and loop number. Here both refer to the
            ' temperature loop.
            cntlrcfg.SetItemVal("HeaterLowLimit", CStr(_bf315Unit.FactoryDefHeaterLowLim(clsBF315Loop.LpType.LT_TEMP, clsBF315Loop.LoopNumber.TEMP)))
            cntlrcfg.SetItemVal("HeaterLowReset", CStr(_bf315Unit.FactoryDefHeaterLowReset(clsBF315Loop.LpType.LT_TEMP, clsBF315Loop.LoopNumber.TEMP)))
        Else
            ' When no vessel edit is in progress, reactor mode and all three heater values are
            ' carried over unchanged from the unit.
            cntlrcfg.SetItemVal("ReactorMode", _bf315Unit.ReactorMode)
            cntlrcfg.SetItemVal("HeaterHighLimit", CStr(_bf315Unit.HeaterHighLimit))
            cntlrcfg.SetItemVal("HeaterLowLimit", CStr(_bf315Unit.HeaterLowLimit))
            cntlrcfg.SetItemVal("HeaterLowReset", CStr(_bf315Unit.HeaterLowReset))
        End If

        ' From here to the end of the controller block, items copy unit properties one-for-one
        ' through CStr, which formats numbers and Booleans with the current culture. A few fixed
        ' values are set along the way.
        cntlrcfg.SetItemVal("GasMixMode", CStr(_bf315Unit.GasMixMode))
        cntlrcfg.SetItemVal("OvlyMixMode", CStr(_bf315Unit.OvlyMixMode))
        cntlrcfg.SetItemVal("IPAddress", _bf315Unit.IPString)
        cntlrcfg.SetItemVal("OverlayMix", CStr(_bf315Unit.OverlayMix))
        cntlrcfg.SetItemVal("OverlayTMFC", CStr(_bf315Unit.OverlayTMFC))
        cntlrcfg.SetItemVal("GasMixPeriod", CStr(_bf315Unit.GasMixPeriod))
        cntlrcfg.SetItemVal("GasOvlyMixPeriod", CStr(_bf315Unit.GasOvlyMixPeriod))
        cntlrcfg.SetItemVal("GasMixCycleTime", CStr(_bf315Unit.GasMixCycleTime))
        cntlrcfg.SetItemVal("GasMixOffTime", CStr(_bf315Unit.GasMixOffTime))
        ' The TMFC type is a fixed string written into every generated file, whatever the unit
        ' reports.
        cntlrcfg.SetItemVal("TMFCType", "Burkert")
        ' The four mix-flow serial numbers and the overlay serial number are copied as strings,
        ' without conversion.
        cntlrcfg.SetItemVal("TMFC1SerialNum", _bf315Unit.TMFC1SerialNum)
        cntlrcfg.SetItemVal("TMFC2SerialNum", _bf315Unit.TMFC2SerialNum)
        cntlrcfg.SetItemVal("TMFC3SerialNum", _bf315Unit.TMFC3SerialNum)
        cntlrcfg.SetItemVal("TMFC4SerialNum", _bf315Unit.TMFC4SerialNum)
        cntlrcfg.SetItemVal("OvlySerialNum", _bf315Unit.OvlyTMFCSerialNum)

        Dim maxMixFlow As Single
        ' The maximum mix flow is the factory setpoint ceiling of the GASFLOW analog loop. That is
        ' the same lookup the single-TMFC slot 13 uses for its own limits.
        maxMixFlow = _bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.GASFLOW)
        cntlrcfg.SetItemVal("MaxMixFlow", CStr(maxMixFlow))
        ' The minimum mix flow is 0.2 percent of the TMFC range. For example, a range of 20 gives
        ' 0.04, 5 gives 0.01 and 1 gives 0.002.
        cntlrcfg.SetItemVal("MinMixFlow", CStr(_bf315Unit.TMFCRange * 0.002))
        ' The overlay flow bounds are fixed at 0.01 to 5.0 and do not follow OvlyRange.
        cntlrcfg.SetItemVal("MaxOvlyFlow", "5.0")
        cntlrcfg.SetItemVal("MinOvlyFlow", "0.01")
        ' Both ActiveRecipeFile and SaveRecipeFile receive the unit's ActiveRecipeFile.
        ' SaveRecipeFile has no separate source in this method.
        cntlrcfg.SetItemVal("ActiveRecipeFile", _bf315Unit.ActiveRecipeFile)
        cntlrcfg.SetItemVal("SaveRecipeFile", _bf315Unit.ActiveRecipeFile)
        ' SelectedRecipeFile may carry extra text after a "|". Only the part before it is stored.
        Dim sString As String = _bf315Unit.SelectedRecipeFile
        i = InStr(sString, "|")
        ' The test is i > 1 rather than i > 0. A string that starts with "|" (i = 1) is kept
        ' whole, as is a string with no "|" (i = 0). Example: "Batch7.rcp|2" has i = 11, so Left
        ' keeps the first 10 characters, "Batch7.rcp".
        If i > 1 Then
            sString = Left(sString, i - 1)
        End If
        ' The trimmed name is written under its own key, next to the untrimmed active recipe file.
        cntlrcfg.SetItemVal("StoredRecipeFile", sString)
        ' RecipeList is copied as the unit stores it.
        cntlrcfg.SetItemVal("RecipeList", _bf315Unit.RecipeList)
        ' Hardware module 6's active flag is written as a Boolean string. The optical pH slot
        ' further down checks module 8 instead.
        cntlrcfg.SetItemVal("AuxpHModule", CStr(_bf315Unit.HdwModActive(6)))

        ' The exhaust heater flag is copied as-is, and so are the OIT lock flag and the sample
        ' rates that follow.
        cntlrcfg.SetItemVal("ExhaustHtrOn", CStr(_bf315Unit.ExhaustHtrOn))

        cntlrcfg.SetItemVal("OITLocked", CStr(_bf315Unit.OITLocked))

        cntlrcfg.SetItemVal("OptopHSampleRate", CStr(_bf315Unit.OptopHSampleRate))
        cntlrcfg.SetItemVal("DatalogSampleRate", CStr(_bf315Unit.DLogSampleRate))
        ' RedoxMode is converted with CStr like the other numeric and Boolean properties.
        cntlrcfg.SetItemVal("RedoxMode", CStr(_bf315Unit.RedoxMode))

        cntlrcfg.SetItemVal("ScaleOption", CStr(_bf315Unit.ScaleOption))
        cntlrcfg.SetItemVal("EFTStartTime", CStr(_bf315Unit.EFTStartTime))

        ' RunBatch is always written as "False", whatever the unit's current batch state, so a
        ' regenerated file never records a batch as running.
        cntlrcfg.SetItemVal("RunBatch", "False")

        ' The run-time and PM counters are carried over so that regenerating the file does not
        ' reset them.
        cntlrcfg.SetItemVal("UnitRunTime", CStr(_bf315Unit.UnitRunTime))
        cntlrcfg.SetItemVal("UnitPMTime", CStr(_bf315Unit.UnitPMTime))
        cntlrcfg.SetItemVal("UserPMTime1", CStr(_bf315Unit.UserPMTime1))
        cntlrcfg.SetItemVal("UserPMTime2", CStr(_bf315Unit.UserPMTime2))
        cntlrcfg.SetItemVal("EnablePMNotify", CStr(_bf315Unit.EnablePMNotify))
        cntlrcfg.SetItemVal("UnitFactDefault", CStr(_bf315Unit.UnitFactDefault))

        ' The e-mail settings are copied verbatim. The password item takes the unit's
        ' EncEMailPassword property, not any other form of the password.
        cntlrcfg.SetItemVal("EMailServer", _bf315Unit.EMailServer)
        cntlrcfg.SetItemVal("EMailUser", _bf315Unit.EMailUser)
        cntlrcfg.SetItemVal("EMailPassword", _bf315Unit.EncEMailPassword)
        cntlrcfg.SetItemVal("EMailSender", _bf315Unit.EMailSender)
        cntlrcfg.SetItemVal("EMailToList", _bf315Unit.EMailToList)
        cntlrcfg.SetItemVal("EMailServerPort", CStr(_bf315Unit.EMailServerPort))
        cntlrcfg.SetItemVal("EMailSecureLogon", CStr(_bf315Unit.EMailSecureLogon))
        cntlrcfg.SetItemVal("SMSToList", _bf315Unit.SMSToList)

        ' The three alarm levels each contribute a mode, shutdown mask, audible flag, notify flag
        ' and sensitivity, all copied from the unit.
        cntlrcfg.SetItemVal("Level1AlarmMode", _bf315Unit.Level1AlarmMode)
        cntlrcfg.SetItemVal("Level2AlarmMode", _bf315Unit.Level2AlarmMode)
        cntlrcfg.SetItemVal("Level3AlarmMode", _bf315Unit.Level3AlarmMode)

        cntlrcfg.SetItemVal("Level1ShutDnMask", CStr(_bf315Unit.Level1ShutDnMask))
        cntlrcfg.SetItemVal("Level2ShutDnMask", CStr(_bf315Unit.Level2ShutDnMask))
        cntlrcfg.SetItemVal("Level3ShutDnMask", CStr(_bf315Unit.Level3ShutDnMask))

        cntlrcfg.SetItemVal("Level1Audible", CStr(_bf315Unit.Level1Audible))
        cntlrcfg.SetItemVal("Level2Audible", CStr(_bf315Unit.Level2Audible))
        cntlrcfg.SetItemVal("Level3Audible", CStr(_bf315Unit.Level3Audible))

        cntlrcfg.SetItemVal("Level1Notify", CStr(_bf315Unit.Level1Notify))
        cntlrcfg.SetItemVal("Level2Notify", CStr(_bf315Unit.Level2Notify))
        cntlrcfg.SetItemVal("Level3Notify", CStr(_bf315Unit.Level3Notify))

        cntlrcfg.SetItemVal("Level1Sensitivity", CStr(_bf315Unit.Level1Sensitivity))
        cntlrcfg.SetItemVal("Level2Sensitivity", CStr(_bf315Unit.Level2Sensitivity))
        cntlrcfg.SetItemVal("Level3Sensitivity", CStr(_bf315Unit.Level3Sensitivity))

        ' The auto-calibration modes are strings. The auto-cal items after them are numeric and go
        ' through CStr.
        cntlrcfg.SetItemVal("AutoCalZeroMode", _bf315Unit.AutoCalZeroMode)
        cntlrcfg.SetItemVal("AutoCal100Mode", _bf315Unit.AutoCal100Mode)

        cntlrcfg.SetItemVal("AutoCalLpNum", CStr(_bf315Unit.AutoCalLpNum))
        cntlrcfg.SetItemVal("AutoCalState", CStr(_bf315Unit.AutoCalState))
        cntlrcfg.SetItemVal("AutoCalPolMins", CStr(_bf315Unit.AutoCalPolMins))
        cntlrcfg.SetItemVal("AutoCalFactor", CStr(_bf315Unit.AutoCalFactor))
        cntlrcfg.SetItemVal("AutoCalAgitSP", CStr(_bf315Unit.AutoCalAgitSP))
        cntlrcfg.SetItemVal("AutoCalFlowSP", CStr(_bf315Unit.AutoCalFlowSP))
        cntlrcfg.SetItemVal("AutoCalTempSP", CStr(_bf315Unit.AutoCalTempSP))

        ' The controller block is serialized and appended right after the factory defaults.
        ' Nothing later touches cntlrcfg, so every controller item must be set before this point.
        sText &= cntlrcfg.ToXmlString

        'Declare a generic loop fetch and fill object
        Dim LoopCfg() As clsLoopCfgBuilder
        ' ReDim with an upper bound of 31 gives 32 builders, slots 0 through 31. Every slot is
        ' emitted at the end, including slots that no branch below configures.
        ReDim LoopCfg(31)
        ' The primary DO and pH slot numbers are worked out by the sensor selection below. They
        ' start at -1, meaning no slot has been claimed yet.
        Dim PrimaryDOSlot As Integer
        Dim PrimaryPHSlot As Integer
        Dim LoopIndex As Integer

        ' Creates every builder first, so each slot exists before the fixed per-slot blocks and
        ' the sensor builders fill it.
        For LoopIndex = 0 To 31
            ' The constructor receives the slot index and the unit. Whatever it pre-fills is what
            ' an untouched slot writes out, for example slots 2 to 5 when a sensor text matches no
            ' option, or slots 13 to 22 when the matching hardware is absent.
            LoopCfg(LoopIndex) = New clsLoopCfgBuilder(LoopIndex, _bf315Unit)
            With LoopCfg(LoopIndex)
                ' These five run-time items are copied into every slot before any reconfiguration.
                ' No later block sets these keys, so on-time and PM counters survive vessel, pump,
                ' sensor or TMFC changes.
                .SetItemVal("LoopOnTime1", CStr(_bf315Unit.Loops(LoopIndex).LoopOnTime1))
                .SetItemVal("LoopOnTime1Enabled", CStr(_bf315Unit.Loops(LoopIndex).LoopOnTime1Enabled))
                .SetItemVal("LoopOnTime2", CStr(_bf315Unit.Loops(LoopIndex).LoopOnTime2))
                .SetItemVal("LoopOnTime2Enabled", CStr(_bf315Unit.Loops(LoopIndex).LoopOnTime2Enabled))
                .SetItemVal("LoopPMTime", CStr(_bf315Unit.Loops(LoopIndex).LoopPMTime))
            End With
        Next

        ' Both start at -1. A sensor case assigns its slot, and most cases do so only while the
        ' value is still -1, so the first matching sensor in order 1 to 4 wins.
        PrimaryPHSlot = -1
        PrimaryDOSlot = -1

        ' Slot 0 is agitation with fixed wiring: tachometer input on module 0, device 2, and FPWM
        ' output on module 0, device 0. Name, type and wiring are rebuilt on every call.
        With LoopCfg(0)
            .SetItemVal("LoopName", LocRM.GetString("sDispAgitS"))
            .SetItemVal("AliasName", LocRM.GetString("sDispAgit"))
            ' Agitation is forced active whatever the live loop's Active flag is.
            .SetItemVal("Active", "True")
            .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_AGIT))
            .SetItemVal("Units", "RPM")
            .SetItemVal("DecimalPlaces", "0")
            .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_TACH))
            .SetItemVal("InputModule", "0")
            .SetItemVal("InputDevice", "2")
            .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_FPWM))
            .SetItemVal("OutputModuleA", "0")
            .SetItemVal("OutputADevice", "0")
            .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
            ' The slot is written in manual mode regardless of the live loop's current control
            ' mode.
            .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
            ' The boost, filter and alarm items below come from the live loop 0, so user tuning of
            ' these values survives regeneration.
            .SetItemVal("AgitBoostStart", CStr(_bf315Unit.Loops(0).AgitBoostStart))
            .SetItemVal("AgitBoostInc", CStr(_bf315Unit.Loops(0).AgitBoostInc))
            .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(0).FilterBand))
            .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(0).FilterGain))
            .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(0).AlarmShutDnMask))
            .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(0).ABSLowLimit))
            .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(0).ABSEnable))
            .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(0).ABSAudible))
            .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(0).DEVHighLimit))
            .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(0).DEVLowLimit))
            .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(0).DEVEnable))
            .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(0).DEVAudible))
            .SetItemVal("SetpointProfile", _bf315Unit.Loops(0).SetpointProfile)
            .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(0).NotifyEnabled))
            .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_AGIT, clsBF315Loop.LoopNumber.AGITATION)))
            .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.FactoryDefSPLowLim(clsBF315Loop.LpType.LT_AGIT, clsBF315Loop.LoopNumber.AGITATION)))
            .SetItemVal("PGain", CStr(_bf315Unit.FactoryDefPGain(clsBF315Loop.LpType.LT_AGIT, clsBF315Loop.LoopNumber.AGITATION)))
            .SetItemVal("IGain", CStr(_bf315Unit.FactoryDefIGain(clsBF315Loop.LpType.LT_AGIT, clsBF315Loop.LoopNumber.AGITATION)))
            .SetItemVal("NormConst", CStr(_bf315Unit.FactoryDefNormConst(clsBF315Loop.LpType.LT_AGIT, clsBF315Loop.LoopNumber.AGITATION)))
            ' The span gain is a fixed string, written the same on every call.
            .SetItemVal("CalSpanGain", ".024")

            ' GetItemVal reads back the factory ceiling set just above, so these two lines must
            ' stay after SetpointHighLimit; placed earlier they would copy whatever value the
            ' builder held before. ABSHigh is never taken from the live loop for this slot.
            .SetItemVal("CascadeHighLimit", .GetItemVal("SetpointHighLimit"))
            .SetItemVal("ABSHigh", .GetItemVal("SetpointHighLimit"))
            ' The cascade floor of 25 is fixed, while the cascade ceiling follows the factory
            ' setpoint ceiling.
            .SetItemVal("CascadeLowLimit", "25")

            ' The live setpoint is kept. With factory limits now applied, it may lie outside the
            ' new range; nothing here clamps it.
            .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(0).SetPoint))
        End With

        ' Slot 1 is temperature: RTD input on module 5, device 4, and primary SPWM output on
        ' module 4, device 0 with a PWM period of 10000.
        With LoopCfg(1)
            .SetItemVal("LoopName", LocRM.GetString("sDispTempS"))
            .SetItemVal("AliasName", LocRM.GetString("sDispTemp"))
            .SetItemVal("Active", "True")
            .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_TEMP))
            .SetItemVal("Units", "DegC")
            .SetItemVal("DecimalPlaces", "1")
            .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_RTD))
            .SetItemVal("InputModule", "5")
            .SetItemVal("InputDevice", "4")
            .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
            .SetItemVal("OutputModuleA", "4")
            .SetItemVal("OutputADevice", "0")
            .SetItemVal("PWMPeriod", "10000")
            ' Temperature limits and all three PID gains come from factory defaults on every call.
            ' This matches the heater handling in the controller block when a vessel edit is in
            ' progress.
            .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_TEMP, clsBF315Loop.LoopNumber.TEMP)))
            .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.FactoryDefSPLowLim(clsBF315Loop.LpType.LT_TEMP, clsBF315Loop.LoopNumber.TEMP)))
            .SetItemVal("PGain", CStr(_bf315Unit.FactoryDefPGain(clsBF315Loop.LpType.LT_TEMP, clsBF315Loop.LoopNumber.TEMP)))
            .SetItemVal("IGain", CStr(_bf315Unit.FactoryDefIGain(clsBF315Loop.LpType.LT_TEMP, clsBF315Loop.LoopNumber.TEMP)))
            .SetItemVal("DGain", CStr(_bf315Unit.FactoryDefDGain(clsBF315Loop.LpType.LT_TEMP, clsBF315Loop.LoopNumber.TEMP)))
            .SetItemVal("NormConst", CStr(_bf315Unit.FactoryDefNormConst(clsBF315Loop.LpType.LT_TEMP, clsBF315Loop.LoopNumber.TEMP)))
            ' Tag 0 (Jacketed) and Tag 2 (SS Dish) both get the two-channel layout. Any other Tag
            ' falls through to the single-channel branch.
            If btnTempControl.Tag = 0 Or btnTempControl.Tag = 2 Then   ' jacketed temp control
                ' The second output B goes on module 4, device 2, beside output A on device 0 of
                ' the same module.
                .SetItemVal("OutputModuleB", "4")
                .SetItemVal("OutputBDevice", "2")
                .SetItemVal("OutputTypeB", CStr(clsBF315Loop.OutType.OT_SPWM)) ' this model only supports CW
                ' Both branches write the same two-channel direct action, so the vessel size makes
                ' no difference to this item.
                If VSize = 2.5 Then
                    .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_2CH_DIRECT))
                Else
                    .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_2CH_DIRECT))
                End If
                ' The auxiliary output uses module 4, device 1, so the two-channel layout occupies
                ' devices 0, 1 and 2 of module 4.
                .SetItemVal("AuxOutType", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("AuxOutputModule", "4")
                .SetItemVal("AuxOutputDevice", "1")
            Else
                ' The heat blanket uses only output A with single-channel direct action. It writes
                ' no output B or auxiliary items.
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
            End If

            ' The cascade limits copy the factory setpoint limits just written, so these lines
            ' depend on coming after them.
            .SetItemVal("CascadeHighLimit", .GetItemVal("SetpointHighLimit"))
            .SetItemVal("CascadeLowLimit", .GetItemVal("SetpointLowLimit"))

            .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
            .SetItemVal("AgitBoostStart", CStr(_bf315Unit.Loops(1).AgitBoostStart))
            .SetItemVal("AgitBoostInc", CStr(_bf315Unit.Loops(1).AgitBoostInc))
            .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(1).FilterBand))
            .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(1).FilterGain))
            .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(1).AlarmShutDnMask))
            .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(1).ABSHighLimit))
            .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(1).ABSLowLimit))
            ' Absolute alarms are forced on for temperature, unlike the other slots, which copy
            ' the live ABSEnable.
            .SetItemVal("ABSEnable", "True")
            .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(1).ABSAudible))
            .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(1).DEVHighLimit))
            .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(1).DEVLowLimit))
            .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(1).DEVEnable))
            .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(1).DEVAudible))
            ' Setpoint, profile and notify flag are carried over from the live temperature loop.
            .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(1).SetPoint))
            .SetItemVal("SetpointProfile", _bf315Unit.Loops(1).SetpointProfile)
            .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(1).NotifyEnabled))
        End With

        ' Slot 6 is pump 1: SPWM output on module 0, device 2, with a 10000 PWM period and flow in
        ' mL/m. Internal pumps 1 to 4 sit on consecutive devices 2 to 5 of module 0.
        With LoopCfg(6)
            .SetItemVal("LoopName", LocRM.GetString("sDispPump1S"))
            .SetItemVal("AliasName", LocRM.GetString("sDispPump1"))
            .SetItemVal("Active", "True")
            .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_FS_PUMP))
            .SetItemVal("Units", "mL/m")
            .SetItemVal("DecimalPlaces", "1")
            .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
            .SetItemVal("OutputModuleA", "0")
            .SetItemVal("OutputADevice", "2")
            .SetItemVal("PWMPeriod", "10000")
            .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
            .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
            ' Calibration is enabled for every pump slot in this method.
            .SetItemVal("EnableCalibration", "True")
            .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(6).AlarmShutDnMask))
            .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(6).ABSHighLimit))
            .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(6).ABSLowLimit))
            .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(6).ABSEnable))
            .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(6).ABSAudible))
            .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(6).DEVHighLimit))
            .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(6).DEVLowLimit))
            .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(6).DEVEnable))
            .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(6).DEVAudible))
            .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(6).SetPoint))
            ' The calibrated flow rate and the accumulated total flow are kept across
            ' regeneration, so a new file does not lose pump calibration.
            .SetItemVal("CalFlowRate", CStr(_bf315Unit.Loops(6).PumpCalFlowRate))
            .SetItemVal("OnModeScale", CStr(_bf315Unit.Loops(6).OnModeScale))
            .SetItemVal("AgitBoostInc", CStr(_bf315Unit.Loops(6).AgitBoostInc))
            .SetItemVal("TotalFlow", CStr(_bf315Unit.Loops(6).PumpTotalFlowRate))
            .SetItemVal("SetpointProfile", _bf315Unit.Loops(6).SetpointProfile)
            .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(6).NotifyEnabled))
            ' The setpoint ceiling comes from the live loop. The cascade range is fixed at 0 to
            ' 200 and the setpoint floor at 0.
            .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(6).SPHighLimit))
            .SetItemVal("CascadeHighLimit", "200")
            .SetItemVal("SetpointLowLimit", "0")
            .SetItemVal("CascadeLowLimit", "0")

            ' This sets the live unit's loop 7 value, not the slot 6 builder. The slot 7 block
            ' below writes no AgitBoostStart of its own.
            _bf315Unit.Loops(7).AgitBoostStart = 1
            ' The AgitBoostStart item stores a pump-head code of 1, 2 or 3. The match is against
            ' localized resource text, so the text box must hold exactly that string for codes 1
            ' and 2; any other text gives 3.
            If txtPump1.Text = LocRM.GetString("sP0480-1125") Then
                ' User selected P01125 with single o-ring.
                .SetItemVal("AgitBoostStart", "1")
            ElseIf txtPump1.Text = LocRM.GetString("sP0480-1124") Then
                ' User selected P01124 with double o-ring faceplate
                .SetItemVal("AgitBoostStart", "2")
            Else
                ' This implies stainless oil pumps.  Ignore the o-ring setting.
                .SetItemVal("AgitBoostStart", "3")
            End If

        End With

        ' Slot 7 is pump 2 on module 0, device 3. Apart from the device number and the missing
        ' AgitBoostStart item, it is built the same way as slot 6.
        With LoopCfg(7)
            .SetItemVal("LoopName", LocRM.GetString("sDispPump2S"))
            .SetItemVal("AliasName", LocRM.GetString("sDispPump2"))
            .SetItemVal("Active", "True")
            .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_FS_PUMP))
            .SetItemVal("Units", "mL/m")
            .SetItemVal("DecimalPlaces", "1")
            .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
            .SetItemVal("OutputModuleA", "0")
            .SetItemVal("OutputADevice", "3")
            .SetItemVal("PWMPeriod", "10000")
            .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
            .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
            .SetItemVal("EnableCalibration", "True")
            .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(7).AlarmShutDnMask))
            .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(7).ABSHighLimit))
            .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(7).ABSLowLimit))
            .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(7).ABSEnable))
            .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(7).ABSAudible))
            .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(7).DEVHighLimit))
            .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(7).DEVLowLimit))
            .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(7).DEVEnable))
            .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(7).DEVAudible))
            .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(7).SetPoint))
            .SetItemVal("CalFlowRate", CStr(_bf315Unit.Loops(7).PumpCalFlowRate))
            .SetItemVal("OnModeScale", CStr(_bf315Unit.Loops(7).OnModeScale))
            .SetItemVal("AgitBoostInc", CStr(_bf315Unit.Loops(7).AgitBoostInc))
            .SetItemVal("TotalFlow", CStr(_bf315Unit.Loops(7).PumpTotalFlowRate))
            .SetItemVal("SetpointProfile", _bf315Unit.Loops(7).SetpointProfile)
            .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(7).NotifyEnabled))
            .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(7).SPHighLimit))
            .SetItemVal("CascadeHighLimit", "200")
            .SetItemVal("SetpointLowLimit", "0")
            .SetItemVal("CascadeLowLimit", "0")
        End With

        ' Slot 8 is pump 3 on module 0, device 4, built like slot 7.
        With LoopCfg(8)
            .SetItemVal("LoopName", LocRM.GetString("sDispPump3S"))
            .SetItemVal("AliasName", LocRM.GetString("sDispPump3"))
            .SetItemVal("Active", "True")
            .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_FS_PUMP))
            .SetItemVal("Units", "mL/m")
            .SetItemVal("DecimalPlaces", "1")
            .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
            .SetItemVal("OutputModuleA", "0")
            .SetItemVal("OutputADevice", "4")
            .SetItemVal("PWMPeriod", "10000")
            .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
            .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
            .SetItemVal("EnableCalibration", "True")
            .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(8).AlarmShutDnMask))
            .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(8).ABSHighLimit))
            .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(8).ABSLowLimit))
            .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(8).ABSEnable))
            .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(8).ABSAudible))
            .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(8).DEVHighLimit))
            .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(8).DEVLowLimit))
            .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(8).DEVEnable))
            .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(8).DEVAudible))
            .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(8).SetPoint))
            .SetItemVal("CalFlowRate", CStr(_bf315Unit.Loops(8).PumpCalFlowRate))
            .SetItemVal("OnModeScale", CStr(_bf315Unit.Loops(8).OnModeScale))
            .SetItemVal("AgitBoostInc", CStr(_bf315Unit.Loops(8).AgitBoostInc))
            .SetItemVal("TotalFlow", CStr(_bf315Unit.Loops(8).PumpTotalFlowRate))
            .SetItemVal("SetpointProfile", _bf315Unit.Loops(8).SetpointProfile)
            .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(8).NotifyEnabled))
            .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(8).SPHighLimit))
            .SetItemVal("CascadeHighLimit", "200")
            .SetItemVal("SetpointLowLimit", "0")
            .SetItemVal("CascadeLowLimit", "0")
        End With

        ' P04 is an optional pump selected at time of purchase
        If txtPump4.Text = mnuP4Yes.Header Then
            ' This block runs only when the pump 4 text equals the Yes menu item's Header.
            ' Otherwise slot 9 keeps its constructor values. Pump 4 uses module 0, device 5.
            With LoopCfg(9)
                .SetItemVal("LoopName", LocRM.GetString("sDispPump4S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispPump4"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_FS_PUMP))
                .SetItemVal("Units", "mL/m")
                .SetItemVal("DecimalPlaces", "1")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "0")
                .SetItemVal("OutputADevice", "5")
                .SetItemVal("PWMPeriod", "10000")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("EnableCalibration", "True")
                .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(9).AlarmShutDnMask))
                .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(9).ABSHighLimit))
                .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(9).ABSLowLimit))
                .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(9).ABSEnable))
                .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(9).ABSAudible))
                .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(9).DEVHighLimit))
                .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(9).DEVLowLimit))
                .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(9).DEVEnable))
                .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(9).DEVAudible))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(9).SetPoint))
                .SetItemVal("CalFlowRate", CStr(_bf315Unit.Loops(9).PumpCalFlowRate))
                ' OnModeScale and AgitBoostInc are copied only when pump 4 has a positive
                ' calibrated flow rate. With a rate of 0 or less, the builder keeps its own values
                ' for both.
                If _bf315Unit.Loops(9).PumpCalFlowRate > 0 Then
                    .SetItemVal("OnModeScale", CStr(_bf315Unit.Loops(9).OnModeScale))
                    .SetItemVal("AgitBoostInc", CStr(_bf315Unit.Loops(9).AgitBoostInc))
                End If
                .SetItemVal("TotalFlow", CStr(_bf315Unit.Loops(9).PumpTotalFlowRate))
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(9).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(9).NotifyEnabled))
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(9).SPHighLimit))
                .SetItemVal("CascadeHighLimit", "200")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
                ' Pump 4's code is decided from pump 1's text box: 1 when pump 1 shows the
                ' sP0480-1125 text, otherwise 2. Pump 4 never gets code 3.
                If txtPump1.Text = LocRM.GetString("sP0480-1125") Then
                    ' User selected P01125 with single o-ring.
                    .SetItemVal("AgitBoostStart", "1")
                Else
                    ' We know this is a stainless head--make the default value 2.
                    .SetItemVal("AgitBoostStart", "2")
                End If

            End With

        End If

        ' External pump 1
        If txtExP1Asgn.Text = LocRM.GetString("sYes") Then
            ' Slot 10 is external pump 1 on module 0, device 6, built only when its assignment box
            ' shows the localized Yes.
            With LoopCfg(10)
                .SetItemVal("LoopName", LocRM.GetString("sDispPump5S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispPump5"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_FS_PUMP))
                .SetItemVal("Units", "mL/m")
                .SetItemVal("DecimalPlaces", "1")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "0")
                .SetItemVal("OutputADevice", "6")
                ' The external pumps are written with a PWM period of 0, whereas the internal
                ' pumps use 10000.
                .SetItemVal("PWMPeriod", "0")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("EnableCalibration", "True")
                ' The alias just set is read back and compared with the live loop's alias. The
                ' live values are kept only if the loop already carries this same localized alias;
                ' a renamed loop or a different display language fails the match and the defaults
                ' below apply.
                If _bf315Unit.Loops(10).AliasName = .GetItemVal("AliasName") Then  'the pump is assigned to be used
                    .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(10).AlarmShutDnMask))
                    .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(10).ABSHighLimit))
                    .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(10).ABSLowLimit))
                    .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(10).ABSEnable))
                    .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(10).ABSAudible))
                    .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(10).DEVHighLimit))
                    .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(10).DEVLowLimit))
                    .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(10).DEVEnable))
                    .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(10).DEVAudible))
                    .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(10).SetPoint))
                    .SetItemVal("CalFlowRate", CStr(_bf315Unit.Loops(10).PumpCalFlowRate))
                    .SetItemVal("TotalFlow", CStr(_bf315Unit.Loops(10).PumpTotalFlowRate))
                    .SetItemVal("SetpointProfile", _bf315Unit.Loops(10).SetpointProfile)
                    .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(10).NotifyEnabled))
                    .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(10).SPHighLimit))
                    .SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(10).CascadeHiLim))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(10).SPLowLimit))
                    .SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(10).CascadeLoLim))
                Else
                    ' The fallback describes a newly assigned pump: alarms off, setpoint 0, no
                    ' calibration and no total flow.
                    .SetItemVal("AlarmShutDnMask", "0")
                    .SetItemVal("ABSHigh", "200")
                    .SetItemVal("ABSLow", "0")
                    .SetItemVal("ABSEnable", "False")
                    .SetItemVal("ABSAudible", "False")
                    .SetItemVal("DEVHigh", "5")
                    .SetItemVal("DEVLow", "5")
                    .SetItemVal("DEVEnable", "False")
                    .SetItemVal("DEVAudible", "False")
                    .SetItemVal("Setpoint", "0")
                    .SetItemVal("CalFlowRate", "0.0")
                    .SetItemVal("TotalFlow", "0")
                    .SetItemVal("SetpointProfile", "")
                    .SetItemVal("NotifyEnabled", "False")
                    ' Both setpoint limits are 0 in the fallback, while the cascade ceiling is
                    ' 200.
                    .SetItemVal("SetpointHighLimit", "0")
                    .SetItemVal("CascadeHighLimit", "200")
                    .SetItemVal("SetpointLowLimit", "0")
                    .SetItemVal("CascadeLowLimit", "0")

                End If
            End With

        End If

        ' External pump 2
        If txtExP2Asgn.Text = LocRM.GetString("sYes") Then
            ' Slot 11 is external pump 2 on module 0, device 7. It follows the same assigned/alias
            ' rules as slot 10.
            With LoopCfg(11)
                .SetItemVal("LoopName", LocRM.GetString("sDispPump6S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispPump6"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_FS_PUMP))
                .SetItemVal("Units", "mL/m")
                .SetItemVal("DecimalPlaces", "1")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "0")
                .SetItemVal("OutputADevice", "7")
                .SetItemVal("PWMPeriod", "0")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("EnableCalibration", "True")
                ' The live values survive only when loop 11 already carries the pump 6 alias from
                ' the resources.
                If _bf315Unit.Loops(11).AliasName = .GetItemVal("AliasName") Then  'the pump is assigned to be used
                    .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(11).AlarmShutDnMask))
                    .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(11).ABSHighLimit))
                    .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(11).ABSLowLimit))
                    .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(11).ABSEnable))
                    .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(11).ABSAudible))
                    .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(11).DEVHighLimit))
                    .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(11).DEVLowLimit))
                    .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(11).DEVEnable))
                    .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(11).DEVAudible))
                    .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(11).SetPoint))
                    .SetItemVal("CalFlowRate", CStr(_bf315Unit.Loops(11).PumpCalFlowRate))
                    .SetItemVal("TotalFlow", CStr(_bf315Unit.Loops(11).PumpTotalFlowRate))
                    .SetItemVal("SetpointProfile", _bf315Unit.Loops(11).SetpointProfile)
                    .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(11).NotifyEnabled))
                    .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(11).SPHighLimit))
                    .SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(11).CascadeHiLim))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(11).SPLowLimit))
                    .SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(11).CascadeLoLim))
                Else
                    ' Same fallback values as external pump 1.
                    .SetItemVal("AlarmShutDnMask", "0")
                    .SetItemVal("ABSHigh", "200")
                    .SetItemVal("ABSLow", "0")
                    .SetItemVal("ABSEnable", "False")
                    .SetItemVal("ABSAudible", "False")
                    .SetItemVal("DEVHigh", "5")
                    .SetItemVal("DEVLow", "5")
                    .SetItemVal("DEVEnable", "False")
                    .SetItemVal("DEVAudible", "False")
                    .SetItemVal("Setpoint", "0")
                    .SetItemVal("CalFlowRate", "0.0")
                    .SetItemVal("TotalFlow", "0")
                    .SetItemVal("SetpointProfile", "")
                    .SetItemVal("NotifyEnabled", "False")
                    .SetItemVal("SetpointHighLimit", "0")
                    .SetItemVal("CascadeHighLimit", "200")
                    .SetItemVal("SetpointLowLimit", "0")
                    .SetItemVal("CascadeLowLimit", "0")

                End If
            End With
        End If


        ' Slot 12, the volume loop, is configured only when the volume box shows the localized
        ' Yes; otherwise it keeps its constructor values.
        If txtVolume.Text = LocRM.GetString("sYes") Then
            With LoopCfg(12)
                .SetItemVal("LoopName", LocRM.GetString("sDispVolumeS"))
                .SetItemVal("AliasName", LocRM.GetString("sDispVolume"))
                .SetItemVal("Active", "True")
                ' Scale input on module 5, device 6, with no output. Module and device -1 go with
                ' OT_NONE.
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_MTSCALE))
                .SetItemVal("Units", "L")
                .SetItemVal("DecimalPlaces", "1")
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_MTSCALE))
                .SetItemVal("InputModule", "5")
                .SetItemVal("InputDevice", "6")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_NONE))
                .SetItemVal("OutputModuleA", "-1")
                .SetItemVal("OutputADevice", "-1")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(12).AlarmShutDnMask))
                .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(12).ABSHighLimit))
                .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(12).ABSLowLimit))
                .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(12).ABSEnable))
                .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(12).ABSAudible))
                .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(12).DEVHighLimit))
                .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(12).DEVLowLimit))
                .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(12).DEVEnable))
                .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(12).DEVAudible))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(12).SetPoint))
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(12).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(12).NotifyEnabled))
                .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(12).CalSpanGain))
                .SetItemVal("InputOffset", CStr(_bf315Unit.Loops(12).InputOffset))
                .SetItemVal("ZeroStandard", CStr(_bf315Unit.Loops(12).ZeroStandard))
                ' DecimalPlaces was set to 1 above; this later call wins, so the live loop's
                ' setting is what gets written.
                .SetItemVal("DecimalPlaces", CStr(_bf315Unit.Loops(12).DecimalPlaces))
                ' The cascade range is fixed at 0 to 100, while the setpoint limits and gains
                ' below come from factory defaults.
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("CascadeLowLimit", "0")
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_MTSCALE, clsBF315Loop.LoopNumber.VOLUME)))
                .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.FactoryDefSPLowLim(clsBF315Loop.LpType.LT_MTSCALE, clsBF315Loop.LoopNumber.VOLUME)))
                .SetItemVal("PGain", CStr(_bf315Unit.FactoryDefPGain(clsBF315Loop.LpType.LT_MTSCALE, clsBF315Loop.LoopNumber.VOLUME)))
                .SetItemVal("IGain", CStr(_bf315Unit.FactoryDefIGain(clsBF315Loop.LpType.LT_MTSCALE, clsBF315Loop.LoopNumber.VOLUME)))
                .SetItemVal("NormConst", CStr(_bf315Unit.FactoryDefNormConst(clsBF315Loop.LpType.LT_MTSCALE, clsBF315Loop.LoopNumber.VOLUME)))
                ' Calibration is enabled so the live span gain, offset and zero standard copied
                ' above stay meaningful.
                .SetItemVal("EnableCalibration", "True")
            End With
        End If

        ' Each sensor box's text is compared with the Header of each menu item for that port.
        ' Sensor n fills slot n+1 with prefix "n-". If the text matches no case, the slot keeps
        ' its constructor values.
        Dim sTemp As String = txtSensor1.Text
        Select Case sTemp
            ' The third argument carries the device: the analog variant passes the port index
            ' minus one (sensor 1 gives 0), and the digital variant passes the port index plus
            ' three (sensor 1 gives 4). The same pattern holds for sensors 2 to 4.
            Case Sensor1PhAItem.Header  'Analog pH
                ' Sensor 1 is evaluated first, so pHAssigned is still False here and the True
                ' branch runs. The False branch can only run for later sensors.
                If pHAssigned Then
                    BuildpHConfig(LoopCfg(2), 2, "1-", 0, False)
                Else
                    BuildpHConfig(LoopCfg(2), 2, "1-", 0, True)
                    pHAssigned = True
                End If
                ' Assigned outright rather than only if still -1, since no other sensor has been
                ' examined yet.
                PrimaryPHSlot = 2
            Case Sensor1PhDItem.Header  ' DigitalPH
                If pHAssigned Then
                    BuildpHConfig(LoopCfg(2), 2, "1-", 4, False)
                Else
                    BuildpHConfig(LoopCfg(2), 2, "1-", 4, True)
                    pHAssigned = True
                End If
                PrimaryPHSlot = 2
            ' The "both pH" case uses BuildpH1Config. Unlike the other pH cases, it does not set
            ' PrimaryPHSlot.
            Case Sensor1Ph1Item.Header   'Both pH
                If pHAssigned Then
                    BuildpH1Config(LoopCfg(2), 2, "1-", 0, False)
                Else
                    BuildpH1Config(LoopCfg(2), 2, "1-", 0, True)
                    pHAssigned = True
                End If
            ' Redox and CO2 builders take no first-of-kind flag and do not affect the primary pH
            ' or DO slot.
            Case Sensor1RedoxAItem.Header  'Analog Redox
                BuildRedoxConfig(LoopCfg(2), 2, "1-", 0)
            Case Sensor1RedoxDItem.Header  'Digital Redox
                BuildRedoxConfig(LoopCfg(2), 2, "1-", 4)
            ' For this case the fourth DO argument is 1 and the device is port plus three (4 for
            ' sensor 1), as with the digital pH variant.
            Case Sensor1DoDItem.Header  'Lumi DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(2), 2, "1-", 1, 4, False)
                Else
                    BuildDOConfig(LoopCfg(2), 2, "1-", 1, 4, True)
                    DOAssigned = True
                End If
                PrimaryDOSlot = 2
            Case Sensor1Co2DItem.Header  'Digital CO2
                BuildpCO2Config(LoopCfg(2), 2, "1-", 4)
            ' The optical DO case passes 9 as the fourth argument and port index minus one (0 for
            ' sensor 1) as the device.
            Case Sensor1OdoItem.Header  'Optical DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(2), 2, "1-", 9, 0, False)
                Else
                    BuildDOConfig(LoopCfg(2), 2, "1-", 9, 0, True)
                    DOAssigned = True
                End If
                ' PrimaryDOSlot is still -1 at this point on this path, so this has the same
                ' effect as the direct assignment in the case above.
                If PrimaryDOSlot = -1 Then PrimaryDOSlot = 2
        End Select

        ' Port 2's options differ from port 1's: it offers analog DO but no analog pH, "both pH"
        ' or analog redox.
        sTemp = txtSensor2.Text
        Select Case sTemp
            ' Example of the ordering: if sensor 1 was a DO type, DOAssigned is already True, so
            ' this slot is built with False and PrimaryDOSlot stays 2.
            Case Sensor2DoAItem.Header   'Analog DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(3), 3, "2-", 1, 1, False)
                Else
                    BuildDOConfig(LoopCfg(3), 3, "2-", 1, 1, True)
                    DOAssigned = True
                End If
                ' Slot 3 becomes primary DO only when sensor 1 did not claim it.
                If PrimaryDOSlot = -1 Then PrimaryDOSlot = 3
            Case Sensor2PhDItem.Header  'Digital pH
                If pHAssigned Then
                    BuildpHConfig(LoopCfg(3), 3, "2-", 5, False)
                Else
                    BuildpHConfig(LoopCfg(3), 3, "2-", 5, True)
                    pHAssigned = True
                End If
                ' Example: sensor 1 set to digital pH and sensor 2 to digital pH gives slot 2 the
                ' True flag and primary status, and slot 3 gets False and stays secondary.
                If PrimaryPHSlot = -1 Then PrimaryPHSlot = 3
            Case Sensor2RedoxDItem.Header  'Digital Redox
                BuildRedoxConfig(LoopCfg(3), 3, "2-", 5)
            Case Sensor2DoDItem.Header  'Lumi DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(3), 3, "2-", 1, 5, False)
                Else
                    BuildDOConfig(LoopCfg(3), 3, "2-", 1, 5, True)
                    DOAssigned = True
                End If
                If PrimaryDOSlot = -1 Then PrimaryDOSlot = 3
            Case Sensor2Co2DItem.Header  'CO2 Digital
                BuildpCO2Config(LoopCfg(3), 3, "2-", 5)
            Case Sensor2OdoItem.Header  'Optical DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(3), 3, "2-", 9, 1, False)
                Else
                    BuildDOConfig(LoopCfg(3), 3, "2-", 9, 1, True)
                    DOAssigned = True
                End If
                If PrimaryDOSlot = -1 Then PrimaryDOSlot = 3
        End Select
        ' Port 3 offers the same options as port 1, using device 2 for analog variants and 6 for
        ' digital ones.
        sTemp = txtSensor3.Text
        Select Case sTemp
            Case Sensor3PhAItem.Header  'Analog pH
                If pHAssigned Then
                    BuildpHConfig(LoopCfg(4), 4, "3-", 2, False)
                Else
                    BuildpHConfig(LoopCfg(4), 4, "3-", 2, True)
                    pHAssigned = True
                End If
                If PrimaryPHSlot = -1 Then PrimaryPHSlot = 4
            Case Sensor3PhDItem.Header  ' Digital pH
                If pHAssigned Then
                    BuildpHConfig(LoopCfg(4), 4, "3-", 6, False)
                Else
                    BuildpHConfig(LoopCfg(4), 4, "3-", 6, True)
                    pHAssigned = True
                End If
                If PrimaryPHSlot = -1 Then PrimaryPHSlot = 4
            ' As with port 1, the "both pH" case here leaves PrimaryPHSlot untouched.
            Case Sensor3Ph1Item.Header  ' Both pHs
                If pHAssigned Then
                    BuildpH1Config(LoopCfg(4), 4, "3-", 2, False)
                Else
                    BuildpH1Config(LoopCfg(4), 4, "3-", 2, True)
                    pHAssigned = True
                End If
            ' Analog redox reuses device 2, the same device as analog pH on this port.
            Case Sensor3RedoxAItem.Header  'Analog Redox
                BuildRedoxConfig(LoopCfg(4), 4, "3-", 2)
            Case Sensor3RedoxDItem.Header  'Digital Redox
                BuildRedoxConfig(LoopCfg(4), 4, "3-", 6)
            Case Sensor3DoDItem.Header  'Digital DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(4), 4, "3-", 1, 6, False)
                Else
                    BuildDOConfig(LoopCfg(4), 4, "3-", 1, 6, True)
                    DOAssigned = True
                End If
                If PrimaryDOSlot = -1 Then PrimaryDOSlot = 4
            Case Sensor3Co2DItem.Header  'Digital CO2
                BuildpCO2Config(LoopCfg(4), 4, "3-", 6)
            Case Sensor3OdoItem.Header  'Optical DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(4), 4, "3-", 9, 2, False)
                Else
                    BuildDOConfig(LoopCfg(4), 4, "3-", 9, 2, True)
                    DOAssigned = True
                End If
                If PrimaryDOSlot = -1 Then PrimaryDOSlot = 4
        End Select
        ' Port 4 offers the same options as port 2, using device 3 for analog DO and optical DO,
        ' and 7 for digital variants.
        sTemp = txtSensor4.Text
        Select Case sTemp
            Case Sensor4DoAItem.Header  'Analog DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(5), 5, "4-", 1, 3, False)
                Else
                    BuildDOConfig(LoopCfg(5), 5, "4-", 1, 3, True)
                    DOAssigned = True
                End If
                ' Example: sensor 2 set to analog DO and sensor 4 to optical DO leaves
                ' PrimaryDOSlot at 3. Slot 5 is built with False.
                If PrimaryDOSlot = -1 Then PrimaryDOSlot = 5
            Case Sensor4PhDItem.Header  'Digital pH
                If pHAssigned Then
                    BuildpHConfig(LoopCfg(5), 5, "4-", 7, False)
                Else
                    BuildpHConfig(LoopCfg(5), 5, "4-", 7, True)
                    pHAssigned = True
                End If
                If PrimaryPHSlot = -1 Then PrimaryPHSlot = 5
            Case Sensor4RedoxDItem.Header  'Digital Redox
                BuildRedoxConfig(LoopCfg(5), 5, "4-", 7)
            Case Sensor4DoDItem.Header  'Digital DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(5), 5, "4-", 1, 7, False)
                Else
                    BuildDOConfig(LoopCfg(5), 5, "4-", 1, 7, True)
                    DOAssigned = True
                End If
                If PrimaryDOSlot = -1 Then PrimaryDOSlot = 5
            Case Sensor4Co2DItem.Header   'Digital CO2
                BuildpCO2Config(LoopCfg(5), 5, "4-", 7)
            Case Sensor4OdoItem.Header  'Optical DO
                If DOAssigned Then
                    BuildDOConfig(LoopCfg(5), 5, "4-", 9, 3, False)
                Else
                    BuildDOConfig(LoopCfg(5), 5, "4-", 9, 3, True)
                    DOAssigned = True
                End If
                If PrimaryDOSlot = -1 Then PrimaryDOSlot = 5
        End Select

        'fill in the remaining values, which are not unit specific

        If _bf315Unit.HdwModActive(8) Then  'we know that if it is active that it is an optpH module
            ' Slot 23 is the optical pH loop on module 8, device 0, with two-channel direct
            ' action. No output type or module is set for it here.
            With LoopCfg(23)
                .SetItemVal("LoopName", LocRM.GetString("sDisppHOptS"))
                .SetItemVal("AliasName", LocRM.GetString("sDisppHOpt"))
                .SetItemVal("Active", "True")
                .SetItemVal("Units", "pH")
                .SetItemVal("DecimalPlaces", "2")
                .SetItemVal("EnableCalibration", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_SSPH))
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_SSPH))
                .SetItemVal("InputModule", "8")
                .SetItemVal("InputDevice", "0")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_2CH_DIRECT))

                ' Live tuning is kept only when the live loop is already of this type and no
                ' vessel change is flagged. If either test fails, the defaults below replace all
                ' the alarm, gain and calibration values.
                If _bf315Unit.Loops(23).LoopType = clsBF315Loop.LpType.LT_SSPH And Not bVesselChg Then
                    .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(23).AlarmShutDnMask))
                    .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(23).ABSHighLimit))
                    .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(23).ABSLowLimit))
                    .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(23).ABSEnable))
                    .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(23).ABSAudible))
                    .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(23).DEVHighLimit))
                    .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(23).DEVLowLimit))
                    .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(23).DEVEnable))
                    .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(23).DEVAudible))
                    .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(23).SetPoint))
                    .SetItemVal("PGain", CStr(_bf315Unit.Loops(23).PGain))
                    .SetItemVal("IGain", CStr(_bf315Unit.Loops(23).IGain))
                    .SetItemVal("DGain", CStr(_bf315Unit.Loops(23).DGain))
                    .SetItemVal("NormConst", CStr(_bf315Unit.Loops(23).NormConst))
                    .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(23).FilterBand))
                    .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(23).FilterGain))
                    .SetItemVal("InputOffset", CStr(_bf315Unit.Loops(23).InputOffset))
                    .SetItemVal("ZeroStandard", CStr(_bf315Unit.Loops(23).ZeroStandard))
                    .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(23).CalSpanGain))
                    .SetItemVal("DeadBand", CStr(_bf315Unit.Loops(23).DeadBand))
                    .SetItemVal("SetpointProfile", _bf315Unit.Loops(23).SetpointProfile)
                    .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(23).NotifyEnabled))
                    .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(23).SPHighLimit))
                    .SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(23).CascadeHiLim))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(23).SPLowLimit))
                    .SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(23).CascadeLoLim))
                Else
                    ' Fallback alarm window is 2 to 12 with a deviation band of 0.5 each way, all
                    ' disabled, and a setpoint of 7.0.
                    .SetItemVal("AlarmShutDnMask", "0")
                    .SetItemVal("ABSHigh", "12")
                    .SetItemVal("ABSLow", "2")
                    .SetItemVal("ABSEnable", "False")
                    .SetItemVal("ABSAudible", "False")
                    .SetItemVal("DEVHigh", "0.5")
                    .SetItemVal("DEVLow", "0.5")
                    .SetItemVal("DEVEnable", "False")
                    .SetItemVal("DEVAudible", "False")
                    .SetItemVal("Setpoint", "7.0")
                    ' Factory defaults supply the setpoint limits and gains. The cascade limits,
                    ' profile and notify flag are not set in this branch.
                    .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_SSPH, clsBF315Loop.LoopNumber.PHOPTICAL)))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.FactoryDefSPLowLim(clsBF315Loop.LpType.LT_SSPH, clsBF315Loop.LoopNumber.PHOPTICAL)))
                    .SetItemVal("PGain", CStr(_bf315Unit.FactoryDefPGain(clsBF315Loop.LpType.LT_SSPH, clsBF315Loop.LoopNumber.PHOPTICAL)))
                    .SetItemVal("IGain", CStr(_bf315Unit.FactoryDefIGain(clsBF315Loop.LpType.LT_SSPH, clsBF315Loop.LoopNumber.PHOPTICAL)))
                    .SetItemVal("NormConst", CStr(_bf315Unit.FactoryDefNormConst(clsBF315Loop.LpType.LT_SSPH, clsBF315Loop.LoopNumber.PHOPTICAL)))
                    .SetItemVal("DeadBand", "0")
                    ' The offset and zero standard are fixed fallback values. The other branch
                    ' copies them from the live loop.
                    .SetItemVal("InputOffset", "700")
                    .SetItemVal("ZeroStandard", "7.0")
                End If
            End With

        End If

        ' The gas layout depends on the TMFC count: 1 builds slots 13 to 17, and 3 or 4 build
        ' slots 14 to 17. Any other count leaves those slots as constructed.
        If _bf315Unit.NumTMFCs = 1 Then
            ' Slot 13 is the single mixed-gas flow loop, read and driven through the TMFC on
            ' module 10, device 0.
            With LoopCfg(13)
                .SetItemVal("LoopName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispGasSpargeS"))
                .SetItemVal("AliasName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispGasSparge"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_ANALOG))
                .SetItemVal("Units", "SLPM")
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_DTMFC))
                .SetItemVal("InputModule", "10")
                .SetItemVal("InputDevice", "0")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_DTMFC))
                .SetItemVal("OutputModuleA", "10")
                .SetItemVal("OutputADevice", "0")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(13).SetPoint))
                .SetItemVal("PGain", "1")
                .SetItemVal("IGain", "1")
                .SetItemVal("DGain", "0")
                .SetItemVal("NormConst", "100")
                .SetItemVal("EnableCalibration", "True")
                ' This factory ceiling is the largest setpoint the live loop may have and still
                ' keep its settings. It also scales every fallback value below.
                Dim maxTMFCoutput As Single = _bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.GASFLOW)
                ' Ranges 20, 5 and 1 set decimals to 1, 2 and 3 respectively. Any other range sets
                ' neither item, leaving the builder's values, and live settings then survive only
                ' if the live OnModeScale already equals that range.
                Select Case _bf315Unit.TMFCRange
                    Case 20
                        .SetItemVal("DecimalPlaces", "1")
                        .SetItemVal("OnModeScale", "20")
                    Case 5
                        .SetItemVal("DecimalPlaces", "2")
                        .SetItemVal("OnModeScale", "5")
                    Case 1
                        .SetItemVal("DecimalPlaces", "3")
                        .SetItemVal("OnModeScale", "1")
                End Select
                ' All four tests must pass to keep live tuning: analog type, scale equal to the
                ' current range, ceiling within the factory maximum, and no vessel change.
                ' Example: with range 5 and a live scale of 20 left from a 20-range TMFC, the
                ' defaults apply.
                If _bf315Unit.Loops(13).LoopType = clsBF315Loop.LpType.LT_ANALOG And _bf315Unit.Loops(13).OnModeScale = _bf315Unit.TMFCRange And _bf315Unit.Loops(13).SPHighLimit <= maxTMFCoutput And Not bVesselChg Then
                    .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(13).FilterBand))
                    .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(13).FilterGain))
                    .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(13).AlarmShutDnMask))
                    .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(13).ABSHighLimit))
                    .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(13).ABSLowLimit))
                    .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(13).ABSEnable))
                    .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(13).ABSAudible))
                    .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(13).DEVHighLimit))
                    .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(13).DEVLowLimit))
                    .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(13).DEVEnable))
                    .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(13).DEVAudible))
                    .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(13).CalSpanGain))
                    ' Copied directly. The preceding test already guarantees it does not exceed
                    ' the factory maximum.
                    .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(13).SPHighLimit))
                    .SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(13).CascadeHiLim))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(13).SPLowLimit))
                    .SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(13).CascadeLoLim))
                    .SetItemVal("SetpointProfile", _bf315Unit.Loops(13).SetpointProfile)
                    .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(13).NotifyEnabled))
                Else
                    ' Fallback values scale with the maximum. Example: a maximum of 20 gives a
                    ' filter band of 4, deviation limits of 2 on each side, an absolute high of
                    ' 20, and setpoint and cascade ranges of 0 to 20.
                    .SetItemVal("FilterGain", "0.25")
                    .SetItemVal("AlarmShutDnMask", "0")
                    .SetItemVal("ABSEnable", "False")
                    .SetItemVal("ABSAudible", "False")
                    .SetItemVal("DEVEnable", "False")
                    .SetItemVal("DEVAudible", "False")
                    .SetItemVal("CalSpanGain", "1.0")
                    .SetItemVal("FilterBand", CStr(0.2 * maxTMFCoutput))
                    .SetItemVal("ABSHigh", CStr(maxTMFCoutput))
                    .SetItemVal("ABSLow", "0")
                    .SetItemVal("DEVHigh", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("DEVLow", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("CascadeHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("SetpointLowLimit", CStr(0))
                    .SetItemVal("CascadeLowLimit", "0")
                End If
            End With
            ' Slots 14 to 17 are the four gas proportions in percent, on SPWM module 3, devices 0
            ' to 3 in the order air, O2, N2, CO2, each with a 20000 PWM period.
            With LoopCfg(14)
                .SetItemVal("LoopName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispAirS"))
                .SetItemVal("AliasName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispAir"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_GAS))
                .SetItemVal("Units", "%")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "3")
                .SetItemVal("OutputADevice", "0")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                ' These percentage slots have no keep-or-reset test. Their limits are fixed at 0
                ' to 100, and only setpoint, profile and notify come from the live loops.
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(14).SetPoint))
                .SetItemVal("NormConst", "100")
                .SetItemVal("PWMPeriod", "20000")
                .SetItemVal("SetpointHighLimit", "100")
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(14).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(14).NotifyEnabled))
            End With
            ' O2 proportion on module 3, device 1.
            With LoopCfg(15)
                .SetItemVal("LoopName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispO2S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispO2"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_GAS))
                .SetItemVal("Units", "%")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "3")
                .SetItemVal("OutputADevice", "1")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(15).SetPoint))
                .SetItemVal("NormConst", "100")
                .SetItemVal("PWMPeriod", "20000")
                .SetItemVal("SetpointHighLimit", "100")
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(15).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(15).NotifyEnabled))
            End With
            ' N2 proportion on module 3, device 2.
            With LoopCfg(16)
                .SetItemVal("LoopName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispN2S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispN2"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_GAS))
                .SetItemVal("Units", "%")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "3")
                .SetItemVal("OutputADevice", "2")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(16).SetPoint))
                .SetItemVal("NormConst", "100")
                .SetItemVal("PWMPeriod", "20000")
                .SetItemVal("SetpointHighLimit", "100")
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(16).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(16).NotifyEnabled))
            End With
            ' CO2 proportion on module 3, device 3.
            With LoopCfg(17)
                .SetItemVal("LoopName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispCO2S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispCO2"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_GAS))
                .SetItemVal("Units", "%")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "3")
                .SetItemVal("OutputADevice", "3")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(17).SetPoint))
                .SetItemVal("NormConst", "100")
                .SetItemVal("PWMPeriod", "20000")
                .SetItemVal("SetpointHighLimit", "100")
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(17).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(17).NotifyEnabled))
            End With

        ElseIf _bf315Unit.NumTMFCs = 3 Or _bf315Unit.NumTMFCs = 4 Then

            ' With 3 or 4 TMFCs, slot 14 becomes a measured air flow on module 10, device 0, and
            ' slot 13 is not configured in this branch.
            With LoopCfg(14)
                .SetItemVal("LoopName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispAirFlowS"))
                .SetItemVal("AliasName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispAirFlow"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_ANALOG))
                .SetItemVal("Units", "SLPM")
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_DTMFC))
                .SetItemVal("InputModule", "10")
                .SetItemVal("InputDevice", "0")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_DTMFC))
                .SetItemVal("OutputModuleA", "10")
                .SetItemVal("OutputADevice", "0")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(14).SetPoint))
                .SetItemVal("PGain", "1")
                .SetItemVal("IGain", "1")
                .SetItemVal("DGain", "0")
                .SetItemVal("NormConst", "100")
                .SetItemVal("EnableCalibration", "True")

                ' Each gas in this layout has its own factory ceiling. Air uses GASFLOW1.
                Dim maxTMFCoutput As Single = _bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.GASFLOW1)
                Select Case _bf315Unit.TMFCRange
                    Case 20
                        .SetItemVal("DecimalPlaces", "1")
                        .SetItemVal("OnModeScale", "20")
                    Case 5
                        .SetItemVal("DecimalPlaces", "2")
                        .SetItemVal("OnModeScale", "5")
                    Case 1
                        .SetItemVal("DecimalPlaces", "3")
                        .SetItemVal("OnModeScale", "1")
                End Select
                ' Same four-part test as the single-TMFC slot, applied to the live loop 14.
                If _bf315Unit.Loops(14).LoopType = clsBF315Loop.LpType.LT_ANALOG And _bf315Unit.Loops(14).OnModeScale = _bf315Unit.TMFCRange And _bf315Unit.Loops(14).SPHighLimit <= maxTMFCoutput And Not bVesselChg Then
                    .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(14).FilterBand))
                    .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(14).FilterGain))
                    .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(14).AlarmShutDnMask))
                    .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(14).ABSHighLimit))
                    .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(14).ABSLowLimit))
                    .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(14).ABSEnable))
                    .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(14).ABSAudible))
                    .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(14).DEVHighLimit))
                    .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(14).DEVLowLimit))
                    .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(14).DEVEnable))
                    .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(14).DEVAudible))
                    .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(14).CalSpanGain))
                    .SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(14).CascadeHiLim))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(14).SPLowLimit))
                    .SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(14).CascadeLoLim))
                    .SetItemVal("SetpointProfile", _bf315Unit.Loops(14).SetpointProfile)
                    .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(14).NotifyEnabled))
                    ' Example: a live ceiling of 15 with a maximum of 20 keeps 15. Because the
                    ' test already required the live ceiling to be at or below the maximum, the
                    ' other branch only runs when they are equal, and it writes that same value.
                    If _bf315Unit.Loops(14).SPHighLimit < maxTMFCoutput Then
                        .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(14).SPHighLimit))
                    Else
                        .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    End If
                Else
                    ' Fallback values derived from GASFLOW1's maximum, on the same 20 percent and
                    ' 10 percent pattern as slot 13.
                    .SetItemVal("FilterGain", "0.25")
                    .SetItemVal("AlarmShutDnMask", "0")
                    .SetItemVal("ABSEnable", "False")
                    .SetItemVal("ABSAudible", "False")
                    .SetItemVal("DEVEnable", "False")
                    .SetItemVal("DEVAudible", "False")
                    .SetItemVal("CalSpanGain", "1.0")
                    .SetItemVal("FilterBand", CStr(0.2 * maxTMFCoutput))
                    .SetItemVal("ABSHigh", CStr(maxTMFCoutput))
                    .SetItemVal("ABSLow", "0")
                    .SetItemVal("DEVHigh", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("DEVLow", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("CascadeHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("SetpointLowLimit", CStr(0))
                    .SetItemVal("CascadeLowLimit", "0")
                End If
            End With

            ' O2 Flow is always spare slot 1
            With LoopCfg(15)
                ' O2 flow uses TMFC module 11, device 0, with an auxiliary SPWM output on module
                ' 3, device 0, in both the 3- and 4-TMFC layouts.
                .SetItemVal("LoopName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispO2FlowS"))
                .SetItemVal("AliasName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispO2Flow"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_ANALOG))
                .SetItemVal("Units", "SLPM")
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_DTMFC))
                .SetItemVal("InputModule", "11")
                .SetItemVal("InputDevice", "0")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_DTMFC))
                .SetItemVal("OutputModuleA", "11")
                .SetItemVal("OutputADevice", "0")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("AuxOutType", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("AuxOutputModule", "3")
                .SetItemVal("AuxOutputDevice", "0")
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(15).SetPoint))
                .SetItemVal("PGain", "1")
                .SetItemVal("IGain", "1")
                .SetItemVal("DGain", "0")
                .SetItemVal("NormConst", "100")
                .SetItemVal("EnableCalibration", "True")

                ' O2's ceiling comes from GASFLOW2.
                Dim maxTMFCoutput As Single = _bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.GASFLOW2)
                Select Case _bf315Unit.TMFCRange
                    Case 20
                        .SetItemVal("DecimalPlaces", "1")
                        .SetItemVal("OnModeScale", "20")
                    Case 5
                        .SetItemVal("DecimalPlaces", "2")
                        .SetItemVal("OnModeScale", "5")
                    Case 1
                        .SetItemVal("DecimalPlaces", "3")
                        .SetItemVal("OnModeScale", "1")
                End Select
                ' Keeps live tuning under the same conditions as air flow, checked against loop
                ' 15.
                If _bf315Unit.Loops(15).LoopType = clsBF315Loop.LpType.LT_ANALOG And _bf315Unit.Loops(15).OnModeScale = _bf315Unit.TMFCRange And _bf315Unit.Loops(15).SPHighLimit <= maxTMFCoutput And Not bVesselChg Then
                    .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(15).FilterBand))
                    .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(15).FilterGain))
                    .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(15).AlarmShutDnMask))
                    .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(15).ABSHighLimit))
                    .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(15).ABSLowLimit))
                    .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(15).ABSEnable))
                    .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(15).ABSAudible))
                    .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(15).DEVHighLimit))
                    .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(15).DEVLowLimit))
                    .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(15).DEVEnable))
                    .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(15).DEVAudible))
                    .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(15).CalSpanGain))
                    .SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(15).CascadeHiLim))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(15).SPLowLimit))
                    .SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(15).CascadeLoLim))
                    .SetItemVal("SetpointProfile", _bf315Unit.Loops(15).SetpointProfile)
                    .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(15).NotifyEnabled))
                    ' Writes the live ceiling when it is below the maximum, otherwise the maximum,
                    ' which the test above guarantees to be equal here.
                    If _bf315Unit.Loops(15).SPHighLimit < maxTMFCoutput Then
                        .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(15).SPHighLimit))
                    Else
                        .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    End If
                Else
                    ' Fallback uses GASFLOW2's maximum.
                    .SetItemVal("FilterGain", "0.25")
                    .SetItemVal("AlarmShutDnMask", "0")
                    .SetItemVal("ABSEnable", "False")
                    .SetItemVal("ABSAudible", "False")
                    .SetItemVal("DEVEnable", "False")
                    .SetItemVal("DEVAudible", "False")
                    .SetItemVal("CalSpanGain", "1.0")
                    .SetItemVal("FilterBand", CStr(0.2 * maxTMFCoutput))
                    .SetItemVal("ABSHigh", CStr(maxTMFCoutput))
                    .SetItemVal("ABSLow", "0")
                    .SetItemVal("DEVHigh", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("DEVLow", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("CascadeHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("SetpointLowLimit", CStr(0))
                    .SetItemVal("CascadeLowLimit", "0")
                End If
            End With
        End If

        ' Tests the same counts as the branch above and continues it, adding N2 and CO2 flow to
        ' slots 16 and 17.
        If _bf315Unit.NumTMFCs = 3 Or _bf315Unit.NumTMFCs = 4 Then

            ' N2 Flow is always spare slot 2
            With LoopCfg(16)
                ' N2 flow in slot 16. Its wiring depends on whether there are 3 or 4 TMFCs.
                .SetItemVal("LoopName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispN2FlowS"))
                .SetItemVal("AliasName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispN2Flow"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_ANALOG))
                .SetItemVal("Units", "SLPM")
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_DTMFC))
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_DTMFC))
                ' With 3 TMFCs, N2 shares module 11 with O2 (device 1) and its auxiliary output is
                ' module 3, device 0. With 4 TMFCs it moves to module 12, device 0, with auxiliary
                ' device 1.
                If _bf315Unit.NumTMFCs = 3 Then
                    .SetItemVal("OutputModuleA", "11")
                    .SetItemVal("InputModule", "11")
                    .SetItemVal("InputDevice", "1")
                    .SetItemVal("OutputADevice", "1")
                    .SetItemVal("AuxOutType", CStr(clsBF315Loop.OutType.OT_SPWM))
                    .SetItemVal("AuxOutputModule", "3")
                    .SetItemVal("AuxOutputDevice", "0")
                Else
                    .SetItemVal("OutputModuleA", "12")
                    .SetItemVal("InputModule", "12")
                    .SetItemVal("InputDevice", "0")
                    .SetItemVal("OutputADevice", "0")
                    .SetItemVal("AuxOutType", CStr(clsBF315Loop.OutType.OT_SPWM))
                    .SetItemVal("AuxOutputModule", "3")
                    .SetItemVal("AuxOutputDevice", "1")
                End If
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(16).SetPoint))
                .SetItemVal("PGain", "1")
                .SetItemVal("IGain", "1")
                .SetItemVal("DGain", "0")
                .SetItemVal("NormConst", "100")
                .SetItemVal("EnableCalibration", "True")

                ' N2's ceiling comes from GASFLOW3.
                Dim maxTMFCoutput As Single = _bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.GASFLOW3)
                Select Case _bf315Unit.TMFCRange
                    Case 20
                        .SetItemVal("DecimalPlaces", "1")
                        .SetItemVal("OnModeScale", "20")
                    Case 5
                        .SetItemVal("DecimalPlaces", "2")
                        .SetItemVal("OnModeScale", "5")
                    Case 1
                        .SetItemVal("DecimalPlaces", "3")
                        .SetItemVal("OnModeScale", "1")
                End Select
                ' Keeps live tuning under the same four conditions, checked against loop 16.
                If _bf315Unit.Loops(16).LoopType = clsBF315Loop.LpType.LT_ANALOG And _bf315Unit.Loops(16).OnModeScale = _bf315Unit.TMFCRange And _bf315Unit.Loops(16).SPHighLimit <= maxTMFCoutput And Not bVesselChg Then
                    .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(16).FilterBand))
                    .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(16).FilterGain))
                    .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(16).AlarmShutDnMask))
                    .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(16).ABSHighLimit))
                    .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(16).ABSLowLimit))
                    .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(16).ABSEnable))
                    .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(16).ABSAudible))
                    .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(16).DEVHighLimit))
                    .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(16).DEVLowLimit))
                    .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(16).DEVEnable))
                    .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(16).DEVAudible))
                    .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(16).CalSpanGain))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(16).SPLowLimit))
                    .SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(16).CascadeHiLim))
                    .SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(16).CascadeLoLim))
                    .SetItemVal("SetpointProfile", _bf315Unit.Loops(16).SetpointProfile)
                    .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(16).NotifyEnabled))
                    ' Same clamp as the other flow slots, capped at GASFLOW3's maximum.
                    If _bf315Unit.Loops(16).SPHighLimit < maxTMFCoutput Then
                        .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(16).SPHighLimit))
                    Else
                        .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    End If
                Else
                    ' Fallback uses GASFLOW3's maximum.
                    .SetItemVal("FilterGain", "0.25")
                    .SetItemVal("AlarmShutDnMask", "0")
                    .SetItemVal("ABSEnable", "False")
                    .SetItemVal("ABSAudible", "False")
                    .SetItemVal("DEVEnable", "False")
                    .SetItemVal("DEVAudible", "False")
                    .SetItemVal("CalSpanGain", "1.0")
                    .SetItemVal("FilterBand", CStr(0.2 * maxTMFCoutput))
                    .SetItemVal("ABSHigh", CStr(maxTMFCoutput))
                    .SetItemVal("ABSLow", "0")
                    .SetItemVal("DEVHigh", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("DEVLow", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("CascadeHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("SetpointLowLimit", CStr(0))
                    .SetItemVal("CascadeLowLimit", "0")
                End If
            End With

            ' CO2 Flow is always spare slot 3
            With LoopCfg(17)
                ' CO2 flow in slot 17. Its ceiling and scale are converted by the 0.737 factor
                ' below.
                .SetItemVal("LoopName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispCO2FlowS"))
                .SetItemVal("AliasName", LocRM.GetString("sDispSpargePrefix") & LocRM.GetString("sDispCO2Flow"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_ANALOG))
                .SetItemVal("Units", "SLPM")
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_DTMFC))
                ' With 3 TMFCs, CO2 uses module 12, device 0, with auxiliary device 1. With 4
                ' TMFCs it uses module 13, device 1, with auxiliary device 2.
                If _bf315Unit.NumTMFCs = 3 Then
                    .SetItemVal("OutputModuleA", "12")
                    .SetItemVal("InputModule", "12")
                    .SetItemVal("InputDevice", "0")
                    .SetItemVal("OutputADevice", "0")
                    .SetItemVal("AuxOutType", CStr(clsBF315Loop.OutType.OT_SPWM))
                    .SetItemVal("AuxOutputModule", "3")
                    .SetItemVal("AuxOutputDevice", "1")
                Else
                    .SetItemVal("OutputModuleA", "13")
                    .SetItemVal("InputModule", "13")
                    .SetItemVal("InputDevice", "1")
                    .SetItemVal("OutputADevice", "1")
                    .SetItemVal("AuxOutType", CStr(clsBF315Loop.OutType.OT_SPWM))
                    .SetItemVal("AuxOutputModule", "3")
                    .SetItemVal("AuxOutputDevice", "2")
                End If
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_DTMFC))
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(17).SetPoint))
                .SetItemVal("PGain", "1")
                .SetItemVal("IGain", "1")
                .SetItemVal("DGain", "0")
                .SetItemVal("NormConst", "100")
                .SetItemVal("EnableCalibration", "True")

                ' The CO2 ceiling starts from GASFLOW4's factory value before conversion.
                Dim maxTMFCoutput As Single = _bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.GASFLOW4)
                ' Only a value of exactly 1 or above 14.74 is scaled. Example: 20 becomes 14.74
                ' and 1 becomes 0.737, while 5 and an already scaled 14.74 or 3.685 pass through
                ' unchanged.
                If maxTMFCoutput = 1 Or maxTMFCoutput > 14.74 Then
                    maxTMFCoutput = maxTMFCoutput * 0.737 'convert from LPM to SLPM
                End If

                ' OnModeScale is the range times 0.737: 14.74 for 20, 3.685 for 5 and 0.737 for 1.
                ' Decimals follow the same 1, 2 or 3 pattern as the other flows.
                Select Case _bf315Unit.TMFCRange
                    Case 20
                        .SetItemVal("DecimalPlaces", "1")
                        .SetItemVal("OnModeScale", "14.74")
                    Case 5
                        .SetItemVal("DecimalPlaces", "2")
                        .SetItemVal("OnModeScale", "3.685")
                    Case 1
                        .SetItemVal("DecimalPlaces", "3")
                        .SetItemVal("OnModeScale", "0.737")
                End Select
                ' The live scale is accepted whether it holds the raw range or the scaled one, the
                ' latter compared as three-decimal strings. Example: range 5 gives "3.685" on both
                ' sides when the live scale is 3.685, and the raw test passes when it is 5.
                If _bf315Unit.Loops(17).LoopType = clsBF315Loop.LpType.LT_ANALOG And _
                        (_bf315Unit.Loops(17).OnModeScale = _bf315Unit.TMFCRange Or _bf315Unit.Loops(17).OnModeScale.ToString("F3") = (_bf315Unit.TMFCRange * 0.737).ToString("F3")) _
                        And _bf315Unit.Loops(17).SPHighLimit <= maxTMFCoutput And Not bVesselChg Then
                    .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(17).FilterBand))
                    .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(17).FilterGain))
                    .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(17).AlarmShutDnMask))
                    .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(17).ABSHighLimit))
                    .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(17).ABSLowLimit))
                    .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(17).ABSEnable))
                    .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(17).ABSAudible))
                    .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(17).DEVHighLimit))
                    .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(17).DEVLowLimit))
                    .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(17).DEVEnable))
                    .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(17).DEVAudible))
                    .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(17).CalSpanGain))
                    .SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(17).CascadeHiLim))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(17).SPLowLimit))
                    .SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(17).CascadeLoLim))
                    .SetItemVal("SetpointProfile", _bf315Unit.Loops(17).SetpointProfile)
                    .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(17).NotifyEnabled))
                    ' The clamp uses the converted maximum, so a ceiling left over from before
                    ' conversion cannot reach the file.
                    If _bf315Unit.Loops(17).SPHighLimit < maxTMFCoutput Then
                        .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(17).SPHighLimit))
                    Else
                        .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    End If
                Else
                    ' Fallback values scale from the converted maximum. Example: 14.74 gives a
                    ' filter band of about 2.948 and deviation limits of about 1.474.
                    .SetItemVal("FilterGain", "0.25")
                    .SetItemVal("AlarmShutDnMask", "0")
                    .SetItemVal("ABSEnable", "False")
                    .SetItemVal("ABSAudible", "False")
                    .SetItemVal("DEVEnable", "False")
                    .SetItemVal("DEVAudible", "False")
                    .SetItemVal("CalSpanGain", "1.0")
                    .SetItemVal("FilterBand", CStr(0.2 * maxTMFCoutput))
                    .SetItemVal("ABSHigh", CStr(maxTMFCoutput))
                    .SetItemVal("ABSLow", "0")
                    .SetItemVal("DEVHigh", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("DEVLow", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("CascadeHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("SetpointLowLimit", CStr(0))
                    .SetItemVal("CascadeLowLimit", "0")
                End If
            End With
        End If ' if number of TMFCs = 3 or 4

        ' The overlay loops, slots 18 to 22, are configured only when the unit reports an overlay
        ' TMFC.
        If _bf315Unit.OverlayTMFC Then
            ' Factory ceiling for the overlay flow. It is declared outside the With block and used
            ' by both branches below.
            Dim maxTMFCoutput As Single = _bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_ANALOG, clsBF315Loop.LoopNumber.OVLYFLOW)
            ' Slot 18 is the overlay gas flow on TMFC module 14, device 0.
            With LoopCfg(18)
                .SetItemVal("LoopName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispGasOverlayS"))
                .SetItemVal("AliasName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispGasOverlay"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_ANALOG))
                .SetItemVal("Units", "SLPM")
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_DTMFC))
                .SetItemVal("InputModule", "14")
                .SetItemVal("InputDevice", "0")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_DTMFC))
                .SetItemVal("OutputModuleA", "14")
                .SetItemVal("OutputADevice", "0")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(18).SetPoint))
                .SetItemVal("PGain", "1")
                .SetItemVal("IGain", "1")
                .SetItemVal("DGain", "0")
                .SetItemVal("NormConst", "100")
                .SetItemVal("EnableCalibration", "True")

                ' The overlay scale follows the unit's OvlyRange, not TMFCRange, and is written
                ' directly instead of through a fixed set of cases.
                Dim maxOvlyTMFCrng As Single = _bf315Unit.OvlyRange
                .SetItemVal("OnModeScale", CStr(maxOvlyTMFCrng))
                ' Unlike the sparge flows, this test does not check the live ceiling against the
                ' factory maximum. The clamp below therefore does real work.
                If _bf315Unit.Loops(18).LoopType = clsBF315Loop.LpType.LT_ANALOG And _bf315Unit.Loops(18).OnModeScale = maxOvlyTMFCrng And Not bVesselChg Then
                    .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(18).FilterBand))
                    .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(18).FilterGain))
                    .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(18).AlarmShutDnMask))
                    .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(18).ABSHighLimit))
                    .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(18).ABSLowLimit))
                    .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(18).ABSEnable))
                    .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(18).ABSAudible))
                    .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(18).DEVHighLimit))
                    .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(18).DEVLowLimit))
                    .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(18).DEVEnable))
                    .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(18).DEVAudible))
                    .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(18).CalSpanGain))
                    ' Example: a live ceiling of 8 with a maximum of 5 writes 5, while a live
                    ' ceiling of 3 is kept.
                    If _bf315Unit.Loops(18).SPHighLimit < maxTMFCoutput Then
                        .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(18).SPHighLimit))
                    Else
                        .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    End If
                    .SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(18).CascadeHiLim))
                    .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(18).SPLowLimit))
                    .SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(18).CascadeLoLim))
                    .SetItemVal("SetpointProfile", _bf315Unit.Loops(18).SetpointProfile)
                    .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(18).NotifyEnabled))
                Else
                    ' Fallback values scale from the overlay maximum on the same 20 percent and 10
                    ' percent pattern.
                    .SetItemVal("FilterGain", "0.25")
                    .SetItemVal("AlarmShutDnMask", "0")
                    .SetItemVal("ABSEnable", "False")
                    .SetItemVal("ABSAudible", "False")
                    .SetItemVal("DEVEnable", "False")
                    .SetItemVal("DEVAudible", "False")
                    .SetItemVal("CalSpanGain", "1.0")
                    .SetItemVal("FilterBand", CStr(0.2 * maxTMFCoutput))
                    .SetItemVal("ABSHigh", CStr(maxTMFCoutput))
                    .SetItemVal("ABSLow", "0")
                    .SetItemVal("DEVHigh", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("DEVLow", CStr(0.1 * maxTMFCoutput))
                    .SetItemVal("SetpointHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("CascadeHighLimit", CStr(maxTMFCoutput))
                    .SetItemVal("SetpointLowLimit", CStr(0))
                    .SetItemVal("CascadeLowLimit", "0")
                End If
            End With
            ' Slots 19 to 22 are the four overlay gas proportions in percent on SPWM module 3,
            ' devices 4 to 7. They follow the 0-to-100 pattern of the sparge percentages.
            With LoopCfg(19)
                .SetItemVal("LoopName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispOvlyGas1S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispOvlyGas1"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_GASOVLY))
                .SetItemVal("Units", "%")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "3")
                .SetItemVal("OutputADevice", "4")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(19).SetPoint))
                .SetItemVal("NormConst", "100")
                .SetItemVal("PWMPeriod", "20000")
                .SetItemVal("SetpointHighLimit", "100")
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(19).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(19).NotifyEnabled))
            End With
            ' Overlay gas 2 on module 3, device 5.
            With LoopCfg(20)
                .SetItemVal("LoopName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispOvlyGas2S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispOvlyGas2"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_GASOVLY))
                .SetItemVal("Units", "%")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "3")
                .SetItemVal("OutputADevice", "5")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(20).SetPoint))
                .SetItemVal("NormConst", "100")
                .SetItemVal("PWMPeriod", "20000")
                .SetItemVal("SetpointHighLimit", "100")
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(20).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(20).NotifyEnabled))
            End With
            ' Overlay gas 3 on module 3, device 6.
            With LoopCfg(21)
                .SetItemVal("LoopName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispOvlyGas3S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispOvlyGas3"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_GASOVLY))
                .SetItemVal("Units", "%")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "3")
                .SetItemVal("OutputADevice", "6")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(21).SetPoint))
                .SetItemVal("NormConst", "100")
                .SetItemVal("PWMPeriod", "20000")
                .SetItemVal("SetpointHighLimit", "100")
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(21).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(21).NotifyEnabled))
            End With
            ' Overlay gas 4 on module 3, device 7.
            With LoopCfg(22)
                .SetItemVal("LoopName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispOvlyGas4S"))
                .SetItemVal("AliasName", LocRM.GetString("sDispOverlayPrefix") & LocRM.GetString("sDispOvlyGas4"))
                .SetItemVal("Active", "True")
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_GASOVLY))
                .SetItemVal("Units", "%")
                .SetItemVal("OutputTypeA", CStr(clsBF315Loop.OutType.OT_SPWM))
                .SetItemVal("OutputModuleA", "3")
                .SetItemVal("OutputADevice", "7")
                .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
                .SetItemVal("ControlMode", CStr(clsBF315Loop.ContMode.CM_MANUAL))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(22).SetPoint))
                .SetItemVal("NormConst", "100")
                .SetItemVal("PWMPeriod", "20000")
                .SetItemVal("SetpointHighLimit", "100")
                .SetItemVal("CascadeHighLimit", "100")
                .SetItemVal("SetpointLowLimit", "0")
                .SetItemVal("CascadeLowLimit", "0")
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(22).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(22).NotifyEnabled))
            End With

        End If

        ' Slots 24 to 31 are passed through. Every item set here comes from the live loop of the
        ' same index, so the unit's current settings for these slots are what the file records; no
        ' panel control or default applies.
        For LoopIndex = 24 To 31
            LoopCfg(LoopIndex).SetItemVal("LoopName", _bf315Unit.Loops(LoopIndex).LpName)
            LoopCfg(LoopIndex).SetItemVal("AliasName", _bf315Unit.Loops(LoopIndex).AliasName)
            LoopCfg(LoopIndex).SetItemVal("Active", CStr(_bf315Unit.Loops(LoopIndex).Active))
            LoopCfg(LoopIndex).SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(LoopIndex).ABSAudible))
            LoopCfg(LoopIndex).SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(LoopIndex).ABSHighLimit))
            LoopCfg(LoopIndex).SetItemVal("ABSLow", CStr(_bf315Unit.Loops(LoopIndex).ABSLowLimit))
            LoopCfg(LoopIndex).SetItemVal("CalFlowRate", CStr(_bf315Unit.Loops(LoopIndex).PumpCalFlowRate))
            LoopCfg(LoopIndex).SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(LoopIndex).CalSpanGain))
            LoopCfg(LoopIndex).SetItemVal("CascadeEnable", CStr(_bf315Unit.Loops(LoopIndex).CascadeEnable))
            LoopCfg(LoopIndex).SetItemVal("CascadeFrom", CStr(_bf315Unit.Loops(LoopIndex).CascadeFrom))
            LoopCfg(LoopIndex).SetItemVal("CascadeGain", CStr(_bf315Unit.Loops(LoopIndex).CascadeGain))
            LoopCfg(LoopIndex).SetItemVal("CascadeHighLimit", CStr(_bf315Unit.Loops(LoopIndex).CascadeHiLim))
            LoopCfg(LoopIndex).SetItemVal("CascadeLinearity", CStr(_bf315Unit.Loops(LoopIndex).CascadeLinearity))
            LoopCfg(LoopIndex).SetItemVal("CascadeLowLimit", CStr(_bf315Unit.Loops(LoopIndex).CascadeLoLim))
            LoopCfg(LoopIndex).SetItemVal("CascadeOffset", CStr(_bf315Unit.Loops(LoopIndex).CascadeOffset))
            LoopCfg(LoopIndex).SetItemVal("DeadBand", CStr(_bf315Unit.Loops(LoopIndex).DeadBand))
            LoopCfg(LoopIndex).SetItemVal("DecimalPlaces", CStr(_bf315Unit.Loops(LoopIndex).DecimalPlaces))
            LoopCfg(LoopIndex).SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(LoopIndex).DEVAudible))
            LoopCfg(LoopIndex).SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(LoopIndex).DEVEnable))
            LoopCfg(LoopIndex).SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(LoopIndex).DEVHighLimit))
            LoopCfg(LoopIndex).SetItemVal("DEVLow", CStr(_bf315Unit.Loops(LoopIndex).DEVLowLimit))
            LoopCfg(LoopIndex).SetItemVal("EnableCalibration", CStr(_bf315Unit.Loops(LoopIndex).EnableCalibration))
            LoopCfg(LoopIndex).SetItemVal("IGain", CStr(_bf315Unit.Loops(LoopIndex).IGain))
            LoopCfg(LoopIndex).SetItemVal("InputDevice", CStr(_bf315Unit.Loops(LoopIndex).InputDevice))
            LoopCfg(LoopIndex).SetItemVal("InputModule", CStr(_bf315Unit.Loops(LoopIndex).InputModule))
            LoopCfg(LoopIndex).SetItemVal("InputOffset", CStr(_bf315Unit.Loops(LoopIndex).InputOffset))
            LoopCfg(LoopIndex).SetItemVal("InputType", CStr(_bf315Unit.Loops(LoopIndex).InputType))
            LoopCfg(LoopIndex).SetItemVal("LoopType", CStr(_bf315Unit.Loops(LoopIndex).LoopType))
            ' Several file keys differ from the property names, such as mAmp0To20 from Amp0To20,
            ' PumpAsgn from PumpAssign and ShutDown from SupvShutDown. The key, not the property
            ' name, is what lands in the file.
            LoopCfg(LoopIndex).SetItemVal("mAmp0To20", CStr(_bf315Unit.Loops(LoopIndex).Amp0To20))
            LoopCfg(LoopIndex).SetItemVal("NormConst", CStr(_bf315Unit.Loops(LoopIndex).NormConst))
            LoopCfg(LoopIndex).SetItemVal("OutputAction", CStr(_bf315Unit.Loops(LoopIndex).OutputAction))
            LoopCfg(LoopIndex).SetItemVal("OutputADevice", CStr(_bf315Unit.Loops(LoopIndex).OutputADevice))
            LoopCfg(LoopIndex).SetItemVal("OutputModuleA", CStr(_bf315Unit.Loops(LoopIndex).OutputModuleA))
            LoopCfg(LoopIndex).SetItemVal("OutputTypeA", CStr(_bf315Unit.Loops(LoopIndex).OutputTypeA))
            LoopCfg(LoopIndex).SetItemVal("PGain", CStr(_bf315Unit.Loops(LoopIndex).PGain))
            LoopCfg(LoopIndex).SetItemVal("PumpAsgn", CStr(_bf315Unit.Loops(LoopIndex).PumpAssign))
            LoopCfg(LoopIndex).SetItemVal("PumpMode", CStr(_bf315Unit.Loops(LoopIndex).PumpMode))
            LoopCfg(LoopIndex).SetItemVal("PWMPeriod", CStr(_bf315Unit.Loops(LoopIndex).PWMPeriod))
            LoopCfg(LoopIndex).SetItemVal("SerialDriverFile", _bf315Unit.Loops(LoopIndex).SerialDriverFile)
            LoopCfg(LoopIndex).SetItemVal("Setpoint", CStr(_bf315Unit.Loops(LoopIndex).SetPoint))
            LoopCfg(LoopIndex).SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(LoopIndex).SPHighLimit))
            LoopCfg(LoopIndex).SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(LoopIndex).SPLowLimit))
            LoopCfg(LoopIndex).SetItemVal("ShutDown", CStr(_bf315Unit.Loops(LoopIndex).SupvShutDown))
            LoopCfg(LoopIndex).SetItemVal("TotalFlow", CStr(_bf315Unit.Loops(LoopIndex).PumpTotalFlowRate))
            LoopCfg(LoopIndex).SetItemVal("Units", _bf315Unit.Loops(LoopIndex).Units)
            LoopCfg(LoopIndex).SetItemVal("ZeroStandard", CStr(_bf315Unit.Loops(LoopIndex).ZeroStandard))
            LoopCfg(LoopIndex).SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(LoopIndex).AlarmShutDnMask))
            LoopCfg(LoopIndex).SetItemVal("SetpointProfile", _bf315Unit.Loops(LoopIndex).SetpointProfile)
            LoopCfg(LoopIndex).SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(LoopIndex).NotifyEnabled))

        Next LoopIndex

        ' Appends all 32 loop blocks in index order after the controller block. A slot that no
        ' branch configured still contributes a block built from its constructor values and the
        ' five run-time items set at the start.
        For LoopIndex = 0 To 31
            sText &= LoopCfg(LoopIndex).ToXmlString
        Next

        ' The captured closing root tag goes last, closing the BF315_CONFIG element opened in the
        ' head. Anything appended after it would fall outside the root.
        sText &= sOITCfg

        ' The unit receives the complete text in one call, which replaces the file read at the
        ' start; the factory defaults span copied from it is carried into the new text.
        _bf315Unit.WriteConfigFile(sText)
    End Sub

#End Region


End Class
