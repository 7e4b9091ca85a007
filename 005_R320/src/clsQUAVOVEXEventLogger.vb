' Appends timestamped, severity-tagged lines to one text file, creating it if needed. The
' constructor picks the file, writes a header line stamped with the current time, creates the
' mutex and registers the instance as PublicData.Logger. LogEvent filters each event by severity
' against FilterLevel and by target, then takes the mutex while it opens, writes and closes the
' file. Once the file passes about 5 MB, it is rewritten keeping roughly its latter half.
Imports System.IO
Imports System.Threading
Public Class clsQUAVOVEXEventLogger
    ''' <summary>
    ''' Used when the constructor receives an empty file name.
    ''' </summary>
    Private msDefaultLogFile As String = "C:\QUAVOVEXEventLog.log"
    Private msLogFile As String = ""
    Private msLogHeader As String
    Private miFilterLevel As LogType
    ''' <summary>
    ''' An unnamed Mutex only serialises threads within this process that share this instance.
    ''' </summary>
    Private mMutex As Mutex

    ''' <summary>
    ''' The values are powers of two, but LogEvent compares them numerically rather than as bit
    ''' masks.
    ''' </summary>
    Public Enum LogType
        NONE = 0
        CRITICAL = 1
        ERR = 2
        WARNING = 4
        INFO = 8
        DEBUG = 16
        OTHER = 32
        ALL = &HFF
    End Enum

    Public Enum LogTargets
        NONE = 0
        FILE = 1
        DATABASE = 2
        SERVER_EVENT_LOG = 4
        CONSOLE = 8
        ALL = &HFF
    End Enum

    Public Property FilterLevel() As LogType
        Get
            FilterLevel = miFilterLevel
        End Get
        Set(ByVal Value As LogType)
            miFilterLevel = Value
        End Set
    End Property

    Public Sub New(ByVal LogFile As String, ByVal LogHeader As String)
        msLogFile = LogFile
        msLogHeader = LogHeader
        ' The default filter passes only events at ERR or a lower numeric value.
        miFilterLevel = LogType.ERR

        If msLogFile = "" Then
            msLogFile = msDefaultLogFile
        End If

        Dim fiLogFile As New FileInfo(msLogFile)
        Dim swWriter As StreamWriter = Nothing

        ' AppendText keeps the existing content, and a missing file is created by the
        ' StreamWriter.
        If fiLogFile.Exists Then
            swWriter = fiLogFile.AppendText()
        Else
            swWriter = New StreamWriter(msLogFile)
        End If

        If (swWriter IsNot Nothing) Then
            swWriter.WriteLine(msLogHeader & Now())
            swWriter.Close()
        End If

        mMutex = New Mutex()
        ' Every construction replaces the registered logger with the newest instance.
        PublicData.Logger = Me
    End Sub

    Public Sub LogEvent(ByVal EvType As LogType, ByVal EvTarget As LogTargets, ByVal Ev As String)
        Dim swWriter As StreamWriter
        Dim fiLogFile As FileInfo
        Dim sStr As String = ""

        ' With the filter at ERR (2), CRITICAL (1) and ERR (2) are written and WARNING (4) is
        ' dropped. Only a target exactly equal to FILE or ALL writes, so CONSOLE, DATABASE or a
        ' combination such as FILE Or CONSOLE (9) writes nothing.
        If EvType <= miFilterLevel AndAlso (EvTarget = LogTargets.FILE Or EvTarget = LogTargets.ALL) Then
            Try
                If mMutex IsNot Nothing Then

                    Select Case EvType
                        Case LogType.NONE
                            sStr = "NONE: "
                        Case LogType.CRITICAL
                            sStr = "CRITICAL: "
                        Case LogType.ERR
                            sStr = "ERROR: "
                        Case LogType.WARNING
                            sStr = "WARNING: "
                        Case LogType.DEBUG
                            sStr = "DEBUG: "
                        Case LogType.INFO
                            sStr = "INFO: "
                        Case LogType.ALL
                            sStr = "ALL: "
                        Case LogType.OTHER
                            sStr = "OTHER: "
                    End Select

                    ' The check, the optional truncation and the write all happen under the mutex,
                    ' so two threads cannot rewrite the file at once.
                    mMutex.WaitOne()
                    fiLogFile = New FileInfo(msLogFile)

                    If Not fiLogFile.Exists Then
                        swWriter = fiLogFile.CreateText()
                    Else
                        ' The threshold is 5,120,000 bytes, measured by FileInfo.Length at the
                        ' time of the call.
                        If fiLogFile.Length > 5120000 Then
                            Dim srReader As StreamReader = fiLogFile.OpenText()
                            Dim sEntire As String = srReader.ReadToEnd()
                            ' Mid is 1-based, so for a 10-character text it starts at character 5
                            ' and keeps characters 5 to 10. The cut can fall in the middle of a
                            ' line.
                            sEntire = Strings.Mid(sEntire, Strings.Len(sEntire) \ 2)
                            srReader.Close()
                            fiLogFile.Delete()
                            swWriter = fiLogFile.CreateText()
                            swWriter.Write(sEntire)
                            swWriter.WriteLine("CRITICAL: " & Now() & " Event Log reached size limit and was truncated.")
                        Else
                            swWriter = fiLogFile.AppendText()
                        End If
                    End If

                    If swWriter IsNot Nothing Then
                        ' Now is converted to text in the current culture's date format.
                        sStr += Now()
                        sStr += "  " & Ev
                        swWriter.WriteLine(sStr)
                        swWriter.Close()
                    End If

                    fiLogFile = Nothing
                    mMutex.ReleaseMutex()
                End If
            Catch Exc As Exception
                Try
                    ' ReleaseMutex throws when the thread does not own the mutex, and that second
                    ' exception is discarded.
                    mMutex.ReleaseMutex()
                Catch ex2 As Exception
                End Try
            End Try
        End If
    End Sub

End Class
