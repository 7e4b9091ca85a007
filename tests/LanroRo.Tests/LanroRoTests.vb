Imports System.Threading

''' <summary>
''' The jobs of the utility launcher, driven through frmMain as the program builds it. The Windows calls
''' reach the stand-in libwin32.so, whose state files go into a fresh folder per test (WIN32STUB_STATE).
''' </summary>
Public Class LanroRoTests
    Implements IDisposable

    Private ReadOnly StateDir As String

    Public Sub New()
        StateDir = Path.Combine(Path.GetTempPath(), "lanroro_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(StateDir)
        Environment.SetEnvironmentVariable("WIN32STUB_STATE", StateDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(StateDir, True)
    End Sub

    ''' <summary>Browse picks a program, the keyboard edits the path in the Run box, Run starts it.</summary>
    <Fact>
    Public Sub Run_BrowseEditOnKeyboardAndStart()
        Dim marker As String = Path.Combine(StateDir, "ran")
        RunUI(Sub()
                  Using frm As New LanroRo.frmMain
                      frm.Show()
                      Dim txt = Find(frm, "txtRunFile")
                      Dim msgs = WithDialogs(Sub() Click(Find(frm, "cmdBrowse")), AddressOf PickTouch)
                      Assert.Empty(msgs)
                      Assert.Equal("/usr/bin/touch", txt.Text)
                      msgs = WithDialogs(Sub() Click(txt), Sub(f) TypeKeys(f, " " & marker & vbCr))
                      Assert.Empty(msgs)
                      Assert.Equal("/usr/bin/touch " & marker, txt.Text)
                      msgs = WithDialogs(Sub() Click(Find(frm, "cmdRun")))
                      Assert.Empty(msgs)
                  End Using
              End Sub)
        Assert.True(WaitFor(Function() File.Exists(marker), 10), "the program in the Run box did not run")
    End Sub

    ''' <summary>The keyboard given a started process types into it; Enter sends the line and clears
    ''' the label, the keyboard stays open until Close.</summary>
    <Fact>
    Public Sub Keyboard_TypesIntoAStartedProcess()
        Using target As Process = Process.Start(New ProcessStartInfo("sleep", "30") With {.UseShellExecute = False})
            Try
                RunUI(Sub()
                          Using kbd As New LanroRo.KeyBoard
                              kbd.ProcID = target.Id
                              Dim stillOpen As Boolean
                              Dim msgs = WithDialogs(Sub() kbd.ShowDialog(),
                                                     Sub(f)
                                                         TypeKeys(f, "dir")
                                                         Assert.Equal("dir", kbd.Controls.OfType(Of Label)().First().Text)
                                                         TypeKeys(f, vbCr)
                                                         Assert.Equal("", kbd.Controls.OfType(Of Label)().First().Text)
                                                         stillOpen = f.Visible
                                                         Click(FindKey(f, "Close"))
                                                     End Sub)
                              Assert.Empty(msgs)
                              Assert.True(stillOpen)
                          End Using
                      End Sub)
            Finally
                target.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>ReBoot enables the shutdown privilege and asks for a forced reboot (EWX_REBOOT Or EWX_FORCE).</summary>
    <Fact>
    Public Sub Reboot_ReachesExitWindowsEx()
        RunUI(Sub()
                  Using frm As New LanroRo.frmMain
                      frm.Show()
                      Assert.Empty(WithDialogs(Sub() Click(Find(frm, "Button9"))))
                  End Using
              End Sub)
        Assert.EndsWith("flags=6 reason=0", File.ReadAllText(Path.Combine(StateDir, "ExitWindowsEx.log")).Trim())
    End Sub

    ''' <summary>Enable, Disable and Commit act on the write filter of C:, and a volume that is not
    ''' protected is refused.</summary>
    <Fact>
    Public Sub Ewf_EnableDisableCommit()
        Dim ewf As String = Path.Combine(StateDir, "ewf.state")
        RunUI(Sub()
                  Using frm As New LanroRo.frmMain
                      frm.Show()
                      Assert.Equal({"EWF Enabled - Reboot system to complete process."}, WithDialogs(Sub() Click(Find(frm, "cmdEnable"))))
                      Assert.Contains("enabled=1", File.ReadAllText(ewf))
                      Assert.Equal({"EWF Disabled - Reboot system to complete process."}, WithDialogs(Sub() Click(Find(frm, "cmdDisable"))))
                      Assert.Contains("enabled=0", File.ReadAllText(ewf))
                      Assert.Contains("commits=0", File.ReadAllText(ewf))
                      Assert.Equal({"Commit Done - Reboot system to complete process."}, WithDialogs(Sub() Click(Find(frm, "cmdCommit"))))
                      Assert.Contains("commits=1", File.ReadAllText(ewf))
                      File.WriteAllText(ewf, "volume=\\.\D:" & vbLf)
                      Assert.Equal({"EwfMgrOpenProtected failed - make sure volume exists."}, WithDialogs(Sub() Click(Find(frm, "cmdEnable"))))
                  End Using
              End Sub)
    End Sub

    ''' <summary>QUAVOVEX Control is refused while R320 runs; with none of the three running it tries to
    ''' start C:\NBSCTL\nbsctl.exe, which does not exist here, and says so.</summary>
    <Fact>
    Public Sub QuavovexControl_RefusedWhileR320Runs()
        Dim r320 As String = Path.Combine(StateDir, "R320")
        File.Copy("/bin/sleep", r320)
        RunUI(Sub()
                  Using frm As New LanroRo.frmMain
                      frm.Show()
                      Dim msgs = WithDialogs(Sub() Click(Find(frm, "Button7")))
                      Assert.Single(msgs)
                      Assert.Contains("FileNotFoundException", msgs(0))
                      Using running As Process = Process.Start(New ProcessStartInfo(r320, "30") With {.UseShellExecute = False})
                          Try
                              Assert.Equal({"R320 is already running."}, WithDialogs(Sub() Click(Find(frm, "Button7"))))
                          Finally
                              running.Kill()
                          End Try
                      End Using
                  End Using
              End Sub)
    End Sub

    ''' <summary>Start and single instance: LanroRo.exe opens its window and keeps running; a second copy ends
    ''' at once. Mono names a process after its executable file, so each runs through a link to mono named
    ''' LanroRo.</summary>
    <Fact>
    Public Sub Start_SecondCopyEndsAtOnce()
        Dim mono As String = Process.GetCurrentProcess().MainModule.FileName
        Dim runtime As String = Path.Combine(StateDir, "LanroRo")
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LanroRo.exe")
        Using ln As Process = Process.Start(New ProcessStartInfo("ln", "-f """ & mono & """ """ & runtime & """") With {.UseShellExecute = False})
            ln.WaitForExit()
        End Using
        If Not File.Exists(runtime) Then File.Copy(mono, runtime)
        Dim start As New ProcessStartInfo(runtime, """" & exe & """") With {.UseShellExecute = False, .WorkingDirectory = StateDir}
        Using first As Process = Process.Start(start)
            Try
                Thread.Sleep(3000)
                Assert.False(first.HasExited, "LanroRo ended by itself")
                Using second As Process = Process.Start(start)
                    Assert.True(second.WaitForExit(20000), "the second copy did not end")
                End Using
                Assert.False(first.HasExited)
            Finally
                If Not first.HasExited Then first.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>The file dialog: the file name box has the focus; type the program into it and press Open.</summary>
    Private Shared Sub PickTouch(ByVal dlg As Form)
        dlg.Controls.OfType(Of ComboBox)().First(Function(c) c.Focused).Text = "/usr/bin/touch"
        Click(FindKey(dlg, "Open"))
    End Sub
End Class
