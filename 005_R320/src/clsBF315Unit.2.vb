Option Strict Off
Option Explicit On
Imports System.Threading
Imports System.Net.Sockets

Partial Public Class clsBF315Unit
    Implements IDisposable

#Region "Data Members"
    Private mbUSB As Boolean            'True if connected via USB, false if connected via Ethernet
    Private moUSBXPort As Object
    Private moXPort As Object

    Private msReadCfgContent As String = ""
    Private msWrtCfgContent As String = ""
    Private miWriteDelay As Integer = 0

    Private msHdwName(15) As String
    Private msHdwInfo(15) As String         'Cleaned up description of hardware for each module
    Private miHdwType(15) As Integer        'Type of hardware module
    Private mbHdwAct(15) As Boolean         'True if the hardware type is active (requires user to say active)
    Private miHdwGood(15) As Integer        'True if the hardware type is functional
    Private miHdwErr(15) As Integer         'Error code for the hardware slot
    Private msHdwTMFC(15) As String         'Type of gas mixing mass flow controller for top hat socket
    Private miHdwTMFCModel(15) As Integer   'Model of gas mixing mass flow controller for top hat socket
    Private miHdwTMFCDevID(15) As Long      'Device ID on BF520 HR Top Hat MFC Serial Link
    Private mfHdwTMFCTurnDn(15) As Single   'Turn down ratio (max/min) for MFC      20190425
    Private mfHdwTMFCCalPress(15) As Single 'Flow calibration pressure for MFC      20190425
    Private mfHdwOutPct(15, 15) As Single   'Raw Output percentage
    Private mlHdwOutOvr(15, 15) As Long     'Flag if an external agent has taken over manual control
    Private miRawInput(15, 7) As Integer    'Raw analog feedback values as % fb * 100

    Private msPrbModNum(15, 3) As String    'Hardware Model Number
    Private msPrbFWVer(15, 3) As String     'Embedded software version
    Private msPrbPartNum(15, 3) As String   'ZI Hardware ID
    Private msPrbSerNum(15, 3) As String    'Hardware Serial number
    Private miPrbTemplateID(15, 3) As Integer 'ID of correct data template
    Private mfPrbCalpH1(15, 3) As Single    'pH Probe Calibration value at pH Low Low Buffer
    Private mfPrbCalpH2(15, 3) As Single    'pH Probe Calibration value at pH Low High Buffer
    Private mfPrbCalmV1(15, 3) As Single    'Probe Calibration value at pH Low Low Buffer
    Private mfPrbCalmV2(15, 3) As Single    'Probe Calibration value at pH Low Low Buffer
    Private mfPrbCalTemp(15, 3) As Single   'Probe Calibration Temp (status of the probe at calibration time)
    ReadOnly Property ProbeMeasTemp(ByVal ModNum As Integer, ByVal DevNum As Integer) As Single
        Get
            If ModNum <> 1 Or DevNum < 4 Or DevNum > 7 Then Return 0.0
            Return mfPrbMeasTemp(ModNum, DevNum - 4)
        End Get
    End Property    'Probe read temperature during measurement
    Private mfPrbMeasTemp(15, 3) As Single 'Sensor read temperature (used for TC correction)
    Property ProbeCalTemp(ByVal ModNum As Integer, ByVal DevNum As Integer) As Single
        Get
            If ModNum <> 1 Or DevNum < 4 Or DevNum > 7 Then Return 0.0
            Return mfPrbCalTemp(ModNum, DevNum - 4)
        End Get
        Set(ByVal value As Single)
            If ModNum = 1 And DevNum > 3 And DevNum < 8 Then mfPrbCalTemp(ModNum, DevNum - 4) = value
        End Set
    End Property    'Probe cal temperature 
    ReadOnly Property ProbeCalDate(ByVal ModNum As Integer, ByVal DevNum As Integer) As Date
        Get
            If ModNum <> 1 Or DevNum < 4 Or DevNum > 7 Then Return CDate("1/1/2013")
            Return mdPrbCalDate(ModNum, DevNum - 4)
        End Get
    End Property                'Date of last probe calibration

    Private mdPrbCalDate(15, 3) As Date     'Date of last probe calibration
    Private mfPrbCalpAOffset(15, 3) As Single  'Offset of 4-20 mA agent annunciation
    Private mfPrbCalDOSlope(15, 3) As Single   'Slope of DO probe valid for this unit
    Private mfPrbCalPres(15, 3) As Single   'User entry Ambient Pressure reading for N2          20131106
    Private mfOptoDOPhi0Tb(3) As Single 'Device 0 is the head, 1 ..3 can be either second, third or forth dev
    Private mfOptoDOPhi100Tb(3) As Single
    Private mfOptoDOPhi0Tref(3) As Single 'Device 0 is the head, 1 ..3 can be either second, third or forth dev
    Private mfOptoDOPhi100Tref(3) As Single
    Public ReadOnly Property OptoDOCalDate(ByVal DevNum As Integer) As Date
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return CDate("1/1/2013")
            Return mdOptoDOCalDate(DevNum)
        End Get
    End Property
    Private mdOptoDOCalDate(3) As Date     'Date of Opto DO probe calibration
    Private mfOptoDOCalPres(3) As Single   'Used in DO calibration for barometric pressure (mm Hg)
    Public Property OptoDOCalPres(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOCalPres(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOCalPres(DevNum) = value
        End Set
    End Property          'Used in DO calibration for barometric pressure (mm Hg)
    Private mfOptoDOCalTb(3) As Single 'Temp used for measurement for calibration
    Private mfOptoDOCalTm0(3) As Single 'Meas per. used for 0 point calibration
    Private mfOptoDOCalTm100(3) As Single 'Meas per. used for 100 point calibration
    Private mfOptoDOPhiXTb(3) As Single 'Meas per. used for measurement during calibration
    Private mfOptoDOPhiXTref(3) As Single 'reference for temp. corretions in calibration
    Private mfOptoDOTbX(3) As Single 'calc'd temp for calibration 
    Private mfOptoDOTmX(3) As Single 'calc'd meas period for calibration
    Private mfOptoDOExtStatus(3) As Single  'Calibration State and Error info
    Private mfOptoDOCalValue(3) As Single
    Private mfOptoDOCalAction(3) As Single
    Public Property OptoDOCalPhi0Cor(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOCalPhi0Cor(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOCalPhi0Cor(DevNum) = value
        End Set
    End Property    'Optical counter phase for water meas
    Private mfOptoDOCalPhi0Cor(3) As Single
    Private mfOptoDOCalPhi0Ref(3) As Single
    Public Property OptoDOCalPhi0Ref(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOCalPhi0Ref(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOCalPhi0Ref(DevNum) = value
        End Set
    End Property
    Private mfOptoDOLastCalErr(3) As Single 'Last calibration error code

    Public Property OptoDOCalTb(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOCalTb(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOCalTb(DevNum) = value
        End Set
    End Property
    Public Property OptoDOPhi0Tb(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOPhi0Tb(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOPhi0Tb(DevNum) = value
        End Set
    End Property
    Public Property OptoDOPhi100Tb(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOPhi100Tb(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOPhi100Tb(DevNum) = value
        End Set
    End Property
    Public Property OptoDOPhi0Tref(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOPhi0Tref(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOPhi0Tref(DevNum) = value
        End Set
    End Property
    Public Property OptoDOPhi100Tref(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOPhi100Tref(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOPhi100Tref(DevNum) = value
        End Set
    End Property
    Public Property OptoDOCalTm0(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOCalTm0(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOCalTm0(DevNum) = value
        End Set
    End Property
    Public Property OptoDOCalTm100(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOCalTm100(DevNum)
        End Get
        Set(ByVal value As Single)
            If DevNum >= 0 And DevNum < 4 Then mfOptoDOCalTm100(DevNum) = value
        End Set
    End Property
    Public ReadOnly Property OptoDOPhiXTb(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOPhiXTb(DevNum)
        End Get
    End Property
    Public ReadOnly Property OptoDOPhiXTref(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOPhiXTref(DevNum)
        End Get
    End Property
    Public ReadOnly Property OptoDOTbX(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOTbX(DevNum)
        End Get
    End Property
    Public ReadOnly Property OptoDOTmX(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOTmX(DevNum)
        End Get
    End Property
    Public ReadOnly Property OptoDOEXtStatus(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOExtStatus(DevNum)
        End Get
    End Property
    Public ReadOnly Property OptoDOLastCalError(ByVal DevNum As Integer) As Single
        Get
            If DevNum < 0 Or DevNum >= 4 Then Return 0.0
            Return mfOptoDOLastCalErr(DevNum)
        End Get
    End Property

    Private mfPresensCalParam1(15) As Single
    Private mfPresensCalParam2(15) As Single
    Private mfPresensCalParam3(15) As Single
    Private mfPresensCalParam4(15) As Single
    Private mfPresensCalParam5(15) As Single
    Private mfPresensCalParam6(15) As Single

    Public Property PresensCalParam1(ByVal ModNum As Integer) As Single
        Get
            Return mfPresensCalParam1(ModNum)
        End Get
        Set(ByVal value As Single)
            mfPresensCalParam1(ModNum) = value
        End Set
    End Property
    Public Property PresensCalParam2(ByVal ModNum As Integer) As Single
        Get
            Return mfPresensCalParam2(ModNum)
        End Get
        Set(ByVal value As Single)
            mfPresensCalParam2(ModNum) = value
        End Set
    End Property
    Public Property PresensCalParam3(ByVal ModNum As Integer) As Single
        Get
            Return mfPresensCalParam3(ModNum)
        End Get
        Set(ByVal value As Single)
            mfPresensCalParam3(ModNum) = value
        End Set
    End Property
    Public Property PresensCalParam4(ByVal ModNum As Integer) As Single
        Get
            Return mfPresensCalParam4(ModNum)
        End Get
        Set(ByVal value As Single)
            mfPresensCalParam4(ModNum) = value
        End Set
    End Property
    Public Property PresensCalParam5(ByVal ModNum As Integer) As Single
        Get
            Return mfPresensCalParam5(ModNum)
        End Get
        Set(ByVal value As Single)
            mfPresensCalParam5(ModNum) = value
        End Set
    End Property
    Public Property PresensCalParam6(ByVal ModNum As Integer) As Single
        Get
            Return mfPresensCalParam6(ModNum)
        End Get
        Set(ByVal value As Single)
            mfPresensCalParam6(ModNum) = value
        End Set
    End Property

    Private msTrendConfig As String = "" ' read from CfgServer for the current MonLoop
    Private moLoops(31) As clsBF315Loop

    Dim mbConnected As Boolean = False  'Connected to OPC server for unit
    Dim mbServerActive As Boolean = False 'True if web server is centrally running on the unit and status data is available
    Dim mbConnectEventState As Boolean = False 'True if connected to server.
    Dim msSoftwareVer As String = ""        'Software rev of this unit

    Dim miUnitNum As Integer = 0           'Number assigned to given module
    Dim miDLogInt As Integer = 30          'Interval at which to collect data
    Dim miDLogSamp As Integer = 30         'Number of times to collect data during logging interval
    Dim miUnitType As Integer = 0          'Unit physical size type (1=Minifors, 2=SIP, 4=150 L)
    Dim mfVesselSize As Single = 5         'Unit phsysical volume liters
    Dim msReactorMode As String = "Fermentation" 'Recipe Mode
    Dim msActiveRecipeFile As String = ""        'Active Recipe file in BF315
    Dim msSaveRecipeFile As String = ""          'Recipe file to save to BF315
    Dim msRecipeList As String = ""              'Partial list of recipes that are assigned to this unit
    Dim msStoredRecipeFile As String = ""        'Recipe file for recipes that store dirty data from use with each recipe.
    Dim miGasMixMode As Integer = 0            '0= top hat MFc disabled, 1 = Top hate MFC Enabled
    Dim miOvlyMixMode As Integer = 0           '0 = Top Hat MFC gas to overlay, 1 = TH MFC gas to agitation line (provided agitator is turned on)
    Dim mfMaxFlow As Single = 5        'Maximum TH MFC flow
    Dim mfMinFlow As Single = 0         'Minimum TH MFC flow
    Dim mfMaxOvly As Single = 5         'Maximum TH MFC overlay
    Dim mfMinOvly As Single = 0         'Minimum TH MFC overlay
    Dim mbOvlMix As Boolean = False           'True if TH MFC gas is flowing into agitation line
    Dim OverlayTmfcEnabled As Boolean = False 'True if agitator speed is high enough to warrant flow into Tub.
    Dim miGasMixCycle As Integer = 120        'Gas mixing cycle time in seconds. Gas flows for all 60 sec this time, then remaining sample time gas is OFF

    Dim miGasMixOff As Integer = 0           'If nonzero, Gas mixing pump is manually off and value holds timer counting down.  Timer runs on the server

    Dim msTMFCType As String = ""            'Type of TMFC ('Smart'  'Brooks'
    Dim mbOITLocked As Boolean = False       'TRUE if O2 INSIGHT system is mounted 6/24/2016
    Dim mbScaleOption As Boolean = False    'RUE if the system includes a scale (SCL)      20180808
    Dim ExhaustHeaterOn As Boolean = False  'TRUE is exaust heater is configured 20190304
    Dim mbAuxpHMod As Boolean = False       'TRUE is Auxiliary pH module is installed
    Dim mbRedoxMode As Boolean = False      'TRUE if Iso probe exists and controlling based on Redox 
    Dim miOptopHSamp As Integer = 30        'pH sample time
    Public OptopHSamp As Integer            'Separate copy for units with two timers (miOptopHSamp is a config item but read to here twice each cfg read so it wastes a read. 
    Dim miNumTMFCs As Integer = 0           'Current number of TMFCs installed for Magellan gas mixing control ( 8 max)  20181206
    Dim mfTMFCRange As Single = 0F               'TMFC range 0-5 slpm (0), 0-10slpm(1), 0-40 slpm(2) 
    Dim mfOvlyRange As Single = 0F               'Overlay range 0-0.5 slpm (11), 0-1.0 slpm(12), 0-4.0 slpm(13), 1-8 slpm (14) 20190802
    Dim msOvlySN As String = ""            'If sleeve is installed overlay meter, this is the MFC serial number /w revision 20190802
    Dim Tmfc1SerialNumber As String = ""   'TMFC1 serial number /w revision
    Dim Tmfc2SerialNumber As String = ""   'TMFC2 serial number /w revision                                                           20181206
    Dim Tmfc3SerialNumber As String = ""   'TMFC3 serial number /w revision                                                           20181206
    Dim Tmfc4SerialNumber As String = ""   'TMFC4 serial number /w revision                                                           20181206

    Dim msSpargeConfig As String = ""        '20180504
    Dim msDriveMotor As String = ""          'HGM or IMG 20191216

    Private mbReboot As Boolean = False          'True if the next control logic cycle should load the BF315 as a boot load to support reconnection

    Private mbRunBatch As Boolean = False              'True if the unit is in batch mode
    Private miUpdateCount As Integer = 0
    Private miNumUserPorts As Integer = 0              'Stores number of active user ports on demand in V9.1 and later versions

    'Set up parameters for pre-maintenance time periods  20130805

    Dim mlPreMaintSP As Double = 360
    Dim mlPreMaintAlarmState As Integer = 1 '0 = off, 1 = warning, 2 = alarm, 3 = latched
    Dim mlPreMaintWarnLevel As Single = 80      ' at what %of PMT is warning issued
    Dim mlPreMaintMin As Single = 1
    Dim mlPreMaintMax As Single = 9999
    'Set up parameters for maintenance time periods 20130305

    Dim mlMaint1AlarmState As Integer = 1
    Dim mlMaint2AlarmState As Integer = 1

    Dim mlUserMaintMin As Single = 1
    Dim mlUserMaintMax As Single = 9999
    Dim mlWarnLevel As Single = 80.0 'Warn when PMT at mlWarnLevel number of hours left


    'OptoDO1 Cal INFO for BF310s
    Dim mbDiagIsDirty As Boolean = True  'A dirty flag for the diagnostics to include the OPTODO1 message 20130109
    Private lLoopIndex As Integer = 0

    Public Sub SaveProbeCalData(ByVal ModNum As Integer, ByVal DevNum As Integer, ByVal CalDate As Date)
        If ModNum <> 1 Or DevNum < 4 Or DevNum > 7 Then Exit Sub
        mdPrbCalDate(ModNum, DevNum - 4) = CalDate
        WriteHdwItem(ModNum, "PrbCalData", Nothing, 0)
    End Sub


    Public Sub SavePresensCalData(ByVal ModNum As Integer, ByVal DevNum As Integer)
        If ModNum <> 8 Or DevNum <> 0 Then Return
        WriteHdwItem(ModNum, "PrbCalData", Nothing, 0)
    End Sub

    Public Sub SaveOptoDOCalData(ByVal ModNum As Integer, ByVal DevNum As Integer, ByVal CalValue As Single, ByVal CalDate As Date, ByVal CalAction As Single)
        If ModNum <> 9 Or DevNum < 0 Or DevNum > 3 Then Exit Sub
        For Index As Integer = 0 To 3
            mfOptoDOCalAction(Index) = 0.0
        Next
        mdOptoDOCalDate(DevNum) = CalDate
        mfOptoDOCalValue(DevNum) = CalValue
        mfOptoDOCalAction(DevNum) = CalAction
        WriteHdwItem(ModNum, "PrbCalData", Nothing, 0)
    End Sub


    Public Property EMailServer() As String
        Get
            EMailServer = mseMailServer

        End Get
        Set(ByVal Value As String)
            mseMailServer = Value
            _controlConfig.Item("EMailServer") = Value
            WriteUnitCfgItem("EMailServer", Value)
        End Set
    End Property
    Public Property EMailUser() As String
        Get
            EMailUser = mseMailUser

        End Get
        Set(ByVal Value As String)
            mseMailUser = Value
            _controlConfig.Item("EMailUser") = Value
            WriteUnitCfgItem("EMailUser", Value)
        End Set
    End Property


    Public Property EMailPassword() As String
        Get
            Dim Pword As String = ""

            If mseMailPassword = "" Then
                EMailPassword = ""
            Else
                For j As Integer = 1 To Len(mseMailPassword)
                    Pword &= Chr(Asc(Mid(mseMailPassword, j)) - DOCasc)
                Next
                EMailPassword = Pword
            End If

        End Get
        Set(ByVal Value As String)

            Dim pword As String = ""
            'Encrypt the password
            If Value <> "" Then
                For j As Integer = 1 To Len(Value)
                    pword &= Chr(Asc(Mid(Value, j)) + DOCasc)
                Next j
            Else
                pword = ""
            End If

            mseMailPassword = pword
            _controlConfig.Item("EMailPassword") = pword
            WriteUnitCfgItem("EMailPassword", pword)
        End Set
    End Property
    Public ReadOnly Property EncEMailPassword() As String
        Get
            EncEMailPassword = mseMailPassword
        End Get
    End Property

    Public Property EMailServerPort() As Integer
        Get
            EMailServerPort = mieMailServerPort
        End Get
        Set(ByVal Value As Integer)

            mieMailServerPort = Value
            _controlConfig.Item("EMailServerPort") = CStr(Value)
            WriteUnitCfgItem("EMailServerPort", mieMailServerPort)

        End Set
    End Property

    Public Property EMailSecureLogon() As Boolean
        Get
            EMailSecureLogon = mbeMailSecureLogon
        End Get
        Set(ByVal Value As Boolean)
            mbeMailSecureLogon = Value
            _controlConfig.Item("EMailSecureLogon") = CStr(Value)
            WriteUnitCfgItem("EMailSecureLogon", mbeMailSecureLogon)
        End Set
    End Property

    'Email settings  20100901
    Public Property EMailSender() As String
        Get
            EMailSender = mseMailSender
        End Get
        Set(ByVal Value As String)
            mseMailSender = Value
            _controlConfig.Item("EMailSender") = Value
            WriteUnitCfgItem("EMailSender", Value)
        End Set
    End Property

    Public Property EMailToList() As String
        Get
            EMailToList = mseMailToList
        End Get
        Set(ByVal Value As String)
            mseMailToList = Value
            _controlConfig.Item("EMailToList") = Value
            WriteUnitCfgItem("EMailToList", Value)
        End Set
    End Property
    'End setting area for Email

    Public Property SMSToList() As String
        Get
            SMSToList = msSMSToList
        End Get

        Set(ByVal Value As String)
            msSMSToList = Value
            _controlConfig.Item("SMSToList") = Value
            WriteUnitCfgItem("SMSToList", Value)
        End Set
    End Property
    Public Property UnitRunTime() As Date
        Get
            UnitRunTime = mdUnitRunTime
        End Get
        Set(ByVal Value As Date)
            mdUnitRunTime = Value
            _controlConfig.Item("UnitRunTime") = Value
            WriteUnitCfgItem("UnitRunTime", Value)
        End Set
    End Property
    Public Property UnitPMTime() As Integer
        Get
            UnitPMTime = miUnitPMTime
        End Get
        Set(ByVal Value As Integer)

            miUnitPMTime = Value
            _controlConfig.Item("UnitPMTime") = Value
            WriteUnitCfgItem("UnitPMTime", miUnitPMTime)

        End Set
    End Property
    Public Property UserPMTime1() As Integer
        Get
            UserPMTime1 = miUserPMTime1
        End Get
        Set(ByVal Value As Integer)
            miUserPMTime1 = Value
            _controlConfig.Item("UserPMTime1") = Value
            WriteUnitCfgItem("UserPMTime1", miUserPMTime1)
        End Set
    End Property

    Public Property UserPMTime2() As Integer
        Get
            UserPMTime2 = miUserPMTime2
        End Get
        Set(ByVal Value As Integer)
            miUserPMTime2 = Value
            _controlConfig.Item("UserPMTime2") = Value
            WriteUnitCfgItem("UserPMTime2", miUserPMTime2)
        End Set
    End Property

    Public Property UnitFactDefault() As Integer
        Get
            UnitFactDefault = miUnitFactDefault
        End Get
        Set(ByVal Value As Integer)
            miUnitFactDefault = Value
            _controlConfig.Item("UnitFactDefault") = Value
            WriteUnitCfgItem("UnitFactDefault", miUnitFactDefault)
        End Set
    End Property

    Public Property EnablePMNotify() As Boolean
        Get
            EnablePMNotify = mbPMNotify
        End Get
        Set(ByVal Value As Boolean)
            mbPMNotify = Value
            _controlConfig.Item("EnablePMNotify") = Value
            WriteUnitCfgItem("EnablePMNotify", mbPMNotify)
        End Set
    End Property
    Public Property AutoCalZeroMode() As String
        Get
            AutoCalZeroMode = msAutoCalZeroMode
        End Get
        Set(ByVal Value As String)
            msAutoCalZeroMode = Value
            _controlConfig.Item("AutoCalZeroMode") = Value
            WriteUnitCfgItem("AutoCalZeroMode", Value)
        End Set
    End Property
    'For the SI21 control loop prgrammed by the fermentor is uses N2 to deoxygenate the system if pH_lo_lo is used.
    'Introduced V8.0.2.21 to support pH_lo_lo calibration feature
    Public Property AutoCal100Mode() As String
        Get
            AutoCal100Mode = msAutoCal100Mode
        End Get
        Set(ByVal Value As String)
            msAutoCal100Mode = Value
            _controlConfig.Item("AutoCal100Mode") = Value
            WriteUnitCfgItem("AutoCal100Mode", Value)
        End Set
    End Property
    'Introduced V8.0.2.21 to support pH_lo_lo calibration feature
    Public Property AutoCalState() As Integer
        Get
            AutoCalState = miAutoCalState
        End Get
        Set(ByVal Value As Integer)
            miAutoCalState = Value
            _controlConfig.Item("AutoCalState") = Value
            WriteUnitCfgItem("AutoCalState", miAutoCalState)
        End Set
    End Property
    'Introduced V8.0.2.21 to support pH_lo_lo calibration feature
    Public Property AutoCalLpNum() As Integer
        Get
            AutoCalLpNum = miAutoCalLpNum
        End Get
        Set(ByVal Value As Integer)
            miAutoCalLpNum = Value
            _controlConfig.Item("AutoCalLpNum") = Value
            WriteUnitCfgItem("AutoCalLpNum", miAutoCalLpNum)
        End Set
    End Property
    'Introduced V8.0.2.21 to support pH_lo_lo calibration feature
    Public Property AutoCalPolMins() As Integer
        Get
            AutoCalPolMins = miAutoCalPolMins
        End Get
        Set(ByVal Value As Integer)
            miAutoCalPolMins = Value
            _controlConfig.Item("AutoCalPolMins") = Value
            WriteUnitCfgItem("AutoCalPolMins", miAutoCalPolMins)
        End Set
    End Property
    'Introduced V8.0.2.21 to support pH_lo_lo calibration feature
    Public Property AutoCalFactor() As Single
        Get
            AutoCalFactor = mfAutoCalFactor
        End Get
        Set(ByVal Value As Single)
            mfAutoCalFactor = Value
            _controlConfig.Item("AutoCalFactor") = Value
            WriteUnitCfgItem("AutoCalFactor", mfAutoCalFactor)
        End Set
    End Property
    'Introduced V8.0.2.21 to support pH_lo_lo calibration feature
    Public Property AutoCalAgitSP() As Single
        Get
            AutoCalAgitSP = mfAutoCalAgitSP
        End Get
        Set(ByVal Value As Single)
            mfAutoCalAgitSP = Value
            _controlConfig.Item("AutoCalAgitSP") = Value
            WriteUnitCfgItem("AutoCalAgitSP", mfAutoCalAgitSP)
        End Set
    End Property
    'Introduced V8.0.2.21 to support pH_lo_lo calibration feature
    Public Property AutoCalFlowSP() As Single
        Get
            AutoCalFlowSP = mfAutoCalFlowSP
        End Get
        Set(ByVal Value As Single)
            mfAutoCalFlowSP = Value
            _controlConfig.Item("AutoCalFlowSP") = Value
            WriteUnitCfgItem("AutoCalFlowSP", mfAutoCalFlowSP)
        End Set
    End Property
    'Introduced V8.0.2.21 to support pH_lo_lo calibration feature
    Public Property PreMaintAlarmState() As Integer
        Get
            Return mlPreMaintAlarmState
        End Get
        Set(ByVal Value As Integer)
            mlPreMaintAlarmState = Value
        End Set
    End Property
    Public Property PreMaintMin() As Single
        Get
            Return mlPreMaintMin
        End Get
        Set(ByVal Value As Single)
            mlPreMaintMin = Value
        End Set
    End Property
    Public Property PreMaintMax() As Single
        Get
            Return mlPreMaintMax
        End Get
        Set(ByVal Value As Single)
            mlPreMaintMax = Value
        End Set
    End Property
    Public Property Maint1AlarmState() As Single
        Get
            Return mlMaint1AlarmState
        End Get
        Set(ByVal Value As Single)
            mlMaint1AlarmState = CInt(Value)
        End Set
    End Property

    Public Property UserMaintMin() As Single
        Get
            Return mlUserMaintMin
        End Get
        Set(ByVal Value As Single)
            mlUserMaintMin = Value
        End Set
    End Property
    Public Property UserMaintMax() As Single
        Get
            Return mlUserMaintMax
        End Get
        Set(ByVal Value As Single)
            mlUserMaintMax = Value
        End Set
    End Property
    Public Property Maint2AlarmState() As Single
        Get
            Return mlMaint2AlarmState
        End Get
        Set(ByVal Value As Single)
            mlMaint2AlarmState = CInt(Value)
        End Set
    End Property
    Private mlDelayTmr As Integer = 0
    Public Property DelayTmr() As Integer
        Get
            Return mlDelayTmr
        End Get
        Set(ByVal Value As Integer)
            mlDelayTmr = Value
        End Set
    End Property
    Private mDelayTmrAck As Integer = 1
    Public Property DelayTmrAck() As Integer
        Get
            Return mDelayTmrAck
        End Get
        Set(ByVal Value As Integer)
            mDelayTmrAck = Value
        End Set
    End Property
    Private mlDelayTmr1 As Integer = 0
    Public Property DelayTmr1() As Integer
        Get
            Return mlDelayTmr1
        End Get
        Set(ByVal Value As Integer)
            mlDelayTmr1 = Value
        End Set
    End Property
    Private mDelayTmr1Ack As Integer = 1
    Public Property DelayTmr1Ack() As Integer
        Get
            Return mDelayTmr1Ack
        End Get
        Set(ByVal Value As Integer)
            mDelayTmr1Ack = Value
        End Set
    End Property
    Private mlDelayTmr2 As Integer = 0
    Public Property DelayTmr2() As Integer
        Get
            Return mlDelayTmr2
        End Get
        Set(ByVal Value As Integer)
            mlDelayTmr2 = Value
        End Set
    End Property
    Private mDelayTmr2Ack As Integer = 1
    Public Property DelayTmr2Ack() As Integer
        Get
            Return mDelayTmr2Ack
        End Get
        Set(ByVal Value As Integer)
            mDelayTmr2Ack = Value
        End Set
    End Property
    Public Property PreMaintWarnLevel() As Single
        Get
            Return mlPreMaintWarnLevel
        End Get
        Set(ByVal Value As Single)
            mlPreMaintWarnLevel = Value
        End Set
    End Property
    'Introduced V8.0.2.21 to support pH_lo_lo calibration feature
    Public Property AutoCalTempSP() As Single
        Get
            AutoCalTempSP = mfAutoCalTempSP
        End Get
        Set(ByVal Value As Single)
            mfAutoCalTempSP = Value
            _controlConfig.Item("AutoCalTempSP") = Value
            WriteUnitCfgItem("AutoCalTempSP", mfAutoCalTempSP)
        End Set
    End Property

    Private XmlDASvrResponse As New ManualResetEvent(False)
    Private PollError As Boolean = False
    Private disposedValue As Boolean = False

#End Region

#Region "Constructors"
    'Constructor
    Public Sub New(ByVal machine As String, ByVal server As String)
        Dim x As Integer
        Try
            moOPCMutex = New Mutex
            IPaddress = machine 'Save the IP address

            'Initialize dates for various last dates
            mdGasModeChgDate = "1/1/2000 00:00"
            mdOvlyModeChgDate = "1/1/2000 00:00"

            For x = 0 To 3
                mfOptoDOCalPhi0Cor(x) = 0
                mdOptoDOCalDate(x) = "1/1/2000 00:00"
            Next
            msCtrlName = ""     'Initial empty string for first control pass

            moRetryConnectThread = New System.Threading.Thread(New ThreadStart(AddressOf RetryServerConnect))
            mbStopGrpWrite = False
            moRetryConnectThread.Start()

            PollError = True
            Do While PollError = True
                Thread.Sleep(100)
            Loop
            If moRetryConnectThread Is Nothing Then
                'host connection established. Wait for the control state machine to try to connect before exiting
                Do While mbReqStatus = True And PollError = False
                    Thread.Sleep(100)
                Loop
            End If

        Catch exp As Exception
            If debugMsg_Popup Then MsgBox(exp.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & exp.ToString)
            If exp.Message.ToString = "The operation has timed out" Then
                MsgBox(LocRM.GetString("msgConnFailure"))
            End If
        End Try
    End Sub

#End Region

#Region "XmlDaClient Socket Open/Close"
    Public Shared socketConnected As New ManualResetEvent(False)

    Public Shared Sub ConnectCallback(ByVal ar As IAsyncResult)
        Try

            Dim client As TcpClient = CType(ar.AsyncState, TcpClient)
            client.EndConnect(ar)
            socketConnected.Set()
            ScktConn = True

        Catch e As Exception
            socketConnected.Reset()
            ScktConn = False
        End Try
    End Sub


    Private Sub SendResetIISReq()
        moSckt = New TcpClient(System.Net.Sockets.AddressFamily.InterNetwork)
        moSckt.ExclusiveAddressUse = True

        Try
            Dim ar As IAsyncResult = moSckt.BeginConnect(IPaddress, 502, Nothing, Nothing)
            Dim bConnected As Boolean = False

            If ar.AsyncWaitHandle.WaitOne(30000, False) Then
                Try
                    moSckt.EndConnect(ar)
                    bConnected = True
                Catch
                    bConnected = False
                End Try
            End If

            If bConnected = False Then
                moSckt.Close()
                moSckt = Nothing
            Else
                Dim sendbytes(14) As Byte
                sendbytes(0) = &H1
                sendbytes(1) = &H0
                sendbytes(2) = &H0
                sendbytes(3) = &H0
                sendbytes(4) = &H0
                sendbytes(5) = &H9
                sendbytes(6) = &H1
                sendbytes(7) = &H10
                sendbytes(8) = &H20
                sendbytes(9) = &H1
                sendbytes(10) = &H0
                sendbytes(11) = &H1
                sendbytes(12) = &H2
                sendbytes(13) = &H0
                sendbytes(14) = &H39

                moSckt.GetStream.Write(sendbytes, 0, 15)
                System.Threading.Thread.Sleep(5000)
            End If
        Catch exp As Exception

        End Try
    End Sub

#End Region
End Class
