Imports System.Threading
Imports System.IO

'==========================================================================================
' File:			clsQUAVOVEXEventLogger.vb
' Description:	QUAVOVEX Central Event Logging class.  This class provides a general
'               capability to concentrate multiple log targets through a single interface.
'==========================================================================================
'
Public Class clsQUAVOVEXEventLogger
    Private msDefaultLogFile As String = "C:\QUAVOVEXEventLog.log"

    Private msLogFile As String = "" ' Currently specified log file for current events (read/write)
    Private msLogHeader As String ' Header string to use when creating a log file
    Private miFilterLevel As LogType ' Current Filter Level (no events are logged if less than this level value)

    ''' <summary>
    ''' LogEvent writes to the file only when the target is exactly FILE or ALL; a combination
    ''' such as FILE Or CONSOLE (9) writes nothing.
    ''' </summary>
    Enum LogTargets
        NONE            ' Disable Logging to all targets
        FILE = 1        ' Enable Logging to File
        DATABASE = 2    ' Enable Logging to Database (not yet implemented)
        SERVER_EVENT_LOG = 4  ' Enable Logging to Server Event Log (implemented)
        CONSOLE = 8     ' Enable Logging to Console (not yet implemented)
        ALL = &HFF
    End Enum

    ' Lower Values are more critical, higher values are more detailed. 
    ' Specify the filter level at the lowest value you want to be logged
    Enum LogType
        NONE            ' Disable Logging to this Log Type
        CRITICAL = 1    ' Critical Errors, most serious, system is unstable (highest value)
        ERR = 2         ' Error Event (something important didn't work as expected)
        WARNING = 4     ' Warning Events (something occured that may warrant review by an adminsitrator
        INFO = 8        ' Information Event (something that may be useful to cite later in troubleshooting
        DEBUG = 16      ' Debug Event (used by developers to understand operation flow in code)
        OTHER = 32      ' Other Events (not categorized)
        ALL = &HFF
    End Enum

    Public Property FilterLevel() As LogType
        Get
            Return miFilterLevel
        End Get
        Set(ByVal value As LogType)
            miFilterLevel = value
        End Set
    End Property

    Private mMutex As Mutex ' protect file access with atomic access

    ''' <summary>
    ''' An empty LogFile falls back to the default path; each construction appends the header
    ''' plus the current time.
    ''' </summary>
    Public Sub New(ByVal LogFile As String, _
                   ByVal LogHeader As String)

        msLogFile = LogFile
        msLogHeader = LogHeader

        miFilterLevel = LogType.ERR ' set criteria default
        If msLogFile = "" Then
            msLogFile = msDefaultLogFile
        End If

        ' Test to see if file exists (either append or create output stream)
        Dim f As New FileInfo(msLogFile)
        Dim s As StreamWriter

        If f.Exists Then
            s = f.AppendText
        Else
            s = New StreamWriter(msLogFile)
        End If
        If Not s Is Nothing Then
            s.WriteLine(msLogHeader & Now)
            s.Close()
        End If
        mMutex = New Mutex
        ActivityLog.Logger = Me
    End Sub

    Public Sub LogEvent(ByVal EvType As LogType, _
                        ByVal EvTarget As LogTargets, _
                        ByVal Ev As String)
        Dim s As StreamWriter ' shared streamwriter used among the switch case methods below
        Dim f As FileInfo

        Dim sPrefix As String = "" ' used for event type prefix

        ' An event passes when its value is at or below the filter. With the default ERR (2),
        ' CRITICAL and ERR are written; with WARNING (4), INFO (8) is not.
        If (EvType <= miFilterLevel) Then
            If EvTarget = LogTargets.FILE _
                Or EvTarget = LogTargets.ALL Then
                Try
                    ' Without a mutex the event is dropped.
                    If (mMutex IsNot Nothing) Then
                        Dim tmp As String

                        Select Case EvType
                            Case LogType.NONE
                                sPrefix = "NONE: "
                            Case LogType.CRITICAL
                                sPrefix = "CRITICAL: "
                            Case LogType.ERR
                                sPrefix = "ERROR: "
                            Case LogType.WARNING
                                sPrefix = "WARNING: "
                            Case LogType.DEBUG
                                sPrefix = "DEBUG: "
                            Case LogType.INFO
                                sPrefix = "INFO: "
                            Case LogType.ALL
                                sPrefix = "ALL: "
                            Case LogType.OTHER
                                sPrefix = "OTHER: "
                        End Select

                        ' The mutex is per instance, so it serializes only calls on this
                        ' logger, covering the size check, crop and append as one step.
                        mMutex.WaitOne() ' protect file access with singleton access

                        f = New FileInfo(msLogFile)

                        If Not f.Exists Then
                            s = f.CreateText()
                        Else
                            ' 1024 * 1000 * 5 = 5,120,000 bytes, measured as file length in
                            ' bytes rather than characters.
                            If f.Length > (1024 * 1000 * 5) Then ' greater 5mb
                                ' Crop the log file to 50% of its size to prevent
                                ' a file that is too large for any viewers (like notepad)
                                ' and so that the disk won't fill up.
                                Dim Reader As StreamReader = f.OpenText
                                tmp = Reader.ReadToEnd()
                                ' Mid$ is 1-based, so text of length 10 keeps characters 5 to
                                ' 10. The cut can fall inside a line, leaving a partial first
                                ' line.
                                tmp = Mid$(tmp, Len(tmp) \ 2) ' throw away the first 50% of file.
                                ' The reader must be closed first; Delete fails while the file
                                ' is still open.
                                Reader.Close()
                                f.Delete()
                                s = f.CreateText()
                                s.Write(tmp)
                                ' The truncation notice is written just before the event that
                                ' triggered it.
                                s.WriteLine("CRITICAL: " & Now & " " & "Event Log reached size limit and was truncated.")
                            Else
                                s = f.AppendText()
                            End If
                        End If
                        If Not s Is Nothing Then

                            ' Format the output string to be logged
                            sPrefix &= Now
                            ' Line layout: type prefix, timestamp in the current culture, two
                            ' spaces, event text.
                            sPrefix &= "  " & Ev

                            s.WriteLine(sPrefix)
                            s.Close()
                        End If
                        f = Nothing
                        mMutex.ReleaseMutex() ' unprotect file access with singleton access
                    End If
                Catch exLocalize As Exception
                    Try
                        mMutex.ReleaseMutex() ' unprotect file access with singleton access
                    Catch exInner As Exception
                    End Try
                End Try
            End If
        End If
    End Sub
End Class
