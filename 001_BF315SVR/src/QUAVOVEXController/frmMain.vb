Imports System.ComponentModel
Imports B310CTRL
Imports System.Net
Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports BF315OPCProvider
Imports Microsoft.Web.Administration

Namespace QUAVOVEXController

Public Class frmMain

    ''' <summary>
    ''' Holds an error code; the constructor sets it to zero.
    ''' </summary>
    Private ierr As Integer
    Private TimerFlag As Boolean
    Public UpdateDelay As Integer
    Public RestartTime As Date
    Public TopLoopNum(3) As Integer
    Private LastAlmUnit As Integer = 0
    Private LastAlmLoop As Integer = -1
    Private LastAlmCnt As Integer = 0 'Alarm counter for the last active alarm
    ''' <summary>
    ''' Countdown for a deferred config write, counted in 12-tick passes of Timer1. When it goes
    ''' from 1 to 0, CtrlConfig.Cfg is rewritten. Zero means nothing is pending.
    ''' </summary>
    Private miCfgChangeCount As Integer = 0
    ''' <summary>
    ''' Timer1 tick counter. It drives every periodic job by modulus (12, 200, 300, 6000) and wraps
    ''' to 0 at 36000.
    ''' </summary>
    Private miTimerTickCount As Integer = 0
    ''' <summary>
    ''' CSV rows collected by WriteTestData. WriteTestDataToFile appends them to TestData.csv and
    ''' then the buffer is cleared.
    ''' </summary>
    Private TestData As String
    ''' <summary>
    ''' Sentinel value meaning the flow totalizer has no baseline yet. The first totalizing pass
    ''' only stores the current time.
    ''' </summary>
    Private mdLastTotTime As Date = CType("1/1/2000", Date)
    ''' <summary>
    ''' Thread that runs TestIISSystem. It is started at construction and again whenever the
    ''' controller reports an IP address error.
    ''' </summary>
    Private objIISInit As Thread
    ''' <summary>
    ''' Counts reboot requests made through RebootSBC.
    ''' </summary>
    Private rbtCount As Integer = 0

    ''' <summary>
    ''' Signalled by XmlSvrResponseCallback. TestIISSystem waits on it for up to 10 seconds for the
    ''' status reply.
    ''' </summary>
    Private XmlDASvrResponse As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Makes sure only the first status callback stores its result and signals the event.
    ''' </summary>
    Private XmlReply As Boolean
    ''' <summary>
    ''' Async handle from BeginGetStatus. The callback overwrites it, and it is then passed to
    ''' EndGetStatus.
    ''' </summary>
    Private aRslt As IAsyncResult
    Private moHdwGrp As xmldanet.xmlda.SubscribeRequestItemList

    ' Allow changes to the configuration file to be delayed so the UI can be responsive
    Public Sub RequestCfgWrite(ByVal Delay As Integer)
        ' Timer1_Tick only decrements this every 12 ticks. For example, Delay = 3 delays the write
        ' until the third such pass, so a burst of UI changes produces one write.
        miCfgChangeCount = Delay
    End Sub

    ''' <summary>
    ''' Startup sequence, in order: pick the storage drive, read the COM ports, exit if another
    ''' server is running, copy logs to USB, create the logger, control bus and controller, load and
    ''' rewrite the config, register the OPC items and remoting channel, unpause the control thread,
    ''' create the data logger, and start the IIS check. Any exception stops the sequence and is
    ''' only logged.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ierr = 0

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Initialize storage location for SCADA
        Try
            ' A "DevDebug" board keeps its data on C:; every other board type uses D:. WRITEDRIVE
            ' is the prefix for every Active\ path that follows.
            If Module1.GetSBCType = "DevDebug" Then
                WRITEDRIVE = DrivePath("C:\")
            Else
                WRITEDRIVE = DrivePath("D:\")
            End If

            'Configure the comm ports for the QUAVOVEX control bus and Datalink
            Dim BUSPORT As Integer = 1
            ' Defaults are 1 and 2, unless the first line of ComPorts.txt holds "bus,datalink"
            ' with both parts numeric.
            Dim DLPORT As Integer = 2
            If System.IO.File.Exists(WRITEDRIVE & "Active\ComPorts.txt") Then
                Dim sr As New System.IO.StreamReader(WRITEDRIVE & "Active\ComPorts.txt")
                Dim sPorts As String = sr.ReadLine()
                sr.Close()
                If Not sPorts = "" Then
                    ' For "3,4", IndA is 2, so the bus port is 3 and the datalink port is 4. With
                    ' no comma (IndA = 0) or a leading comma (IndA = 1), the defaults stay.
                    Dim IndA As Integer = InStr(sPorts, ",")
                    If IndA > 1 Then
                        Dim sBusPort As String = Strings.Left(sPorts, IndA - 1)
                        Dim sDlPort As String = Strings.Right(sPorts, Len(sPorts) - IndA)
                        If IsNumeric(sBusPort) And IsNumeric(sDlPort) Then
                            BUSPORT = CType(sBusPort, Integer)
                            DLPORT = CType(sDlPort, Integer)
                        End If
                    End If
                End If
            End If

            TestData = ""
            'Check if there is already a copy of the server running
            If Module1.isProcessRunning() Then
                ' Closes this second instance before any shared state (MainForm, the ports, the
                ' remoting channel) is touched.
                Me.Close()
                Exit Sub
            End If

            'Check and see if there is an QUAVOVEX Utility already running. If so, kill it
            Dim QuavovexUtilProcess() As Diagnostics.Process = Diagnostics.Process.GetProcessesByName("LanroRo")
            ' Only the first matching process found is killed.
            If QuavovexUtilProcess.GetLength(0) > 0 Then
                QuavovexUtilProcess(0).Kill()
            End If

            'Get the USB Drive if present. If none, then no need to do anything further
            Dim strUsbDri As String = Module1.GetUSBDrive()
            ' Copies are made only when the target folder already exists on the USB drive and the
            ' source file is present. Existing copies are overwritten.
            If Not strUsbDri = "" Then
                'Copy the current test data file and eventlog onto the USB drive (if it was successfully installed)
                If System.IO.Directory.Exists(strUsbDri & "QUAVOVEXDataLog") And System.IO.File.Exists(WRITEDRIVE & "Active\TestData.csv") Then
                    System.IO.File.Copy(WRITEDRIVE & "Active\TestData.csv", strUsbDri & "QUAVOVEXDataLog\TestData.csv", True)
                End If
                If System.IO.Directory.Exists(strUsbDri & "QUAVOVEXEventLog") And System.IO.File.Exists(WRITEDRIVE & "Active\EventLog.log") Then
                    System.IO.File.Copy(WRITEDRIVE & "Active\EventLog.log", strUsbDri & "QUAVOVEXEventLog\EventLog.log", True)
                End If
            End If

            'If there is an active copy of the server then this form will not get created - so no need to worry about 2 servers running
            ' at the same time
            MainForm = Me

            ' The event log lives at Active\EventLog.log on the storage drive, the same file
            ' copied to USB above.
            EvLogger = New clsQUAVOVEXEventLogger(WRITEDRIVE & "Active\EventLog.log", "NBSCTRL event log")
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, _
                    clsQUAVOVEXEventLogger.LogTargets.SERVER_EVENT_LOG, _
                    "frmMain Created")
            End If
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, _
                    clsQUAVOVEXEventLogger.LogTargets.SERVER_EVENT_LOG, _
                    "R320 Server version: " & VERSION & ", November 17, 2022")
            End If
            ' Raised to ERR after the two startup INFO messages, so later INFO events are dropped
            ' by the logger's filter.
            EvLogger.FilterLevel = clsQUAVOVEXEventLogger.LogType.ERR

            'instantiate the control bus and the controller
            If objControlBus IsNot Nothing Then
                objControlBus.Dispose()
                objControlBus = Nothing
            End If

            ' Mutex shared through a global and used to guard configuration access.
            goCfgMutex = New Mutex() ' 08 Aug 2018 - new configuration access Mutex 
            objUnitLED = New clsUnitLED() 'Class to manage the interface to the SBC chip that controls the Unit Alphanumeric
            ' Ports come from ComPorts.txt or the defaults above. Active\ is passed as the working
            ' directory for the bus.
            objControlBus = New clsB310ControlBus(BUSPORT, 38400, WRITEDRIVE & "Active\", "", False, DLPORT)  'Create the controller object
            ' Backdated one minute, so code that compares against this time sees an update as
            ' already due.
            dLastTotalUpdate = DateAdd(DateInterval.Minute, -1, Now)
            ' Gives the new bus a second before its Controller is read.
            Thread.Sleep(1000)

            If objControlBus IsNot Nothing Then
                objController = objControlBus.Controller
                objController.SWVersion = VERSION
                objController.PowerUpDate = Date.Now

                gCtrlCfg = objController.CtrlConfig
                gFactDef = objController.FactoryDefaults
                'Populate the local array of loops and sensors
                For iLoop As Integer = 0 To 31
                    ' Caches all 32 controller loops in goLoops. The OPC registration and the data
                    ' logger read this array.
                    goLoops(iLoop) = objController.Loops(iLoop)
                Next
                'Copy the default controller config file into the active configuration directory
                'if it doesn't exist there yet
                gsDefFile = DrivePath("C:\") & "NBSCTL\Locked\BF315CTRLCONFIG.DEF"
                ' Dir returns the file name only when the file exists. Both sides are upper-cased,
                ' so only a missing file triggers the copy of the locked default and sets
                ' DefaultStart.
                If UCase(Dir(WRITEDRIVE & "Active\CtrlConfig.Cfg")) <> UCase("CtrlConfig.Cfg") Then
                    DefaultStart = True
                    Dim objXmlCfg As New clsXmlConfig("")
                    objXmlCfg.CfgFileCopy(gsDefFile, WRITEDRIVE & "Active\CtrlConfig.Cfg")
                End If

                'Use the config in the active directory to set the unit factory defaults and to set which plugs are loops and 
                'which degas
                ReadXMLConfigFile(WRITEDRIVE & "Active\CtrlConfig.Cfg")

                'Get the EWF overlay size if present
                objController.EWFVolSize = GetEwfOverlaySize()

            Else
                Me.Close()
                Exit Sub
            End If

            'Write the config file to active
            Dim objconfig As clsXmlConfig = New clsXmlConfig(WRITEDRIVE & "Active\CtrlConfig.Cfg")
            ' Rewrites the active config from the values just loaded, so the file on disk matches
            ' the running controller.
            objconfig.WriteConfig()

            'Initialize the remoting communication channel so the OPC additions will work
            'If the reg failed then go ahead and create a new provider.  This will allow the unit to
            ' begin working
            If Registered = False Then
                ' The provider and all its items must exist before the remoting channel exposes
                ' clsOPCConnection. Registered stays False if channel setup throws.
                CreateOPCProvider()
                Registered = InitializeRemoteChannel()
            End If

            'Allow the controller to actively write out to serial ports
            objController.PauseControlThread = False
            ' After unpausing, the control thread gets five seconds to start talking on the serial
            ' ports before the data logger starts sampling goLoops.
            Thread.Sleep(5000)
            gobjLogger = New clsDataLogger(goLoops, False)
            Try
                ' DatalogSampleRate from the config sets the sampling interval. A non-numeric
                ' value falls back to 30, and a lookup exception leaves the logger's own default
                ' in place.
                Dim CfgVal As String = gCtrlCfg.Item("DatalogSampleRate")
                If IsNumeric(CfgVal) = True Then
                    gobjLogger.LogInterval = CType(CfgVal, Integer)
                Else
                    gobjLogger.LogInterval = 30   '30 seconds is default sample rate
                End If
            Catch ex As Exception
            End Try

            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, _
                    clsQUAVOVEXEventLogger.LogTargets.SERVER_EVENT_LOG, _
                    "frmMain Controls Setup")
            End If

            ' TestIISSystem sleeps for minutes, so it runs on its own thread to keep the
            ' constructor and UI from blocking.
            objIISInit = New Thread(AddressOf Me.TestIISSystem)
            objIISInit.Start()

        Catch ex As Exception
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, _
                    clsQUAVOVEXEventLogger.LogTargets.SERVER_EVENT_LOG, _
                    ex.Message & ex.StackTrace)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only for the two exact user and password pairs below. Every other combination
    ''' is rejected.
    ''' </summary>
    Private Function verifyPassword(ByVal user As String, ByVal pw As String) As Boolean
        If user = "ATSUser" And pw = "<ATS_PASSWORD>" Then
            Return True
        ElseIf user = "OPCClient" And pw = "<OPC_CLIENT_PASSWORD>" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Exposes clsOPCConnection on TCP port 4788 as a single shared instance for all remote
    ''' clients. Any exception during channel creation or registration returns False instead of
    ''' propagating.
    ''' </summary>
    Private Function InitializeRemoteChannel() As Boolean

        Try
            Channel = New TcpChannel(4788)
            ChannelServices.RegisterChannel(Channel, False)
            RemotingConfiguration.RegisterWellKnownServiceType(GetType(clsOPCConnection), _
                                                                "BF315OPCProvider", _
                                                                WellKnownObjectMode.Singleton)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the OPC namespace under the "BF315" prefix: unit-wide items, then 15 hardware
    ''' modules, 32 loops and the extra TMFC block. Nothing is registered unless both the controller
    ''' and the provider exist. Every item shares the single DevIF interface, which resolves reads
    ''' and writes by the numeric handle.
    ''' </summary>
    Private Sub CreateOPCProvider()

        Dim sCtrlr As String = "BF315"
        OPCConn = New clsOPCConnection()   ' 06 May 2018 - new OPC service
        OPCSvr = OPCConn.Provider          ' 06 May 2018 - new OPC service

        ' Handles in this method are multiples of 256 with a zero low byte. Per-loop and
        ' per-module handles elsewhere put their index in that low byte, so the ranges do not
        ' overlap.
        If Not objController Is Nothing And Not OPCSvr Is Nothing Then
            If DevIF Is Nothing Then
                DevIF = New clsGenericOPCInterface()  ' 06 May 2018 - rename class
            End If

            OPCSvr.AddItem(sCtrlr & ".SoftwareVersion", &H1500, OPCAccess.READABLE, DevIF)
            OPCSvr.AddItem(sCtrlr & ".ClientSWVersion", &HCD00, OPCAccess.READABLE, DevIF)
            OPCSvr.AddItem(sCtrlr & ".UnitNumber", &H1700, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddItem(sCtrlr & ".IPAddress", &H7800, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddItem(sCtrlr & ".ServerDateTime", &H7900, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddDataArry(sCtrlr & ".DLogReadInterval", &H5100, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddDataArry(sCtrlr & ".DLogReadStart", &H4E00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddDataArry(sCtrlr & ".DLogReadEnd", &H4F00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddItem(sCtrlr & ".DLogSampleRate", &H5000, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddItem(sCtrlr & ".ConfigFile", &H1800, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddItem(sCtrlr & ".AlarmLog", &H1900, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".UnitType", &H5200, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".VesselSize", &H5400, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".ReactorMode", &H5300, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".ActiveRecipeFile", &H7100, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".SaveRecipeFile", &H7200, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".RecipeList", &H7300, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".StoredRecipeFile", &H7400, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".GasMixMode", &H5500, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".GasMixPeriod", &H6800, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".GasOvlyMixPeriod", &H6900, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".MaxMixFlow", &H5700, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".MinMixFlow", &H5800, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".MaxOvlyFlow", &HA000, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".MinOvlyFlow", &HA100, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".OverlayMix", &H5900, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".OverlayTMFC", &H5A00, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".GasMixCycleTime", &H5B00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".GasMixOffTime", &H5C00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".TMFCType", &H5D00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".TMFCRange", &H6A00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".OvlyRange", &H6B00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".TMFC1SerialNum", &H6C00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".TMFC2SerialNum", &H6D00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".TMFC3SerialNum", &H6E00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".TMFC4SerialNum", &H6F00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".OvlySerialNum", &H7000, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".OITLocked", &H5E00, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".ScaleOption", &H5F00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".ExhaustHtrOn", &H6000, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AuxpHModule", &H6100, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".RedoxMode", &H6200, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".OptopHSampleRate", &H6300, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".NumTMFCs", &H6400, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".SpargeConfig", &H9C00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".VesselType", &H6500, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".DriveType", &H6600, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".DriveMotor", &H9B00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".TempControl", &H6700, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Reboot", &H5600, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".OvlyMixMode", &H7500, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".EFTStartTime", &H7600, OPCAccess.READABLE, DevIF)
            OPCSvr.AddItem(sCtrlr & ".EFT", &H7A00, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".RunBatch", &H7700, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".EMailServer", &H7B00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".EMailUser", &H7C00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".EMailPassword", &H7D00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".EMailSender", &H8000, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".EMailToList", &H8100, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".SMSToList", &H8200, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".EMailSecureLogon", &H7F00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".EMailServerPort", &H7E00, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".Level1", &H8300, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level1AlarmMode", &H8600, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level1ShutDnMask", &H8900, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level1Audible", &H8F00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level1Notify", &HA800, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level1AckAlarm", &H8C00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level1Sensitivity", &H9D00, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".Level2", &H8400, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level2AlarmMode", &H8700, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level2ShutDnMask", &H8A00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level2Audible", &H9000, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level2Notify", &HA900, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level2AckAlarm", &H8D00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level2Sensitivity", &H9E00, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".Level3", &H8500, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level3AlarmMode", &H8800, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level3ShutDnMask", &H8B00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level3Audible", &H9100, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level3Notify", &HAA00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level3AckAlarm", &H8E00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".Level3Sensitivity", &H9F00, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".PurgeAlarmLog", &H9200, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".UserSerialPorts", &HA200, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".ClientConnList", &HA300, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".RefreshConnection", &HA400, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".HeaterHighLimit", &HA500, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".HeaterLowLimit", &HA600, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".HeaterLowReset", &HA700, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".TrendConfig", &HAB00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".UnitRunTime", &HAD00, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".EWFOvlyStatus", &H4B00, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".AutoCal100Mode", &HAF00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalZeroMode", &HAE00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalLpNum", &HB300, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalState", &HB100, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalFactor", &HB000, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalPolMins", &HB200, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalAgitSP", &HC500, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalFlowSP", &HC600, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalTempSP", &HC700, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalPhaseTime", &HCE00, OPCAccess.READABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".AutoCalSubState", &HCF00, OPCAccess.READABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".UnitPMTime", &HC800, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".UserPMTime1", &HC900, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".UserPMTime2", &HCA00, OPCAccess.READWRITEABLE, DevIF)
            OPCSvr.AddCfgItem(sCtrlr & ".EnablePMNotify", &HCB00, OPCAccess.READWRITEABLE, DevIF)

            OPCSvr.AddCfgItem(sCtrlr & ".UnitFactDefault", &HD100, OPCAccess.READWRITEABLE, DevIF)
            ' Cleared right after the item is registered, so a leftover value cannot make
            ' Timer1_Tick start a factory reset. Only an OPC write of UFD_ENABLED triggers one.
            objController.UnitFactDefault = UFDState.UFD_NONE 'Make sure this is set to the default state

            ' Modules 0 to 14 are exposed as HdwMod1 to HdwMod15.
            For HdwMod As Integer = 0 To 14
                AddHdwModOPCItems(sCtrlr, HdwMod)
            Next
            For iLoop As Integer = 0 To 31
                AddLoopOPCItems(sCtrlr, iLoop)
            Next

            AddNewTMFCItems(sCtrlr)
        End If
    End Sub

    ''' <summary>
    ''' Registers every OPC item for one loop, named LoopN with N = iLoop + 1. Each handle is a base
    ''' plus iLoop, and iLoop stays below 32, so for example Loop3.PV gets 256 + 2 = 258. Loops
    ''' missing from goLoops are skipped.
    ''' </summary>
    Private Sub AddLoopOPCItems(ByVal Ctrlr As String, ByVal iLoop As Integer)
        Dim iHnd As Long
        Dim sLp As String

        If DevIF Is Nothing Then
            DevIF = New clsGenericOPCInterface()  ' 06 May 2018 - rename class
        End If

        If Not OPCSvr Is Nothing AndAlso Not goLoops(iLoop) Is Nothing Then
            sLp = Ctrlr & ".Loop" & CStr(iLoop + 1)

            'Create the individual loop items
            iHnd = 1536 + iLoop
            OPCSvr.AddItem(sLp & ".Name", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 256 + iLoop
            OPCSvr.AddItem(sLp & ".PV", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 512 + iLoop
            OPCSvr.AddItem(sLp & ".SP", iHnd, OPCAccess.READWRITEABLE, DevIF)
            iHnd = 768 + iLoop
            OPCSvr.AddItem(sLp & ".OU", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 1024 + iLoop
            OPCSvr.AddItem(sLp & ".Mode", iHnd, OPCAccess.READWRITEABLE, DevIF)
            iHnd = 1280 + iLoop
            OPCSvr.AddItem(sLp & ".Units", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 1792 + iLoop
            OPCSvr.AddItem(sLp & ".RawInput", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 2048 + iLoop
            OPCSvr.AddItem(sLp & ".TotalFlow", iHnd, OPCAccess.READWRITEABLE, DevIF)

            iHnd = 2304 + iLoop
            OPCSvr.AddItem(sLp & ".AlarmStatus", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 2560 + iLoop
            OPCSvr.AddItem(sLp & ".AckAlarm", iHnd, OPCAccess.READWRITEABLE, DevIF)

            iHnd = 2816 + iLoop
            OPCSvr.AddItem(sLp & ".AliasName", iHnd, OPCAccess.READWRITEABLE, DevIF)
            iHnd = 3072 + iLoop
            OPCSvr.AddItem(sLp & ".LoopType", iHnd, OPCAccess.READWRITEABLE, DevIF)

            iHnd = 3328 + iLoop
            OPCSvr.AddItem(sLp & ".PVSlope", iHnd, OPCAccess.READABLE, DevIF)

            ' SCADA 320 additions
            iHnd = &HCC00 + iLoop
            OPCSvr.AddItem(sLp & ".SerialDriverStatus", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = &HD000 + iLoop
            OPCSvr.AddItem(sLp & ".Health", iHnd, OPCAccess.READABLE, DevIF)

            Try
                ' Config handles are (key handle + 300) * 256 + iLoop. A key with handle 5 on loop
                ' index 2 gives 305 * 256 + 2 = 78082, which stays above the fixed loop bases. An
                ' exception while enumerating stops adding further keys but keeps the items that
                ' follow.
                For Each sKey As String In goLoops(iLoop).LoopConfig.Keys
                    iHnd = goLoops(iLoop).LoopConfig.Handle(sKey) + 300
                    iHnd = iHnd * 256 + iLoop
                    OPCSvr.AddCfgItem(sLp & ".LpConfig." & sKey, iHnd, OPCAccess.READWRITEABLE, DevIF)
                Next
            Catch ex As Exception
            End Try

            'Add the Factory defaults for Kp, Ki, and Kd here
            iHnd = 3584 + iLoop
            OPCSvr.AddCfgItem(sLp & ".LpConfig.FactoryPGain", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 3840 + iLoop
            OPCSvr.AddCfgItem(sLp & ".LpConfig.FactoryIGain", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 4096 + iLoop
            OPCSvr.AddCfgItem(sLp & ".LpConfig.FactoryDGain", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 4352 + iLoop
            OPCSvr.AddCfgItem(sLp & ".LpConfig.FactoryNormConst", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 4608 + iLoop
            OPCSvr.AddCfgItem(sLp & ".LpConfig.FactoryDeadBand", iHnd, OPCAccess.READABLE, DevIF)
            'Add a factory setpoint range limit on the SP.
            'These values set a boundary for SP values that will generate an "SP Outside Factory Range" alarm
            iHnd = 4864 + iLoop
            OPCSvr.AddCfgItem(sLp & ".LpConfig.FactorySPLowLimit", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 5120 + iLoop
            OPCSvr.AddCfgItem(sLp & ".LpConfig.FactorySPHighLimit", iHnd, OPCAccess.READABLE, DevIF)

            ' The data log arrays use bases 256000 and 256256, so PVDataLog and SPDataLog for the
            ' same loop are 256 apart.
            iHnd = 256000 + iLoop
            OPCSvr.AddDataArry(sLp & ".PVDataLog", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 256256 + iLoop
            OPCSvr.AddDataArry(sLp & ".SPDataLog", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 44032 + iLoop
            OPCSvr.AddDataArry(sLp & ".ResetFactoryDefaults", iHnd, OPCAccess.READWRITEABLE, DevIF)
        End If
    End Sub

    ''' <summary>
    ''' Registers items for one hardware module as HdwModN, where N = ModIndex + 1. Handles add
    ''' ModIndex to a per-item base. Index 1 gets four ISM sensors, index 8 one optical sensor, and
    ''' index 9 four pH sensors with 15 calibration parameters each.
    ''' </summary>
    Private Sub AddHdwModOPCItems(ByVal Ctrlr As String, ByVal ModIndex As Integer)
        Dim iHnd As Long
        Dim sPre As String

        If DevIF Is Nothing Then
            DevIF = New clsGenericOPCInterface()  ' 06 May 2018 - rename class
        End If

        If Not OPCSvr Is Nothing Then
            sPre = Ctrlr & ".HdwMod" & CStr(ModIndex + 1)
            iHnd = 6656 + ModIndex
            OPCSvr.AddItem(sPre & ".Name", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 7424 + ModIndex
            OPCSvr.AddItem(sPre & ".Info", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 7680 + ModIndex
            OPCSvr.AddItem(sPre & ".Type", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 7936 + ModIndex
            OPCSvr.AddItem(sPre & ".Active", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 8192 + ModIndex
            OPCSvr.AddItem(sPre & ".GoodCount", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 8448 + ModIndex
            OPCSvr.AddItem(sPre & ".ErrCount", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 6912 + ModIndex
            OPCSvr.AddItem(sPre & ".ISMProbeInfo", iHnd, OPCAccess.READABLE, DevIF)
            ' This handle alone adds 16 on top of ModIndex, so module 0 maps to 7184.
            iHnd = 7168 + ModIndex + 16
            OPCSvr.AddItem(sPre & ".ISMProbeCalArray", iHnd, OPCAccess.READWRITEABLE, DevIF)
            iHnd = 17152 + ModIndex
            OPCSvr.AddItem(sPre & ".TMFCModelNumber", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 17408 + ModIndex
            OPCSvr.AddItem(sPre & ".TMFCDeviceID", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 17664 + ModIndex
            OPCSvr.AddItem(sPre & ".TMFCTurndownRatio", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 17920 + ModIndex
            OPCSvr.AddItem(sPre & ".TMFCCalPressure", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 18176 + ModIndex
            OPCSvr.AddItem(sPre & ".PresensCalData", iHnd, OPCAccess.READWRITEABLE, DevIF)

            'Start adding the Module data items
            For i = 0 To 15
                ' Device i uses the block 35 + i. Dev1 on module 2 is 256 * 35 + 2 = 8962, and
                ' Dev16 reaches block 50. The override items use blocks 51 to 66, so the two sets
                ' never overlap.
                iHnd = 256 * (35 + i) + ModIndex
                OPCSvr.AddItem(sPre & ".OutPct.Dev" & CStr(i + 1), iHnd, OPCAccess.READABLE, DevIF)
                iHnd = 256 * (51 + i) + ModIndex
                OPCSvr.AddItem(sPre & ".OutOvr.Dev" & CStr(i + 1), iHnd, OPCAccess.READWRITEABLE, DevIF)
            Next

            'Start adding the sensor calibration data
            For i = 0 To 7
                ' The raw inputs of eight devices use blocks 147 to 154.
                iHnd = 256 * (147 + i) + ModIndex
                OPCSvr.AddItem(sPre & ".RawInp.Dev" & CStr(i + 1), iHnd, OPCAccess.READABLE, DevIF)
            Next

            iHnd = 8704 + ModIndex
            OPCSvr.AddItem(sPre & ".TMFCAsgn", iHnd, OPCAccess.READWRITEABLE, DevIF)

            If ModIndex = 1 Then 'This is the ISM module - Add the items for the 4 ISM sensors here
                For Sensor As Integer = 0 To 3
                    ' Each sensor adds Sensor * 64 to the module index. On module 1, sensor 3's
                    ' CalDate is 46080 + 1 + 128 = 46209, so the low byte still separates the
                    ' sensors.
                    iHnd = 46080 + ModIndex + Sensor * 64
                    OPCSvr.AddItem(sPre & ".Sensor" & CStr(Sensor + 1) & "CalDate", iHnd, OPCAccess.READWRITEABLE, DevIF)
                    For CalParam As Integer = 0 To 7
                        ' Calibration parameters occupy blocks 181 and up; 181 + 7 = 188 is the
                        ' last one used here.
                        iHnd = 256 * (181 + CalParam) + ModIndex + Sensor * 64
                        OPCSvr.AddItem(sPre & ".Sensor" & CStr(Sensor + 1) & "CalParam" & CStr(CalParam), iHnd, OPCAccess.READWRITEABLE, DevIF)
                    Next
                    iHnd = 50176 + ModIndex + Sensor * 64
                    OPCSvr.AddItem(sPre & ".Sensor" & CStr(Sensor + 1) & "CalCommit", iHnd, OPCAccess.READWRITEABLE, DevIF)
                    iHnd = 19456 + ModIndex + Sensor * 64
                    OPCSvr.AddItem(sPre & ".Sensor" & CStr(Sensor + 1) & "CalStart", iHnd, OPCAccess.READWRITEABLE, DevIF)
                Next
            ElseIf ModIndex = 8 Then 'Add the items for the OPT Module
                For CalParam As Integer = 0 To 7
                    iHnd = 256 * (181 + CalParam) + ModIndex
                    OPCSvr.AddItem(sPre & ".Sensor1CalParam" & CStr(CalParam), iHnd, OPCAccess.READWRITEABLE, DevIF)
                Next
                iHnd = 50176 + ModIndex
                OPCSvr.AddItem(sPre & ".Sensor1CalCommit", iHnd, OPCAccess.READWRITEABLE, DevIF)
                iHnd = 19456 + ModIndex
                OPCSvr.AddItem(sPre & ".Sensor1CalStart", iHnd, OPCAccess.READWRITEABLE, DevIF)
            ElseIf ModIndex = 9 Then 'Add the items for the PH Module
                For Sensor As Integer = 0 To 3
                    iHnd = 46080 + ModIndex + Sensor * 64
                    OPCSvr.AddItem(sPre & ".Sensor" & CStr(Sensor + 1) & "CalDate", iHnd, OPCAccess.READWRITEABLE, DevIF)
                    For CalParam As Integer = 0 To 14
                        ' The pH module uses 15 parameters, blocks 181 to 195. Module 9 plus
                        ' Sensor * 64 stays under 256, so the low byte keeps the sensors apart.
                        iHnd = 256 * (181 + CalParam) + ModIndex + Sensor * 64
                        OPCSvr.AddItem(sPre & ".Sensor" & CStr(Sensor + 1) & "CalParam" & CStr(CalParam), iHnd, OPCAccess.READWRITEABLE, DevIF)
                    Next
                    iHnd = 50176 + ModIndex + Sensor * 64
                    OPCSvr.AddItem(sPre & ".Sensor" & CStr(Sensor + 1) & "CalCommit", iHnd, OPCAccess.READWRITEABLE, DevIF)
                    iHnd = 19456 + ModIndex + Sensor * 64
                    OPCSvr.AddItem(sPre & ".Sensor" & CStr(Sensor + 1) & "CalStart", iHnd, OPCAccess.READWRITEABLE, DevIF)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers a NewTMFC group with the same handle bases as a hardware module, using index 31.
    ''' The modules registered above only use 0 to 14, so these handles do not collide.
    ''' </summary>
    Private Sub AddNewTMFCItems(ByVal Ctrlr As String)
        'If the new TMFC is installed but the old TMFCs (156) are
        ' still present in the Hardware then the OPC properties to handle the new TMFC
        ' will be on the 'arbitrary' module index 31
        Dim iHnd As Long
        Dim sPre As String
        Dim ModIndex As Integer = 31

        If DevIF Is Nothing Then
            DevIF = New clsGenericOPCInterface()  ' 06 May 2018 - rename class
        End If

        If Not OPCSvr Is Nothing Then
            sPre = Ctrlr & ".NewTMFC"
            iHnd = 6656 + ModIndex
            OPCSvr.AddItem(sPre & ".Name", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 7424 + ModIndex
            OPCSvr.AddItem(sPre & ".Info", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 7680 + ModIndex
            OPCSvr.AddItem(sPre & ".Type", iHnd, OPCAccess.READABLE, DevIF)
            iHnd = 7936 + ModIndex
            OPCSvr.AddItem(sPre & ".Active", iHnd, OPCAccess.READABLE, DevIF)

            iHnd = 8704 + ModIndex
            OPCSvr.AddItem(sPre & ".TMFCAsgn", iHnd, OPCAccess.READWRITEABLE, DevIF)
        End If

    End Sub

    ''' <summary>
    ''' Unregisters one loop by name under the same "BF315.LoopN" prefix AddLoopOPCItems used. Only
    ''' the eight core items and the per-key LpConfig items are removed here. A missing loop or
    ''' provider leaves the provider untouched.
    ''' </summary>
    Public Sub RemoveLoopOPCItems(ByVal iLoop As Integer)
        Dim sLp As String
        Dim sCtrlr As String

        If Not OPCSvr Is Nothing Then
            sCtrlr = "BF315"

            If Not goLoops(iLoop) Is Nothing Then
                sLp = sCtrlr & ".Loop" & CStr(iLoop + 1)
                OPCSvr.RemoveItem(sLp & ".Name")
                OPCSvr.RemoveItem(sLp & ".PV")
                OPCSvr.RemoveItem(sLp & ".SP")
                OPCSvr.RemoveItem(sLp & ".OU")
                OPCSvr.RemoveItem(sLp & ".Mode")
                OPCSvr.RemoveItem(sLp & ".Units")
                OPCSvr.RemoveItem(sLp & ".RawInput")
                OPCSvr.RemoveItem(sLp & ".TotalFlow")

                For Each sKey As String In goLoops(iLoop).LoopConfig.Keys
                    OPCSvr.RemoveCfgItem(sLp & ".LpConfig." & sKey)
                Next
            Else
                Exit Sub
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts the reboot on a new thread, so the caller (an OPC write or TestIISSystem) returns
    ''' before the one- and two-second pauses and the file flushes begin.
    ''' </summary>
    Public Sub RebootSBC()
        Dim tRun As System.Threading.Thread = New System.Threading.Thread(AddressOf RebootComputer)
        rbtCount += 1
        tRun.Start()
    End Sub

    ''' <summary>
    ''' Shutdown order: wait, dispose the OPC connection, flush the SVRUPDATE tree, call DisableEWF,
    ''' then enable the shutdown privilege on this process's token and force a reboot. If any
    ''' privilege step fails, the method returns without rebooting.
    ''' </summary>
    Public Sub RebootComputer()
        'This is called when the server is trying to reboot the SBC  - get here from the options dialogs

        System.Threading.Thread.Sleep(1000)
        'This should kill the OPC server process running as a service
        If Not OPCConn Is Nothing Then
            OPCConn.Dispose()
        End If
        System.Threading.Thread.Sleep(2000)

        ' The path must end in a backslash, because FlushFilesRecursive strips this prefix and
        ' appends file names to it.
        Me.FlushFilesRecursive(WRITEDRIVE & "SVRUPDATE\")
        DisableEWF()

        'Get the pseudohandle for this process.  It should always be -1 but according to MS we should use this method to be safe
        Dim CurrProcessHandle As Integer = GetCurrentProcess()
        'Request process access rights to shutdown the system.  There is no way to get a system handle once it's been shutdown
        Dim hToken As Integer
        ' The token must be opened with adjust-privileges rights before the shutdown privilege can
        ' be enabled on it.
        If Not OpenProcessToken(CurrProcessHandle, TOKEN_QUERY Or TOKEN_ADJUST_PRIVILEGES, hToken) Then
            'Failed to request token adjust privileges rights
            CloseHandle(CurrProcessHandle)
            Exit Sub
        End If

        'Get the LUID for shutdown privilege
        Dim tkp As TOKEN_PRIVILEGES
        Dim tLuid As LUID
        'Attempt to get the LUID value for the Shutdown privilege
        If Not LookupPrivilegeValue("", "SeShutdownPrivilege", tLuid) Then
            'Failed to GET the LUID
            CloseHandle(hToken)
            CloseHandle(CurrProcessHandle)
            Exit Sub
        End If

        'Prepare the structure for the adjust syscall
        tkp.PrivilegeCount = 1
        ' Exactly one privilege, the shutdown LUID, is turned on in the structure passed to
        ' AdjustTokenPrivileges.
        tkp.theLuid = tLuid
        tkp.Attributes = SE_PRIVILEGE_ENABLED

        'Request Adjust privilege for shutdown
        If Not AdjustTokenPrivileges(hToken, 0, tkp, 0, 0, 0) Then
            'Failed to adjust privileges
            CloseHandle(hToken)
            CloseHandle(CurrProcessHandle)
            Exit Sub
        Else
            'Shutdown the system at last! (reboot, forced)
            ExitWindowsEx(EWX_REBOOT Or EWX_FORCE, 0)
        End If


    End Sub

    ''' <summary>
    ''' Depth-first: flushes the files at this level first, then recurses into each subdirectory
    ''' with a trailing backslash added. GetFiles returns full paths, so cutting off sSourcePath and
    ''' re-prefixing it rebuilds the same full path. This only works if sSourcePath already ends in
    ''' "\".
    ''' </summary>
    Private Sub FlushFilesRecursive(ByVal sSourcePath As String)
        Dim sFileNames() As String
        Dim sFileName As String
        Dim ifiles As Integer
        Dim sDirnames() As String

        'This sub recursively flushes all of the files in the specified directory tree

        'First, flush all of the files at the current level
        sFileNames = System.IO.Directory.GetFiles(sSourcePath)

        If sFileNames.GetLength(0) > 0 Then
            For ifiles = 0 To sFileNames.GetUpperBound(0)
                sFileName = Strings.Right(sFileNames(ifiles), Len(sFileNames(ifiles)) - Len(sSourcePath))
                FlushFileToDisk(sSourcePath & sFileName)
            Next
        End If

        'Recursive call to this sub for each of the sub directories
        sDirnames = System.IO.Directory.GetDirectories(sSourcePath)
        If sDirnames.GetLength(0) > 0 Then
            For ifiles = 0 To sDirnames.GetUpperBound(0)
                Me.FlushFilesRecursive(sDirnames(ifiles) & "\")
            Next
        End If

    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Stops the ticks first, so Timer1_Tick cannot touch the controller while Closing disposes
        ' it.
        Timer1.Enabled = False
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put this form in the lower right of the display
        Try

            ' The screen working area excludes the taskbar, so the form sits just above it in the
            ' bottom-right corner.
            Me.Top = My.Computer.Screen.WorkingArea.Height - Me.Height
            Me.Left = My.Computer.Screen.WorkingArea.Width - Me.Width

            ' The timer starts only after the constructor has finished, because every tick
            ' dereferences objController, OPCSvr and objUnitLED.
            Timer1.Enabled = True
        Catch ex As Exception
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, _
                    clsQUAVOVEXEventLogger.LogTargets.SERVER_EVENT_LOG, _
                    ex.Message & ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the data logger before the control bus so no sampling runs against a disposed bus.
    ''' Then the global controller and the cached loops are cleared, and End terminates the whole
    ''' process, including any background threads.
    ''' </summary>
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing

        Try
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, _
                    clsQUAVOVEXEventLogger.LogTargets.SERVER_EVENT_LOG, _
                    "frmMain Closing")
            End If

            If gobjLogger IsNot Nothing Then
                gobjLogger.Dispose()
                gobjLogger = Nothing
            End If

            If objControlBus IsNot Nothing Then
                objControlBus.Dispose()
                objControlBus = Nothing
                objController = Nothing

                For iLoop As Integer = 0 To 31
                    goLoops(iLoop) = Nothing
                Next
            End If
        Catch ex As Exception
            If EvLogger IsNot Nothing Then
                EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, _
                    clsQUAVOVEXEventLogger.LogTargets.SERVER_EVENT_LOG, _
                    ex.Message & ex.StackTrace)
            End If
        End Try
        End
    End Sub

    ''' <summary>
    ''' Every periodic job runs off miTimerTickCount. Every 12 ticks: factory-reset check, flow and
    ''' on-time totalizing, deferred config write. Every 300 ticks: a test-data row, the LED and the
    ''' IP error check. Every 6000 ticks: save the data file and refresh the overlay size. Every 200
    ''' ticks: config-changed notice.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim TotVal As Double
        ' A pending factory reset is checked only on these 12-tick passes, so it can wait up to 11
        ' ticks after the OPC write.
        If miTimerTickCount Mod 12 = 0 Then
            If objController.UnitFactDefault = UFDState.UFD_ENABLED Then
                DeleteUnitConfigurationFiles()
            End If

            If Not mdLastTotTime = CType("1/1/2000", Date) Then
                Dim dNow As Date = Date.Now()

                ' Ticks are 100 ns units, so dividing by 10,000,000 gives seconds. For example,
                ' 60,000,000 ticks becomes 6 seconds of elapsed time applied to each totalizer.
                Dim flElapsedTicks As Single = dNow.Ticks - mdLastTotTime.Ticks

                Dim flElapsedSecs As Single
                flElapsedSecs = flElapsedTicks / 10000000 'convert to timespan in seconds
                mdLastTotTime = Date.Now
                For iLoop As Integer = 0 To 31
                    If objController.Loops(iLoop).Active Then
                        Dim flSpan As Double
                        ' Loops without a sensor input are totalized from their output. Gas and
                        ' overlay outputs are turned into a fraction, for example 50 % becomes
                        ' 0.5, and multiplied by the matching flow loop's value divided by 60.
                        ' Other types use their calibrated pump flow rate directly.
                        If objController.Loops(iLoop).InputType = clsB310Loop.InType.IT_NONE Then
                            TotVal = objController.Loops(iLoop).OutPercent
                            If objController.Loops(iLoop).LoopType = clsB310Loop.LpType.LT_GAS Then
                                TotVal /= 100.0!
                                flSpan = objController.Loops(clsB310Loop.LoopNumber.GASFLOW).CurrValue / 60
                            ElseIf objController.Loops(iLoop).LoopType = clsB310Loop.LpType.LT_GASOVLY Then
                                TotVal /= 100.0!
                                flSpan = objController.Loops(clsB310Loop.LoopNumber.OVLYFLOW).CurrValue / 60
                            Else
                                flSpan = objController.Loops(iLoop).PumpCalFlowRate
                            End If
                            If objController.Loops(iLoop).LoopType = clsB310Loop.LpType.LT_VSPUMP Then
                                ' 08 Jul 2021 - fixing total flow calculation for gas batch
                                Dim OnModeScale As Single = objController.Loops(iLoop).OnModeScale
                                Dim CalSpanGain As Single = objController.Loops(iLoop).CalSpanGain
                                Dim CalibrationMode As Integer = objController.Loops(iLoop).CalibrationMode
                                Dim PumpCalFlowRate As Single = CSng(objController.Loops(iLoop).PumpCalFlowRate)
                                ' In CAL_100 mode, or with no pump calibration, the plain rate ×
                                ' output × time rule is used.
                                If CalibrationMode = CALMODE.CAL_100 Or PumpCalFlowRate = 0 Then
                                    ' a different way of doing batch that does not yet exist
                                    objController.Loops(iLoop).PumpTotalFlowRate += (flSpan * TotVal * flElapsedSecs)
                                ElseIf OnModeScale > 0 And TotVal <= OnModeScale Then
                                    ' At or below OnModeScale, flow scales linearly from the
                                    ' calibrated gain. With OnModeScale 20, output 10 and 6 s
                                    ' elapsed, 10 × gain × 6 / 20 = 3 × gain is added.
                                    objController.Loops(iLoop).PumpTotalFlowRate += (TotVal * CalSpanGain * flElapsedSecs / OnModeScale)
                                Else ' TotVal > OnModeScale
                                    ' run at full flow and at output adjusted flow for partial hold time
                                    objController.Loops(iLoop).PumpTotalFlowRate += ((TotVal - OnModeScale) / (100.0 - OnModeScale) * (flSpan * 100.0 * flElapsedSecs - CalSpanGain * flElapsedSecs) + CalSpanGain * flElapsedSecs)
                                End If
                            Else
                                objController.Loops(iLoop).PumpTotalFlowRate += (flSpan * TotVal * flElapsedSecs)
                            End If
                        ElseIf iLoop >= 13 And iLoop <= 18 Then
                            TotVal = objController.Loops(iLoop).CurrValue / 60.0
                            objController.Loops(iLoop).PumpTotalFlowRate += (TotVal * flElapsedSecs)
                        End If
                        ' Each on-time counter grows only while its enable flag is set, the loop
                        ' is not CM_OFF and its setpoint is nonzero.
                        If objController.Loops(iLoop).LoopOnTime1Enable = True Then
                            If objController.Loops(iLoop).ControlMode <> clsB310Loop.ContMode.CM_OFF And objController.Loops(iLoop).SetPoint <> 0 Then
                                objController.Loops(iLoop).LoopOnTime1 += flElapsedSecs
                            End If
                        End If
                        If objController.Loops(iLoop).LoopOnTime2Enable = True Then
                            If objController.Loops(iLoop).ControlMode <> clsB310Loop.ContMode.CM_OFF And objController.Loops(iLoop).SetPoint <> 0 Then
                                objController.Loops(iLoop).LoopOnTime2 += flElapsedSecs
                            End If
                        End If
                    End If
                Next
            Else
                mdLastTotTime = Date.Now
            End If


            ' Counts down the delay set by RequestCfgWrite, writing CtrlConfig.Cfg once when the
            ' count reaches zero.
            If miCfgChangeCount > 0 Then
                miCfgChangeCount -= 1
                If miCfgChangeCount = 0 Then
                    Dim objconfig As clsXmlConfig = New clsXmlConfig(WRITEDRIVE & "Active\CtrlConfig.Cfg")
                    objconfig.WriteConfig()
                End If
            End If
        End If

        miTimerTickCount += 1
        ' Wraps the counter and schedules a config write on the next 12-tick pass, which comes
        ' immediately because 0 Mod 12 is 0.
        If miTimerTickCount >= 36000 Then
            miTimerTickCount = 0
            miCfgChangeCount = 1
        End If

        If miTimerTickCount Mod 300 = 0 Then 'Update the LCD
            ' Buffers one CSV row in TestData and refreshes the unit number on the LED display
            ' with its decimal point off.
            WriteTestData()
            objUnitLED.UnitNum = objController.UnitNumber
            objUnitLED.DecPtOn = False
        End If

        If miTimerTickCount Mod 6000 = 0 Then 'Write the test data to the data file
            ' At 300-tick rows and 6000-tick saves, about 20 buffered rows go to the file per
            ' save. The buffer is then cleared so rows are not written twice.
            WriteTestDataToFile()
            TestData = ""
            objController.EWFVolSize = GetEwfOverlaySize()
        End If

        If miTimerTickCount Mod 300 = 0 Then 'Check if there is an IPAddress error. If so, try and restart IIS
            ' The flag is cleared before the new thread starts, so each reported error launches
            ' only one IIS check.
            If objController.IPAddressError Then
                objController.IPAddressError = False
                objIISInit = New Thread(AddressOf Me.TestIISSystem)
                objIISInit.Start()
            End If
        End If

        ' Notify of write config item when alarms have been cleared so a CfgChanged will be thrown
        If objController.AlarmFlag Then
            objController.AlarmFlag = False
            OPCSvr.CfgChanged = True
        End If
        ' Cfg change will set via event processing
        If objController.HardwareChanged Then
            ' A hardware change raises the notice at once; otherwise one is raised every 200
            ' ticks.
            OPCSvr.CfgChanged = True
            objController.HardwareChanged = False
        ElseIf miTimerTickCount Mod 200 = 0 Then
            OPCSvr.CfgChanged = True
        End If

    End Sub

    ''' <summary>
    ''' Runs when UnitFactDefault is UFD_ENABLED. It records the request as done, deletes the active
    ''' CtrlConfig.Cfg and ScaleUpCfg.xml, and leaves FactoryReset.txt containing "1". With the
    ''' active config gone, the next start copies the locked default back in.
    ''' </summary>
    Private Sub DeleteUnitConfigurationFiles()
        Const RESET_START As Integer = 1
        Const RESET_DONE As Integer = 2
        ' This should only happen when requested by OPC variable UnitFactDefault.
        '   The timer loop calls this routine when the request flag is set.

        objController.UnitFactDefault = RESET_DONE

        'Catch any errors and loop back - this will repeat the attempt and we should be ok after the server restarts
        Try
            'Delete the CtrlConfig.cfg and ScaleUpCfg.xml files from the Active directory.
            'Let the default CtrlConfig.cfg be used on startup to get up and running
            Dim sFileName As String
            ' The state is changed before any file work, so a throwing delete still consumes the
            ' request.
            sFileName = WRITEDRIVE & "Active\CtrlConfig.Cfg"
            If System.IO.File.Exists(sFileName) Then
                System.IO.File.Delete(sFileName)
            End If

            sFileName = WRITEDRIVE & "Active\ScaleUpCfg.xml"
            If System.IO.File.Exists(sFileName) Then
                System.IO.File.Delete(sFileName)
            End If
            Dim sr As New System.IO.StreamWriter(WRITEDRIVE & "Active\FactoryReset.txt", False)
            sr.Write(CStr(RESET_START))
            sr.Flush()
            sr.Close()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Header of 98 columns: Timestamp, then PV, SP and OU for each of the 32 loops in index order,
    ''' then CircTemp. Inactive loops are labelled NA, so the column positions never shift.
    ''' </summary>
    Private Function WriteDataHeader() As String
        Dim DataStr As String = "Timestamp,"
        Dim loopname As String
        Dim iLoop As Integer
        For iLoop = 0 To 31
            Dim L1 As clsB310Loop
            L1 = objController.Loops(iLoop)
            If L1.Active Then
                loopname = L1.LpName
            Else
                loopname = "NA"
            End If

            DataStr &= loopname & "_PV,"
            DataStr &= loopname & "_SP,"
            If iLoop < 31 Then
                DataStr &= loopname & "_OU,"
            Else
                DataStr &= loopname & "_OU,"
            End If
        Next iLoop

        DataStr &= "CircTemp" & vbCrLf

        Return DataStr

    End Function

    ''' <summary>
    ''' Builds one row in the same order as WriteDataHeader and appends it to the TestData buffer.
    ''' Inactive loops write zeros, so the row stays aligned with the header.
    ''' </summary>
    Private Sub WriteTestData()
        Dim DataStr As String = ""
        DataStr = Date.Now & ","

        Dim PV, SP, OU As Single
        Dim dp As Integer

        Dim LP As clsB310Loop
        For iLoop As Integer = 0 To 31
            LP = objController.Loops(iLoop)
            If LP.Active Then
                PV = LP.CurrValue
                SP = LP.SetPoint
                OU = LP.OutPercent
                dp = LP.DecimalPlaces
            Else
                PV = 0
                SP = 0
                OU = 0
                dp = 0
            End If
            ' PV and SP use the loop's decimal places, so dp = 2 gives "37.25", and an inactive
            ' loop gives "0". Output always has one decimal.
            DataStr &= PV.ToString("F" & CStr(dp)) & ","
            DataStr &= SP.ToString("F" & CStr(dp)) & ","
            If iLoop < 31 Then
                DataStr &= OU.ToString("F1") & ","
            Else
                DataStr &= OU.ToString("F1") & ","
            End If
        Next iLoop

        ' The last column is module 0's raw input 3 divided by ten, so a raw 372 is written as
        ' "37.2".
        Dim LoopStr As String = (objController.HdwModules(0).RawInput(3) / 10.0!).ToString("F1")
        DataStr &= LoopStr & vbCrLf

        TestData &= DataStr
    End Sub

    ''' <summary>
    ''' Appends the buffered rows to TestData.csv, creating it with a header first if needed. Once
    ''' the file passes 2,500,000 bytes it is trimmed from the front. Last, the file is flushed to
    ''' disk.
    ''' </summary>
    Private Sub WriteTestDataToFile()
        'This subroutine writes to the dataviewer
        Dim s As String

        If Not System.IO.File.Exists(WRITEDRIVE & "Active\TestData.csv") Then
            System.IO.File.AppendAllText(WRITEDRIVE & "Active\TestData.csv", WriteDataHeader)
        End If

        System.IO.File.AppendAllText(WRITEDRIVE & "Active\TestData.csv", TestData)

        Dim fifoInfo As New System.IO.FileInfo(WRITEDRIVE & "Active\TestData.csv")
        Dim FileSize As Long = fifoInfo.Length

        Dim DataStartLoc As Long = 0
        If FileSize > 2500000 Then
            Dim STR As System.IO.StreamReader
            Dim SW As System.IO.StreamWriter
            STR = New System.IO.StreamReader(WRITEDRIVE & "Active\TestData.csv")
            ' Drops whole lines from the start, including the old header, until their lengths sum
            ' to at least 1,500,000 characters. A 2.6 MB file therefore keeps roughly its last 1.1
            ' MB.
            Do While DataStartLoc < 1500000  'Skip through lines at the begining until we get to the length we want to cut out
                s = STR.ReadLine
                DataStartLoc += Len(s)
            Loop
            ' The remaining lines go to a temp file under a fresh header, and the temp file then
            ' replaces the CSV, so the trimmed file always starts with a header.
            SW = New System.IO.StreamWriter(WRITEDRIVE & "Active\TestData.tmp", False)
            SW.Write(WriteDataHeader)
            Do While Not STR.EndOfStream
                s = STR.ReadLine
                SW.Write(s & vbCrLf)
            Loop
            SW.Close()
            STR.Close()
            My.Computer.FileSystem.DeleteFile(WRITEDRIVE & "Active\TestData.csv")
            My.Computer.FileSystem.RenameFile(WRITEDRIVE & "Active\TestData.tmp", "TestData.csv")
        End If

        ' flush file to disk so power down during write of this file leaves consistent last line
        FlushFileToDisk(WRITEDRIVE & "Active\TestData.csv")

    End Sub

    Private Sub TestIISSystem()
        'This tests the iis system by querying the OPC XML server and making sure that 
        ' the server responds
        'If not, it restarts the computer
        Thread.Sleep(10000)
        ResetIIS()
        Dim CurSBC As String = System.Windows.Forms.SystemInformation.ComputerName
        Dim LastIISSBC As String = "None"

        If System.IO.File.Exists(WRITEDRIVE & "Active\IISRestart.txt") Then
            Dim sr = New System.IO.StreamReader(WRITEDRIVE & "Active\IISRestart.txt")
            ' Skips the stored computer name. The state on the next line decides how long to wait
            ' before checking.
            sr.ReadLine()
            LastIISSBC = sr.ReadLine()
            sr.Close()
        End If

        ' A missing file or the None state waits one minute. Any other state, including a missing
        ' second line, waits five minutes.
        If LastIISSBC = "None" Then
            Thread.Sleep(60000)
        Else 'sleep for longer since we are getting reboot errors
            Thread.Sleep(300000)
        End If

        Dim TestStatus As Boolean = False
        Dim xDANet As xmldanet.XmlServer = Nothing
        Dim dasrvStatus As xmldanet.xmlda.ServerStatus = Nothing

        Try
            Dim URL As String = "http://localhost/R320XMLSvr/opcxmldaserver.asmx"

            xDANet = New xmldanet.XmlServer(URL)
            Thread.Sleep(500)
            XmlReply = False
            ' The event is reset before the request so a signal from an earlier run cannot end
            ' this wait early.
            XmlDASvrResponse.Reset()
            aRslt = xDANet.BeginGetStatus("en-us", "0", AddressOf XmlSvrResponseCallback, xDANet)
            ' Waits at most 10 seconds. An exception from EndGetStatus or the status check falls
            ' into the Catch block and counts as a failed test.
            XmlDASvrResponse.WaitOne(10000)
            Dim reply As xmldanet.xmlda.ReplyBase = xDANet.EndGetStatus(aRslt, dasrvStatus)
            ' Both conditions must hold to pass: StatusInfo is "Running" or "Started", and the
            ' reply's server state is running.
            If ((dasrvStatus.StatusInfo <> "Running") And (dasrvStatus.StatusInfo <> "Started")) Or reply.ServerState <> xmldanet.xmlda.serverState.running Then
                TestStatus = False
            Else
                TestStatus = True
            End If
        Catch ex As Exception
            TestStatus = False
        End Try

        Dim sw = New System.IO.StreamWriter(WRITEDRIVE & "Active\IISRestart.txt", False)
        sw.WriteLine(CurSBC)
        If TestStatus Then
            sw.WriteLine("None")
            sw.Flush()
            sw.Close()
        ElseIf LastIISSBC = "None" Then
            sw.WriteLine("1Minute")
            sw.Flush()
            sw.Close()
            RebootSBC()
        ElseIf LastIISSBC = "1Minute" Then
            sw.WriteLine("5Minute")
            sw.Flush()
            sw.Close()
            RebootSBC()
        Else
            ' In the 5Minute state, or for an unexpected value, only the computer name is written.
            ' The next run then reads no state line and does not reboot again unless a success
            ' resets it to None.
            sw.Close()
        End If

        xDANet.Dispose()
        xDANet = Nothing
        objIISInit = Nothing
    End Sub

    ''' <summary>
    ''' Only the first callback stores its result and releases TestIISSystem. The XmlReply flag
    ''' blocks any later call.
    ''' </summary>
    Private Sub XmlSvrResponseCallback(ByVal ar As IAsyncResult)
        If Not XmlReply Then
            XmlReply = True
            aRslt = ar
            XmlDASvrResponse.Set()
        End If
    End Sub

    ''' <summary>
    ''' Recycles DefaultAppPool through the IIS management API and logs when the pool's managed
    ''' runtime is v2.0. Any failure, such as a missing pool or denied access, is swallowed so
    ''' startup continues.
    ''' </summary>
    Private Sub ResetIIS()
        'The Server has had problems with IIS hanging and locking certain files.
        ' 09 Apr 2018 - go gentler on IIS: recycle the application pool on startup to restore proper server function.
        Try
            Dim iis As New ServerManager()

            Dim PoolName As String = "DefaultAppPool"
            Dim pool As ApplicationPool = iis.ApplicationPools(PoolName)

            If pool IsNot Nothing Then
                If pool.ManagedRuntimeVersion = "v2.0" Then
                    If EvLogger IsNot Nothing Then
                        EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, _
                            clsQUAVOVEXEventLogger.LogTargets.SERVER_EVENT_LOG, _
                            "frmMain IIS version 2.0 found")
                    End If
                End If
                pool.Recycle()
            End If
            iis.Dispose()
        Catch ex As Exception
        End Try
    End Sub


End Class
End Namespace
