' Device stand-in (not the real hardware): the thermal mass-flow controllers on the TMFC line (COM2).
' Requests are HART-style short frames: FF FF FF 02 (80|address) command length data XOR, the XOR
' taken from the 02 through the data. A TMFC named in the settings file answers
' FF FF 06 (80|address) command ... XOR with the bytes at the offsets the controller reads:
'   01 value:     [5]=7, status 2 bytes, unit code, flow as a float high byte first at 9-12
'   00 name:      [5]=14, status, 12 name characters at 8-19
'   80h identity: [5]=21, status, model at 8-9, device id at 11-14, firmware revision at 23-26
'   99h find a parameter by its 16-character name: [5]=33h, parameter id at [8]
'   82h read parameter (data 33h id 0): [5]=9 (float), float low byte first at 11-14
'   92h write setpoint (data 1 + float high byte first), 06 new address, 27h network state: acknowledged
' Addresses 4-7 are the sparge TMFCs, 8 the overlay one.
Public Class TmfcLine
    Inherits PortHandler

    Private Shared ReadOnly ParamNames As String() = {"Nenndurchfluss_1", "QFaktor       _1", "TEMP_MESS       "}

    Public Sub New(ByVal Path As String, ByVal Port As Integer)
        MyBase.New(Path, Port)
    End Sub

    Protected Overrides Function Take(ByVal Buf As List(Of Byte)) As Boolean
        Dim p As Integer = Buf.IndexOf(&HFF)
        If p < 0 Then Buf.Clear() : Return False
        Dim q As Integer = p
        While q < Buf.Count AndAlso Buf(q) = &HFF
            q += 1
        End While
        If q + 4 > Buf.Count Then Return False
        If Buf(q) <> 2 Then Buf.RemoveRange(0, q) : Return True
        Dim L As Integer = Buf(q + 3)
        If q + 4 + L + 1 > Buf.Count Then Return False
        Dim x As Byte = 0
        For i As Integer = q To q + 3 + L
            x = x Xor Buf(i)
        Next
        If x <> Buf(q + 4 + L) Then Buf.RemoveRange(0, q + 1) : Return True
        Dim addr As Integer = Buf(q + 1) And &H7F, cmd As Integer = Buf(q + 2)
        Dim data As Byte() = Buf.GetRange(q + 4, L).ToArray()
        Buf.RemoveRange(0, q + 4 + L + 1)
        Dim payload As Byte() = Answer(addr, cmd, data)
        If payload IsNot Nothing Then
            Dim r As New List(Of Byte) From {&HFF, &HFF, 6, CByte(&H80 Or addr), CByte(cmd)}
            r.AddRange(payload)
            Dim cs As Byte = 0
            For i As Integer = 2 To r.Count - 1
                cs = cs Xor r(i)
            Next
            r.Add(cs)
            Send(r.ToArray())
        End If
        Return True
    End Function

    Private Function Answer(ByVal Addr As Integer, ByVal Cmd As Integer, ByVal Data As Byte()) As Byte()
        Dim key As Integer
        SyncLock State.Lock
            Dim t As Tmfc = State.FindTmfc(Addr, key)
            If t Is Nothing Then Return Nothing
            State.Count("polls tmfc " & key & " cmd " & Cmd.ToString("X2"))
            Select Case Cmd
                Case &H1
                    Return New Byte() {7, 0, 0, 0}.Concat(BigEndian(t.Flow)).ToArray()
                Case &H0
                    Return New Byte() {14, 0, 0}.Concat(Text.Encoding.ASCII.GetBytes(t.Name.PadRight(12).Substring(0, 12))).ToArray()
                Case &H80
                    Dim r As New List(Of Byte) From {21, 0, 0}
                    r.AddRange(BitConverter.GetBytes(CUShort(t.Model And &HFFFF)))
                    r.Add(0)
                    r.AddRange(BitConverter.GetBytes(t.DeviceId))
                    r.AddRange(New Byte(7) {})
                    r.AddRange(t.Rev.Concat(New Byte(3) {}).Take(4))
                    Return r.ToArray()
                Case &H99
                    Dim name As String = Text.Encoding.ASCII.GetString(Data, 1, Math.Max(0, Data.Length - 1))
                    Dim id As Integer = Array.IndexOf(ParamNames, name) + 1
                    Return New Byte() {If(id > 0, CByte(&H33), CByte(0)), 0, 0, CByte(id)}
                Case &H82
                    Dim v As Single
                    Select Case If(Data.Length > 1, Data(1), 0)
                        Case 1 : v = t.Range
                        Case 2 : v = t.QFactor
                        Case 3 : v = t.Temp
                        Case Else : Return New Byte() {0, 0, 0}
                    End Select
                    Return New Byte() {9, 0, 0, 0, 0, 0}.Concat(BitConverter.GetBytes(v)).ToArray()
                Case &H92
                    If Data.Length >= 5 Then
                        Dim sp As Single = BitConverter.ToSingle(Data.Skip(1).Take(4).Reverse().ToArray(), 0)
                        State.Record("tmfc " & key & " sp", sp.ToString(Globalization.CultureInfo.InvariantCulture))
                    End If
                    Return New Byte() {7, 0, 0}.Concat(Data).ToArray()
                Case &H6
                    If Data.Length >= 1 Then State.MoveTmfc(key, Data(0))
                    Return New Byte() {3, 0, 0}.Concat(Data).ToArray()
                Case &H27
                    Return New Byte() {3, 0, 0}.Concat(Data).ToArray()
            End Select
        End SyncLock
        Return Nothing
    End Function

    Private Shared Function BigEndian(ByVal v As Single) As Byte()
        Dim b As Byte() = BitConverter.GetBytes(v)
        Array.Reverse(b)
        Return b
    End Function
End Class
