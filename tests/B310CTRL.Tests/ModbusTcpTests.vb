Imports System.Net
Imports System.Net.Sockets

<Collection("B310")>
Public Class ModbusTcpTests

    ' The server listens on this machine's own address (the first IPv4 address of its name).
    Private Shared Function Connect() As TcpClient
        Ctl()
        Dim oAddr As IPAddress = Array.Find(Dns.GetHostEntry(Dns.GetHostName()).AddressList, Function(a) a.AddressFamily = AddressFamily.InterNetwork)
        For i As Integer = 1 To 60
            Try
                Dim oCl As New TcpClient()
                oCl.Connect(oAddr, 502)
                oCl.ReceiveTimeout = 3000
                Return oCl
            Catch ex As SocketException
                Threading.Thread.Sleep(250)
            End Try
        Next
        Throw New Exception("Modbus TCP server not reachable")
    End Function

    Private Shared Function Ask(oCl As TcpClient, ParamArray abPdu() As Byte) As Byte()
        Dim abReq(6 + abPdu.Length) As Byte
        abReq(0) = 0 : abReq(1) = 7 : abReq(4) = 0 : abReq(5) = CByte(abPdu.Length + 1) : abReq(6) = 1
        Array.Copy(abPdu, 0, abReq, 7, abPdu.Length)
        oCl.GetStream().Write(abReq, 0, abReq.Length)
        Dim abBuf(299) As Byte
        Dim n As Integer = oCl.GetStream().Read(abBuf, 0, 300)
        ReDim Preserve abBuf(n - 1)
        Return abBuf
    End Function

    Private Shared Function Words(f As Single) As Byte()
        Dim b() As Byte = BitConverter.GetBytes(f)
        Return New Byte() {b(3), b(2), b(1), b(0)}          ' high word first, each word big endian
    End Function

    ' FC16 writes a loop setpoint (float over two registers), FC3 reads it back, FC6 sets remote shutdown.
    <Fact>
    Public Sub WriteAndReadLoopRegisters()
        Dim oLp = SetupLoop(25, "LoopType", "6", "AliasName", "Feed(2)", "SetpointLowLimit", "0", "SetpointHighLimit", "100", "Setpoint", "10", "Active", "True")
        Using oCl = Connect()
            Dim w() As Byte = Words(37.5F)
            ' FC16 at 64 + 2 * 25 = 114, two registers, four bytes
            Dim r() As Byte = Ask(oCl, 16, 0, 114, 0, 2, 4, w(0), w(1), w(2), w(3))
            Assert.Equal(New Byte() {16, 0, 114, 0, 2}, r.Skip(7).Take(5).ToArray())
            Assert.Equal(37.5F, oLp.SetPoint)
            ' FC3 reads the same two registers
            r = Ask(oCl, 3, 0, 114, 0, 2)
            Assert.Equal(New Byte() {3, 4, w(0), w(1), w(2), w(3)}, r.Skip(7).Take(6).ToArray())
            ' loop name registers 740 + 16 * 25: the alias up to "(" as one character a register
            r = Ask(oCl, 3, CByte((740 + 400) \ 256), CByte((740 + 400) Mod 256), 0, 5)
            Assert.Equal("Feed ", String.Concat(Enumerable.Range(0, 5).Select(Function(i) ChrW(r(10 + 2 * i)))))
            ' FC6 remote shutdown register 708 + 25
            r = Ask(oCl, 6, CByte(733 \ 256), CByte(733 Mod 256), 0, 1)
            Assert.Equal(New Byte() {6, 2, 221, 0, 1}, r.Skip(7).Take(5).ToArray())
            Assert.True(oLp.RemoteShutdown)
            Assert.True(oLp.SupvShutDown)
            r = Ask(oCl, 3, CByte(733 \ 256), CByte(733 Mod 256), 0, 1)
            Assert.Equal(New Byte() {3, 2, 0, 1}, r.Skip(7).Take(4).ToArray())     ' read back as 1, like the other flags
            r = Ask(oCl, 6, CByte(733 \ 256), CByte(733 Mod 256), 0, 0)
            Assert.False(oLp.RemoteShutdown)
            ' registers 2624 on: the computer name (kernel32 GetComputerName), padded to 20, then the software version
            Ctl().SWVersion = "9.8.7"
            r = Ask(oCl, 3, CByte(2624 \ 256), CByte(2624 Mod 256), 0, 25)
            Dim sName As String = String.Concat(Enumerable.Range(0, 25).Select(Function(i) ChrW(r(10 + 2 * i))))
            Assert.Equal((Environment.MachineName & Space(20)).Substring(0, 20) & "9.8.7", sName)
            ' an unsupported function gets exception 1
            r = Ask(oCl, 4, 0, 0, 0, 1)
            Assert.Equal(New Byte() {132, 1}, r.Skip(7).Take(2).ToArray())
        End Using
    End Sub

    ' Register 8193 = 57 (what R320 writes after failed reconnects) recycles the IIS application pool.
    <Fact>
    Public Sub Register8193Value57RecyclesTheAppPool()
        Environment.SetEnvironmentVariable("IISSTUB_DIR", RunDir)
        Using oCl = Connect()
            Ask(oCl, 6, 32, 1, 0, 56)
            Assert.False(File.Exists(RunDir & "iis-state.xml") AndAlso File.ReadAllText(RunDir & "iis-state.xml").Contains("recycleCount=""1"""))
            Ask(oCl, 6, 32, 1, 0, 57)
        End Using
        Assert.Contains("recycleCount=""1""", File.ReadAllText(RunDir & "iis-state.xml"))
    End Sub

End Class
