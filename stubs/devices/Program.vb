' Device stand-in (not the real hardware): stands at the far end of the controller's serial lines and
' answers as the I/O modules (module bus), the TMFCs (TMFC line) and the serial instruments do, from
' the state in its settings file. It does not simulate the process.
'   mono Devices.exe <settings file> <state file> <port folder>
' The port folder holds the stand-in's ends of the pty pairs, named COM1, COM2, COM24 ... (start.sh
' makes them with socat); the controller's ends are the COMn links in its run folder.
Module Program
    Sub Main(ByVal args As String())
        If args.Length < 3 Then
            Console.WriteLine("usage: mono Devices.exe <settings file> <state file> <port folder>")
            Environment.Exit(2)
        End If
        Dim settings As String = Path.GetFullPath(args(0)), stateFile As String = Path.GetFullPath(args(1))
        State.LoadSettings(settings)
        Dim stamp As DateTime = File.GetLastWriteTimeUtc(settings)
        For Each p As String In Directory.GetFiles(args(2), "COM*")
            Dim n As Integer
            If Not Integer.TryParse(Path.GetFileName(p).Substring(3), n) Then Continue For
            Dim h As PortHandler
            If n = State.BusPort Then
                h = New ModuleBus(p, n)
            ElseIf n = State.TmfcPort Then
                h = New TmfcLine(p, n)
            Else
                h = New SerialInstrument(p, n)
            End If
            h.Start()
            Console.WriteLine("devices: answering on COM" & n & " (" & h.GetType().Name & ")")
        Next
        State.SaveState(stateFile)
        Console.WriteLine("devices: ready; settings " & settings & ", state " & stateFile)
        Do
            Thread.Sleep(250)
            Try
                Dim t As DateTime = File.GetLastWriteTimeUtc(settings)
                If t <> stamp Then
                    stamp = t
                    State.LoadSettings(settings)
                    Console.WriteLine("devices: settings reread")
                End If
                State.SaveState(stateFile)
            Catch ex As Exception
                Console.WriteLine("devices: " & ex.Message)
            End Try
        Loop
    End Sub
End Module
