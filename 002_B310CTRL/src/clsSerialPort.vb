Public Class clsSerialPort
    Inherits System.IO.Ports.SerialPort


    ''' <summary>
    ''' RTS starts low, so the radio is not keyed.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        RtsEnable = False
    End Sub

    Public Sub WriteBuf(ByVal Buf() As Byte, ByVal Start As Integer, ByVal Bytes As Integer)
        Dim WaitTime As Single
        Dim sw As Stopwatch

        ' For example, 96 bytes wait 100 ms, plus 10, for 110 ms.
        WaitTime = CSng(Bytes * 1.04167)
        WaitTime += 10                      'adding a long delay to see if controller receives partial buffer
        sw = New Stopwatch
        sw.Reset()
        RtsEnable = True                    'put the radio in transmit mode
        Write(Buf, Start, Bytes)
        sw.Start()
        ' Busy-waits so RTS stays high until the time runs out.
        Do
        Loop While sw.ElapsedMilliseconds < WaitTime
        sw.Stop()
        RtsEnable = False                   'turn the radio off again
    End Sub

End Class
