Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports System.Management

''' <summary>
''' Runs a Modbus TCP server. ListenThread accepts clients one at a time and starts a CommHandler
''' thread for each. CommHandler passes each received frame to ProcessMessage, which reads and
''' writes controller values through ReadRegister and WriteRegister using fixed register address
''' blocks. Dispose sets StopThrd, which ends the listener loop and every client loop.
''' </summary>
Public Class clsTCPModbus
    Implements IDisposable

    ''' <summary>
    ''' Port that each new TcpListener in ListenThread is bound to, together with the current IPv4
    ''' address of the host.
    ''' </summary>
    Private miTCPPort As Integer
    Private miBytesToRead As Integer
    Private mabRcvBuff() As Byte
    Private mabTmpBuff() As Byte
    ''' <summary>
    ''' Built again on every pass of ListenThread and stopped at the end of each pass. Dispose also
    ''' stops it in case the thread is still waiting for a client.
    ''' </summary>
    Private objListener As TcpListener = Nothing
    ''' <summary>
    ''' Every register read and write goes to this controller. Dispose sets it to Nothing. Any
    ''' client thread that touches it after that throws, and the exception is caught and logged or
    ''' ends the connection.
    ''' </summary>
    Private moController As clsB310Controller
    Private ListenThrd As Thread
    ''' <summary>
    ''' Polled by ListenThread and by every CommHandler loop. Only Dispose sets it, so it also stops
    ''' client threads that are already running.
    ''' </summary>
    Private StopThrd As Boolean
    ''' <summary>
    ''' ThreadStatic, so each client thread keeps its own pending high word. The even register of a
    ''' float must arrive on the same connection as its odd register for the two words to be
    ''' combined.
    ''' </summary>
    <ThreadStatic()> Private Shared WrRegData As UShort
    ''' <summary>
    ''' Address of the last float word seen on this thread. An odd-address write is combined only
    ''' when Addr - 1 equals this value, which means its high word came just before it.
    ''' </summary>
    <ThreadStatic()> Private Shared WrRegAddr As UShort

    ''' <summary>
    ''' Set by AcceptSocketCallback and cleared by ListenThread before each accept. After WaitOne
    ''' returns, it tells a real connection apart from the 10-second timeout. Being Shared, it is
    ''' common to every instance of the class.
    ''' </summary>
    Public Shared connRequest As Boolean
    ''' <summary>
    ''' Manual-reset event, also Shared. ListenThread must reset it before each
    ''' BeginAcceptTcpClient, otherwise a Set left over from the last connection would end the next
    ''' wait at once.
    ''' </summary>
    Public Shared clientConnected As New Threading.ManualResetEvent(False)

    ''' <summary>
    ''' Starts the listener thread at once, so the port is being served before New returns. Errors
    ''' are only logged, so a caller gets an object even if the thread failed to start.
    ''' </summary>
    Public Sub New(ByVal Ctrlr As clsB310Controller, _
                   ByVal Port As Integer)
        Try
            moController = Ctrlr
            miTCPPort = Port

            ' create the listener thread
            ListenThrd = New Thread(New ThreadStart(AddressOf ListenThread))
            ListenThrd.Start()

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Standard dispose pattern. SuppressFinalize is called after the cleanup because this class
    ''' declares no finalizer of its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ' The bulk of the clean-up code is implemented in Dispose(bool)
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Try
            ' terminate the listener thread
            StopThrd = True
            If ListenThrd IsNot Nothing Then ListenThrd.Join(1000)
            ListenThrd = Nothing

            ' Stopping the listener here as well covers the case where ListenThread has not yet
            ' reached its own Stop call for the current pass.
            If objListener IsNot Nothing Then
                objListener.Stop()
                objListener = Nothing
            End If

            ' Releasing the controller here means client threads still running hit exceptions on
            ' their next register access, which ends or logs them.
            moController = Nothing

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Runs when the asynchronous accept completes. It only raises the flag and the event.
    ''' EndAcceptTcpClient is left to ListenThread, which owns the IAsyncResult.
    ''' </summary>
    Public Shared Sub AcceptSocketCallback(ByVal ar As IAsyncResult)
        connRequest = True
        clientConnected.Set()
    End Sub

    ''' <summary>
    ''' Resolves the local host name and returns the first InterNetwork (IPv4) address as text,
    ''' skipping any IPv6 entries. When the lookup fails or finds no IPv4 address it returns an
    ''' empty string. The Parse call in ListenThread then fails, which raises the controller's
    ''' IPAddressError flag.
    ''' </summary>
    Private Function GetServerIPAddr() As String
        Dim shTmp As String = ""

        Try
            For Each address As IPAddress In Dns.GetHostEntry(Dns.GetHostName()).AddressList
                If address.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    shTmp = address.ToString()
                    Exit For
                End If
            Next

        Catch ex As Exception

            shTmp = ""
        End Try

        Return shTmp
    End Function

    ''' <summary>
    ''' Each pass of the outer loop binds a fresh listener to the host's current IPv4 address and
    ''' waits up to 10 seconds for one client. It hands that client to its own thread, then stops
    ''' the listener and clears addr. Because the address is read again on every pass, a change of
    ''' address is picked up within about one wait period. At most one connection is accepted per
    ''' pass.
    ''' </summary>
    Private Sub ListenThread()
        Dim addr As IPAddress = Nothing
        Dim bDelay As Boolean = False
        Dim sAddr As String

        While Not StopThrd

            ' Keeps retrying until a listener has started. bDelay makes the first attempt
            ' immediate and every retry after a failure wait 10 seconds.
            While addr Is Nothing           ' did we fail to obtain an address?

                Try
                    If bDelay Then Thread.Sleep(10000)
                    bDelay = True

                    ' Drops any listener left from a failed attempt before a new one is bound, so
                    ' two listeners never hold the port from this thread.
                    If objListener IsNot Nothing Then
                        objListener.Stop()
                        objListener = Nothing
                    End If

                    ' get ip address
                    Try
                        sAddr = GetServerIPAddr()

                        ' If Parse fails, addr stays Nothing and the controller's IPAddressError
                        ' flag is set, so the inner loop tries again after its delay.
                        addr = IPAddress.Parse(sAddr)
                    Catch ex As Exception
                        moController.IPAddressError = True
                    End Try

                    If addr IsNot Nothing Then
                        ' Binds to the one resolved address, not to all interfaces, so clients
                        ' must connect to that address.
                        objListener = New TcpListener(addr, miTCPPort)
                        If objListener IsNot Nothing Then
                            Try
                                ' Start throws when the port cannot be bound, for example when
                                ' another socket already holds it. Clearing addr sends the loop
                                ' round for another delayed attempt.
                                objListener.Start()
                            Catch ex As Exception
                                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                                addr = Nothing
                            End Try
                        End If
                    End If

                Catch ex As Exception
                    If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                    addr = Nothing
                End Try

            End While

            Try
                ' Reset before each accept so that a Set from the previous connection cannot
                ' satisfy this wait.
                clientConnected.Reset()
                connRequest = False

                Dim iar As IAsyncResult
                ' The listener is passed as async state, but AcceptSocketCallback does not use it.
                ' The result is kept in iar for EndAcceptTcpClient.
                iar = (objListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf AcceptSocketCallback), objListener))
                ' Returns after 10 seconds or as soon as the callback sets the event. Its return
                ' value is ignored, and connRequest decides whether a client arrived.
                clientConnected.WaitOne(10000)

                If connRequest Then
                    ' process it
                    Dim client As TcpClient = objListener.EndAcceptTcpClient(iar)
                    Dim newThrd As New Thread(New ParameterizedThreadStart(AddressOf CommHandler))
                    newThrd.Start(client)
                End If

                ' The listener is stopped on every pass, whether or not a client came. Clients
                ' already accepted keep their own sockets and are not affected.
                objListener.Stop()
                objListener = Nothing

                ' Clearing bDelay and addr makes the next pass bind again at once, without the
                ' 10-second retry sleep.
                bDelay = False

                addr = Nothing

            Catch ex As Exception
                ' If an error occurs before addr is cleared, addr keeps its value. The next pass
                ' then skips the inner loop and reuses the listener still held in objListener.
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try

        End While

    End Sub

    ''' <summary>
    ''' One instance runs per connected client. It polls the socket about every 100 ms and treats
    ''' all bytes that arrive together in a burst as one request. It ends when the socket reports it
    ''' is closed, on any exception, when StopThrd is set, or after about 100 idle polls.
    ''' </summary>
    Private Sub CommHandler(ByVal Client As TcpClient)
        Dim abMsg() As Byte
        Dim abAnswer() As Byte
        Dim Connected As Boolean = False
        Dim nbrLast As Integer = 0
        Dim nbrTimes As Integer

        Connected = True
        nbrLast = 0

        While (Connected And Not StopThrd)

            Try
                ' Available is a non-blocking count of bytes already received. When it is 0 this
                ' pass reads nothing and only sleeps.
                nbrTimes = Client.Available       ' read bytes
                abMsg = Nothing

                ' Keeps appending while more bytes turn up within 50 ms, so a frame split across
                ' TCP segments is put back together. Example: 7 bytes then 5 bytes gives a 12-byte
                ' abMsg, and the second read fills indices 7 to 11.
                While nbrTimes > 0            ' did we read anything ?

                    If abMsg Is Nothing Then
                        ReDim abMsg(nbrTimes - 1)
                        Client.GetStream.Read(abMsg, 0, nbrTimes)
                    Else
                        Dim lastLen As Integer = UBound(abMsg) + 1
                        ' lastLen is the old length. ReDim Preserve grows the array by nbrTimes,
                        ' and the new bytes are read in starting at lastLen.
                        ReDim Preserve abMsg(UBound(abMsg) + nbrTimes)
                        Client.GetStream.Read(abMsg, lastLen, nbrTimes)
                    End If

                    nbrLast = 0             ' reset disconnect counter
                    Thread.Sleep(50)
                    nbrTimes = Client.Available
                End While

                ' abMsg is still Nothing when no byte arrived on this pass.
                If abMsg IsNot Nothing Then      ' did we actually receive a complete message ?

                    nbrLast = 0        ' reset disconnect counter     

                    abAnswer = ProcessMessage(abMsg)    ' yes - process it

                    ' ProcessMessage returns Nothing when a frame could not be parsed, and then no
                    ' reply is written.
                    If abAnswer IsNot Nothing Then       ' are we sending an answer ? yes
                        ' UBound + 1 is the array length, so the whole reply is sent.
                        Client.GetStream.Write(abAnswer, 0, UBound(abAnswer) + 1)
                    End If
                End If

                ' TcpClient.Connected reflects the state as of the last socket operation. A peer
                ' that closes quietly may not be noticed here, which is why the idle counter below
                ' also exists.
                If Not Client.Connected Then
                    Connected = False
                End If

                Thread.Sleep(100)
                nbrLast = nbrLast + 1

                ' nbrLast counts passes with no data, each lasting at least 100 ms, and is reset
                ' whenever data arrives. After 101 idle passes, roughly 10 seconds, the connection
                ' is dropped, so a master that polls more slowly must reconnect.
                If nbrLast > 100 Then
                    Connected = False
                End If

            Catch ex As Exception
                ' Any socket or processing error ends this client's loop. The Close call below
                ' still runs.
                Connected = False
            End Try

        End While

        ' Closes the connection and its network stream.
        Client.Close()

    End Sub

    ' this is a proprietary implementation of the Modbus Protocal TCP messaging
    ' it uses the following commands
    ' 
    '    03 - Read holding registers
    '    06 - Write single register
    '    16 - Write multiple registers
    Private Function ProcessMessage(ByVal Msg() As Byte) As Byte()
        ' Reads the Modbus TCP header: bytes 0-1 transaction id, 2-3 protocol id, 4-5 length, 6
        ' unit id, 7 function code, 8-9 start register. Every reply copies bytes 0-3 and 6 so the
        ' client can match it to its request. A frame too short for the indices used throws
        ' IndexOutOfRange, which the Catch turns into Nothing.
        Dim abTmp() As Byte
        Dim nbLen As Integer
        Dim iAddr As Integer
        Dim iFunc As Integer
        Dim iNbr As Integer
        Dim iData As Integer
        Dim iIndex As Integer

        Try

            nbLen = Msg(4) * 256 + Msg(5)   ' message length
            iFunc = Msg(7)                  ' message function
            ' Values are big-endian, high byte first. Example: bytes 0x0A,0x00 give start register
            ' 2560, the second block of calculated values in ReadRegister.
            iAddr = Msg(8) * 256 + Msg(9)   ' modbus address

            If iFunc = 3 Then

                ' read command
                iNbr = Msg(10) * 256 + Msg(11)   ' number of registers

                ' The reply is 9 header bytes plus 2 per register. Example: iNbr = 2 gives nbLen =
                ' 4 and abTmp indices 0 to 12 (13 bytes). The length field is 7: unit id,
                ' function, byte count and 4 data bytes.
                nbLen = iNbr * 2
                ReDim abTmp(0 To nbLen + 8)

                ' format response
                abTmp(0) = Msg(0)   ' id high
                abTmp(1) = Msg(1)    ' id low
                abTmp(2) = Msg(2)   ' modbus header
                abTmp(3) = Msg(3)
                abTmp(4) = 0        ' length
                abTmp(5) = nbLen + 3
                abTmp(6) = Msg(6)   ' dest address
                abTmp(7) = 3        ' function

                ' number of data bytes
                abTmp(8) = nbLen

                ' return data
                For ix As Integer = 0 To iNbr - 1
                    ' The And keeps the low 16 bits. The value is then split high byte first.
                    ' Example: 16256 (0x3F80) is stored as 63 then 128.
                    iData = ReadRegister(iAddr + ix) And 65535
                    abTmp(ix * 2 + 9) = iData \ 256
                    abTmp(ix * 2 + 10) = iData Mod 256
                Next

                ' Registers are read one by one, so a multi-register read of a float pair sees
                ' both words of the same value only if the value did not change between the two
                ' reads.
                ProcessMessage = abTmp

            ElseIf iFunc = 6 Then

                'write single register
                ReDim abTmp(0 To 11)

                ' format response
                abTmp(0) = Msg(0)   ' id high
                abTmp(1) = Msg(1)    ' id low
                abTmp(2) = Msg(2)   ' modbus header
                abTmp(3) = Msg(3)
                abTmp(4) = 0        ' length
                ' A write-single reply echoes the request: register address and value (bytes 8-11)
                ' plus the header, with a length field of 6.
                abTmp(5) = 6
                abTmp(6) = Msg(6)   ' dest address
                abTmp(7) = 6        ' function

                abTmp(8) = Msg(8)
                abTmp(9) = Msg(9)
                abTmp(10) = Msg(10)
                abTmp(11) = Msg(11)

                iData = Msg(10) * 256 + Msg(11)
                ' The reply is already built before the write. WriteRegister catches its own
                ' errors, so the echo is returned even when the write had no effect.
                WriteRegister(iAddr, iData)

                ProcessMessage = abTmp

            ElseIf iFunc = &H10 Then

                'write multiple registers
                iNbr = Msg(10) * 256 + Msg(11) - 1      ' last register index

                ' A register count of 0 makes iNbr equal to -1, so no register is written but the
                ' reply is still sent.
                For iIndex = 0 To iNbr
                    iData = Msg(13 + (iIndex * 2)) * 256 + Msg(14 + (iIndex * 2))
                    WriteRegister(iAddr + iIndex, iData)
                Next

                ReDim abTmp(0 To 11)

                ' format response
                abTmp(0) = Msg(0)   ' id high
                abTmp(1) = Msg(1)    ' id low
                abTmp(2) = Msg(2)   ' modbus header
                abTmp(3) = Msg(3)
                abTmp(4) = 0        ' length
                ' The reply echoes the start address and register count (bytes 8-11), with a
                ' length field of 6, as Modbus defines for function 16.
                abTmp(5) = 6
                abTmp(6) = Msg(6)   ' dest address
                abTmp(7) = &H10        ' function

                abTmp(8) = Msg(8)
                abTmp(9) = Msg(9)
                abTmp(10) = Msg(10)
                abTmp(11) = Msg(11)

                ProcessMessage = abTmp

            Else
                ' unhandled command
                ReDim abTmp(0 To 8)
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Modbus Command - Unsupported Function.")

                ' format response
                abTmp(0) = Msg(0)   ' id high
                abTmp(1) = Msg(1)    ' id low
                abTmp(2) = Msg(2)   ' modbus header
                abTmp(3) = Msg(3)
                abTmp(4) = 0        ' length
                abTmp(5) = 3
                abTmp(6) = Msg(6)   ' dest address
                abTmp(7) = CByte(iFunc + 128)  ' unsupported function

                ' exception code (1 - unsupported function)
                abTmp(8) = 1

                ProcessMessage = abTmp

            End If


        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            ' Returning Nothing makes CommHandler send no reply at all for this frame.
            ProcessMessage = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Maps one register address to a 16-bit value. Each float takes two registers: the even
    ''' address holds the high word and the odd address the low word, so a 64-register block covers
    ''' 32 loops. Text values are returned one character per register. Addresses outside every block
    ''' read 0, and any exception also reads 0.
    ''' </summary>
    Private Function ReadRegister(ByVal Addr As Integer) As Integer
        Dim LEParam(1) As Short
        Dim l As Integer
        Dim Chnl As Integer
        Dim ix As Integer
        Dim shTmp As String
        Dim LEFloat(3) As Byte

        Try

            ' Example: Addr 5 gives Chnl 2, and since 5 is odd it returns the low word of loop 2's
            ' CurrValue. For 1.0, GetBytes gives 00 00 80 3F. The even register returns 0x3F80
            ' (16256) and the odd register returns 0.
            If Addr < 64 Then
                'current calculated values
                Chnl = Addr \ 2
                LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).CurrValue)
                ' True only for even addresses, since integer division drops the remainder.
                If Addr = (Addr \ 2) * 2 Then
                    ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                Else
                    ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                End If

            ElseIf Addr >= 2560 And Addr < (2560 + 64) Then
                'current calculated values
                Chnl = (Addr - 2560) \ 2
                ' Addresses 2560 to 2623 repeat the calculated values at 0 to 63. The even/odd
                ' test on Addr itself still works because 2560 is even.
                LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).CurrValue)
                If Addr = (Addr \ 2) * 2 Then
                    ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                Else
                    ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                End If

            ElseIf Addr >= 64 And Addr < (64 + 64) Then
                'current setpoint values
                Chnl = (Addr - 64) \ 2
                ' Setpoints at 64 to 127. This is the only float block in the low range that
                ' WriteRegister also accepts, using the same word order.
                LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).SetPoint)
                If Addr = (Addr \ 2) * 2 Then
                    ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                Else
                    ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                End If

            ElseIf Addr >= 128 And Addr < (128 + 64) Then
                ' control output values
                Chnl = (Addr - 128) \ 2
                ' Output percent, integral, span gain and zero standard blocks below all follow
                ' the same pattern: 2 registers per loop at 128, 192, 384 and 448.
                LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).OutPercent)
                If Addr = (Addr \ 2) * 2 Then
                    ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                Else
                    ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                End If

            ElseIf Addr >= 192 And Addr < (192 + 64) Then
                ' control output integral values
                Chnl = (Addr - 192) \ 2
                LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).Integral)
                If Addr = (Addr \ 2) * 2 Then
                    ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                Else
                    ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                End If

            ElseIf Addr >= 384 And Addr < (384 + 64) Then
                ' cal span gain values
                Chnl = (Addr - 384) \ 2

                LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).CalSpanGain)
                If Addr = (Addr \ 2) * 2 Then
                    ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                Else
                    ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                End If

            ElseIf Addr >= 448 And Addr < (448 + 64) Then
                ' zero standard values
                Chnl = (Addr - 448) \ 2

                LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).ZeroStandard)
                If Addr = (Addr \ 2) * 2 Then
                    ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                Else
                    ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                End If

            ElseIf Addr >= 512 And Addr < (512 + 128) Then
                'Units
                Chnl = (Addr - 512) \ 4
                ' Units use 4 registers per loop, each holding one character code. l is the
                ' 1-based position for Mid. Example: Addr 517 is offset 5, giving Chnl 1 and l 2,
                ' the second character of loop 1's units. Shorter text is padded with spaces, and
                ' only the first four characters can be reached.
                l = ((Addr - 512) Mod 4) + 1
                shTmp = moController.Loops(Chnl).Units
                If Len(shTmp) < 4 Then
                    shTmp = shTmp & Space(4 - Len(shTmp))
                End If
                ReadRegister = Asc(Mid(shTmp, l, 1))

            ElseIf Addr = 640 Then
                'control config OITLOCK
                If moController.OITLocked Then
                    ReadRegister = 1
                Else
                    ReadRegister = 0
                End If

            ElseIf Addr >= 642 And Addr < (642 + 32) Then
                ' raw input values
                Chnl = Addr - 642
                ' One register per loop at 642 to 673. Address 641 falls into no block and reads
                ' 0.
                ReadRegister = moController.Loops(Chnl).RawInput

            ElseIf Addr >= 676 And Addr < (676 + 32) Then
                ' input offset values
                Chnl = Addr - 676
                ReadRegister = moController.Loops(Chnl).InputOffset

            ElseIf Addr >= 708 And Addr < (708 + 32) Then
                'remote shutdown
                Chnl = Addr - 708
                ' Reads 1 or 0 per loop at 708 to 739. This matches what WriteRegister accepts at
                ' the same addresses.
                If moController.Loops(Chnl).RemoteShutdown Then
                    ReadRegister = 1
                Else
                    ReadRegister = 0
                End If

            ElseIf Addr >= 740 And Addr < (740 + (32 * 16)) Then
                'loop names
                Chnl = (Addr - 740) \ 16
                ' Names use 16 registers per loop from 740. Example: Addr 757 is offset 17, giving
                ' Chnl 1 and l 2.
                l = ((Addr - 740) Mod 16) + 1
                If moController.Loops(Chnl).Active Then
                    shTmp = moController.Loops(Chnl).AliasName
                    ix = InStr(shTmp, "(")

                    ' The alias is cut at the first "(" unless that is its first character.
                    ' Example: "Tank A (pH)" becomes "Tank A " and is then padded to 16
                    ' characters.
                    If ix > 1 Then shTmp = Left(shTmp, ix - 1)
                    If Len(shTmp) < 16 Then
                        shTmp = shTmp & Space(16 - Len(shTmp))
                    End If
                Else
                    ' Inactive loops report a placeholder made from the loop index, for example
                    ' "NoLp5" followed by spaces.
                    shTmp = "NoLp" & Chnl
                    shTmp = shTmp & Space(16 - Len(shTmp))
                End If
                ReadRegister = Asc(Mid(shTmp, l, 1))

            ElseIf Addr >= 1268 And Addr < (1268 + (32 * 8)) Then
                'Operating Mode

                Dim clMode As clsB310Loop.ContMode
                Dim iType As Integer
                Dim iMod As Integer

                ' Mode text uses 8 registers per loop from 1268, read one character per register
                ' like the names.
                Chnl = (Addr - 1268) \ 8
                l = ((Addr - 1268) Mod 8) + 1
                clMode = moController.Loops(Chnl).ControlMode
                iType = moController.Loops(Chnl).LoopType
                iMod = moController.Loops(Chnl).OutputADevice

                ' Order of checks: supervisory shutdown wins over everything, then off, then an
                ' active cascade, then the mode itself. A cascade source of 32 or more does not
                ' show as "Csc".
                If moController.Loops(Chnl).SupvShutDown Then
                    shTmp = "ShutDn"
                ElseIf (clMode = clsB310Loop.ContMode.CM_OFF) Then
                    shTmp = "Off"
                ElseIf (moController.Loops(Chnl).CascadeFrom >= 0) And _
                       (moController.Loops(Chnl).CascadeFrom < 32) And _
                       (moController.Loops(Chnl).CascadeEnable) Then
                    shTmp = "Csc"
                ElseIf (clMode = clsB310Loop.ContMode.CM_AUTO) Then
                    shTmp = "On"
                ElseIf (clMode = clsB310Loop.ContMode.CM_FOAM) Then
                    shTmp = "Foam"
                ElseIf (clMode = clsB310Loop.ContMode.CM_MANUAL) Then
                    shTmp = "On"
                ElseIf (clMode = clsB310Loop.ContMode.CM_WET_ON) Then
                    shTmp = "WetOn"
                ElseIf (clMode = clsB310Loop.ContMode.CM_WET_OFF) Then
                    shTmp = "WetOff"
                ElseIf (clMode = clsB310Loop.ContMode.CM_4GAS) Then
                    shTmp = "4Gas"
                ElseIf (clMode = clsB310Loop.ContMode.CM_O2_ENRH) Then
                    shTmp = "O2Enrh"
                ElseIf (clMode = clsB310Loop.ContMode.CM_SPARGE) Then
                    shTmp = "Demand"
                ElseIf (clMode = clsB310Loop.ContMode.CM_MIX) Then
                    shTmp = "Mix"
                ElseIf (clMode = clsB310Loop.ContMode.CM_COA) Then
                    ' For these combined gas modes, a gas loop whose output A device matches the
                    ' named input type shows "Off" instead of the gas-count text.
                    If (iType = clsB310Loop.LpType.LT_GAS) And (iMod = clsB310Loop.AInType.IN_S3000) Then
                        shTmp = "Off"
                    Else
                        shTmp = "3Gas"
                    End If
                ElseIf (clMode = clsB310Loop.ContMode.CM_NH3OA) Then
                    If (iType = clsB310Loop.LpType.LT_GAS) And (iMod = clsB310Loop.AInType.IN_S3000) Then
                        shTmp = "Off"
                    Else
                        shTmp = "3Gas"
                    End If
                ElseIf (clMode = clsB310Loop.ContMode.CM_NOA) Then
                    If (iType = clsB310Loop.LpType.LT_GAS) And (iMod = clsB310Loop.AInType.IN_S2000) Then
                        shTmp = "Off"
                    Else
                        shTmp = "3Gas"
                    End If
                ElseIf (clMode = clsB310Loop.ContMode.CM_O2N2) Then
                    If (iType = clsB310Loop.LpType.LT_GAS) And _
                       ((iMod = clsB310Loop.AInType.IN_S2000) Or (iMod = clsB310Loop.AInType.IN_S4000)) Then
                        shTmp = "Off"
                    Else
                        shTmp = "2Gas"
                    End If
                ElseIf (clMode = clsB310Loop.ContMode.CM_LVL2_DRY) Then
                    shTmp = "Lv2Dry"
                ElseIf (clMode = clsB310Loop.ContMode.CM_LVL3_WET) Then
                    shTmp = "Lv3Wet"
                ElseIf (clMode = clsB310Loop.ContMode.CM_ON) Then
                    shTmp = "On"
                Else
                    ' Modes not listed here show eight spaces.
                    shTmp = Space(8)
                End If

                If Len(shTmp) < 8 Then
                    shTmp = shTmp & Space(8 - Len(shTmp))
                End If
                ReadRegister = Asc(Mid(shTmp, l, 1))

            ElseIf Addr >= 2624 And Addr < (2624 + 80) Then
                '******************************
                '   computer name implemented as a character array 
                '******************************
                l = (Addr - 2624) + 1

                ' Addresses 2624 to 2703 form 80 character registers: 20 for the computer name, 20
                ' for the software version, then 40 spaces. l is the 1-based character position.
                Dim abTmp(0 To (50 / 2) - 1) As Byte
                Dim bNull As Boolean = False
                ' Only the first 20 bytes the call fills in are used. Zero bytes become spaces, so
                ' the name field is always 20 characters.
                EdgePort.GetComputerName(abTmp, 45 / 2)
                shTmp = ""

                For ix = 0 To 19

                    If bNull = False Then
                        If abTmp(ix) <> 0 Then
                            shTmp = shTmp & Chr(abTmp(ix))
                        Else
                            shTmp = shTmp & " "     ' pad rest with spaces
                        End If
                    Else
                        shTmp = shTmp & " "         ' pad rest with spaces
                    End If
                Next

                Dim sShortName As String = shTmp

                '******************************
                '   SW version - chars 20 through 39
                '******************************

                shTmp = moController.SWVersion       ' get the software version
                ' The version is cut or padded to exactly 20 characters so that it always starts
                ' at position 21. Example: Addr 2644 gives l 21, the first character of the
                ' version.
                If Len(shTmp) >= 20 Then
                    shTmp = Left(shTmp, 20)
                Else
                    shTmp = shTmp + Space(20 - Len(shTmp))
                End If

                '****************************************************
                '  Add both strings and pad rest of buffer with spaces
                '****************************************************
                shTmp = sShortName & shTmp & Space(CInt(80 / 2))
                ReadRegister = Asc(Mid(shTmp, l, 1))

            ElseIf Addr >= 2784 And Addr < (2784 + 32) Then
                ' control mode 2
                Chnl = (Addr - 2784)
                ' The raw numeric ControlMode, one register per loop. Writes to the same addresses
                ' go through ChangeControlMode.
                ReadRegister = moController.Loops(Chnl).ControlMode

            ElseIf Addr >= 1536 And Addr < (1536 + (32 * 32)) Then
                ' loop configuration
                Chnl = (Addr - 1536) \ 32
                l = (Addr - 1536) Mod 32
                If l = 0 Then
                    ReadRegister = moController.Loops(Chnl).LoopType
                ElseIf l = 2 Then
                    ' Device in the low byte and module in the high byte. Example: device 3 on
                    ' module 1 reads 259.
                    ReadRegister = moController.Loops(Chnl).InputDevice + (moController.Loops(Chnl).InputModule * 256)
                ElseIf l = 3 Then
                    ReadRegister = moController.Loops(Chnl).InputType
                ElseIf l = 5 Then
                    ReadRegister = moController.Loops(Chnl).ControlMode
                ElseIf l = 6 Then
                    ReadRegister = moController.Loops(Chnl).OutputADevice + (moController.Loops(Chnl).OutputModuleA * 256)
                ElseIf l = 7 Then
                    ReadRegister = moController.Loops(Chnl).OutputBDevice + (moController.Loops(Chnl).OutputModuleB * 256)
                ElseIf l = 8 Then
                    ReadRegister = moController.Loops(Chnl).OutputTypeA
                ElseIf l = 9 Then
                    ReadRegister = moController.Loops(Chnl).OutputAction
                ElseIf l = 10 Then
                    If moController.Loops(Chnl).CascadeEnable Then
                        ReadRegister = 1
                    Else
                        ReadRegister = 0
                    End If
                ElseIf l = 11 Then
                    ReadRegister = moController.Loops(Chnl).CascadeFrom
                ElseIf l = 15 Then
                    ReadRegister = moController.Loops(Chnl).PWMPeriod
                ElseIf l = 16 Then
                    ReadRegister = moController.Loops(Chnl).AuxOutputDevice + (moController.Loops(Chnl).AuxOutputModule * 256)
                ElseIf l = 18 Then
                    ReadRegister = moController.Loops(Chnl).AuxOutType
                ElseIf l = 21 Then
                    ReadRegister = moController.Loops(Chnl).PumpMode
                ElseIf l = 22 Then
                    ReadRegister = moController.Loops(Chnl).PumpAssign
                ElseIf l = 24 Then
                    ReadRegister = moController.Loops(Chnl).Primary
                Else
                    ReadRegister = 0
                End If

            ElseIf (Addr >= 2816 And Addr < (2816 + (32 * 40))) Then
                ' loop tuning values
                Chnl = (Addr - 2816) \ 40
                ' Tuning uses 40 registers per loop from 2816, which is 20 float slots. l is the
                ' slot index; slots 0 to 18 are defined and slot 19 reads 0. Example: Addr 2861 is
                ' offset 45, giving Chnl 1 and slot 2 (dead band). Because 2861 is odd, it returns
                ' the low word.
                l = ((Addr - 2816) Mod 40) \ 2
                If l = 0 Then
                    ' filter gain
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).FilterGain)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If

                ElseIf l = 1 Then
                    ' filter band
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).FilterBand)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If

                ElseIf l = 2 Then
                    ' dead band
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).DeadBand)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If

                ElseIf l = 3 Then
                    ' sp low limit
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).SPLowLimit)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If

                ElseIf l = 4 Then
                    ' sp high limit
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).SPHighLimit)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 5 Then
                    ' p gain
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).PGain)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 6 Then
                    ' I gain
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).IGain)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 7 Then
                    ' D gain
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).DGain)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 8 Then
                    ' cascade gain
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).CascadeGain)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 9 Then
                    ' Cascade Offset
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).CascadeOffset)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 10 Then
                    ' abs low limit
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).ABSLowLimit)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 11 Then
                    ' abs high limit
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).ABSHighLimit)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 12 Then
                    ' norm const
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).NormConst)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 13 Then
                    ' cascade linearity
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).CascadeLinearity)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 14 Then
                    ' cascade lo lim
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).CascadeLoLim)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 15 Then
                    ' cascade hi lim
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).CascadeHiLim)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 16 Then
                    ' pump calibration flow rate
                    LEFloat = System.BitConverter.GetBytes(CSng(moController.Loops(Chnl).PumpCalFlowRate))
                    ' CSng makes GetBytes produce a four-byte Single, which the word split below
                    ' expects.
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 17 Then
                    ' pump total flow rate
                    LEFloat = System.BitConverter.GetBytes(CSng(moController.Loops(Chnl).PumpTotalFlowRate))
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                ElseIf l = 18 Then
                    ' output mult
                    LEFloat = System.BitConverter.GetBytes(moController.Loops(Chnl).OutputMult)
                    If Addr = (Addr \ 2) * 2 Then
                        ReadRegister = LEFloat(2) + (256 * LEFloat(3))
                    Else
                        ReadRegister = LEFloat(0) + (256 * LEFloat(1))
                    End If
                Else
                    ReadRegister = 0
                End If

            Else
                ' non-implemented addresses
                ReadRegister = 0

            End If

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)

            ' Nothing assigned to an Integer is 0, so a failed lookup, such as a loop index past
            ' the end of Loops, reads as 0.
            ReadRegister = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Applies one register write to the controller. Only these are handled: address 8193, the OIT
    ''' lock, setpoint floats, remote shutdown, control mode 2, some loop configuration offsets, and
    ''' tuning floats. Other addresses are ignored without error. Most branches call
    ''' SignalControlCfgChanged only when the stored value actually changes.
    ''' </summary>
    Private Sub WriteRegister(ByVal Addr As Integer, ByVal Data As Integer)
        Dim ix As Integer
        Dim l As Integer
        Dim Chnl As Integer
        Dim fTmp As Single
        Dim abTmp(0 To 3) As Byte

        Try
            If Addr = 8193 Then                 ' ControllerEnum of PCF
                ' Only the value 57 at this address calls ResetIIS. Any other value is ignored.
                If Data = 57 Then               ' Initiate a WSA reset
                    moController.ResetIIS()
                End If


            ElseIf Addr = 640 Then              ' control OITLOCK
                ' 0 unlocks and any non-zero value locks. Nothing is changed or signalled when the
                ' state already matches.
                If Data = 0 Then
                    If moController.OITLocked Then
                        moController.ChangeCtrlConfigItem(clsB310Controller.ItemType.OITLK, False)
                        moController.SignalControlCfgChanged()
                    End If
                Else
                    If Not moController.OITLocked Then
                        moController.ChangeCtrlConfigItem(clsB310Controller.ItemType.OITLK, True)
                        moController.SignalControlCfgChanged()
                    End If
                End If


            ElseIf Addr >= 64 And Addr < (64 + 64) Then
                ' loop config for primary loops
                Chnl = (Addr - 64) \ 2
                ' The even register stores the high word and waits. Example: writing 16256 to 64
                ' and then 0 to 65 assembles bytes 00 00 80 3F, which is 1.0, the setpoint of loop
                ' 0. A low word with no high word before it on this thread is dropped.
                If Addr = ((Addr \ 2) * 2) Then
                    WrRegData = Data
                    WrRegAddr = Addr
                Else
                    If (Addr - 1) = WrRegAddr Then
                        ' Bytes are laid out low word first, each word low byte first, which is
                        ' the order BitConverter.ToSingle expects on a little-endian machine.
                        abTmp(0) = Data Mod 256
                        abTmp(1) = Data \ 256
                        abTmp(2) = WrRegData Mod 256
                        abTmp(3) = WrRegData \ 256
                        fTmp = BitConverter.ToSingle(abTmp, 0)
                        moController.Loops(Chnl).SetPoint = fTmp

                    End If
                    ' After a combine, or after a dropped low word, the stored address moves to
                    ' the odd address. A repeated low word then cannot reuse the old high word.
                    WrRegAddr = Addr
                End If

            ElseIf Addr >= (708) And Addr < (708 + 32) Then
                ' loop remote shutdown
                Chnl = Addr - 708
                If moController.Loops(Chnl).RemoteShutdown <> Data Then
                    ' Any non-zero value sets remote shutdown and 0 clears it.
                    moController.Loops(Chnl).RemoteShutdown = (Data <> 0)
                    moController.SignalControlCfgChanged()
                End If

            ElseIf Addr >= (2784) And Addr < (2784 + 32) Then
                'loop operating modes 2 command
                Chnl = (Addr - 2784)
                ' One register per loop. The requested mode is passed through ChangeControlMode,
                ' which may replace it.
                ChangeControlMode(Chnl, Data)

            ElseIf Addr >= (1536) And Addr < (1536 + (32 * 32)) Then
                ' loop configuration
                Chnl = (Addr - 1536) \ 32
                ' Same layout as the configuration read. Only offsets 5, 9, 10, 11, 15, 21, 22 and
                ' 24 can be written.
                l = (Addr - 1536) Mod 32
                If l = 5 Then
                    ChangeControlMode(Chnl, Data)
                ElseIf l = 9 Then
                    'output action
                    If moController.Loops(Chnl).OutputAction <> Data Then
                        ' Values 0 to 6 select an output action. Other values match no Case and
                        ' leave the action as it was, although the change signal below is still
                        ' raised.
                        Select Case (Data)
                            Case 0
                                moController.Loops(Chnl).OutputAction = clsB310Loop.Action.AC_DIRECT
                            Case 1
                                moController.Loops(Chnl).OutputAction = clsB310Loop.Action.AC_DIRECT_W_EN
                            Case 2
                                moController.Loops(Chnl).OutputAction = clsB310Loop.Action.AC_REVERSE
                            Case 3
                                moController.Loops(Chnl).OutputAction = clsB310Loop.Action.AC_2CH_LOWP
                            Case 4
                                moController.Loops(Chnl).OutputAction = clsB310Loop.Action.AC_2CH_DIRECT
                            Case 5
                                moController.Loops(Chnl).OutputAction = clsB310Loop.Action.AC_2CH_COMP
                            Case 6
                                moController.Loops(Chnl).OutputAction = clsB310Loop.Action.AC_2CH_OVERLP
                        End Select
                        moController.SignalControlCfgChanged()
                    End If

                ElseIf l = 10 Then
                    'cascade enable
                    If (Data <> 0) And (Not moController.Loops(Chnl).CascadeEnable) Then
                        moController.Loops(Chnl).CascadeEnable = True
                        moController.SignalControlCfgChanged()
                    ElseIf (Data = 0) And (moController.Loops(Chnl).CascadeEnable) Then
                        moController.Loops(Chnl).CascadeEnable = False
                        moController.SignalControlCfgChanged()
                    End If

                ElseIf l = 11 Then
                    'cascade source
                    If moController.Loops(Chnl).CascadeFrom <> Data Then
                        ' The source loop index is stored as sent, with no range check here.
                        moController.Loops(Chnl).CascadeFrom = Data
                        moController.SignalControlCfgChanged()
                    End If

                    'pwm period
                ElseIf l = 15 Then
                    If moController.Loops(Chnl).PWMPeriod <> Data Then
                        moController.Loops(Chnl).PWMPeriod = Data
                        moController.SignalControlCfgChanged()
                    End If

                    'pump mode
                ElseIf l = 21 Then
                    ' Sets PumpMode and ControlMode to the same number directly, so the remapping
                    ' in ChangeControlMode does not apply to this path.
                    If moController.Loops(Chnl).PumpMode <> Data Then
                        moController.Loops(Chnl).PumpMode = Data
                        moController.Loops(Chnl).ControlMode = CType(Data, clsB310Loop.ContMode)
                        moController.SignalControlCfgChanged()
                    End If

                    'pump assignment
                ElseIf l = 22 Then
                    If moController.Loops(Chnl).PumpAssign <> Data Then
                        Try
                            'set cascade values to known state
                            moController.Loops(Chnl).CascadeFrom = -1
                            moController.Loops(Chnl).CascadeEnable = False
                            ' assign value
                            moController.Loops(Chnl).PumpAssign = CType(Data, clsB310Loop.PumpAsgn)
                            Select Case (Data)
                                Case clsB310Loop.PumpAsgn.ASGN_NONE      ' no assignment
                                    ' With no assignment, the output multiplier goes back to 100.
                                    moController.Loops(Chnl).OutputMult = 100

                                Case clsB310Loop.PumpAsgn.ASGN_ACID      ' acid compensation (standard cascade)
                                    ' find first primary active PH loop
                                    For ix = 0 To 31
                                        ' Takes the lowest-indexed loop that is a pH loop and
                                        ' marked Primary. Acid and base set the same values except
                                        ' the cascade gain, which is -1 for acid and +1 for base.
                                        If (moController.Loops(ix).LoopType = clsB310Loop.LpType.LT_PH) _
                                            AndAlso (moController.Loops(ix).Primary) Then
                                            ' we found one - set cascade from pH loop
                                            moController.Loops(Chnl).CascadeFrom = ix
                                            moController.Loops(Chnl).CascadeLoLim = 0
                                            moController.Loops(Chnl).CascadeHiLim = 100
                                            moController.Loops(Chnl).CascadeOffset = 0
                                            moController.Loops(Chnl).CascadeGain = -1
                                            moController.Loops(Chnl).CascadeEnable = True
                                            moController.Loops(Chnl).CascadeLinearity = 1
                                            Exit For
                                        End If
                                    Next
                                Case clsB310Loop.PumpAsgn.ASGN_BASE      ' base compensation (reverse cascade)
                                    ' find first primary active PH loop
                                    For ix = 0 To 31
                                        If (moController.Loops(ix).LoopType = clsB310Loop.LpType.LT_PH) _
                                            AndAlso (moController.Loops(ix).Primary) Then
                                            ' we found one - reverse cascade from pH loop
                                            moController.Loops(Chnl).CascadeFrom = ix
                                            moController.Loops(Chnl).CascadeLoLim = 0
                                            moController.Loops(Chnl).CascadeHiLim = 100
                                            moController.Loops(Chnl).CascadeOffset = 0
                                            moController.Loops(Chnl).CascadeGain = 1
                                            moController.Loops(Chnl).CascadeEnable = True
                                            moController.Loops(Chnl).CascadeLinearity = 1
                                            Exit For
                                        End If
                                    Next
                                Case clsB310Loop.PumpAsgn.ASGN_FOAM      ' foam
                                    moController.Loops(Chnl).OutputMult = 100
                                    ' Foam and the two level assignments all cascade from source
                                    ' 32 with the multiplier at 100. The mode is switched only
                                    ' when the loop is not off, so a stopped pump stays stopped.
                                    moController.Loops(Chnl).CascadeFrom = 32
                                    moController.Loops(Chnl).CascadeEnable = True
                                    moController.Loops(Chnl).CascadeLinearity = 1
                                    ' update mode if necessary
                                    If moController.Loops(Chnl).ControlMode <> clsB310Loop.ContMode.CM_OFF _
                                        Then moController.Loops(Chnl).ControlMode = clsB310Loop.ContMode.CM_FOAM
                                Case clsB310Loop.PumpAsgn.ASGN_LV2HRV      ' off when wet
                                    moController.Loops(Chnl).OutputMult = 100
                                    moController.Loops(Chnl).CascadeFrom = 32
                                    moController.Loops(Chnl).CascadeEnable = True
                                    moController.Loops(Chnl).CascadeLinearity = 1
                                    ' update mode if necessary
                                    If moController.Loops(Chnl).ControlMode <> clsB310Loop.ContMode.CM_OFF _
                                        Then moController.Loops(Chnl).ControlMode = clsB310Loop.ContMode.CM_WET_ON
                                Case clsB310Loop.PumpAsgn.ASGN_LV2ADD      ' off when dry
                                    moController.Loops(Chnl).OutputMult = 100
                                    moController.Loops(Chnl).CascadeFrom = 32
                                    moController.Loops(Chnl).CascadeEnable = True
                                    moController.Loops(Chnl).CascadeLinearity = 1
                                    ' update mode if necessary
                                    If moController.Loops(Chnl).ControlMode <> clsB310Loop.ContMode.CM_OFF _
                                        Then moController.Loops(Chnl).ControlMode = clsB310Loop.ContMode.CM_LVL2_DRY
                            End Select
                        Catch ex As Exception
                            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
                        End Try
                        ' assign new value and set the config changed flag
                        moController.Loops(Chnl).PumpAssign = CType(Data, clsB310Loop.PumpAsgn)
                        moController.SignalControlCfgChanged()
                    End If

                ElseIf l = 24 Then
                    'loop primary
                    If moController.Loops(Chnl).Primary <> Data Then
                        ' Any non-zero value marks the loop primary, and 0 clears it.
                        moController.Loops(Chnl).Primary = (Data <> 0)
                        moController.SignalControlCfgChanged()
                    End If

                End If

            ElseIf (Addr >= 2816 And Addr < (2816 + (32 * 40))) Then
                ' loop tuning values
                Chnl = (Addr - 2816) \ 40
                ' Same slot layout as the tuning read: slot = offset \ 2, with 20 float slots per
                ' loop.
                l = ((Addr - 2816) Mod 40) \ 2

                ' Word pairing works the same way as for setpoints: the even address stores the
                ' high word, and the odd address combines it with the low word.
                If Addr = ((Addr \ 2) * 2) Then
                    WrRegData = Data
                    WrRegAddr = Addr
                Else
                    If (Addr - 1) = WrRegAddr Then
                        'the high word has already arrived
                        abTmp(0) = Data Mod 256
                        abTmp(1) = Data \ 256
                        abTmp(2) = WrRegData Mod 256
                        abTmp(3) = WrRegData \ 256
                        fTmp = BitConverter.ToSingle(abTmp, 0)
                        ' Each slot is written and signalled only when the new float differs from
                        ' the stored one, so writing the same value again raises no change event.
                        If l = 0 Then
                            If moController.Loops(Chnl).FilterGain <> fTmp Then
                                moController.Loops(Chnl).FilterGain = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 1 Then
                            If moController.Loops(Chnl).FilterBand <> fTmp Then
                                moController.Loops(Chnl).FilterBand = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 2 Then
                            If moController.Loops(Chnl).DeadBand <> fTmp Then
                                moController.Loops(Chnl).DeadBand = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 3 Then
                            If moController.Loops(Chnl).SPLowLimit <> fTmp Then
                                moController.Loops(Chnl).SPLowLimit = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 4 Then
                            If moController.Loops(Chnl).SPHighLimit <> fTmp Then
                                moController.Loops(Chnl).SPHighLimit = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 5 Then
                            If moController.Loops(Chnl).PGain <> fTmp Then
                                moController.Loops(Chnl).PGain = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 6 Then
                            If moController.Loops(Chnl).IGain <> fTmp Then
                                moController.Loops(Chnl).IGain = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 7 Then
                            If moController.Loops(Chnl).DGain <> fTmp Then
                                moController.Loops(Chnl).DGain = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 8 Then
                            If moController.Loops(Chnl).CascadeGain <> fTmp Then
                                moController.Loops(Chnl).CascadeGain = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 9 Then
                            If moController.Loops(Chnl).CascadeOffset <> fTmp Then
                                moController.Loops(Chnl).CascadeOffset = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 10 Then
                            If moController.Loops(Chnl).ABSLowLimit <> fTmp Then
                                moController.Loops(Chnl).ABSLowLimit = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 11 Then
                            If moController.Loops(Chnl).ABSHighLimit <> fTmp Then
                                moController.Loops(Chnl).ABSHighLimit = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 12 Then
                            If moController.Loops(Chnl).NormConst <> fTmp Then
                                moController.Loops(Chnl).NormConst = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 13 Then
                            If moController.Loops(Chnl).CascadeLinearity <> fTmp Then
                                moController.Loops(Chnl).CascadeLinearity = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 14 Then
                            If moController.Loops(Chnl).CascadeLoLim <> fTmp Then
                                moController.Loops(Chnl).CascadeLoLim = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 15 Then
                            If moController.Loops(Chnl).CascadeHiLim <> fTmp Then
                                moController.Loops(Chnl).CascadeHiLim = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 16 Then
                            If moController.Loops(Chnl).PumpCalFlowRate <> fTmp Then
                                moController.Loops(Chnl).PumpCalFlowRate = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 17 Then
                            If moController.Loops(Chnl).PumpTotalFlowRate <> fTmp Then
                                moController.Loops(Chnl).PumpTotalFlowRate = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        ElseIf l = 18 Then      ' float (new location for pump %)
                            If moController.Loops(Chnl).OutputMult <> fTmp Then
                                moController.Loops(Chnl).OutputMult = fTmp
                                moController.SignalControlCfgChanged()
                            End If
                        End If

                        'move the previous value and address out of the way
                    End If
                    ' Set whether or not a combine happened, so each high word can be used by at
                    ' most one low word.
                    WrRegAddr = Addr
                End If

            End If

        Catch ex As Exception
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)

        End Try


    End Sub

    ''' <summary>
    ''' Queries WMI for IP-enabled adapters and returns four strings for the first one found: first
    ''' address, first default gateway, first subnet mask, and "True" or "False" for DHCP. The
    ''' Return inside the loop means only one adapter is read. It returns Nothing when no adapter
    ''' matches or a ManagementException occurs; other exceptions propagate to the caller.
    ''' </summary>
    Private Function GetMgmtTCPIPInfo() As String()
        Dim ipInfo() As String
        Try
            ReDim ipInfo(3)

            'Use WMI to retrieve the list of NICs on the system
            'that are IP enabled.
            Dim mc As New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True")
            Dim moc As ManagementObjectCollection = mc.Get()

            'Enumerate through all returned NIC instances.
            For Each mo As ManagementObject In moc
                'Ensure that the "IPAddress" member is not empty.
                'If it is update the ipInfo array with NIC detail.
                'Else try the next NIC.
                If mo("IPAddress") Is Nothing Then
                    ' When a property is absent, its slot is left as Nothing.
                    ipInfo(0) = mo("IPAddress")
                Else
                    'The IPAddresses property returns a String array.
                    Dim IPAddress As String() = CType(mo("IPAddress"), String())
                    ' The address list can hold several entries of mixed address families, and
                    ' only the first one is kept.
                    ipInfo(0) = IPAddress(0)
                End If
                If mo("DefaultIPGateway") Is Nothing Then
                    ipInfo(1) = mo("DefaultIPGateway")
                Else
                    'The DefaultIPGateway property returns a String array.
                    Dim DefaultIPGateway As String() = CType(mo("DefaultIPGateway"), String())
                    ipInfo(1) = DefaultIPGateway(0)
                End If
                If mo("IPSubnet") Is Nothing Then
                    ipInfo(2) = mo("IPSubnet")
                Else
                    'The IPSubnet property returns a String array.
                    Dim SubnetMask As String() = CType(mo("IPSubnet"), String())
                    ipInfo(2) = SubnetMask(0)
                End If
                ' An absent DHCP property is reported as "False".
                If mo("DHCPEnabled") Is Nothing Then
                    ipInfo(3) = "False"
                Else
                    'Convert the boolean returned by DHCPEnabled to
                    'the String value employed by this sample.
                    If CBool(mo("DHCPEnabled")) Then
                        ipInfo(3) = "True"
                    Else
                        ipInfo(3) = "False"
                    End If
                End If
                'Return IPInfo
                Return ipInfo
            Next 'NIC enumeration
        Catch ex As ManagementException
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The comparison uses the requested number before any remapping. Any non-off request is then
    ''' replaced by a mode chosen from the loop type and, for pumps, the pump assignment, so a
    ''' client really chooses only between off and on. Example: a variable-speed pump assigned to
    ''' foam gets CM_FOAM for any non-off request.
    ''' </summary>
    Private Sub ChangeControlMode(ByVal LpNum As Integer, ByVal Mode As Integer)
        If moController.Loops(LpNum).ControlMode <> Mode Then
            If Mode <> clsB310Loop.ContMode.CM_OFF Then           ' dont need to do anything for off
                Select Case moController.Loops(LpNum).Looptype
                    Case clsB310Loop.LpType.LT_GAS, clsB310Loop.LpType.LT_GASOVLY
                        Mode = clsB310Loop.ContMode.CM_MIX
                    Case clsB310Loop.LpType.LT_ANALOG
                        Mode = clsB310Loop.ContMode.CM_MIX
                    Case clsB310Loop.LpType.LT_FS_PUMP, clsB310Loop.LpType.LT_VSPUMP
                        ' Pumps whose assignment is not listed below keep the mode number exactly
                        ' as requested.
                        Select Case moController.Loops(LpNum).PumpAssign
                            Case clsB310Loop.PumpAsgn.ASGN_NONE, clsB310Loop.PumpAsgn.ASGN_ACID, _
                                 clsB310Loop.PumpAsgn.ASGN_BASE, clsB310Loop.PumpAsgn.ASGN_CASC
                                Mode = clsB310Loop.ContMode.CM_MANUAL
                            Case clsB310Loop.PumpAsgn.ASGN_FOAM
                                Mode = clsB310Loop.ContMode.CM_FOAM
                            Case clsB310Loop.PumpAsgn.ASGN_LV2HRV
                                Mode = clsB310Loop.ContMode.CM_WET_ON
                            Case clsB310Loop.PumpAsgn.ASGN_LV2ADD
                                Mode = clsB310Loop.ContMode.CM_LVL2_DRY
                            Case clsB310Loop.PumpAsgn.ASGN_LV3HRV
                                Mode = clsB310Loop.ContMode.CM_LVL3_WET
                            Case clsB310Loop.PumpAsgn.ASGN_LV3ADD
                                Mode = clsB310Loop.ContMode.CM_WET_OFF
                            Case clsB310Loop.PumpAsgn.ASGN_VOLHRV
                                Mode = clsB310Loop.ContMode.CM_VOLHRV
                            Case clsB310Loop.PumpAsgn.ASGN_VOLADD
                                Mode = clsB310Loop.ContMode.CM_VOLADD
                        End Select
                    Case clsB310Loop.LpType.LT_AUXANALOG, clsB310Loop.LpType.LT_AUXOUT
                        Mode = clsB310Loop.ContMode.CM_MANUAL
                    Case Else
                        Mode = clsB310Loop.ContMode.CM_ON
                End Select
            End If
            ' A change to any gas loop sets every gas loop among indices 0 to 31 to the same mode.
            ' The gas-mix flags below are not touched on this path.
            If moController.Loops(LpNum).LoopType = clsB310Loop.LpType.LT_GAS Then
                For li As Integer = 0 To 31
                    If moController.Loops(li).LoopType = clsB310Loop.LpType.LT_GAS Then moController.Loops(li).ControlMode = CType(Mode, clsB310Loop.ContMode)
                Next
            Else
                moController.Loops(LpNum).ControlMode = CType(Mode, clsB310Loop.ContMode)
                ' Loops 14 to 17 drive GasMixMode and loops 19 to 22 drive OvlyMixMode. Each flag
                ' is on for any non-off mode.
                If ((LpNum >= 14) And (LpNum <= 17)) Then
                    If Mode <> clsB310Loop.ContMode.CM_OFF Then moController.GasMixMode = clsB310Controller.GasMixMd.GMOn Else moController.GasMixMode = clsB310Controller.GasMixMd.GMOff
                ElseIf ((LpNum >= 19) And (LpNum <= 22)) Then
                    If Mode <> clsB310Loop.ContMode.CM_OFF Then moController.OvlyMixMode = clsB310Controller.GasMixMd.GMOn Else moController.OvlyMixMode = clsB310Controller.GasMixMd.GMOff
                End If
            End If
            ' One configuration-changed signal is raised per accepted mode change, however many
            ' loops were updated.
            moController.SignalControlCfgChanged()
        End If
    End Sub

End Class
