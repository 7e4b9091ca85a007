' Holds the process-wide shared state for the controller: loggers, the OPC connection and
' provider, the TCP channel, the main form, the control bus and controller, the loop array,
' configuration dictionaries, mutexes, and the privilege and directory constants. Other code reads
' and assigns these fields directly. The one handler forwards control bus configuration changes to
' the main form.
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Threading
Imports B310CTRL
Imports BF315OPCProvider
Imports Module1

Namespace QUAVOVEXController
Module Globals
    Public gobjLogger As clsDataLogger
    Public EvLogger As clsQUAVOVEXEventLogger
    Public UserLpCount As Int32
    Public OPCConn As clsOPCConnection
    Public OPCSvr As clsOPCProvider
    Public Channel As TcpChannel
    Public MainForm As frmMain
    ''' <summary>
    ''' WithEvents lets the Handles clause below bind; assigning another bus object moves the
    ''' handler to it.
    ''' </summary>
    Public WithEvents objControlBus As clsB310ControlBus
    Public objController As clsB310Controller
    Public DevIF As clsGenericOPCInterface = Nothing
    Public Registered As Boolean = False
    Public goCfgMutex As Mutex
    Public goFileMtx As Mutex

    Public objUnitLED As Module1.clsUnitLED
 
    Public Const PL_ADMIN = 0
    Public Const PL_SUPV = 10
    Public Const PL_OPER = 20
    Public Const PL_NONE = 100
    Public CurrentForm As Form

    ''' <summary>
    ''' Directory constants end in a backslash, so they can be joined by plain concatenation.
    ''' </summary>
    Public Const READDRIVE As String = "C:\"
    Public Const ACTIVEDIR As String = "Active\"
    Public Const NBSDIR As String = "NBSCTL\"
    Public Const RECIPEDIR As String = "RECIPES\"
    Public Const RS232DIR As String = "SERIALCFG\"
    Public Const LOCKDIR As String = "Locked\"

    Public giTotalMemoryLocation As Long = 345600
    Public giSampleTime As Integer = 5
    Public dLastTotalUpdate As Date = "Jan 1, 2000"

    Public gCtrlCfg As Dictionary(Of String, String)
    ''' <summary>
    ''' Upper bound 31 gives 32 slots, indexes 0 to 31, matching MAXLOOPS.
    ''' </summary>
    Public goLoops(31) As clsB310Loop
    Public Const MAXLOOPS As Integer = 32
    Public DefaultStart As Boolean = False
    Public gsDefFile As String = ""
    Public miStartSecs As Long = 0
    Public miUpdateSecs As Long = 0
    Public gCompName As String

    Public MaintModeTimer As Integer = 0
    Public MaintKeyFile As String = ""
    Public EngMaintMode As Boolean = False
    Public CleanStartFlag As Boolean = False

    Public CurrentPrivilegeLevel As Int32 = PL_ADMIN
    Public gFactDef As Dictionary(Of String, String)

    Public bOptoLogOn As Boolean = False
    Public WRITEDRIVE As String = ""

    ''' <summary>
    ''' MainForm must be assigned before the bus raises this event.
    ''' </summary>
    Private Sub objControlBus_ControlConfigChanged() Handles objControlBus.ControlBusConfigChanged
        MainForm.RequestCfgWrite(5)
    End Sub
End Module
End Namespace
