''' <summary>The program itself, started in a run folder of its own as the README says.</summary>
Public Class StartTests
    <Fact>
    Public Sub ServerStartsAgainstTheDevicesWritesItsFilesAndKeepsRunning()
        Dim sDir As String = ServerRun.MakeRunFolder("bf315svr_start_")
        Try
            Dim sExe As String = Path.Combine(Path.GetDirectoryName(GetType(ServerRun).Assembly.Location), "BF315SVR.exe")
            Dim oInfo As New ProcessStartInfo("mono", """" & sExe & """") With {.UseShellExecute = False, .WorkingDirectory = sDir,
                .RedirectStandardOutput = True, .RedirectStandardError = True}
            Dim oSvr As Process = Process.Start(oInfo)
            Dim oOut As New Text.StringBuilder
            ' Both redirected streams feed one builder from background callbacks, hence the lock.
            ' Its text becomes the failure message of the first wait.
            Dim oAdd As DataReceivedEventHandler = Sub(o, e)
                                                       SyncLock oOut
                                                           oOut.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
            AddHandler oSvr.OutputDataReceived, oAdd
            AddHandler oSvr.ErrorDataReceived, oAdd
            ' Reading starts only after both handlers are attached, so no early lines are lost,
            ' and the pipes keep draining while the server runs.
            oSvr.BeginOutputReadLine()
            oSvr.BeginErrorReadLine()
            Try
                ' CtrlConfig.Cfg seeded from the factory file, then written by the server itself
                Dim sCfg As String = sDir & "D/Active/CtrlConfig.Cfg"
                ' The header appears only once the server rewrites the copy of the factory file.
                ' The 30 s allows for mono's start-up.
                Assert.True(ServerRun.WaitFor(Function() File.ReadAllText(sCfg).Contains("BF315 controller generated configuration file."), 30000), oOut.ToString())
                Assert.Contains("<LOOP_CONFIG31>", File.ReadAllText(sCfg))
                Assert.StartsWith("NBSCTRL event log", File.ReadAllText(sDir & "D/Active/EventLog.log"))
                ' it polls the modules of the bus and keeps running
                Assert.True(ServerRun.WaitFor(Function() File.ReadAllText(sDir & "devices.state").Contains("polls 50 fn 1")))
                ' The extra two seconds after polling is seen catch a crash that comes just after
                ' start-up.
                Thread.Sleep(2000)
                Assert.False(oSvr.HasExited)
            Finally
                ' The server is killed before the outer Finally stops the devices and deletes its
                ' folder.
                oSvr.Kill()
                oSvr.WaitForExit(5000)
            End Try
        Finally
            ServerRun.StopRunFolder(sDir)
        End Try
    End Sub
End Class
