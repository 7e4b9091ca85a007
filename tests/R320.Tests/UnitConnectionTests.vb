Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' clsBF315Unit's connection job: with no XML-DA service answering, the retry thread asks the
''' unit's Modbus TCP server (port 502) to reset its web server (register 8193 = 57).
''' </summary>
Public Class UnitConnectionTests
    Implements IDisposable

    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "r320unit" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(mDir)
        PublicData.EvLogger = New clsQUAVOVEXEventLogger(Path.Combine(mDir, "ClientEventLog.log"), "R320 test - ")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mDir, True)
    End Sub

    ' A loopback address of its own (any 127.x.y.z reaches this machine), so port 502 does not
    ' clash with other servers or runs on this machine.
    Private ReadOnly UnitAddress As String = "127.0." & New Random().Next(1, 255) & "." & New Random().Next(2, 255)

    <Fact>
    Public Sub FailedReconnectsAskTheUnitToResetItsWebServer()
        Dim listener As New TcpListener(IPAddress.Parse(UnitAddress), 502)
        listener.Start()
        Dim unit As clsBF315Unit = Nothing
        Try
            Dim accept = listener.AcceptTcpClientAsync()
            unit = New clsBF315Unit(UnitAddress, "Quavovex.BF315.1")
            Assert.False(unit.Connected)

            Assert.True(accept.Wait(30000), "no reset request on port 502")
            Using client As TcpClient = accept.Result
                client.ReceiveTimeout = 5000
                Dim frame(14) As Byte
                Dim n As Integer = 0
                Do While n < 15
                    Dim r As Integer = client.GetStream().Read(frame, n, 15 - n)
                    If r = 0 Then Exit Do
                    n += r
                Loop
                ' Modbus TCP: transaction 0x0100, unit 1, function 16 (write registers) at
                ' 0x2001 = 8193, one register holding 57.
                Assert.Equal(New Byte() {1, 0, 0, 0, 0, 9, 1, &H10, &H20, 1, 0, 1, 2, 0, 57}, frame)
            End Using
        Finally
            If unit IsNot Nothing Then unit.Dispose()
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SavingTheConfigurationWhileTheUnitIsOfflineReturns()
        ' MaintenancePanel.BuildConfigFile reads the unit's file, then writes the new one.
        Using unit As New clsBF315Unit(UnitAddress, "Quavovex.BF315.1")
            Dim save = Threading.Tasks.Task.Run(Sub()
                                                     Assert.Equal("", unit.ReadConfigFile())
                                                     unit.WriteConfigFile("<BF315_CONFIG/>")
                                                 End Sub)
            Assert.True(save.Wait(10000), "the save waits for a unit that does not answer")
        End Using
    End Sub
End Class
