' Device stand-in (not the real hardware): the state the stand-in answers from.
' The settings file says which bus modules, TMFCs and serial instruments are present and what their
' inputs read; it is reread whenever it changes. The state file records what the controller last
' wrote (module outputs, register writes, TMFC setpoints and addresses, instrument commands) and how
' often each module was polled. Nothing here simulates the process: inputs change only when the
' settings file changes.
Imports System.Globalization
Imports System.Text

Public Class BusModule
    Public Info As Byte()       ' payload of the fn 0 reply
    Public Inputs As Byte()     ' payload of the fn 1 reply (fn 4 for type 8)
    Public Regs As Byte()       ' payload of the fn 3 reply (types 8 and 9)
End Class

Public Class Tmfc
    Public Name As String = "TMFC"
    Public Flow As Single = 0
    Public Temp As Single = 25
    Public Range As Single = 20
    Public QFactor As Single = 1
    Public Model As Integer = 1
    Public DeviceId As Integer = 1
    Public Rev As Byte() = {1, 0, 0, 0}
End Class

Public Class Instrument
    Public Modbus As Boolean
    Public Address As Integer
    Public Request As Byte() = {}
    Public Reply As Byte() = {}
    Public Registers As New Dictionary(Of Integer, Integer)
End Class

Public Module State
    Public ReadOnly Lock As New Object
    Public Modules As New Dictionary(Of Integer, BusModule)        ' by unit byte in the settings file
    Public Tmfcs As New Dictionary(Of Integer, Tmfc)               ' by address in the settings file
    Public Instruments As New Dictionary(Of Integer, Instrument)   ' by COM number
    Public BusPort As Integer = 1
    Public TmfcPort As Integer = 2
    ' Changes the controller made: readdressed modules and TMFCs (settings key -> current one).
    Private ReadOnly UnitMoves As New Dictionary(Of Integer, Integer)
    Private ReadOnly TmfcMoves As New Dictionary(Of Integer, Integer)
    Private ReadOnly Written As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
    Private mbDirty As Boolean = True

    Public Function InfoLen(ByVal ModType As Integer) As Integer
        Select Case ModType
            Case 1 : Return 68      ' 20 info characters + 48 bytes of ISM probe info
            Case 8 : Return 16
            Case 9 : Return 100     ' the channel's 80 probe info bytes start at 20
            Case Else : Return 20
        End Select
    End Function

    Public Function InputLen(ByVal ModType As Integer) As Integer
        Select Case ModType
            Case 0 : Return 8
            Case 1 : Return 112
            Case 2 : Return 6
            Case 3 : Return 1
            Case 8 : Return 12
            Case 9 : Return 96
            Case Else : Return 16
        End Select
    End Function

    Public Function RegLen(ByVal ModType As Integer) As Integer
        If ModType = 8 Then Return 43
        If ModType = 9 Then Return 80
        Return 0
    End Function

    '---------------------------------------------------------------- settings file
    Public Sub LoadSettings(ByVal Path As String)
        Dim mods As New Dictionary(Of Integer, BusModule)
        Dim tm As New Dictionary(Of Integer, Tmfc)
        Dim ins As New Dictionary(Of Integer, Instrument)
        Dim iBus As Integer = 1, iTmfc As Integer = 2
        Dim lineNo As Integer = 0
        For Each sLine As String In File.ReadAllLines(Path)
            lineNo += 1
            Try
                Dim t As List(Of String) = Tokens(sLine)
                If t.Count = 0 Then Continue For
                Select Case t(0).ToLowerInvariant()
                    Case "busport" : iBus = CInt(t(1))
                    Case "tmfcport" : iTmfc = CInt(t(1))
                    Case "module"
                        Dim unit As Integer = Convert.ToInt32(t(1), 16)
                        Dim ty As Integer = unit \ 16
                        Dim m As New BusModule With {.Info = New Byte(InfoLen(ty) - 1) {}, .Inputs = New Byte(InputLen(ty) - 1) {}, .Regs = New Byte(RegLen(ty) - 1) {}}
                        Dim text As String = RestOfLine(sLine, 2).PadRight(20)
                        PutBytes(m.Info, If(ty = 9, 20, 0), Encoding.ASCII.GetBytes(text.Substring(0, Math.Min(20, m.Info.Length))))
                        mods(unit) = m
                    Case "info", "in", "reg"
                        Dim m As BusModule = mods(Convert.ToInt32(t(1), 16))
                        Dim blk As Byte() = If(t(0) = "info", m.Info, If(t(0) = "in", m.Inputs, m.Regs))
                        PutBytes(blk, CInt(t(2)), ValueBytes(t(3), t, 4, RestOfLine(sLine, 4)))
                    Case "tmfc"
                        Dim x As New Tmfc
                        For i As Integer = 2 To t.Count - 1
                            Dim kv As String() = t(i).Split("="c)
                            Select Case kv(0).ToLowerInvariant()
                                Case "name" : x.Name = kv(1)
                                Case "flow" : x.Flow = Sng(kv(1))
                                Case "temp" : x.Temp = Sng(kv(1))
                                Case "range" : x.Range = Sng(kv(1))
                                Case "qfactor" : x.QFactor = Sng(kv(1))
                                Case "model" : x.Model = CInt(kv(1))
                                Case "id" : x.DeviceId = CInt(kv(1))
                                Case "rev" : x.Rev = kv(1).Split("."c).Select(Function(s) CByte(s)).ToArray()
                            End Select
                        Next
                        tm(CInt(t(1))) = x
                    Case "ascii"
                        ins(CInt(t(1))) = New Instrument With {.Request = Unescape(t(2)), .Reply = Unescape(t(3))}
                    Case "modbus"
                        ins(CInt(t(1))) = New Instrument With {.Modbus = True, .Address = CInt(t(2))}
                    Case "hreg"
                        Dim r As Integer = CInt(t(2))
                        Dim v As Byte() = ValueBytes(t(3), t, 4, "")
                        If t(3) = "w" Then Array.Reverse(v)        ' one register
                        If t(3) = "f" Or t(3) = "l" Then Array.Reverse(v) ' two registers, high word first
                        For i As Integer = 0 To v.Length \ 2 - 1
                            ins(CInt(t(1))).Registers(r + i) = v(2 * i) * 256 + v(2 * i + 1)
                        Next
                    Case Else
                        Console.WriteLine("devices: line " & lineNo & " not understood: " & sLine)
                End Select
            Catch ex As Exception
                Console.WriteLine("devices: line " & lineNo & " skipped (" & ex.Message & "): " & sLine)
            End Try
        Next
        SyncLock Lock
            Modules = mods : Tmfcs = tm : Instruments = ins : BusPort = iBus : TmfcPort = iTmfc
        End SyncLock
    End Sub

    ' Words split at blanks; "..." keeps blanks and allows the escapes \r \n \t \" \\ \xNN.
    Private Function Tokens(ByVal sLine As String) As List(Of String)
        Dim res As New List(Of String)
        Dim i As Integer = 0
        If sLine.TrimStart().StartsWith("#") Then Return res
        While i < sLine.Length
            If Char.IsWhiteSpace(sLine(i)) Then
                i += 1
            ElseIf sLine(i) = """"c Then
                Dim sb As New StringBuilder("""")
                i += 1
                While i < sLine.Length AndAlso sLine(i) <> """"c
                    If sLine(i) = "\"c AndAlso i + 1 < sLine.Length Then sb.Append(sLine(i)) : i += 1
                    sb.Append(sLine(i)) : i += 1
                End While
                i += 1
                res.Add(sb.ToString())
            ElseIf sLine(i) = "#"c Then
                Exit While      ' a comment after the values
            Else
                Dim j As Integer = i
                While j < sLine.Length AndAlso Not Char.IsWhiteSpace(sLine(j))
                    j += 1
                End While
                res.Add(sLine.Substring(i, j - i))
                i = j
            End If
        End While
        Return res
    End Function

    ' The text after the first n words of the line.
    Private Function RestOfLine(ByVal sLine As String, ByVal n As Integer) As String
        Dim s As String = sLine.TrimStart()
        For i As Integer = 1 To n
            Dim p As Integer = s.IndexOfAny({" "c, ControlChars.Tab})
            If p < 0 Then Return ""
            s = s.Substring(p).TrimStart()
        Next
        Return s
    End Function

    Public Function Unescape(ByVal s As String) As Byte()
        If s.StartsWith("""") Then s = s.Substring(1)
        Dim res As New List(Of Byte)
        Dim i As Integer = 0
        While i < s.Length
            If s(i) = "\"c AndAlso i + 1 < s.Length Then
                Select Case s(i + 1)
                    Case "r"c : res.Add(13)
                    Case "n"c : res.Add(10)
                    Case "t"c : res.Add(9)
                    Case "x"c : res.Add(Convert.ToByte(s.Substring(i + 2, 2), 16)) : i += 2
                    Case Else : res.Add(CByte(AscW(s(i + 1))))
                End Select
                i += 2
            Else
                res.Add(CByte(AscW(s(i)) And 255)) : i += 1
            End If
        End While
        Return res.ToArray()
    End Function

    Private Function Sng(ByVal s As String) As Single
        Return Single.Parse(s, CultureInfo.InvariantCulture)
    End Function

    ' b = byte, w = 16-bit word low byte first, f = float low byte first, F = float high byte first,
    ' l = 32-bit integer low byte first, s = text, x = hex bytes.
    Private Function ValueBytes(ByVal Kind As String, ByVal t As List(Of String), ByVal First As Integer, ByVal Rest As String) As Byte()
        Select Case Kind
            Case "b" : Return {CByte(t(First))}
            Case "w" : Return BitConverter.GetBytes(CUShort(CInt(t(First)) And &HFFFF))
            Case "l" : Return BitConverter.GetBytes(CInt(t(First)))
            Case "f" : Return BitConverter.GetBytes(Sng(t(First)))
            Case "F" : Return BitConverter.GetBytes(Sng(t(First))).Reverse().ToArray()
            Case "s" : Return Unescape(Rest)
            Case "x" : Return t.Skip(First).Select(Function(h) Convert.ToByte(h, 16)).ToArray()
        End Select
        Throw New FormatException("unknown value kind " & Kind)
    End Function

    Private Sub PutBytes(ByVal Dest As Byte(), ByVal Offset As Integer, ByVal Src As Byte())
        For i As Integer = 0 To Src.Length - 1
            If Offset + i < Dest.Length Then Dest(Offset + i) = Src(i)
        Next
    End Sub

    '---------------------------------------------------------------- lookups (call within SyncLock Lock)
    Public Function FindModule(ByVal Unit As Integer, ByRef Key As Integer) As BusModule
        For Each k As Integer In Modules.Keys
            Dim cur As Integer = If(UnitMoves.ContainsKey(k), UnitMoves(k), k)
            If cur = Unit Then Key = k : Return Modules(k)
        Next
        Return Nothing
    End Function

    Public Sub MoveModule(ByVal Key As Integer, ByVal NewUnit As Integer)
        UnitMoves(Key) = NewUnit
        Record("unit " & Key.ToString("X2"), NewUnit.ToString("X2"))
    End Sub

    Public Function FindTmfc(ByVal Address As Integer, ByRef Key As Integer) As Tmfc
        For Each k As Integer In Tmfcs.Keys
            Dim cur As Integer = If(TmfcMoves.ContainsKey(k), TmfcMoves(k), k)
            If cur = Address Then Key = k : Return Tmfcs(k)
        Next
        Return Nothing
    End Function

    Public Sub MoveTmfc(ByVal Key As Integer, ByVal NewAddress As Integer)
        TmfcMoves(Key) = NewAddress
        Record("tmfc " & Key & " addr", CStr(NewAddress))
    End Sub

    '---------------------------------------------------------------- state file
    Public Sub Record(ByVal Key As String, ByVal Value As String)
        SyncLock Written
            Written(Key) = Value
            mbDirty = True
        End SyncLock
    End Sub

    Public Sub Count(ByVal Key As String)
        SyncLock Written
            Dim n As Integer = 0
            If Written.ContainsKey(Key) Then n = CInt(Written(Key))
            Written(Key) = CStr(n + 1)
            mbDirty = True
        End SyncLock
    End Sub

    Public Function Hex(ByVal b As IEnumerable(Of Byte)) As String
        Return String.Join(" ", b.Select(Function(x) x.ToString("X2")))
    End Function

    Public Function Printable(ByVal b As IEnumerable(Of Byte)) As String
        Dim sb As New StringBuilder
        For Each x As Byte In b
            Select Case x
                Case 13 : sb.Append("\r")
                Case 10 : sb.Append("\n")
                Case 92 : sb.Append("\\")
                Case 32 To 126 : sb.Append(ChrW(x))
                Case Else : sb.Append("\x" & x.ToString("X2"))
            End Select
        Next
        Return sb.ToString()
    End Function

    Public Sub SaveState(ByVal Path As String)
        Dim sb As New StringBuilder
        SyncLock Written
            If Not mbDirty Then Return
            mbDirty = False
            sb.Append("# device stand-in state: what the controller last wrote, and poll counts" & vbLf)
            For Each kv As KeyValuePair(Of String, String) In Written
                sb.Append(kv.Key & " = " & kv.Value & vbLf)
            Next
        End SyncLock
        Dim tmp As String = Path & ".tmp"
        File.WriteAllText(tmp, sb.ToString())
        If File.Exists(Path) Then File.Replace(tmp, Path, Nothing) Else File.Move(tmp, Path)
    End Sub
End Module
