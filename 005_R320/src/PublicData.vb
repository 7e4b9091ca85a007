Imports System.Resources
Imports System.Xml

''' <summary>
''' State shared by the whole operator GUI: the string resources, the event logger, the units of
''' ClientConfig.xml, the security object and log-off state, and the maintenance mode countdown.
''' MainWindow fills most of it at start. The members that need WPF are in PublicData.2.vb.
''' </summary>
Partial Public Module PublicData

    ''' <summary>
    ''' Screen codes. A unit's CurrentScreen holds one; 1, 2, 4 and 7 are the parallel tiles, and
    ''' the value is also the frmArry slot of the single-view form.
    ''' </summary>
    Public Enum ScreenName As Short
        None = 0
        Summary = 1
        Synoptic = 2
        Calibration = 3
        Trend = 4
        Cascade = 5
        ScaleUp = 6
        Pump = 7
        Alarm = 8
        Setup = 9
        Login = 10
    End Enum

    ''' <summary>
    ''' Privilege levels of the logged-on user (clsUserInfo.PrivilegeLevel); 100 is nobody logged on.
    ''' </summary>
    Public Enum USERLEVELS As Integer
        ADMINSTRATOR = 0
        TECHNICIAN = 10
        [OPERATOR] = 20
        SUNDRYPERSN = 100
    End Enum

    ''' <summary>
    ''' The levels a user is given on the security tab; the same numbers as USERLEVELS.
    ''' </summary>
    Public Enum PRIV As Integer
        ADMIN = 0
        SUPERVISOR = 10
        [OPERATOR] = 20
    End Enum

    Public Enum LanguageSelection As Integer
        English = 0
        German = 1
        French = 2
        Spanish = 3
        Italian = 4
        Chinese = 5
    End Enum

    ''' <summary>
    ''' Loop numbers that WinAlarmIndicator takes for the level 2 and level 3 wet alarms.
    ''' </summary>
    Public Enum WetingAlarms As Integer
        Lvl2WetAlarm = 40
        Lvl3WetAlarm = 41
    End Enum

    ''' <summary>
    ''' Hardware modules whose outputs the service screen overrides and releases (HdwModOutOverride).
    ''' </summary>
    Public Enum M315DIOModule
        ICMLvlOutRack = 2
        ICMRelayOutRack = 3
        ICMAnOutRack = 5
    End Enum

    Public Class clsBF315Module
        ''' <summary>
        ''' Hardware module numbers by type; the calibration panel reads the ISM module's info.
        ''' </summary>
        Public Enum eType
            ISM = 1
        End Enum
    End Class

    ''' <summary>
    ''' The settings MainWindow reads at start, kept in Active\R320.ini: "Language=n", the language
    ''' that LocalizeForm applies (English when the file or the line is missing), and "Brooklyn=1",
    ''' which turns on PublicData.Brooklyn (off when the line is missing).
    ''' </summary>
    Public Class IniSettings
        Public Property Language As LanguageSelection
            Get
                For Each line As String In Lines()
                    If line.StartsWith("Language=") Then Return CType(CInt(Val(line.Substring(9))), LanguageSelection)
                Next
                Return LanguageSelection.English
            End Get
            Set(ByVal value As LanguageSelection)
                ' The file's other lines are kept.
                Dim keep As List(Of String) = Lines().FindAll(Function(l) Not l.StartsWith("Language="))
                keep.Insert(0, "Language=" & CInt(value))
                IO.File.WriteAllLines(WRITEDRIVE & "Active\R320.ini", keep)
            End Set
        End Property

        Public ReadOnly Property Brooklyn As Boolean
            Get
                Return Lines().Contains("Brooklyn=1")
            End Get
        End Property

        Private Function Lines() As List(Of String)
            Dim f As String = WRITEDRIVE & "Active\R320.ini"
            If IO.File.Exists(f) Then Return New List(Of String)(IO.File.ReadAllLines(f))
            Return New List(Of String)
        End Function
    End Class

    Public LocRM As ResourceManager
    Public EvLogger As clsQUAVOVEXEventLogger
    ''' <summary>
    ''' The last clsQUAVOVEXEventLogger made (its New sets it), so EvLogger once MainWindow has started.
    ''' </summary>
    Public Logger As clsQUAVOVEXEventLogger
    Public debugMsg_Popup As Boolean = False
    Public MainIni As New IniSettings

    ''' <summary>
    ''' Units of ClientConfig.xml by their id.
    ''' </summary>
    Public ServerUnits As New Dictionary(Of Integer, clsBF315Unit)
    Public ServerName As Dictionary(Of String, String)
    ''' <summary>
    ''' Folder that holds Active\ (ends with a backslash).
    ''' </summary>
    Public WRITEDRIVE As String = ""
    Public CustVesselFileName As String = "BioBLU50c20Vessel.xml"
    Public ClientVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

    ''' <summary>
    ''' Group numbers of the units whose panel is locked; empty when none is.
    ''' </summary>
    Public OITLocked As New List(Of Integer)
    Public gSecurityObj As clsSecurity
    Public CurrentPrivilegeLevel As Integer = USERLEVELS.SUNDRYPERSN
    ''' <summary>
    ''' Auto log-off time in seconds (0 = off); LogOffTimer counts the idle seconds.
    ''' </summary>
    Public gLogOffTime As Integer = 0
    Public LogOffTimer As Integer = 0

    ''' <summary>
    ''' True while parallel view shows groups 1 to 4, False for groups 5 to 8.
    ''' </summary>
    Public ParallelViewGP1 As Boolean = True
    Public Brooklyn As Boolean = False
    Public BioBlu50c20SLPM As Boolean = False
    Public Simulation As Boolean = False
    Public CancelWorker As Boolean = False
    Public CalTwoPtState As Boolean = False

    ''' <summary>
    ''' Seconds of maintenance mode left; set to 300 when it is entered.
    ''' </summary>
    Public MaintModeTimer As Integer = 0

    Public Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer

    ''' <summary>
    ''' Called by MainWindow's 1 s timer: maintenance mode ends when the countdown reaches 0.
    ''' </summary>
    Public Sub MaintTimerTick()
        If MaintModeTimer > 0 Then
            MaintModeTimer = MaintModeTimer - 1
        End If
    End Sub

    ''' <summary>
    ''' The maintenance key is a service key outside this program; none is made here, so
    ''' maintenance mode stays locked.
    ''' </summary>
    Public Function MaintKeyPresent() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' First start with no ClientConfig.xml: this computer is taken as unit 1; MainWindow adds it
    ''' only if it connects.
    ''' </summary>
    Public Function AddThisComputer() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Writes ServerUnits to Active\ClientConfig.xml in the order MainWindow reads it back:
    ''' Unit id, then UnitName, AliasName, MacAddress, IPaddress, GroupNumber.
    ''' </summary>
    Public Sub SaveDisplayAssgn()
        Dim xmlsettings As New XmlWriterSettings
        xmlsettings.Indent = True
        Using writer As XmlWriter = XmlWriter.Create(WRITEDRIVE & "Active\ClientConfig.xml", xmlsettings)
            writer.WriteStartDocument()
            writer.WriteStartElement("Unit_Table")
            For Each id As Integer In ServerUnits.Keys
                Dim unit As clsBF315Unit = ServerUnits(id)
                writer.WriteStartElement("Unit")
                writer.WriteAttributeString("id", CStr(id))
                writer.WriteElementString("UnitName", unit.UnitName)
                writer.WriteElementString("AliasName", unit.AliasName)
                writer.WriteElementString("MacAddress", unit.MacAddress)
                writer.WriteElementString("IPaddress", unit.IPaddress)
                writer.WriteElementString("GroupNumber", CStr(unit.GroupNumber))
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.WriteEndDocument()
        End Using
    End Sub

End Module
