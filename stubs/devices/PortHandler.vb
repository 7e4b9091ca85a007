' Device stand-in (not the real hardware): one serial line. It opens the stand-in's end of a pty pair
' (socat links the other end as COMn in the controller's run folder), collects what the controller
' sends and hands it to Take, which answers complete frames and leaves the rest for later.
Public MustInherit Class PortHandler
    Protected ReadOnly PortNumber As Integer
    Private ReadOnly msPath As String
    Private mStream As FileStream
    Private ReadOnly mBuf As New List(Of Byte)
    Private mLast As DateTime = DateTime.MinValue

    Protected Sub New(ByVal Path As String, ByVal Port As Integer)
        msPath = Path
        PortNumber = Port
    End Sub

    ' Bytes older than this before a new chunk are dropped as a broken frame.
    Protected Overridable ReadOnly Property StaleMs As Integer
        Get
            Return 150
        End Get
    End Property

    ' Looks at the buffer; removes what it used and sends any reply. Returns False when it needs more bytes.
    Protected MustOverride Function Take(ByVal Buf As List(Of Byte)) As Boolean

    Protected Sub Send(ByVal Reply As Byte())
        mStream.Write(Reply, 0, Reply.Length)
        mStream.Flush()
    End Sub

    Public Sub Start()
        Dim th As New Thread(AddressOf Run)
        th.IsBackground = True
        th.Start()
    End Sub

    Private Sub Run()
        Dim tmp(1023) As Byte
        Do
            Try
                If mStream Is Nothing Then mStream = New FileStream(msPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
                Dim n As Integer = mStream.Read(tmp, 0, tmp.Length)
                If n <= 0 Then Thread.Sleep(20) : Continue Do
                If (DateTime.Now - mLast).TotalMilliseconds > StaleMs Then mBuf.Clear()
                mLast = DateTime.Now
                For i As Integer = 0 To n - 1
                    mBuf.Add(tmp(i))
                Next
                While mBuf.Count > 0 AndAlso Take(mBuf)
                End While
            Catch ex As Exception
                Console.WriteLine("devices: COM" & PortNumber & ": " & ex.Message)
                If mStream IsNot Nothing Then mStream.Dispose()
                mStream = Nothing
                Thread.Sleep(500)
            End Try
        Loop
    End Sub

    ' CRC-16/MODBUS, low byte first, over the first Len bytes.
    Public Shared Function Crc(ByVal b As IList(Of Byte), ByVal Len As Integer) As Byte()
        Dim c As Integer = &HFFFF
        For i As Integer = 0 To Len - 1
            c = c Xor b(i)
            For k As Integer = 1 To 8
                If (c And 1) <> 0 Then c = (c >> 1) Xor &HA001 Else c >>= 1
            Next
        Next
        Return {CByte(c And 255), CByte(c >> 8)}
    End Function

    Public Shared Function WithCrc(ByVal b As List(Of Byte)) As Byte()
        b.AddRange(Crc(b, b.Count))
        Return b.ToArray()
    End Function

    Public Shared Function CrcOk(ByVal b As IList(Of Byte), ByVal Len As Integer) As Boolean
        Dim c As Byte() = Crc(b, Len - 2)
        Return b(Len - 2) = c(0) AndAlso b(Len - 1) = c(1)
    End Function
End Class
