' Device stand-in (not the real hardware): a serial instrument on COM24-31, read by a serial loop
' as its DCF file describes.
'   ASCII:  when what arrived ends with the request text of the settings file, the reply text is
'           sent; whatever came before the request is the last command (for example a setpoint).
'   Modbus RTU: FC03 reads holding registers, FC10 writes them; other addresses stay silent.
Public Class SerialInstrument
    Inherits PortHandler

    Public Sub New(ByVal Path As String, ByVal Port As Integer)
        MyBase.New(Path, Port)
    End Sub

    ' The controller may pause up to 5 s between the characters of one frame (CharSpace).
    Protected Overrides ReadOnly Property StaleMs As Integer
        Get
            Return 6000
        End Get
    End Property

    Protected Overrides Function Take(ByVal Buf As List(Of Byte)) As Boolean
        Dim ins As Instrument = Nothing
        SyncLock State.Lock
            If Not State.Instruments.TryGetValue(PortNumber, ins) Then Buf.Clear() : Return False
        End SyncLock
        If ins.Modbus Then Return TakeModbus(ins, Buf)
        Dim req As Byte() = ins.Request
        If req.Length = 0 OrElse Buf.Count < req.Length Then Return False
        For i As Integer = 0 To req.Length - 1
            If Buf(Buf.Count - req.Length + i) <> req(i) Then
                If Buf.Count > 4096 Then Buf.Clear()
                Return False
            End If
        Next
        If Buf.Count > req.Length Then State.Record("com " & PortNumber & " cmd", State.Printable(Buf.Take(Buf.Count - req.Length)))
        State.Count("polls com " & PortNumber)
        Buf.Clear()
        Send(ins.Reply)
        Return False
    End Function

    Private Function TakeModbus(ByVal ins As Instrument, ByVal Buf As List(Of Byte)) As Boolean
        If Buf.Count < 2 Then Return False
        Dim L As Integer
        If Buf(1) = 3 Then
            L = 8
        ElseIf Buf(1) = &H10 Then
            If Buf.Count < 7 Then Return False
            L = 7 + Buf(6) + 2
        Else
            Buf.RemoveAt(0) : Return True
        End If
        If Buf.Count < L Then Return False
        If Not CrcOk(Buf, L) Then Buf.RemoveAt(0) : Return True
        Dim f As Byte() = Buf.GetRange(0, L).ToArray()
        Buf.RemoveRange(0, L)
        If f(0) <> ins.Address Then Return True
        Dim start As Integer = f(2) * 256 + f(3), n As Integer = f(4) * 256 + f(5)
        Dim r As New List(Of Byte) From {f(0), f(1)}
        SyncLock State.Lock
            If f(1) = 3 Then
                State.Count("polls com " & PortNumber)
                r.Add(CByte((2 * n) And 255))
                For i As Integer = 0 To n - 1
                    Dim v As Integer = 0
                    ins.Registers.TryGetValue(start + i, v)
                    r.Add(CByte(v \ 256)) : r.Add(CByte(v And 255))
                Next
            Else
                Dim vals As New List(Of String)
                For i As Integer = 0 To n - 1
                    Dim v As Integer = f(7 + 2 * i) * 256 + f(8 + 2 * i)
                    ins.Registers(start + i) = v
                    vals.Add(CStr(v))
                Next
                Dim s As String = String.Join(" ", vals)
                If n = 2 Then s &= " (float " & BitConverter.ToSingle({f(10), f(9), f(8), f(7)}, 0).ToString(Globalization.CultureInfo.InvariantCulture) & ")"
                State.Record("com " & PortNumber & " reg " & start, s)
                r.AddRange(f.Skip(2).Take(4))
            End If
        End SyncLock
        Send(WithCrc(r))
        Return True
    End Function
End Class
