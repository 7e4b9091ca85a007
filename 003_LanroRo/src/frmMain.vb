' Builds a touch-style launcher whose buttons start system tools (Explorer, Device Manager,
' Control Panel, RegEdit, a command prompt, Task Manager), reboot the machine, or start the NBSCTL
' program. It also lets the user pick and run any executable, and turns the Enhanced Write Filter
' on drive C on, off or commits it. The constructor ends the program if another copy is already
' running. The Load handler labels the buttons and puts on them icons taken from the target files.
' The shared ProcID field holds the ID of the last program started through Shell, and it is handed
' to the KeyBoard form.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Drawing.Imaging
Imports System.Security.Principal
Imports System.IO

Public Class frmMain

    ''' <summary>
    ''' Exits before the form is shown if another instance is found, so only one launcher runs at a
    ''' time.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        If IsThisProcessRunning() Then
            End
        End If

    End Sub

    Public Function IsThisProcessRunning() As Boolean
        Dim Processes() As Process
        Dim IsRunning As Boolean = False
        ' Looks up processes by this module's file name without its extension, so every copy of
        ' this executable is matched, including this one.
        Processes = Process.GetProcessesByName _
            (Path.GetFileNameWithoutExtension _
             (Process.GetCurrentProcess.MainModule.ModuleName))

        ' The current process is always in the list, so a count above one means a second copy
        ' exists.
        If Processes.Length > 1 Then
            IsRunning = True
        End If
        Return IsRunning
    End Function

    Public Function IsProcessRunning(ByVal ModName As String) As Boolean
        Dim Processes() As Process
        Dim IsRunning As Boolean = False
        ' The extension is stripped first, so both "R320" and "R320.exe" match a process named
        ' R320.
        Processes = Process.GetProcessesByName _
             (Path.GetFileNameWithoutExtension(ModName))
        If Not (Processes Is Nothing) Then
            ' Unlike the self-check, one match is enough here because the caller is not the target
            ' process.
            If Processes.Length >= 1 Then
                IsRunning = True
            End If
        End If
        Return IsRunning
    End Function

    ''' <summary>
    ''' Updated by each Shell launch. Button5 and cmdKBD pass it to the KeyBoard form.
    ''' </summary>
    Dim ProcID As Integer
    Dim IconNum As Integer

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim C As Bitmap, hIcon As IntPtr
        Dim CoInst As Integer, Fname As String
        Try
            IconNum = 0
            ' The module instance handle of this assembly, passed as the first argument of
            ' ExtractIcon.
            CoInst = Marshal.GetHINSTANCE(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0)).ToInt32
            Fname = "C:\Windows\Explorer.exe"
            ' The third argument is the icon's index inside the file. Each later block uses its
            ' own index and file.
            hIcon = Win32.ExtractIcon(CoInst, Fname, 1)
            ' ExtractIcon returns 0 when the file has no icon at that index and 1 when the file is
            ' not an executable, DLL or icon file. The button then keeps its designer image and
            ' text.
            If hIcon.ToInt32 > 1 Then
                C = Bitmap.FromHicon(hIcon)
                ' The icon handle is released once the bitmap has been made from it, so no GDI
                ' handle is left behind for each button.
                Win32.DestroyIcon(hIcon)
                Button1.Image = C
                Button1.Text = "Explorer"
            End If

            Fname = "C:\Windows\system32\Shell32.dll"
            hIcon = Win32.ExtractIcon(CoInst, Fname, 15)
            If hIcon.ToInt32 > 1 Then
                C = Bitmap.FromHicon(hIcon)
                Win32.DestroyIcon(hIcon)
                Button2.Image = C
                Button2.Text = "Device Mgr"
            End If

            Fname = "C:\Windows\system32\shell32.dll"
            hIcon = Win32.ExtractIcon(CoInst, Fname, 21)
            If hIcon.ToInt32 > 1 Then
                C = Bitmap.FromHicon(hIcon)
                Win32.DestroyIcon(hIcon)
                Button3.Image = C
                Button3.Text = "Control Panel"
            End If

            Fname = "C:\Windows\system32\Regedt32.exe"
            hIcon = Win32.ExtractIcon(CoInst, Fname, 0)
            If hIcon.ToInt32 > 1 Then
                C = Bitmap.FromHicon(hIcon)
                Win32.DestroyIcon(hIcon)
                Button4.Image = C
                Button4.Text = "RegEdit 32"
            End If

            Fname = "C:\Windows\System32\shell32.dll"
            hIcon = Win32.ExtractIcon(CoInst, Fname, 2)
            If hIcon.ToInt32 > 1 Then
                C = Bitmap.FromHicon(hIcon)
                Win32.DestroyIcon(hIcon)
                Button5.Image = C
                Button5.Text = "Cmd Prompt"
            End If

            Fname = "C:\Windows\system32\Taskmgr.exe"
            hIcon = Win32.ExtractIcon(CoInst, Fname, 0)
            If hIcon.ToInt32 > 1 Then
                C = Bitmap.FromHicon(hIcon)
                Win32.DestroyIcon(hIcon)
                Button6.Image = C
                Button6.Text = "Task Mgr"
            End If

            Fname = "C:\Windows\system32\shell32.dll"
            hIcon = Win32.ExtractIcon(CoInst, Fname, 27)
            If hIcon.ToInt32 > 1 Then
                C = Bitmap.FromHicon(hIcon)
                Win32.DestroyIcon(hIcon)
                Button9.Image = C
                Button9.Text = "ReBoot"
            End If

            ' The Button7 icon and caption come from the same executable that Button7_Click
            ' starts.
            Fname = "C:\NBSCTL\nbsctl.exe"
            hIcon = Win32.ExtractIcon(CoInst, Fname, 0)
            If hIcon.ToInt32 > 1 Then
                C = Bitmap.FromHicon(hIcon)
                Win32.DestroyIcon(hIcon)
                Button7.Image = C
                Button7.Text = "QUAVOVEX Control"
            End If
        Catch ex As Exception
            ' Any exception stops the remaining icon loads, so buttons after the failing one keep
            ' their designer appearance.
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Enables the shutdown privilege on this process's token, then forces a reboot. Each failed
    ''' step shows a message, closes what it opened and leaves.
    ''' </summary>
    Private Sub RebootComputer()
        Dim TokenHandle As Integer
        Dim TP As Win32.TOKEN_PRIVILEGES
        Dim RetVal As Boolean
        Dim TempLUID As Win32.LUID
        Dim hProcessToken As Integer

        Try
            'This is Windows Specific - pulls privilages from processid for SeShutdown
            TokenHandle = Win32.GetCurrentProcess()
            ' AdjustTokenPrivileges needs TOKEN_ADJUST_PRIVILEGES and TOKEN_QUERY on the token.
            RetVal = Win32.OpenProcessToken(TokenHandle, Win32.TOKEN_ADJUST_PRIVILEGES Or Win32.TOKEN_QUERY, hProcessToken)
            If RetVal = False Then
                MsgBox("OpenProcessToken failed.")
                RetVal = Win32.CloseHandle(TokenHandle)
                Exit Sub
            End If
            ' Gets the LUID that identifies SeShutdownPrivilege. AdjustTokenPrivileges needs this
            ' value, not the privilege name.
            RetVal = Win32.LookupPrivilegeValue("", "SeShutdownPrivilege", TempLUID)
            If RetVal = False Then
                MsgBox("LookupPrivilege failed.")
                RetVal = Win32.CloseHandle(hProcessToken)
                RetVal = Win32.CloseHandle(TokenHandle)
                Exit Sub
            End If
            ' Only one privilege entry is sent, so the count must be 1 to match the single LUID
            ' and attribute set below.
            TP.PrivilegeCount = 1
            TP.theLuid = TempLUID
            ' ExitWindowsEx refuses to reboot unless
            ' SeShutdownPrivilege is enabled on the token first.
            TP.Attributes = Win32.SE_PRIVILEGE_ENABLED

            ' The zero second argument means the token is changed according to TP instead of
            ' having all privileges disabled.
            RetVal = Win32.AdjustTokenPrivileges(hProcessToken, 0, TP, 0, 0, 0)
            If RetVal = False Then
                MsgBox("Adjust Privileges failed.")
                RetVal = Win32.CloseHandle(hProcessToken)
                RetVal = Win32.CloseHandle(TokenHandle)
                Exit Sub
            End If

            ' With EWX_FORCE, running programs are closed without asking to save.
            RetVal = Win32.ExitWindowsEx(Win32.EWX_REBOOT Or Win32.EWX_FORCE, 0)
            If RetVal = False Then MsgBox("Reboot failed")
            RetVal = Win32.CloseHandle(hProcessToken)

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        End
    End Sub
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim frmKBD As KeyBoard
        Dim ProcHWND As Integer
        Dim TargetProc As Process

        Try
            ProcID = Shell("C:\Windows\system32\cmd.exe", AppWinStyle.NormalFocus, False)
            TargetProc = Process.GetProcessById(ProcID)
            ' The console window may not exist yet, so wait up to five seconds until the process
            ' reports it.
            Dim WaitEnd As Date = Date.Now.AddSeconds(5)
            ' Polls every 10 ms and refreshes the Process object, because MainWindowHandle is
            ' cached until Refresh. It stops early if cmd exits.
            Do While TargetProc.MainWindowHandle = IntPtr.Zero AndAlso Not TargetProc.HasExited AndAlso Date.Now < WaitEnd
                Threading.Thread.Sleep(10)
                TargetProc.Refresh()
            Loop
            ProcHWND = TargetProc.MainWindowHandle.ToInt32()
            ' Puts the console in the top-left corner at 760 by 320 pixels before the KeyBoard
            ' form opens.
            Win32.MoveWindow(ProcHWND, 0, 0, 760, 320, True)

            frmKBD = New KeyBoard
            frmKBD.ProcID = ProcID
            frmKBD.lblName.Text = ""
            ' The launcher stays hidden while the modal KeyBoard form is open and comes back when
            ' it closes.
            Me.Hide()
            frmKBD.ShowDialog()
            Me.Show()
            frmKBD.Dispose()
            frmKBD = Nothing

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Try
            ProcID = Shell("C:\Windows\system32\taskmgr.exe", AppWinStyle.NormalFocus, False)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            ProcID = Shell("C:\Windows\explorer.exe", AppWinStyle.NormalFocus, False)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Try
            ' Device Manager runs as an MMC snap-in, so mmc.exe is started with the .msc file as
            ' its argument and system32 as the working folder.
            Win32.ShellExecute(0, "open", "C:\windows\system32\mmc.exe", "C:\windows\system32\devmgmt.msc", "C:\windows\system32", Win32.SW_SHOWNORMAL)

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Try
            ProcID = Shell("C:\Windows\system32\control.exe", AppWinStyle.NormalFocus, False)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Try
            ProcID = Shell("C:\Windows\system32\regedt32.exe", AppWinStyle.NormalFocus, False)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        RebootComputer()
    End Sub

    ''' <summary>
    ''' Writes Str into OutArray as two bytes per character, followed by a two-byte zero terminator,
    ''' which gives the wide-character name the EWF calls take. For "\\.\C:" (6 characters), bytes 0
    ''' to 11 hold the characters and bytes 12 and 13 hold the terminator.
    ''' </summary>
    Private Sub BuildUnicodeArray(ByVal Str As String, ByRef OutArray() As Byte)
        Dim Cnt As Integer, Icnt As Integer, NChars As Integer

        Try
            NChars = Len(Str)
            ' The last index written is NChars*2+1, so a smaller upper bound would overrun. For 6
            ' characters UBound must be at least 13, and the callers' arrays have UBound 40.
            If UBound(OutArray) < NChars * 2 + 1 Then
                MsgBox("Cannot fit string in buffer")
                Exit Sub
            End If
            For Cnt = 0 To NChars - 1
                ' Only the character code goes in the low byte and the high byte is zeroed, so
                ' each character is stored as its single-byte code.
                OutArray(Cnt * 2) = Asc(Mid(Str, Cnt + 1, 1))
                OutArray((Cnt * 2) + 1) = 0
            Next
            OutArray(NChars * 2) = 0
            OutArray((NChars * 2) + 1) = 0
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub cmdEnable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEnable.Click
        Dim DriveName As String
        Dim Success As Integer
        Dim EwfHandle As Integer
        ' Declares indexes 0 to 40, which leaves room for a 19-character name plus terminator.
        Dim DriveByteArray(40) As Byte
        Try
            DriveName = "\\.\C:"
            BuildUnicodeArray(DriveName, DriveByteArray)
            ' Opens the write-filter handle for the protected volume named by the Unicode buffer.
            ' That handle must be closed on every path after this point.
            EwfHandle = Win32.EwfMgrOpenProtected(DriveByteArray)
            ' INVALID_HANDLE_VALUE is returned when no protected volume matches the name.
            If EwfHandle = Win32.INVALID_HANDLE_VALUE Then
                MsgBox("EwfMgrOpenProtected failed - make sure volume exists.")
                Exit Sub
            End If
            ' Sets the filter to be enabled. The message below says a reboot is needed before it
            ' takes effect.
            Success = Win32.EwfMgrEnable(EwfHandle)
            If Not Success Then
                MsgBox("EwfMgrEnable failed")
                Success = Win32.EwfMgrClose(EwfHandle)
                Exit Sub
            End If
            Success = Win32.EwfMgrClose(EwfHandle)
            MsgBox("EWF Enabled - Reboot system to complete process.")
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
    Private Sub cmdDisable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDisable.Click
        Dim DriveName As String
        Dim Success As Integer
        Dim EwfHandle As Integer
        Dim DriveByteArray(40) As Byte
        Try
            DriveName = "\\.\C:"
            BuildUnicodeArray(DriveName, DriveByteArray)
            EwfHandle = Win32.EwfMgrOpenProtected(DriveByteArray)
            If EwfHandle = Win32.INVALID_HANDLE_VALUE Then
                MsgBox("EwfMgrOpenProtected failed - make sure volume exists.")
                Exit Sub
            End If
            ' The False argument tells EwfMgrDisable not to commit the overlay while disabling.
            Success = Win32.EwfMgrDisable(EwfHandle, False)
            If Not Success Then
                MsgBox("EwfMgrDisable failed")
                Success = Win32.EwfMgrClose(EwfHandle)
                Exit Sub
            End If
            Success = Win32.EwfMgrClose(EwfHandle)
            MsgBox("EWF Disabled - Reboot system to complete process.")
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub cmdCommit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCommit.Click
        Dim DriveName As String
        Dim Success As Integer
        Dim EwfHandle As Integer
        Dim DriveByteArray(40) As Byte
        Try
            DriveName = "\\.\C:"
            BuildUnicodeArray(DriveName, DriveByteArray)
            EwfHandle = Win32.EwfMgrOpenProtected(DriveByteArray)
            If EwfHandle = Win32.INVALID_HANDLE_VALUE Then
                MsgBox("EwfMgrOpenProtected failed - make sure volume exists.")
                Exit Sub
            End If
            ' Asks the filter to write the overlay's pending changes to the protected volume. Per
            ' the message below, this finishes at the next reboot.
            Success = Win32.EwfMgrCommit(EwfHandle)
            If Not Success Then
                MsgBox("EwfMgrCommit failed")
                Success = Win32.EwfMgrClose(EwfHandle)
                Exit Sub
            End If
            Success = Win32.EwfMgrClose(EwfHandle)
            MsgBox("Commit Done - Reboot system to complete process.")
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        Try
            Dim RStr As String
            Dim openFileDialog As New OpenFileDialog

            ' Set the Filter and the InitialDirectory
            openFileDialog.Filter = "Executable files(*.exe)|*.exe"
            openFileDialog.InitialDirectory = "C:\"
            ' The dialog's result is not checked, so the text box takes FileName even when the
            ' user cancels.
            openFileDialog.ShowDialog()
            RStr = openFileDialog.FileName

            txtRunFile.Text = RStr
            openFileDialog.Dispose()
            openFileDialog = Nothing
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub cmdRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRun.Click
        Try
            ' Runs whatever path is in the text box. An empty or invalid path raises an exception,
            ' which is reported in a message box.
            Shell(txtRunFile.Text, AppWinStyle.NormalFocus, False)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the KeyBoard form with ProcID 0 and the current path in its label. Whatever the label
    ''' holds when the form closes becomes the new path.
    ''' </summary>
    Private Sub txtRunFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRunFile.Click
        Dim frmKBD As KeyBoard
        frmKBD = New KeyBoard
        frmKBD.ProcID = 0
        frmKBD.lblName.Text = txtRunFile.Text
        frmKBD.ShowDialog()
        txtRunFile.Text = frmKBD.lblName.Text
        frmKBD.Dispose()
        frmKBD = Nothing
    End Sub

    ''' <summary>
    ''' Passes the ID of the last program started through Shell, so it depends on one of the launch
    ''' buttons having run first.
    ''' </summary>
    Private Sub cmdKBD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim frmKBD As KeyBoard
        frmKBD = New KeyBoard
        frmKBD.ProcID = ProcID
        frmKBD.lblName.Text = ""
        frmKBD.ShowDialog()
        frmKBD = Nothing
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        ' The three names are checked in order, and the first one found running blocks the launch
        ' with a message.
        If IsProcessRunning("R320") Then
            MsgBox("R320 is already running.")
        Else
            If IsProcessRunning("BF315SVR") Then
                MsgBox("BF315SVR is already running.")
            Else
                If IsProcessRunning("NBSCTL") Then
                    MsgBox("NBSCTL is already running.")
                Else
                    Try
                        ' The launcher ends itself right after starting nbsctl. A failed launch
                        ' raises an exception before End, so the launcher stays open.
                        ProcID = Shell("C:\NBSCTL\nbsctl.exe", AppWinStyle.NormalFocus, False)
                        End
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try
                End If
            End If
        End If
    End Sub
End Class
