Imports B310CTRL

Namespace QUAVOVEXController
''' <summary>
''' PV and SP history of one loop. LogData keeps the loop's current PV and SP with the time, up to
''' giTotalMemoryLocation samples (the oldest are dropped). GetLoggerData returns one value per
''' Interval seconds over a window given in seconds before now (a negative end lies in the future):
''' slot i covers start + i * Interval to start + (i + 1) * Interval and holds the last sample taken
''' in it, or NODATA (above 1E12, which the GUI shows as "No Data") when there is none.
''' </summary>
Public Class clsDataArray
    Implements IDisposable

    Public Const NODATA As Single = 1.0E+13!

    Private moLoop As clsB310Loop
    Private miLogInterval As Long = 5
    Private mTimes As New List(Of Date)
    Private mPV As New List(Of Single)
    Private mSP As New List(Of Single)
    Private mLock As New Object

    Public Sub New(ByVal oLoop As clsB310Loop)
        moLoop = oLoop
    End Sub

    ' The logger passes Test through; the history is kept the same way.
    Public Sub New(ByVal oLoop As clsB310Loop, ByVal Test As Boolean)
        Me.New(oLoop)
    End Sub

    ''' <summary>Seconds between samples; used as the read interval when a read gives none.</summary>
    Public Property LogInterval() As Long
        Get
            Return miLogInterval
        End Get
        Set(ByVal value As Long)
            miLogInterval = value
        End Set
    End Property

    Public Sub LogData()
        If moLoop Is Nothing Then Exit Sub
        SyncLock mLock
            mTimes.Add(Date.Now)
            mPV.Add(moLoop.CurrValue)
            mSP.Add(moLoop.SetPoint)
            If mTimes.Count > giTotalMemoryLocation Then
                mTimes.RemoveAt(0)
                mPV.RemoveAt(0)
                mSP.RemoveAt(0)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' StartSecs and EndSecs are seconds before now; DataType "PV" or "SP". Nothing when the
    ''' window ends before it starts.
    ''' </summary>
    Public Function GetLoggerData(ByVal StartSecs As Long, ByVal EndSecs As Long, ByVal Interval As Long, ByVal DataType As String) As Single()
        If Interval <= 0 Then Interval = miLogInterval
        If Interval <= 0 Or EndSecs > StartSecs Then Return Nothing

        Dim dStart As Date = Date.Now.AddSeconds(-StartSecs)
        Dim iCount As Integer = CInt((StartSecs - EndSecs) \ Interval) + 1
        Dim Result(iCount - 1) As Single
        Dim Values As List(Of Single) = If(UCase(DataType) = "SP", mSP, mPV)

        SyncLock mLock
            Dim iSample As Integer = 0
            For iSlot As Integer = 0 To iCount - 1
                Dim dSlotStart As Date = dStart.AddSeconds(iSlot * Interval)
                Dim dSlotEnd As Date = dSlotStart.AddSeconds(Interval)
                Result(iSlot) = NODATA
                While iSample < mTimes.Count AndAlso mTimes(iSample) < dSlotEnd
                    If mTimes(iSample) >= dSlotStart Then Result(iSlot) = Values(iSample)
                    iSample += 1
                End While
            Next
        End SyncLock
        Return Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock mLock
            mTimes.Clear()
            mPV.Clear()
            mSP.Clear()
        End SyncLock
        moLoop = Nothing
    End Sub
End Class
End Namespace
