' Records the history of each control loop on a fixed time grid and returns trend data from that
' history on request. A thread-pool timer fires every 500 ms. DataLogTmrElapsed records a sample
' only once the current time reaches the next scheduled timestamp, and then moves that timestamp
' on by the log interval. A mutex keeps each sampling pass from overlapping with the rebuilding of
' data arrays in RetrieveInterval and with Dispose. The retrieval window is stored as absolute
' start and end dates, and each PV or SP read converts it into seconds before now.
Imports B310CTRL

Namespace QUAVOVEXController
Public Class clsDataLogger
    Implements IDisposable

    Private mDLogTmr As System.Threading.Timer
    Private moDataArray(MAXLOOPS - 1) As clsDataArray
    Private moLoops() As B310CTRL.clsB310Loop
    Private moTmrState As StateObject

    Private mbDataLoggerFlag As Boolean
    Private mMutex As System.Threading.Mutex

    Private Class StateObject
        Public Value As Integer = 0
        Public TmrRef As System.Threading.Timer = Nothing
        Public TmrOn As Boolean = False
    End Class

    Private Sub DataLogTmrElapsed(ByVal State As Object)

        ' The flag skips a tick while an earlier pass is still running, because ticks arrive every
        ' 500 ms. It is cleared after the early return and after the sampling pass.
        If Not mbDataLoggerFlag Then    'Do not enter if thread is already running.
            mbDataLoggerFlag = True

            ' With a 5 s interval and the next stamp at t=5 s, ticks at t=4.5 s return early. The
            ' first tick at or after t=5 s records a sample and moves the stamp to t=10 s.
            ' Stepping from the old stamp rather than from Now keeps the samples on a fixed grid.
            If Date.Compare(Date.Now, mdNextDLogTimestamp) < 0 Then
                mbDataLoggerFlag = False
                Exit Sub
            Else
                mdNextDLogTimestamp = DateAdd(DateInterval.Second, miLogInterval, mdNextDLogTimestamp)
            End If

            mLogCount += 1
            If Not (EvLogger Is Nothing) Then EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.Console, "DataLogger TimerElapsed")
            If moLoops IsNot Nothing Then

                ' The mutex is held for the whole pass, so RetrieveInterval(0) or Dispose cannot
                ' replace or free an array partway through.
                mMutex.WaitOne()

                For I As Integer = 0 To (MAXLOOPS - 1)
                    ' Each loop has its own Try, so an exception on one loop is logged and the
                    ' remaining loops are still sampled.
                    Try
                        If (Not (moLoops(I) Is Nothing)) AndAlso moLoops(I).Active Then
                            moDataArray(I).LogData()
                        End If
                    Catch ex As Exception
                        If Not (EvLogger Is Nothing) Then EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.Console, ex.Message + ex.StackTrace)
                    End Try
                Next

                mMutex.ReleaseMutex()
                mbDataLoggerFlag = False
                If Not (EvLogger Is Nothing) Then EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.Console, "DataLogger TimerElapsed Exit")

            End If
        End If

    End Sub

    ''' <summary>
    ''' moLoops must be set before InitializeTrendSettings, which reads it. The timer is created
    ''' last, so its first tick finds the arrays ready. The first sample comes about 5 s after
    ''' construction.
    ''' </summary>
    Public Sub New(ByRef Loops() As B310CTRL.clsB310Loop)
        If Not (EvLogger Is Nothing) Then EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.Console, "New clsDataLogger")
        mMutex = New System.Threading.Mutex
        moLoops = Loops
        mLogCount = 0
        mbDataLoggerFlag = False
        miRetrieveInterval = 30

        mdRetrieveStart = Date.Now
        ' By default the window starts now and ends 14400 s (four hours) later.
        mdRetrieveEnd = mdRetrieveStart.AddSeconds(14400)

        ReDim moDataArray(MAXLOOPS - 1)
        InitializeTrendSettings()
        mdNextDLogTimestamp = DateAdd(DateInterval.Second, 5, Date.Now)

        moTmrState = New StateObject

        Dim tmrCall As New System.Threading.TimerCallback(AddressOf DataLogTmrElapsed)

        mDLogTmr = New System.Threading.Timer(tmrCall, moTmrState, 500, 500)
    End Sub
    ''' <summary>
    ''' Same as the other constructor, except that Test is passed on to every clsDataArray.
    ''' </summary>
    Public Sub New(ByRef Loops() As B310CTRL.clsB310Loop, ByVal Test As Boolean)
        If Not (EvLogger Is Nothing) Then EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.Console, "New clsDataLogger")
        mMutex = New System.Threading.Mutex
        moLoops = Loops
        mLogCount = 0
        mbDataLoggerFlag = False

        miRetrieveInterval = 30

        mdRetrieveStart = Date.Now
        mdRetrieveEnd = mdRetrieveStart.AddSeconds(14400)


        ReDim moDataArray(MAXLOOPS - 1)
        InitializeTrendSettings(Test)
        mdNextDLogTimestamp = DateAdd(DateInterval.Second, 5, Date.Now)

        moTmrState = New StateObject

        Dim tmrCall As New System.Threading.TimerCallback(AddressOf DataLogTmrElapsed)

        mDLogTmr = New System.Threading.Timer(tmrCall, moTmrState, 500, 500)

    End Sub

    Private mdRetrieveStart As Date
    Private mdRetrieveEnd As Date
    Private miRetrieveInterval As Long

    Private mLogCount As Long
    Public Property DataLogStart() As Date
        Get
            Return mdRetrieveStart
        End Get
        Set(ByVal value As Date)
            ' OPCSvr.DLogChanged is raised only when the value actually changes.
            If value <> mdRetrieveStart Then OPCSvr.DLogChanged = True
            mdRetrieveStart = value
        End Set
    End Property

    Public Property DataLogEnd() As Date
        Get
            Return mdRetrieveEnd
        End Get
        Set(ByVal value As Date)
            If value <> mdRetrieveEnd Then OPCSvr.DLogChanged = True
            mdRetrieveEnd = value
        End Set
    End Property

    Public Property RetrieveInterval() As Long
        Get
            Return miRetrieveInterval
        End Get
        Set(ByVal value As Long)
            ' Zero acts as a reset command. It replaces each existing data array with a new, empty
            ' one for the same loop and carries over the current log interval. The stored retrieve
            ' interval does not change.
            If value = 0 Then
                mMutex.WaitOne()
                Try
                    For I As Integer = 0 To MAXLOOPS - 1
                        If Not moDataArray(I) Is Nothing Then
                            moDataArray(I).Dispose()
                            moDataArray(I) = New clsDataArray(moLoops(I))
                            moDataArray(I).LogInterval = miLogInterval
                        End If
                    Next
                Finally
                    mMutex.ReleaseMutex()
                End Try
            ElseIf value <> miRetrieveInterval Then
                OPCSvr.DLogChanged = True
                miRetrieveInterval = value
            Else
                miRetrieveInterval = value
            End If
        End Set
    End Property

    Private miLogInterval As Long
    Private mdNextDLogTimestamp As Date
    Public Property LogInterval() As Long
        Get
            Return miLogInterval
        End Get
        Set(ByVal value As Long)
            ' The value is rounded up to one of 5, 10, 30 or 60 s. For example, 12 becomes 30, 0
            ' or a negative value becomes 5, and 90 becomes 60. The next scheduled timestamp is
            ' not moved, so the new spacing starts after the next recorded sample.
            If value <= 5 Then
                miLogInterval = 5
            ElseIf (value <= 10) Then
                miLogInterval = 10
            ElseIf (value <= 30) Then
                miLogInterval = 30
            Else
                miLogInterval = 60
            End If

            For Lp As Integer = 0 To MAXLOOPS - 1
                moDataArray(Lp).LogInterval = miLogInterval
            Next

        End Set
    End Property

    ''' <summary>
    ''' Builds a new data array for every loop index, including indexes whose moLoops entry is
    ''' Nothing. It also resets the interval to 5 s.
    ''' </summary>
    Public Sub InitializeTrendSettings(Optional ByVal Test As Boolean = False)
        miLogInterval = 5   'Sets logging interval to five seconds

        For I As Integer = 0 To MAXLOOPS - 1
            If Not Test Then
                moDataArray(I) = New clsDataArray(moLoops(I))
            Else
                moDataArray(I) = New clsDataArray(moLoops(I), Test)
            End If
            moDataArray(I).LogInterval = 5
        Next
    End Sub

    Public Function GetPVDLogArray(ByVal LoopNum As Integer) As Single()
        Dim LogStart, LogEnd As Long
        ' DateDiff(start, Now) gives an age in seconds. If the start was 600 s ago and the end is
        ' 3600 s ahead, LogStart is 600 and LogEnd is -3600.
        LogStart = DateDiff(DateInterval.Second, mdRetrieveStart, Date.Now)
        LogEnd = DateDiff(DateInterval.Second, mdRetrieveEnd, Date.Now)

        If Not moDataArray(LoopNum) Is Nothing Then
            Return moDataArray(LoopNum).GetLoggerData(LogStart, LogEnd, miRetrieveInterval, "PV")
        Else
            Return Nothing
        End If
    End Function

    Public Function GetSPDLogArray(ByVal LoopNum As Integer) As Single()
        Dim LogStart, LogEnd As Long
        LogStart = DateDiff(DateInterval.Second, mdRetrieveStart, Date.Now)
        LogEnd = DateDiff(DateInterval.Second, mdRetrieveEnd, Date.Now)

        If Not moDataArray(LoopNum) Is Nothing Then
            Return moDataArray(LoopNum).GetLoggerData(LogStart, LogEnd, miRetrieveInterval, "SP")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Unlike LogInterval, this passes the value through without rounding and leaves miLogInterval
    ''' alone, so the timer's schedule stays the same.
    ''' </summary>
    Public Sub SetLogInterval(ByVal Interval As Integer)
        For I As Integer = 0 To MAXLOOPS - 1
            moDataArray(I).LogInterval = Interval
        Next
    End Sub

    ''' <summary>
    ''' Only Unit 0 maps to loops. An out-of-range LpNum raises an exception, which is logged, and
    ''' Nothing is returned.
    ''' </summary>
    Default Public ReadOnly Property TrendLp(ByVal Unit As Integer, ByVal LpNum As Integer) As B310CTRL.clsB310Loop
        Get
            Try
                If Unit = 0 Then
                    Return moLoops(LpNum)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                If Not EvLogger Is Nothing Then EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.Console, ex.Message + ex.StackTrace)
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property LogCount() As Long
        Get
            Return mLogCount
        End Get
    End Property

    ''' <summary>
    ''' This is true while a sampling pass is running.
    ''' </summary>
    Public ReadOnly Property LogThrdStat() As Boolean
        Get
            Return mbDataLoggerFlag
        End Get
    End Property

    ' IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' The timer is stopped first so that no new pass can start. Taking the mutex then waits for
    ''' any pass already running to finish before the arrays are disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not mDLogTmr Is Nothing Then
            mDLogTmr.Change(-1, -1)
            mDLogTmr.Dispose()
            mDLogTmr = Nothing
        End If

        mMutex.WaitOne()
        Try
            For I As Integer = 0 To MAXLOOPS - 1
                moDataArray(I).Dispose()
                moDataArray(I) = Nothing
            Next
            moLoops = Nothing
        Finally
            mMutex.ReleaseMutex()
        End Try
    End Sub
End Class
End Namespace
