Imports R320
Imports System.IO                           'Imported to support file operations
Imports System.Xml                          'Imported to support XML configuration file

Namespace Global.R320
Partial Public Class clsBF315Unit                    'CLASS DEFINITION FOR A BioFlo 315 DEVICE (UNIT)
    Implements IDisposable


#Region "Declarations"



#End Region

#Region "Properties"


#End Region

#Region "Methods"

    ''' <summary>
    ''' Copies every setting from _controlConfig into the member fields. Numbers, dates and flags
    ''' are parsed here, and a default is substituted when the text does not parse. Text settings
    ''' are stored exactly as read. Three values are skipped if they changed within the last 5
    ''' seconds, so a recent in-memory change is kept instead of being overwritten by the configured
    ''' value.
    ''' </summary>
    Private Sub FillCtrlProperties()

        'Common Parameters
        msSoftwareVer = _controlConfig("SoftwareVersion")                   'Controller Software Version
        Dim sSVal As String = _controlConfig("UnitNumber")                  'Set Control Unit Number
        ' IsNumeric also accepts text such as "1.5" or a value too large for Integer. CType rounds
        ' fractions to the nearest even number, so "2.5" becomes 2. An out-of-range value passes
        ' IsNumeric, then makes CType throw OverflowException, which leaves this method part way
        ' through. The same applies to every Integer and Long read below.
        If IsNumeric(sSVal) Then miUnitNum = CType(sSVal, Integer) Else miUnitNum = 0
        sSVal = _controlConfig("EFTStartTime")                              'System Pre-Shutdown Time (used for EFT systems only)
        ' IsDate and CType parse using the current culture. The default uses 1/1, which reads the
        ' same whether the culture puts the month or the day first.
        If IsDate(sSVal) Then mdEFTStart = CType(sSVal, DateTime) Else mdEFTStart = CType("1/1/2000 2:00AM", DateTime)
        sSVal = _controlConfig("DLogSampleRate")                            '500 Msec (1/2 second)
        If IsNumeric(sSVal) Then miDLogSamp = CType(sSVal, Integer) Else miDLogSamp = 30 'Set to 30 seconds default
        sSVal = _controlConfig("UnitType")                                  'Setup as an eObserver (eBR315) type.
        ' 0 is stored when the value is missing or not numeric.
        If IsNumeric(sSVal) Then miUnitType = CType(sSVal, Integer) Else miUnitType = 0 '(Type undefined at this point)
        sSVal = _controlConfig("VesselSize")                                'Set Working Volume as Total Volume.
        ' Parsed as Single. A missing or non-numeric size falls back to 5.0.
        If IsNumeric(sSVal) Then mfVesselSize = CType(sSVal, Single) Else mfVesselSize = 5.0 '1-99L
        msReactorMode = _controlConfig("ReactorMode")                       'Reactor Operation Mode: Fed-Batch or Continuous.

        'R320 Recipe Management
        If DateDiff(DateInterval.Second, mdActiveRcpChgDate, DateTime.Now) > 5 Then
            ' Only read when more than 5 second boundaries have passed since mdActiveRcpChgDate.
            ' DateDiff counts boundaries crossed, not elapsed time, so a change 5.9 seconds ago
            ' can still block the reload. The other recipe fields below always reload.
            msActiveRecipeFile = _controlConfig("ActiveRecipeFile")         'Active Recipe Filename
        End If
        msSaveRecipeFile = _controlConfig("SaveRecipeFile")                 'Reactor Recipes that have yet to be saved
        msRecipeList = _controlConfig("RecipeList")                         'List of available Recipe files for this config
        msStoredRecipeFile = _controlConfig("StoredRecipeFile")             'Latest stored Recipe file as label for active recipe
        msVesselType = _controlConfig("VesselType")                         'Reactor Vessel Type: Glass or Polycarb
        msDriveType = _controlConfig("DriveType")                           'Non-Gear or Gear type
        msDriveMotor = _controlConfig("DriveMotor")                         'Agitation Motor Option
        msTempControl = _controlConfig("TempControl")                       'Temperature Heating Mode

        'Gas Mixing Parameters
        If DateDiff(DateInterval.Second, mdGasModeChgDate, DateTime.Now) > 5 Then
            ' Guarded by mdGasModeChgDate on its own, so the gas and overlay mix modes can be held
            ' back independently of each other.
            sSVal = _controlConfig("GasMixMode")                                 'Gas Mix Mode (0=none, 1=local, 2=external)
            If IsNumeric(sSVal) Then miGasMixMode = CType(sSVal, Integer) Else miGasMixMode = 0
        End If
        If DateDiff(DateInterval.Second, mdOvlyModeChgDate, DateTime.Now) > 5 Then
            ' Overlay mode reload is held back by mdOvlyModeChgDate, just as the gas mode is held
            ' back by its own date.
            sSVal = _controlConfig("OvlyMixMode")                               'Ovly Mix Mode (0=none, 1=local, 2=external)
            If IsNumeric(sSVal) Then miOvlyMixMode = CType(sSVal, Integer) Else miOvlyMixMode = 0
        End If
        sSVal = _controlConfig("GasMixPeriod")                              'Gas Mix Period (sec) when in non-TMFC Muxing mode.

        If IsNumeric(sSVal) Then miGasMixPer = CType(sSVal, Integer) Else miGasMixPer = 0
        sSVal = _controlConfig("GasOvlyMixPeriod")                              'Gas Ovly Mix Period (sec) when in non-combined Muxing mode.
        If IsNumeric(sSVal) Then miGasOvlyMixPer = CType(sSVal, Integer) Else miGasOvlyMixPer = 0

        sSVal = _controlConfig("MaxMixFlow")                                '10.0-20.0 SLPM
        ' A missing maximum becomes 5, not 0, while a missing minimum becomes 0. This keeps min <
        ' max for the mix flow when neither key parses.
        If IsNumeric(sSVal) Then mfMaxFlow = CType(sSVal, Single) Else mfMaxFlow = 5 '5 LPM Max Flow val safety when no config flow
        sSVal = _controlConfig("MinMixFlow")                                '0.00 SLPM
        If IsNumeric(sSVal) Then mfMinFlow = CType(sSVal, Single) Else mfMinFlow = 0
        sSVal = _controlConfig("MaxOvlyFlow")                               '10.0-20.0 SLPM
        ' Same defaults as the mix flow: max 5 and min 0, so the overlay range stays non-empty
        ' when unset.
        If IsNumeric(sSVal) Then mfMaxOvly = CType(sSVal, Single) Else mfMaxOvly = 5 '5 LPM Max Flow val safety when no config flow
        sSVal = _controlConfig("MinOvlyFlow")                               '0.00 SLPM
        If IsNumeric(sSVal) Then mfMinOvly = CType(sSVal, Single) Else mfMinOvly = 0

        sSVal = _controlConfig("OverlayMix")                                'Mux-Combine configuration state
        ' The comparison ignores case, so only "true" in some casing sets the flag. Any other
        ' text, including "1", "yes", empty, or "true" with surrounding spaces, gives False. Every
        ' Boolean setting below follows this rule.
        If UCase(sSVal) = "TRUE" Then mbOvlMix = True Else mbOvlMix = False
        sSVal = _controlConfig("OverlayTMFC")                               'TMFC/Mux integrated Combine state
        If UCase(sSVal) = "TRUE" Then OverlayTmfcEnabled = True Else OverlayTmfcEnabled = False
        sSVal = _controlConfig("OvlyRange")                                 'Mux-Combine config range
        If IsNumeric(sSVal) Then mfOvlyRange = CType(sSVal, Single) Else mfOvlyRange = 0.0
        sSVal = _controlConfig("GasMixCycleTime")                           'Time for mixGas gas muxCycle Period
        ' When unset, the cycle time defaults to 120 while the off time defaults to 0.
        If IsNumeric(sSVal) Then miGasMixCycle = CType(sSVal, Integer) Else miGasMixCycle = 120
        sSVal = _controlConfig("GasMixOffTime")                             'Time for mixGas Flow to run "Off" during Flow Pulse
        If IsNumeric(sSVal) Then miGasMixOff = CType(sSVal, Integer) Else miGasMixOff = 0

        msTMFCType = _controlConfig("TMFCType")                             'Standard or High Speed type
        msSpargeConfig = _controlConfig("SpargeConfig")                     'Sparge type (TubeSp or MicroSp)
        Tmfc1SerialNumber = _controlConfig("TMFC1SerialNum")                'TMFC #1 Serial number
        Tmfc2SerialNumber = _controlConfig("TMFC2SerialNum")                'TMFC #2 Serial number
        Tmfc3SerialNumber = _controlConfig("TMFC3SerialNum")                'TMFC #3 Serial number
        Tmfc4SerialNumber = _controlConfig("TMFC4SerialNum")                'TMFC #4 Serial number
        msOvlySN = _controlConfig("OvlySerialNum")                          'Ovly MFC Serial number

        'General Control Parameters -
        sSVal = _controlConfig("OITLocked")                                 'Defines if OIT is locked.
        If UCase(sSVal) = "TRUE" Then mbOITLocked = True Else mbOITLocked = False
        sSVal = _controlConfig("ScaleOption")                               'Weight Scale Option Activated or Not (True/False)
        If UCase(sSVal) = "TRUE" Then mbScaleOption = True Else mbScaleOption = False

        sSVal = _controlConfig("ExhaustHtrOn")                              'Flag indicates if system uses an Exhaust Heater (requ'd for CO2)
        If UCase(sSVal) = "TRUE" Then ExhaustHeaterOn = True Else ExhaustHeaterOn = False

        'Smart xCell Cabinet Control Parameters
        sSVal = _controlConfig("AuxpHModule")                               'Flag indicates if Aux pH module is configured
        If UCase(sSVal) = "TRUE" Then mbAuxpHMod = True Else mbAuxpHMod = False

        sSVal = _controlConfig("RedoxMode")                                 'Used to iondicate if Redox (ORP) option is used
        If UCase(sSVal) = "TRUE" Then mbRedoxMode = True Else mbRedoxMode = False

        sSVal = _controlConfig("OptopHSampleRate")                          '30 second Optical pH Sampling Rate
        ' Falls back to 30 when the value is missing or not numeric.
        If IsNumeric(sSVal) Then miOptopHSamp = CType(sSVal, Integer) Else miOptopHSamp = 30

        'Serial Port Parameters
        sSVal = _controlConfig("NumTMFCs")                                  'TMFC/External Mass Flow Controllers
        ' Falls back to 0 controllers when unset.
        If IsNumeric(sSVal) Then miNumTMFCs = CType(sSVal, Integer) Else miNumTMFCs = 0
        sSVal = _controlConfig("UserSerialPorts")                           'External Serial Ports
        If IsNumeric(sSVal) Then miNumUserPorts = CType(sSVal, Integer) Else miNumUserPorts = 0

        'Mass Flow Controller - Standard for now...
        sSVal = _controlConfig("TMFCRange")                                 'Set TMFC Max Range (0 - 2500 SCCM)
        If IsNumeric(sSVal) Then mfTMFCRange = CType(sSVal, Single) Else mfTMFCRange = 0

        sSVal = _controlConfig("Reboot")                                    'Reset to enable system restart from OIT. True = allow reset.
        If UCase(sSVal) = "TRUE" Then mbReboot = True Else mbReboot = False
        sSVal = _controlConfig("RunBatch")                                  'used to define if system is run with a batch load for all vessels
        If UCase(sSVal) = "TRUE" Then mbRunBatch = True Else mbRunBatch = False

        'E-Mail/Serial Connection Parameters
        mseMailServer = _controlConfig("EMailServer")                       'SMTP server address for sending mail messages in Alarms
        mseMailUser = _controlConfig("EMailUser")                           'User name for connecting to SMTP server
        mseMailSender = _controlConfig("EMailSender")                       'Sender ID to show when messages are sent (full email address)
        mseMailPassword = _controlConfig("EMailPassword")                   'Password to use with SMTP server if secure logon is required
        mseMailToList = _controlConfig("EMailToList")                       'List of email addresses to send messages to in Alarms
        msSMSToList = _controlConfig("SMSToList")                           'List of cell phone numbers to send text messages to in Alarms
        sSVal = _controlConfig("EMailSecureLogon")                          'Flag indicates if secure logon is needed to use SMTP server
        If UCase(sSVal) = "TRUE" Then mbeMailSecureLogon = True Else mbeMailSecureLogon = False
        sSVal = _controlConfig("EMailServerPort")                           'Port number to use at SMTP server (default 25)
        ' A missing or non-numeric port is stored as 0. No other port number is substituted here.
        If IsNumeric(sSVal) Then mieMailServerPort = CType(sSVal, Integer) Else mieMailServerPort = 0

        'Alarm Parameters
        sSVal = _controlConfig("Level1")                                    'Determines if Level 1 type alarms are enabled.
        If UCase(sSVal) = "TRUE" Then mbLevel1 = True Else mbLevel1 = False
        sSVal = _controlConfig("Level2")                                    'Determines if Level 2 type alarms are enabled.
        If UCase(sSVal) = "TRUE" Then mbLevel2 = True Else mbLevel2 = False
        sSVal = _controlConfig("Level3")                                    'Determines if Level 3 type alarms are enabled.
        If UCase(sSVal) = "TRUE" Then mbLevel3 = True Else mbLevel3 = False

        sSVal = _controlConfig("Level1Audible")                             'Level 1 type alarm will sound speaker if set
        If UCase(sSVal) = "TRUE" Then Level1AudibleSetting = True Else Level1AudibleSetting = False
        sSVal = _controlConfig("Level2Audible")                             'Level 2 type alarm will sound speaker if set
        If UCase(sSVal) = "TRUE" Then Level2AudibleSetting = True Else Level2AudibleSetting = False
        sSVal = _controlConfig("Level3Audible")                             'Level 3 type alarm will sound speaker if set
        If UCase(sSVal) = "TRUE" Then Level3AudibleSetting = True Else Level3AudibleSetting = False

        sSVal = _controlConfig("Level1Notify")                              'Level 1 type alarm will send E-Mail notice if set
        If UCase(sSVal) = "TRUE" Then mbLvl1Notify = True Else mbLvl1Notify = False
        sSVal = _controlConfig("Level2Notify")                              'Level 2 type alarm will send E-Mail notice if set
        If UCase(sSVal) = "TRUE" Then mbLvl2Notify = True Else mbLvl2Notify = False
        sSVal = _controlConfig("Level3Notify")                              'Level 3 type alarm will send E-Mail notice if set
        If UCase(sSVal) = "TRUE" Then mbLvl3Notify = True Else mbLvl3Notify = False

        sSVal = _controlConfig("Level1AckAlarm")                            'Requires Level 1 alarms by acknowledged by user.
        If UCase(sSVal) = "TRUE" Then Level1AckSetting = True Else Level1AckSetting = False
        sSVal = _controlConfig("Level2AckAlarm")                            'Requires Level 2 alarms by acknowledged by user.
        If UCase(sSVal) = "TRUE" Then Level2AckSetting = True Else Level2AckSetting = False
        sSVal = _controlConfig("Level3AckAlarm")                            'Requires Level 3 alarms by acknowledged by user.
        If UCase(sSVal) = "TRUE" Then Level3AckSetting = True Else Level3AckSetting = False

        Level1AlarmModeSetting = _controlConfig("Level1AlarmMode")          'Defines level 1 alarm mode (e.g. Alarm, Shut-down or both)
        Level2AlarmModeSetting = _controlConfig("Level2AlarmMode")          'Defines level 2 alarm mode (e.g. Alarm, Shut-down or both)
        Level3AlarmModeSetting = _controlConfig("Level3AlarmMode")          'Defines level 3 alarm mode (e.g. Alarm, Shut-down or both)
        sSVal = _controlConfig("Level1ShutDnMask")                          'Defines which Alarms activates a shutdown condition
        ' Read as Long (64 bits) rather than Integer. A missing or non-numeric mask is 0&, so no
        ' alarm at this level is selected for shutdown.
        If IsNumeric(sSVal) Then miLvl1SDMask = CType(sSVal, Long) Else miLvl1SDMask = 0&
        sSVal = _controlConfig("Level2ShutDnMask")                          'Defines which Alarms activates a shutdown condition
        If IsNumeric(sSVal) Then miLvl2SDMask = CType(sSVal, Long) Else miLvl2SDMask = 0&
        sSVal = _controlConfig("Level3ShutDnMask")                          'Defines which Alarms activates a shutdown condition
        If IsNumeric(sSVal) Then miLvl3SDMask = CType(sSVal, Long) Else miLvl3SDMask = 0&
        sSVal = _controlConfig("Level1Sensitivity")                         'Defines Level 1 alarm sensitivity (0-100%)
        ' A missing or non-numeric sensitivity defaults to 50, the middle of the 0-100 range. The
        ' range itself is not enforced here.
        If IsNumeric(sSVal) Then mfLvl1Sens = CType(sSVal, Single) Else mfLvl1Sens = 50
        sSVal = _controlConfig("Level2Sensitivity")                         'Defines Level 2 alarm sensitivity (0-100%)
        If IsNumeric(sSVal) Then mfLvl2Sens = CType(sSVal, Single) Else mfLvl2Sens = 50
        sSVal = _controlConfig("Level3Sensitivity")                         'Defines Level 3 alarm sensitivity (0-100%)
        If IsNumeric(sSVal) Then mfLvl3Sens = CType(sSVal, Single) Else mfLvl3Sens = 50

        sSVal = _controlConfig("PurgeAlarmLog")                             'Defines to Reset Log whenever next alarm is reached.
        If UCase(sSVal) = "TRUE" Then mbPurgeAlmLog = True Else mbPurgeAlmLog = False

        'Temperature Control
        sSVal = _controlConfig("HeaterHighLimit")                           'Defines the High Temperature limit for the Heating Mantle.
        ' The defaults keep the order reset 85 < low 92 < high 140. Values read from configuration
        ' are not checked against each other or against that order.
        If IsNumeric(sSVal) Then mfHeaterHighLimit = CType(sSVal, Single) Else mfHeaterHighLimit = 140
        sSVal = _controlConfig("HeaterLowLimit")                            'Defines the Low Temperature limit for the Heating Mantle.
        If IsNumeric(sSVal) Then mfHeaterLowLimit = CType(sSVal, Single) Else mfHeaterLowLimit = 92
        sSVal = _controlConfig("HeaterLowReset")                            'Defines the Low Temperature reset limit for the Heating Mantle.
        If IsNumeric(sSVal) Then mfHeaterLowReset = CType(sSVal, Single) Else mfHeaterLowReset = 85

        'These params are used to configure icon placement on the main form
        msClientList = _controlConfig("ClientConnList")
        msIPString = _controlConfig("IPAddress")
        msTrendConfig = _controlConfig("TrendConfig")

        'System Operation
        sSVal = _controlConfig("UnitRunTime")                                                    '2000-02-26 15:40
        ' A stored value in year-month-day form, such as the example beside this line, parses in
        ' any culture. Slash dates depend on the culture's day/month order.
        If IsDate(sSVal) Then mdUnitRunTime = CType(sSVal, DateTime) Else mdUnitRunTime = CType("1/1/2000 12:00", DateTime)
        sSVal = _controlConfig("UnitPMTime")                                'This is called Active Run Time in the OIT.
        ' 31536000 s is 365 days with no leap day. It fits easily in Integer, whose maximum of
        ' 2147483647 s is about 68 years.
        If IsNumeric(sSVal) Then miUnitPMTime = CType(sSVal, Integer) Else miUnitPMTime = 31536000 '(365 * 24 * 3600)
        sSVal = _controlConfig("UserPMTime1")
        If IsNumeric(sSVal) Then miUserPMTime1 = CType(sSVal, Integer) Else miUserPMTime1 = 31536000 '(365 * 24 * 3600)
        sSVal = _controlConfig("UserPMTime2")
        If IsNumeric(sSVal) Then miUserPMTime2 = CType(sSVal, Integer) Else miUserPMTime2 = 31536000 '(365 * 24 * 3600)
        sSVal = _controlConfig("UnitFactDefault")                           'Set if Unit uses the factory default PID tuning constants (not for tuning)
        If IsNumeric(sSVal) Then miUnitFactDefault = CType(sSVal, Integer) Else miUnitFactDefault = 0

        sSVal = _controlConfig("EnablePMNotify")                            'Defines if User is notified when the PM time has passed
        If UCase(sSVal) = "TRUE" Then mbPMNotify = True Else mbPMNotify = False

        'AutoCal Parameters
        msAutoCalZeroMode = _controlConfig("AutoCalZeroMode")               'Determines if this port is in AutoCal Cal-100% Mode
        msAutoCal100Mode = _controlConfig("AutoCal100Mode")                 'Determines if this port is in AutoCal mode.
        sSVal = _controlConfig("AutoCalState")                              'State of the AutoCal procedure (Manual/Auto or paused/enabled)
        If IsNumeric(sSVal) Then miAutoCalState = CType(sSVal, Integer) Else miAutoCalState = 0
        sSVal = _controlConfig("AutoCalPolMins")                            'Polling time for Auto Cal procedure (in minutes)
        If IsNumeric(sSVal) Then miAutoCalPolMins = CType(sSVal, Integer) Else miAutoCalPolMins = 0
        sSVal = _controlConfig("AutoCalLpNum")                              'Loop number for this port used in Auto Cal calculations
        If IsNumeric(sSVal) Then miAutoCalLpNum = CType(sSVal, Integer) Else miAutoCalLpNum = 0

        sSVal = _controlConfig("AutoCalFactor")                             'Value to use when resetting the RefValue after Auto Cal
        If IsNumeric(sSVal) Then mfAutoCalFactor = CType(sSVal, Single) Else mfAutoCalFactor = 0.0
        sSVal = _controlConfig("AutoCalAgitSP")                             'Target setpoint for Agitation in Auto Cal procedure.
        If IsNumeric(sSVal) Then mfAutoCalAgitSP = CType(sSVal, Single) Else mfAutoCalAgitSP = 0.0
        sSVal = _controlConfig("AutoCalFlowSP")                             'Target setpoint for gas flows (MGFO val) in Auto Cal procedure.
        If IsNumeric(sSVal) Then mfAutoCalFlowSP = CType(sSVal, Single) Else mfAutoCalFlowSP = 0.0
        sSVal = _controlConfig("AutoCalTempSP")                             'Target setpont for Temperature in Auto Cal procedure
        If IsNumeric(sSVal) Then mfAutoCalTempSP = CType(sSVal, Single) Else mfAutoCalTempSP = 0.0

    End Sub

#End Region

End Class
End Namespace
