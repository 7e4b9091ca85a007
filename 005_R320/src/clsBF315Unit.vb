' Models one controller unit as the PC sees it. Status, configuration, alarm, maintenance and
' hardware data are kept in private fields and handed to screens through properties. Data reaches
' those fields through XML-DA subscription groups on an xmldanet.XmlServer, and each group has its
' own handle constant, item list, handle string, request flag and read counter. A few setters send
' edits back out: RunBatch and IPString update the _controlConfig dictionary and then call
' WriteUnitCfgItem, while the TMFC assignment and output override setters call WriteHdwItem.
' Indexed accessors check their indices and return "", 0, -1 or False instead of throwing.
Option Explicit On

Imports System.Threading
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.Net.Mail
Imports System.Net
Imports System.Net.Sockets
Imports System.Math

Partial Public Class clsBF315Unit
    Implements IDisposable

    'clsBF315Unit class simulates the microcontroller described in specification 50080785-502 Rev A

#Region " Properties and Events Specific to this BF320 Unit "
    Private _server As xmldanet.XmlServer
    Public Event ConnectedChanged As ConnectedChangedEventHandler

    ''' <summary>
    ''' A System.Threading.Mutex is owned by the thread that acquires it, so whichever code waits on
    ''' moOPCMutex must also release it from that same thread.
    ''' </summary>
    Private moOPCMutex As System.Threading.Mutex

    ''' <summary>
    ''' WithEvents lets methods attach to DataWorker's DoWork, ProgressChanged and
    ''' RunWorkerCompleted events with Handles clauses. DoWork runs on a thread-pool thread, so
    ''' anything it touches here is shared with the caller's thread.
    ''' </summary>
    Private WithEvents DataWorker As BackgroundWorker  'background worker gathers unsolicited responses to the PC subscription
    'Properties updated with unsolicited responses from the R300 unit
    Private mdLastSubscribe As Date

#End Region

#Region "Declare Variables for XMLDA Interface"
    ' request handles
    '     Group Handle Bases
    Private Const GrpHandleBase As Integer = 1048576
    '     Status Group
    Private Const StatGrpHandle As Integer = GrpHandleBase Or 33
    ''' <summary>
    ''' GrpHandleBase is 1048576, which is 2^20. Every group number ORed into it is below that, so
    ''' the Or acts as addition: StatGrpHandle is 1048609, and the later groups sit 34 to 39 above
    ''' the base. NumStatusItems matches the fifteen entries listed below, indices 0 through 14.
    ''' </summary>
    Private Const NumStatusItems As Integer = 15
    '         item handles for items requested from the status group
    '                            0:StateCmndSts = "StateStatus" '0x100005
    '                            1:mobjUnitAlarms.BitField(0) = "AlarmStatus" 2
    '                            2:mobjUnitAlarms.BitField(1) = "AlarmStatus" 2
    '                            3:mobjUnitAlarms.BitField(2) = "AlarmStatus" 2
    '                            4:mobjUnitAlarms.BitField(3) = "AlarmStatus" 2
    '                            5:msRecipeList = "RecipeList" 0x100017A
    '                            6:msActiveRecipeFile = "ActiveRecipeName" 0x100011A
    '                            7:mfMaxFlow = "MaxFlow" 0x1000116
    '                            8:miUnitType = "UnitType" 0x1000114
    '                            9:mfVesselSize = "VesselSize" 0x1000117
    '                            10:miHeadPressMin = "MinHeadspacePress" 0x1000114
    '                            11:miHeadPressMax = "MaxHeadspacePress" 0x1000114
    '                            12:msVesselType = "VesselType" 0x10003e8
    '                            13:msTMFCType = "TMFCType" 0x1000FA
    '                            14:msStoredRecipeFile = "StoredRecipeName" 0x100011F

    Private moStatGrp As xmldanet.xmlda.SubscribeRequestItemList
    ''' <summary>
    ''' Each subscription group uses the same set of fields: an item list, a string handle kept
    ''' apart from the integer handle constant, a request flag and a read counter.
    ''' </summary>
    Private msStatGrpHandle As String
    ''' <summary>
    ''' RequestStatus reads and writes this flag directly and sends nothing.
    ''' </summary>
    Private mbReqStatus As Boolean ' true when data sample is being processed. false when data has been processed
    Private miStatReadCount As Integer
    '     Hdw Unit Configuration
    Private Const UnitCfgHandle As Integer = GrpHandleBase Or 34
    '         item handles for items requested from hdw unit config group
    Private moUnitCfgGrp As xmldanet.xmlda.SubscribeRequestItemList
    Private msUnitCfgHandle As String
    ''' <summary>
    ''' RequestUnitCfg exposes this flag the same way RequestStatus exposes mbReqStatus.
    ''' </summary>
    Private mbReqUnitCfg As Boolean
    Private miUCfgReadCount As Integer
    '     System Group
    Private Const SystemGrpHandle As Integer = GrpHandleBase Or 35
    '     Loop Unit Configuration
    Private moLoopCfgGrp As xmldanet.xmlda.SubscribeRequestItemList
    Private msLpCfgGrpHandle As String
    ''' <summary>
    ''' RequestLoopCfg exposes this flag.
    ''' </summary>
    Private mbReqLoopCfg As Boolean
    Private miLCfgReadCount As Integer
    '     Hdw Group
    Private Const TMFCHdwGrpHandle As Integer = GrpHandleBase Or 36
    Private moTMFCHdwGrp As xmldanet.xmlda.SubscribeRequestItemList
    Private msHdwGrpHandle As String  'hdw grp handles come back from the server with the group
    ''' <summary>
    ''' RequestHdwCfg exposes this flag.
    ''' </summary>
    Private mbReqHdwGrp As Boolean
    Private miHdwReadCount As Integer
    '     Override Handle
    Private Const OverrideHandle As Integer = GrpHandleBase Or 37
    '     Data Log Group
    Private Const DLogGrpHandle As Integer = GrpHandleBase Or 38
    Private moDLogGrp As xmldanet.xmlda.SubscribeRequestItemList
    Private msDLogHandle As String
    Private mbReqDLog As Boolean
    Private miDLogReadCount As Integer
    '     Config File Handles
    Private Const ConfigFileHandle As Integer = GrpHandleBase Or 39 'Read handle subscribes item to a change event
    ''' <summary>
    ''' Unlike the other groups, the config file handle has no item list or handle string, only a
    ''' write flag and a read flag.
    ''' </summary>
    Private mbReqWriteCfgFile As Boolean
    Private mbReqReadCfgFile As Boolean
    '     Group Write
    Private moWriteItems() As xmldanet.xmlda.ItemValue
    ''' <summary>
    ''' Holds a separate System.Threading.Thread object, so any code it runs works alongside the
    ''' caller's thread.
    ''' </summary>
    Private moRetryConnectThread As System.Threading.Thread
    Private mbStopGrpWrite As Boolean

#End Region

#Region "Declare Vars for Input and Output"
    '---input module (sys:StatusGrp)---------------------

    Private loopPrmtsTable As DataTable
    ''' <summary>
    ''' Values are stored as Object. RunBatch stores CStr of a Boolean, giving the text "True" or
    ''' "False", and IPString stores the string as given. Assigning through the indexer adds a
    ''' missing key or replaces an existing one, so repeated sets never raise a duplicate-key error.
    ''' </summary>
    Private _controlConfig As Dictionary(Of String, Object)
    '---Input Module (sys:UnitCfgGrp) unit configuration data ----------
    Private mdDLogStart As Date
    Private mdDLogEnd As Date

    Private msVesselType As String
    Private msDriveType As String
    Private msTempControl As String
    Private miGasMixPer As Integer
    Private miGasOvlyMixPer As Integer
    Private mfCO2Out As Single
    Private mfO2Out As Single
    Private mfN2Out As Single
    ''' <summary>
    ''' Exposed read-only through the AlarmLog property.
    ''' </summary>
    Private msAlarmLog As String
    Private mdSvrDateTime As Date
    Private mdEFTStart As Date
    Private _eft As Single
    Private mbPurgeAlmLog As Boolean
    Private msClientList As String

    '---Unit Configuration Variables from (sys:loop_unit_configuration
    Private mfHeaterHighLimit As Single
    Private mfHeaterLowLimit As Single
    Private mfHeaterLowReset As Single

#Region "Communications Paremeters"
    'Communication Parameters
    Private _UnitName As String = ""
    ''' <summary>
    ''' Like the other communication properties, this one is a plain backing-field wrapper with no
    ''' validation or write-back. The field starts as "", so a read before any set returns an empty
    ''' string rather than Nothing.
    ''' </summary>
    Public Property UnitName() As String
        Get
            Return _UnitName
        End Get
        Set(ByVal value As String)
            _UnitName = value
        End Set
    End Property

    Private _AliasName As String = ""
    Public Property AliasName() As String
        Get
            Return _AliasName
        End Get
        Set(ByVal value As String)
            _AliasName = value
        End Set
    End Property

    Private _MacAddress As String = ""
    Public Property MacAddress() As String
        Get
            Return _MacAddress
        End Get
        Set(ByVal value As String)
            _MacAddress = value
        End Set
    End Property
    Private _IPaddress As String = ""
    Public Property IPaddress() As String
        Get
            Return _IPaddress
        End Get
        Set(ByVal value As String)
            _IPaddress = value
        End Set
    End Property

    Private _GroupNumber As Integer
    Public Property GroupNumber() As Integer
        Get
            Return _GroupNumber
        End Get
        Set(ByVal value As Integer)
            _GroupNumber = value
        End Set
    End Property

    Private _OPCServerName As String = ""
    Public Property OPCServerName() As String
        Get
            Return _OPCServerName
        End Get
        Set(ByVal value As String)
            _OPCServerName = value
        End Set
    End Property

    ''' <summary>
    ''' PVDefault and SVDefault both start at 1, not 0, until a caller sets them.
    ''' </summary>
    Private _PVDefault As Integer = 1
    Public Property PVDefault() As Integer
        Get
            Return _PVDefault
        End Get
        Set(ByVal value As Integer)
            _PVDefault = value
        End Set
    End Property

    Private _SVDefault As Integer = 1
    Public Property SVDefault() As Integer
        Get
            Return _SVDefault
        End Get
        Set(ByVal value As Integer)
            _SVDefault = value
        End Set
    End Property

    ''' <summary>
    ''' Short holds -32768 to 32767, so a screen number outside that range raises an overflow when
    ''' converted in.
    ''' </summary>
    Private _CurrentScreen As Short
    Public Property CurrentScreen() As Short
        Set(ByVal value As Short)
            _CurrentScreen = value
        End Set
        Get
            Return _CurrentScreen
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Every set updates three places in order: the mbRunBatch field, the "RunBatch" entry in
    ''' _controlConfig, and the unit configuration through WriteUnitCfgItem. The getter returns only
    ''' the field.
    ''' </summary>
    Public Property RunBatch() As Boolean
        Get

            Return mbRunBatch

        End Get
        Set(ByVal Value As Boolean)
            mbRunBatch = Value
            ' This line needs _controlConfig to be assigned before RunBatch is set, otherwise it
            ' raises a NullReferenceException.
            _controlConfig("RunBatch") = CStr(Value)
            ' The Boolean is passed as is, while the dictionary holds its string form.
            WriteUnitCfgItem("RunBatch", Value) 'update item in unit configuration
        End Set
    End Property

    Private mbUpdateDLog As Boolean
    ''' <summary>
    ''' Setting this only changes mbUpdateDLog. Any later data-log request depends on code that
    ''' reads the flag.
    ''' </summary>
    Public Property RequestDLogUpdate() As Boolean
        Get

            Return mbUpdateDLog

        End Get
        Set(ByVal value As Boolean)
            mbUpdateDLog = value
        End Set
    End Property

    Private msDLogItems() As String
    ''' <summary>
    ''' Arrays are reference types, so both the getter and the setter share the caller's array
    ''' instead of copying it. Changing an element afterwards changes msDLogItems too.
    ''' </summary>
    Public Property DataLogItems() As String()
        Get
            Return msDLogItems
        End Get
        Set(ByVal value As String())
            msDLogItems = value
        End Set
    End Property
    ''' <summary>
    ''' These Request properties give plain access to the per-group request flags. They start no
    ''' server traffic themselves.
    ''' </summary>
    Public Property RequestStatus() As Boolean
        Get

            Return mbReqStatus

        End Get
        Set(ByVal Value As Boolean)
            mbReqStatus = Value
        End Set
    End Property
    Public Property RequestUnitCfg() As Boolean
        Get

            Return mbReqUnitCfg

        End Get
        Set(ByVal Value As Boolean)
            mbReqUnitCfg = Value
        End Set
    End Property
    Public Property RequestLoopCfg() As Boolean
        Get

            Return mbReqLoopCfg

        End Get
        Set(ByVal Value As Boolean)
            mbReqLoopCfg = Value
        End Set
    End Property
    Public Property RequestHdwCfg() As Boolean
        Get

            Return mbReqHdwGrp

        End Get
        Set(ByVal Value As Boolean)
            mbReqHdwGrp = Value
        End Set
    End Property
    'this property allows entry of target IP address from a menu screen
    Private msIPString As String
    ''' <summary>
    ''' The getter returns its value by assigning to the property name, which is the same as Return
    ''' msIPString.
    ''' </summary>
    Public Property IPString() As String
        Get
            IPString = msIPString
        End Get
        Set(ByVal Value As String)
            msIPString = Value
            ' Like RunBatch, the address goes into _controlConfig under "IPAddress" and then into
            ' the unit configuration. The getter reads only msIPString, so the three copies agree
            ' only after a set through this property.
            _controlConfig("IPAddress") = Value
            WriteUnitCfgItem("IPAddress", Value)
        End Set
    End Property

    'system interface variables (not from the BF320)
    Private msCtrlName As String

#End Region

#Region " Declarations for Hardware Configuration "

    '---Hardware Configuration Parameters from Unit Hdw Configuration Group-----------------
    'These Hdw Modules are defined for the R300 (Ut2 uses an additional 8 modules)
    Private mbNewTMFCAct As Boolean
    Private msNewTMFC As String
    'Declare Display Definition Database
    Private moFactDef As Dictionary(Of String, String)

#End Region

#Region "Properties for configurable Hardware Modules"
    'Hardware configuration and output values for this unit
    'mbHdwAct = true after the module is identified in the
    '   unit configuration structure. true is needed for
    '   the display routines to display the hardware module on a menu
    'miHdwType identifies the hardware module type on each loopcard
    '         from the unit config structure
    'miHdwGood is updated with each read from the module
    'miHdwErr is incremented if there is no response from the device
    'msHdwInfo = logbook.txt first line

    'probe specific (applies to hardware, not software)

    'these variables come from the ISM Programming Guide

    'these variables come from the DO Controller Programming Guide

    'these variables come from the online Presens Ph Calibration Page
#End Region
#Region "unit alarming from unit configuration"
    ''' <summary>
    ''' Dim at class level declares a Private field, so the e-mail and SMS settings are reachable
    ''' only inside the class.
    ''' </summary>
    Dim mseMailServer As String
    Dim mseMailUser As String
    Dim mseMailPassword As String
    Dim mbeMailSecureLogon As Boolean
    Dim mseMailSender As String
    Dim mseMailToList As String
    ''' <summary>
    ''' The mail server port is an Integer, separate from the server name string above it.
    ''' </summary>
    Dim mieMailServerPort As Integer
    Dim msSMSToList As String

    ''' <summary>
    ''' The three alarm levels use matching field sets: an active flag, a mode string, an audible
    ''' flag, a Long mask, an acknowledge flag and a notify flag. Code that handles one level has a
    ''' matching field for each of the others.
    ''' </summary>
    Private mbLevel1 As Boolean
    Private Level1AlarmModeSetting As String
    Private Level1AudibleSetting As Boolean
    ''' <summary>
    ''' Long is 64 bits wide, so a mask can hold bit positions 0 to 63.
    ''' </summary>
    Private miLvl1SDMask As Long
    Private Level1AckSetting As Boolean
    Private mbLvl1Notify As Boolean

    Private mbLevel2 As Boolean
    Private Level2AlarmModeSetting As String
    Private Level2AudibleSetting As Boolean
    Private miLvl2SDMask As Long
    Private Level2AckSetting As Boolean
    Private mbLvl2Notify As Boolean

    Private mbLevel3 As Boolean
    Private Level3AlarmModeSetting As String
    Private Level3AudibleSetting As Boolean
    Private miLvl3SDMask As Long
    Private Level3AckSetting As Boolean
    Private mbLvl3Notify As Boolean

    ''' <summary>
    ''' One sensitivity value for each of the three alarm levels.
    ''' </summary>
    Private mfLvl1Sens As Single
    Private mfLvl2Sens As Single
    Private mfLvl3Sens As Single

#End Region
#Region "unit maintenance from unit configuration"
    Private mdUnitRunTime As Date
    Private miUnitPMTime As Integer
    Private miUserPMTime1 As Integer
    Private miUserPMTime2 As Integer
    Private mbPMNotify As Boolean
    ''' <summary>
    ''' Integer selector kept with the maintenance settings.
    ''' </summary>
    Private miUnitFactDefault As Integer
    'autocalibrate data from UnitConfig
    Private msAutoCalZeroMode As String
    Private msAutoCal100Mode As String
    Private miAutoCalLpNum As Integer
    Private miAutoCalState As Integer
    Private miAutoCalPolMins As Integer
    Private mfAutoCalFactor As Single
    Private mfAutoCalAgitSP As Single
    Private mfAutoCalFlowSP As Single
    Private mfAutoCalTempSP As Single

    Private mlPreMaintPV As Double

    'User adjustable maintenance PM time and active on off switch
#End Region

#Region "Variables that correlate with the logbook.txt file"
#End Region

#Region " Declarations for Control Loops"

    '---Loop Variables and Values--------------------------------

    'Delay Timer global variables

#End Region

#Region "Base Loop Library Function Declarations"

    ''' <summary>
    ''' Public Const values are compile-time constants used through the class name, such as
    ''' clsBF315Unit.DOCasc, with no instance needed. The four cascade codes are consecutive, from
    ''' 128 to 131.
    ''' </summary>
    Public Const DOCasc As Integer = 128
    Public Const PHCasc As Integer = 129
    Public Const RDCasc As Integer = 130
    Public Const C2Casc As Integer = 131

#End Region

#Region " Declarations to support R320 Server communication"

    ''' <summary>
    ''' Shared fields belong to the class, not to an instance. Every clsBF315Unit object therefore
    ''' sees the same CommSocket and the same ScktConn flag.
    ''' </summary>
    Public Shared CommSocket As Socket  'Client socket

    ''' <summary>
    ''' Because it is Shared, setting ScktConn for one unit changes it for every unit in the
    ''' process.
    ''' </summary>
    Public Shared ScktConn As Boolean ' flag true if application socket connected

    'TCPClient Connection

    Private moSckt As TcpClient                             ' client network socket
    ''' <summary>
    ''' Per-instance flag kept with moSckt, separate from the Shared socket fields above.
    ''' </summary>
    Private XmlReply As Boolean                             ' Flag True after processing valid response
    ''' <summary>
    ''' Holds the IAsyncResult from a socket Begin call so the matching End call can be given the
    ''' same object later.
    ''' </summary>
    Private _asyncResult As IAsyncResult                    'callback result for socket Begin functions

#End Region

#Region " Declarations for BF320 Display Menu Functions"
    Public Const NumHdwModules As Integer = 15  ' number of supported hardware addresses
    Public Const NumItemsPerMod As Integer = 50 ' items per module on BF315 unit
    ''' <summary>
    ''' Worked value: 15 modules times 50 items is 750, plus 2 gives NumHdwItems = 752.
    ''' </summary>
    Public Const NumHdwItems As Integer = (NumHdwModules * NumItemsPerMod) + 2 ' total number of hardware items on this BF320 unit
    ''' <summary>
    ''' Each of these offsets (6, 23, 48, 49) is below NumItemsPerMod, so each one falls inside a
    ''' single module's block of 50 items.
    ''' </summary>
    Public Const HdwItemTMFCOffset As Integer = 6 ' TMFC Device Offset
    Public Const HdwDevOvrOffset As Integer = 23 ' device output override offset
    Public Const HdwISMCalDataOffset As Integer = 48 ' ISM probe calibration data storage offset (50ms)
    Public Const HdwPresensDataOffset As Integer = 49 ' Presens ph probe calibration data storage offset (50ms)
#End Region

#Region " Added while implementing SPC"
    ''' <summary>
    ''' These public arrays have no size here. They stay Nothing until assigned, so indexing them
    ''' earlier raises a NullReferenceException.
    ''' </summary>
    Public TMFCOffset() As Integer
    Public TMFCZeroStd() As Single
    Public AuxpHMode As Integer
    Private mdActiveRcpChgDate As Date
    Private mdGasModeChgDate As Date
    Private mdOvlyModeChgDate As Date
#End Region

#Region " Hardware Module and Probe Properties"
    ''' <summary>
    ''' Being the Default property, unit(3) means the same as unit.HdwModName(3). Indices 0 to 15
    ''' are accepted, and anything else returns "". And evaluates both comparisons without
    ''' short-circuiting, which is harmless here because neither has side effects.
    ''' </summary>
    Default Public ReadOnly Property HdwModName(ByVal Index As Integer) As String
        Get
            If Index >= 0 And Index < 16 Then
                Return msHdwName(Index)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same 0 to 15 check as HdwModName, with "" for a bad index.
    ''' </summary>
    Public ReadOnly Property HdwModInfo(ByVal Index As Integer) As String
        Get
            If Index >= 0 And Index < 16 Then
                Return msHdwInfo(Index)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Probe data is stored as (module, column) with four columns. Module 1 takes device numbers 4
    ''' to 7 and shifts them down by 4, so ModNum 1, DevNum 6 reads column 2. Module 9 takes devices
    ''' 0 to 3 unshifted. Every other pair returns "".
    ''' </summary>
    Public ReadOnly Property ProbeModelNumber(ByVal ModNum As Integer, ByVal DevNum As Integer) As String
        Get
            If ModNum = 1 And DevNum >= 4 And DevNum <= 7 Then
                Return msPrbModNum(ModNum, DevNum - 4)
            ElseIf ModNum = 9 And DevNum >= 0 And DevNum <= 3 Then
                Return msPrbModNum(ModNum, DevNum)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same module 1 and module 9 mapping as ProbeModelNumber.
    ''' </summary>
    Public ReadOnly Property ProbeFWVersion(ByVal ModNum As Integer, ByVal DevNum As Integer) As String
        Get
            If ModNum = 1 And DevNum >= 4 And DevNum <= 7 Then
                Return msPrbFWVer(ModNum, DevNum - 4)
            ElseIf ModNum = 9 And DevNum >= 0 And DevNum <= 3 Then
                Return msPrbFWVer(ModNum, DevNum)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same mapping, with "" for unmapped pairs.
    ''' </summary>
    Public ReadOnly Property ProbePartNumber(ByVal ModNum As Integer, ByVal DevNum As Integer) As String
        Get
            If ModNum = 1 And DevNum >= 4 And DevNum <= 7 Then
                Return msPrbPartNum(ModNum, DevNum - 4)
            ElseIf ModNum = 9 And DevNum >= 0 And DevNum <= 3 Then
                Return msPrbPartNum(ModNum, DevNum)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same mapping, with "" for unmapped pairs.
    ''' </summary>
    Public ReadOnly Property ProbeSerialNumber(ByVal ModNum As Integer, ByVal DevNum As Integer) As String
        Get
            If ModNum = 1 And DevNum >= 4 And DevNum <= 7 Then
                Return msPrbSerNum(ModNum, DevNum - 4)
            ElseIf ModNum = 9 And DevNum >= 0 And DevNum <= 3 Then
                Return msPrbSerNum(ModNum, DevNum)
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same mapping, but returns 0 for unmapped pairs because the result is an Integer.
    ''' </summary>
    Public ReadOnly Property ProbeTemplateID(ByVal ModNum As Integer, ByVal DevNum As Integer) As Integer
        Get
            If ModNum = 1 And DevNum >= 4 And DevNum <= 7 Then
                Return miPrbTemplateID(ModNum, DevNum - 4)
            ElseIf ModNum = 9 And DevNum >= 0 And DevNum <= 3 Then
                Return miPrbTemplateID(ModNum, DevNum)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' A bad index returns -1 rather than 0.
    ''' </summary>
    Public ReadOnly Property HdwModType(ByVal Index As Integer) As Integer
        Get
            If Index >= 0 And Index < 16 Then
                Return miHdwType(Index)
            Else
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' A bad index reports the module as inactive.
    ''' </summary>
    Public ReadOnly Property HdwModActive(ByVal Index As Integer) As Boolean
        Get
            If Index >= 0 And Index < 16 Then
                Return mbHdwAct(Index)
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property NewTMFCActive() As Boolean
        Get
            Return mbNewTMFCAct
        End Get
    End Property

    ''' <summary>
    ''' The good and error counters both return 0 for a bad index, the same value as a counter that
    ''' has not yet counted.
    ''' </summary>
    Public ReadOnly Property HdwModGoodCount(ByVal Index As Integer) As Integer
        Get
            If Index >= 0 And Index < 16 Then
                Return miHdwGood(Index)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property HdwModErrCount(ByVal Index As Integer) As Integer
        Get
            If Index >= 0 And Index < 16 Then
                Return miHdwErr(Index)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Both indices must be within 0 to 15. Out-of-range requests return 0, which looks the same as
    ''' a real 0 percent output.
    ''' </summary>
    Public ReadOnly Property HdwModOutPct(ByVal Index As Integer, ByVal Dev As Integer) As Single
        Get
            If Index >= 0 And Index < 16 And Dev >= 0 And Dev < 16 Then
                Return mfHdwOutPct(Index, Dev)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property AlarmLog() As String
        Get
            Return msAlarmLog
        End Get
    End Property

    ''' <summary>
    ''' All the FactoryDef properties share one lookup, GetFactoryDefault, called with a two-letter
    ''' key and the loop type and number, and differ only in the key. CSng raises
    ''' InvalidCastException if the returned value cannot convert to Single.
    ''' </summary>
    Public ReadOnly Property FactoryDefPGain(ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As clsBF315Loop.LoopNumber) As Single
        Get
            Return CSng(GetFactoryDefault("PG", LoopType, LpNum))
        End Get
    End Property

    ''' <summary>
    ''' Same lookup with key "IG".
    ''' </summary>
    Public ReadOnly Property FactoryDefIGain(ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As clsBF315Loop.LoopNumber) As Single
        Get
            Return CSng(GetFactoryDefault("IG", LoopType, LpNum))
        End Get
    End Property

    ''' <summary>
    ''' Same lookup with key "DG".
    ''' </summary>
    Public ReadOnly Property FactoryDefDGain(ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As clsBF315Loop.LoopNumber) As Single
        Get
            Return CSng(GetFactoryDefault("DG", LoopType, LpNum))
        End Get
    End Property

    ''' <summary>
    ''' Same lookup with key "DB".
    ''' </summary>
    Public ReadOnly Property FactoryDefDeadband(ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As clsBF315Loop.LoopNumber) As Single
        Get
            Return CSng(GetFactoryDefault("DB", LoopType, LpNum))
        End Get
    End Property

    ''' <summary>
    ''' Same lookup with key "NC".
    ''' </summary>
    Public ReadOnly Property FactoryDefNormConst(ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As clsBF315Loop.LoopNumber) As Single
        Get
            Return CSng(GetFactoryDefault("NC", LoopType, LpNum))
        End Get
    End Property

    ''' <summary>
    ''' Same lookup with key "SH".
    ''' </summary>
    Public ReadOnly Property FactoryDefSPHighLim(ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As clsBF315Loop.LoopNumber) As Single
        Get
            Return CSng(GetFactoryDefault("SH", LoopType, LpNum))
        End Get
    End Property

    ''' <summary>
    ''' Same lookup with key "SL".
    ''' </summary>
    Public ReadOnly Property FactoryDefSPLowLim(ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As clsBF315Loop.LoopNumber) As Single
        Get
            Return CSng(GetFactoryDefault("SL", LoopType, LpNum))
        End Get
    End Property

    ''' <summary>
    ''' Same lookup with key "HL".
    ''' </summary>
    Public ReadOnly Property FactoryDefHeaterLowLim(ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As clsBF315Loop.LoopNumber) As Single
        Get
            Return CSng(GetFactoryDefault("HL", LoopType, LpNum))
        End Get
    End Property

    ''' <summary>
    ''' Same lookup with key "HR".
    ''' </summary>
    Public ReadOnly Property FactoryDefHeaterLowReset(ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As clsBF315Loop.LoopNumber) As Single
        Get
            Return CSng(GetFactoryDefault("HR", LoopType, LpNum))
        End Get
    End Property

    ''' <summary>
    ''' Unlike the module properties above, the HdwTMFC properties pass Index straight to the array.
    ''' An index outside the array's bounds raises IndexOutOfRangeException instead of returning a
    ''' default.
    ''' </summary>
    Public ReadOnly Property HdwTMFCModelNumber(ByVal Index As Integer) As Integer
        Get
            Return miHdwTMFCModel(Index)
        End Get
    End Property

    Public ReadOnly Property HdwTMFCDeviceID(ByVal Index As Integer) As Long
        Get
            Return miHdwTMFCDevID(Index)
        End Get
    End Property

    Public ReadOnly Property HdwTMFCTurnDown(ByVal Index As Integer) As Single
        Get
            Return mfHdwTMFCTurnDn(Index)
        End Get
    End Property

    Public ReadOnly Property HdwTMFCCalPress(ByVal Index As Integer) As Single
        Get
            Return mfHdwTMFCCalPress(Index)
        End Get
    End Property

    ''' <summary>
    ''' The setter stores the value locally and then writes it to the hardware group, using device
    ''' index 0. Out-of-range indices are ignored on both get and set, with no error raised.
    ''' </summary>
    Public Property HdwModTMFCAsgn(ByVal Index As Integer) As String
        Get
            If Index >= 0 And Index < 16 Then
                Return msHdwTMFC(Index)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Index >= 0 And Index < 16 Then
                msHdwTMFC(Index) = value
                WriteHdwItem(Index, "TMFCAsgn", msHdwTMFC(Index), 0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The new TMFC assignment is written through the same WriteHdwItem path but at module index
    ''' 31, outside the 0 to 15 range the indexed properties accept.
    ''' </summary>
    Public Property NewTMFCAsgn() As String
        Get
            Return msNewTMFC
        End Get
        Set(ByVal value As String)
            msNewTMFC = value
            WriteHdwItem(31, "TMFCAsgn", msNewTMFC, 0)
        End Set
    End Property

    ''' <summary>
    ''' For a bad index the getter returns 4294967296, which is 2^32, one past the largest 32-bit
    ''' unsigned value. That lets a caller tell it apart from any override that fits in 32 bits.
    ''' </summary>
    Public Property HdwModOutOverride(ByVal Index As Integer, ByVal Dev As Integer) As Long
        Get
            If Index >= 0 And Index < 16 And Dev >= 0 And Dev < 16 Then
                Return mlHdwOutOvr(Index, Dev)
            Else
                Return 4294967296L
            End If
        End Get
        Set(ByVal value As Long)
            If Index >= 0 And Index < 16 And Dev >= 0 And Dev < 16 Then
                mlHdwOutOvr(Index, Dev) = value
                ' The device number is passed as the last argument, so each override is written
                ' for its own device slot.
                WriteHdwItem(Index, "OutOvr", mlHdwOutOvr(Index, Dev), Dev)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Devices are limited to 0 to 7 here, not 0 to 15. The result is returned as Object, so a bad
    ''' index yields a boxed Integer 0.
    ''' </summary>
    Public ReadOnly Property HdwModRawInput(ByVal Index As Integer, ByVal Dev As Integer) As Object
        Get
            If Index >= 0 And Index < 16 And Dev >= 0 And Dev < 8 Then
                Return miRawInput(Index, Dev)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter's test is the reverse of the setter's by De Morgan's law: module 1 with DevNum 4
    ''' to 7 is valid, and everything else returns 0. Module 9 is not mapped for calibration values.
    ''' </summary>
    Public Property ProbeCalpH1(ByVal ModNum As Integer, ByVal DevNum As Integer) As Single
        Get
            If Not (ModNum = 1) Or DevNum < 4 Or DevNum > 7 Then
                Return 0
            Else
                Return mfPrbCalpH1(ModNum, DevNum - 4)
            End If
        End Get
        Set(ByVal value As Single)
            ' An invalid pair is silently ignored. The setter changes only the local array and
            ' makes no write call to the unit.
            If ModNum = 1 And DevNum > 3 And DevNum < 8 Then
                mfPrbCalpH1(ModNum, DevNum - 4) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same module 1, device 4 to 7 rule, shifting to columns 0 to 3.
    ''' </summary>
    Public Property ProbeCalpH2(ByVal ModNum As Integer, ByVal DevNum As Integer) As Single
        Get
            If Not (ModNum = 1) Or DevNum < 4 Or DevNum > 7 Then
                Return 0
            Else
                Return mfPrbCalpH2(ModNum, DevNum - 4)
            End If
        End Get
        Set(ByVal value As Single)
            If ModNum = 1 And DevNum > 3 And DevNum < 8 Then
                mfPrbCalpH2(ModNum, DevNum - 4) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same rule, and the setter stores the value locally only.
    ''' </summary>
    Public Property ProbeCalmV1(ByVal ModNum As Integer, ByVal DevNum As Integer) As Single
        Get
            If Not (ModNum = 1) Or DevNum < 4 Or DevNum > 7 Then
                Return 0
            Else
                Return mfPrbCalmV1(ModNum, DevNum - 4)
            End If
        End Get
        Set(ByVal value As Single)
            If ModNum = 1 And DevNum > 3 And DevNum < 8 Then
                mfPrbCalmV1(ModNum, DevNum - 4) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same rule, and the setter stores the value locally only.
    ''' </summary>
    Public Property ProbeCalmV2(ByVal ModNum As Integer, ByVal DevNum As Integer) As Single
        Get
            If Not (ModNum = 1) Or DevNum < 4 Or DevNum > 7 Then
                Return 0
            Else
                Return mfPrbCalmV2(ModNum, DevNum - 4)
            End If
        End Get
        Set(ByVal value As Single)
            If ModNum = 1 And DevNum > 3 And DevNum < 8 Then
                mfPrbCalmV2(ModNum, DevNum - 4) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same rule, and the setter stores the value locally only.
    ''' </summary>
    Public Property ProbeCalpAOffset(ByVal ModNum As Integer, ByVal DevNum As Integer) As Single
        Get
            If Not (ModNum = 1) Or DevNum < 4 Or DevNum > 7 Then
                Return 0
            Else
                Return mfPrbCalpAOffset(ModNum, DevNum - 4)
            End If
        End Get
        Set(ByVal value As Single)
            If ModNum = 1 And DevNum > 3 And DevNum < 8 Then
                mfPrbCalpAOffset(ModNum, DevNum - 4) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same rule, and the setter stores the value locally only.
    ''' </summary>
    Public Property ProbeCalDOSlope(ByVal ModNum As Integer, ByVal DevNum As Integer) As Single
        Get
            If Not (ModNum = 1) Or DevNum < 4 Or DevNum > 7 Then
                Return 0
            Else
                Return mfPrbCalDOSlope(ModNum, DevNum - 4)
            End If
        End Get
        Set(ByVal value As Single)
            If ModNum = 1 And DevNum > 3 And DevNum < 8 Then
                mfPrbCalDOSlope(ModNum, DevNum - 4) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same rule. For example, ModNum 1, DevNum 4 reads and writes column 0.
    ''' </summary>
    Public Property ProbeCalPres(ByVal ModNum As Integer, ByVal DevNum As Integer) As Single
        Get
            If Not (ModNum = 1) Or DevNum < 4 Or DevNum > 7 Then
                Return 0
            Else
                Return mfPrbCalPres(ModNum, DevNum - 4)
            End If
        End Get
        Set(ByVal value As Single)
            If ModNum = 1 And DevNum > 3 And DevNum < 8 Then
                mfPrbCalPres(ModNum, DevNum - 4) = value
            End If
        End Set
    End Property
#End Region

#Region "IDisposable Support"
#End Region

End Class
