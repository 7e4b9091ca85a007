' Device stand-in (not the real hardware): the I/O modules on the module bus (COM1, 38400 8N1).
' The controller is master. Requests are [unit][fn][payload][CRC-16/MODBUS low byte first], the unit
' byte being module type * 16 + channel. Modules named in the settings file answer with the payload
' lengths the controller expects:
'   fn 0 info, fn 1 inputs, fn 3 / fn 4 (types 8 and 9)   -> [unit][fn][len][payload][CRC]
'   fn 2 outputs, fn 6 register write (type 8), fn 32+n readdress to channel n -> [unit][fn][CRC]
' Units that are not present stay silent, as an empty slot on the bus does.
Public Class ModuleBus
    Inherits PortHandler

    Public Sub New(ByVal Path As String, ByVal Port As Integer)
        MyBase.New(Path, Port)
    End Sub

    Private Shared Function RequestLength(ByVal b As List(Of Byte)) As Integer
        Select Case b(1)
            Case 0, 1, 3, 4 : Return 4
            Case 2 : Return If(b.Count < 3, 0, 3 + b(2) + 2)
            Case 6 : Return 7
            Case 32 To 47 : Return 4
            Case Else : Return -1
        End Select
    End Function

    Protected Overrides Function Take(ByVal Buf As List(Of Byte)) As Boolean
        If Buf.Count < 2 Then Return False
        Dim L As Integer = RequestLength(Buf)
        If L < 0 Then Buf.RemoveAt(0) : Return True
        If L = 0 OrElse Buf.Count < L Then Return False
        If Not CrcOk(Buf, L) Then Buf.RemoveAt(0) : Return True
        Dim f As Byte() = Buf.GetRange(0, L).ToArray()
        Buf.RemoveRange(0, L)
        Dim reply As Byte() = Answer(f)
        If reply IsNot Nothing Then Send(reply)
        Return True
    End Function

    Private Function Answer(ByVal f As Byte()) As Byte()
        Dim unit As Integer = f(0), fn As Integer = f(1), ty As Integer = f(0) \ 16
        Dim key As Integer
        Dim payload As Byte() = Nothing
        SyncLock State.Lock
            Dim m As BusModule = State.FindModule(unit, key)
            If m Is Nothing Then Return Nothing
            State.Count("polls " & unit.ToString("X2") & " fn " & fn)
            Select Case fn
                Case 0 : payload = m.Info
                Case 1 : If ty <> 8 Then payload = m.Inputs
                Case 3 : If m.Regs.Length > 0 Then payload = m.Regs
                Case 4 : If ty = 8 Then payload = m.Inputs
                Case 2
                    Dim outs As Byte() = f.Skip(3).Take(f(2)).ToArray()
                    State.Record("out " & unit.ToString("X2"), State.Hex(outs))
                    Dim words As New List(Of String)
                    For i As Integer = 0 To outs.Length - 2 Step 2
                        words.Add(CStr(outs(i) + 256 * outs(i + 1)))
                    Next
                    State.Record("outw " & unit.ToString("X2"), String.Join(" ", words))
                Case 6
                    If f(2) < m.Regs.Length Then m.Regs(f(2)) = f(3)
                    State.Record("reg " & unit.ToString("X2") & " " & f(2), CStr(f(3) + 256 * f(4)))
                Case Else       ' 32 + new channel: readdress, answered from the old unit
                    State.MoveModule(key, ty * 16 + (fn - 32))
            End Select
            If fn = 0 OrElse fn = 1 OrElse fn = 3 OrElse fn = 4 Then
                If payload Is Nothing Then Return Nothing
                Dim r As New List(Of Byte) From {CByte(unit), CByte(fn), CByte(payload.Length And 255)}
                r.AddRange(payload)
                Return WithCrc(r)
            End If
        End SyncLock
        Return WithCrc(New List(Of Byte) From {CByte(unit), CByte(fn)})
    End Function
End Class
