' Handles the maintenance panel's button and menu events: deleting recipes from the unit or a USB
' drive, loading the default configuration, copying software updates, calibrating the touch
' screen, and editing sensor, pump and TMFC settings. Most toggle buttons act as momentary
' actions: the handler does its work and then unchecks the button, and menu Closed handlers
' uncheck the button that opened the menu. Menu choices record edits in shared flags such as
' mbDirty and the bExtP1Edit, bExtP2Edit, bP4Edit and vessel flags, which the save button and the
' Unloaded handler consume by calling SaveSettings and then clearing them together. Updates flow
' from the lstRefresh selection through FindUpdateFolder and CopyUpdateFiles, then optionally
' DisableEWF and RebootComputer or a reboot request sent to the unit.
Imports R320.mdlConfiguration
Imports R320.m_Reports
Imports System.IO
Imports System.Management
Imports System.Threading
Imports System.Windows
Imports XDANet.Net4
Imports System.Drawing.Printing
Imports XDANetV20_CLR4

Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

    Private Sub btnDelete_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDelete.Checked

        ' Starts as Cancel so that with nothing selected in either list no dialog is shown and the
        ' handler just unchecks the button and exits; the unit list is checked first and takes
        ' precedence over the USB list.
        Dim bMsgResult As MsgBoxResult = MsgBoxResult.Cancel
        Dim w As WinPopupMsg
        Dim p As Point
        If Me.lstUnitRcp.SelectedItem IsNot Nothing Then
            w = New WinPopupMsg
            w.Header = LocRM.GetString("sDelRcp")
            w.Message = LocRM.GetString("CFDEL") + " " & Me.lstUnitRcp.SelectedItem & "?"
            w.OKButton = True
            w.CanButton = True

            ' Places the popup 100 pixels left of and 10 below the button's top-left corner,
            ' converted to screen coordinates because the popup is a separate window.
            p = Me.btnDelete.PointToScreen(New Point(-100, 10))
            w.Left = p.X
            w.Top = p.Y

            w.ShowDialog()
            bMsgResult = w.Result
        ElseIf Me.lstUSBRcp.SelectedItem IsNot Nothing Then
            w = New WinPopupMsg
            w.Header = LocRM.GetString("sDelRcp")
            w.Message = LocRM.GetString("CFDEL") + " " & Me.lstUSBRcp.SelectedItem & "?"
            w.OKButton = True
            w.CanButton = True

            p = Me.btnDelete.PointToScreen(New Point(-100, 10))
            w.Left = p.X
            w.Top = p.Y

            w.ShowDialog()
            bMsgResult = w.Result
        End If
        ' Only Cancel aborts; any other result from the popup goes on to delete the same item that
        ' was named in the confirmation text.
        If bMsgResult = MsgBoxResult.Cancel Then
            btnDelete.IsChecked = False
            Exit Sub
        End If

        If Me.lstUnitRcp.SelectedItem IsNot Nothing Then
            _bf315Unit.DeleteRecipeFile(Me.lstUnitRcp.SelectedItem)
        ElseIf Me.lstUSBRcp.SelectedItem IsNot Nothing Then
            Try
                Dim RecFilePath As String
                Dim RecFileName As String
                Dim iRL As Integer
                ' USB entries are split at the first backslash into a drive part (backslash kept)
                ' and a recipe name, e.g. "E:\Batch1" gives iRL = 3, path "E:\" and name "Batch1",
                ' so the file removed is "E:\RECIPES\Batch1.rcp".
                iRL = InStr(Me.lstUSBRcp.SelectedItem, "\")
                ' A backslash at position 1 or none at all leaves both parts empty, and then
                ' nothing is deleted.
                If iRL > 1 Then
                    RecFilePath = Microsoft.VisualBasic.Left(Me.lstUSBRcp.SelectedItem, iRL)
                    RecFileName = Microsoft.VisualBasic.Right(Me.lstUSBRcp.SelectedItem, Len(Me.lstUSBRcp.SelectedItem) - iRL)
                Else
                    RecFilePath = ""
                    RecFileName = ""
                End If
                If RecFilePath <> "" Then
                    If File.Exists(RecFilePath + "RECIPES\" + RecFileName + ".rcp") Then
                        File.Delete(RecFilePath + "RECIPES\" + RecFileName + ".rcp")
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If

        btnDelete.IsChecked = False

        ' The lists are rebuilt after either kind of delete so the removed recipe disappears from
        ' view.
        RefreshRecipes()
    End Sub

    Private Sub btnLoadDef_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLoadDef.Checked
        Dim p As Point
        Dim w As New WinPopupMsg
        w.Header = LocRM.GetString("DEF")
        w.Message = LocRM.GetString("CFDEF")
        w.OKButton = True
        w.CanButton = True
        p = Me.btnLoadDef.PointToScreen(New Point(-100, 10))
        w.Left = p.X
        w.Top = p.Y
        w.ShowDialog()
        If w.Result = MessageBoxResult.OK Then
            ' The literal "<Default_Config/>" is written as the active recipe on the unit, and the
            ' active-recipe text is cleared to show no named recipe is in use.
            _bf315Unit.ActiveRecipeFile = "<Default_Config/>"
            txtActRcp.Text = ""
        End If
        btnLoadDef.IsChecked = False
    End Sub

    Private Sub btnRefresh_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRefresh.Checked

        RefreshUpdates()
        btnRefresh.IsChecked = False

    End Sub

    ''' <summary>
    ''' Keeps at most one selected entry among those sharing the same 15 characters starting at
    ''' position 4; selecting one deselects the others with that key but a different full text.
    ''' </summary>
    Private Sub lstRefresh_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstRefresh.SelectionChanged
        Dim i As IList = e.AddedItems
        Dim s As String
        Dim ss As String
        Dim sss As System.Windows.Controls.ListBoxItem

        ' Only the first newly added item is used; a pure deselection (no added items) changes
        ' nothing.
        If i.Count <> 0 Then
            s = i(0).Content
            ss = Mid(s, 4, 15)
            For Each sss In lstRefresh.Items
                If (Mid(sss.Content, 4, 15) = ss) And (s <> sss.Content) Then
                    sss.IsSelected = False
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Walks down from Drive to find a directory whose upper-cased name contains Prefix, recursing
    ''' into each match, and returns the relative path of the deepest match found, without a
    ''' trailing backslash, or "" when none matches.
    ''' </summary>
    Private Function FindUpdateFolder(ByVal Drive As String, ByVal Prefix As String) As String
        Dim Res As String
        Dim fn As String = ""
        Dim spdf As String = ""
        Try
            ' enumerate 
            fn = UCase(Dir(Drive, vbDirectory))
            Do Until fn = ""
                ' Names are upper-cased before the test, so Prefix must be given in upper case to
                ' match.
                If InStr(fn, Prefix) > 0 Then
                    spdf = FindUpdateFolder(Drive + fn + "\", Prefix)
                    ' For example a match "X" that itself contains a match "Y" returns "X\Y"; a
                    ' match with no deeper match returns just "X".
                    If spdf <> "" Then fn = fn + "\" + spdf
                    Res = fn
                    Return Res
                End If
                fn = UCase(Dir())
            Loop
            Res = fn
        Catch ex As Exception
            ' On an error the name reached so far is returned, which may be a partial or
            ' non-matching entry.
            MsgBox("Error in searching directories - " + ex.ToString())
            Res = fn
        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Mirrors the tree under sSourcePath into sDestPath; both must end with a backslash so that
    ''' stripping Len(sSourcePath) characters leaves a bare relative name.
    ''' </summary>
    Private Sub CopyUpdateFiles(ByVal sSourcePath As String, ByVal sDestPath As String)
        ' copies all files and directories from SourcePath 
        ' to Destpath

        Dim sContents() As String
        Dim vItem As Object
        Dim sSubPath As String

        ' copy all files from SourcePath to DestPath
        sContents = Directory.GetFiles(sSourcePath)
        If sContents.GetLength(0) > 0 Then
            For Each vItem In sContents
                ' E.g. source "E:\U\" and file "E:\U\a.dll": 11 − 5 = 6 right-hand characters give
                ' "a.dll", copied to sDestPath & "a.dll".
                sSubPath = Microsoft.VisualBasic.Right(vItem, Len(vItem) - Len(sSourcePath))
                ' An existing destination file is removed first so the copy replaces it, and each
                ' copied file is flushed before moving to the next.
                If File.Exists(sDestPath & sSubPath) Then
                    File.Delete(sDestPath & sSubPath)
                End If
                FileCopy(vItem, sDestPath & sSubPath)
                FlushFileToDisk(sDestPath & sSubPath)
            Next
        End If

        ' copy directories from SourcePath to DestPath
        sContents = Directory.GetDirectories(sSourcePath)
        If sContents.GetLength(0) > 0 Then
            For Each vItem In sContents
                ' The trailing backslash added here keeps the ending-backslash rule true for the
                ' recursive call on the subdirectory.
                sSubPath = Microsoft.VisualBasic.Right(vItem, Len(vItem) - Len(sSourcePath)) + "\"
                If Not Directory.Exists(sDestPath & sSubPath) Then
                    Directory.CreateDirectory(sDestPath & sSubPath)
                End If
                CopyUpdateFiles(vItem & "\", sDestPath & sSubPath)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same mirror as CopyUpdateFiles, except that any file whose relative name contains
    ''' "SecurityInfo" is neither deleted nor overwritten at the destination, so the copy already on
    ''' the target is kept.
    ''' </summary>
    Private Sub CopyFilesRecursive(ByVal sSourcePath As String, ByVal sDestPath As String)
        ' copies all files and directories from SourcePath 
        ' to Destpath

        Dim sContents() As String
        Dim vItem As Object
        Dim sSubPath As String

        ' copy all files from SourcePath to DestPath
        sContents = Directory.GetFiles(sSourcePath)
        If sContents.GetLength(0) > 0 Then
            For Each vItem In sContents
                sSubPath = Microsoft.VisualBasic.Right(vItem, Len(vItem) - Len(sSourcePath))
                If File.Exists(sDestPath & sSubPath) AndAlso InStr(sSubPath, "SecurityInfo") < 1 Then
                    File.Delete(sDestPath & sSubPath)
                End If
                ' Do not copy the SecurityInfo.Txt file from USBs
                If InStr(sSubPath, "SecurityInfo") < 1 Then
                    FileCopy(vItem, sDestPath & sSubPath)
                    FlushFileToDisk(sDestPath & sSubPath)
                End If
            Next
        End If

        ' copy directories from SourcePath to DestPath
        sContents = Directory.GetDirectories(sSourcePath)
        If sContents.GetLength(0) > 0 Then
            For Each vItem In sContents
                sSubPath = Microsoft.VisualBasic.Right(vItem, Len(vItem) - Len(sSourcePath)) + "\"
                If Not Directory.Exists(sDestPath & sSubPath) Then
                    Directory.CreateDirectory(sDestPath & sSubPath)
                End If
                CopyFilesRecursive(vItem & "\", sDestPath & sSubPath)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Enables the shutdown privilege on the current process token and then asks Windows to
    ''' restart, or to power off when Shutdown is True; each failed step shows a message and returns
    ''' without going further.
    ''' </summary>
    Public Sub RebootComputer(Optional ByVal Shutdown As Boolean = False)
        Dim bRet As Boolean
        Dim hToken As Integer
        Dim hMe As Integer = GetCurrentProcess()    ' sets bogus value in Windows7
        Dim theProv As TOKEN_PRIVILEGES
        Dim theLUID As LUID

        ' The access mask combines the Win32 token rights for adjusting privileges (&H20) and
        ' querying (&H8), both needed by AdjustTokenPrivileges.
        bRet = OpenProcessToken(hMe, &H20 Or &H8, hToken)

        If bRet = False Then
            MsgBox("OpenProcessToken failed.")
            bRet = CloseHandle(hMe)
            Exit Sub
        End If

        ' An empty system name looks the privilege up on the local machine.
        bRet = LookupPrivilegeValue("", "SeShutdownPrivilege", theLUID)

        If bRet = False Then
            MsgBox("LookupPrivilege failed.")
            bRet = CloseHandle(hToken)
            bRet = CloseHandle(hMe)
            Exit Sub
        End If

        theProv.PrivilegeCount = 1
        theProv.theLuid = theLUID
        ' &H2 is the Win32 flag that enables the privilege rather than removing it.
        theProv.Attributes = &H2

        bRet = AdjustTokenPrivileges(hToken, 0&, theProv, 0&, 0&, 0&)

        If bRet = False Then
            MsgBox("Adjust Privileges failed.")
            bRet = CloseHandle(hToken)
            bRet = CloseHandle(hMe)
            Exit Sub
        End If

        If Shutdown Then
            ' 13 combines the Win32 shutdown, force and power-off flags; 6 below combines reboot
            ' and force, so open applications are closed without prompting in both cases.
            bRet = ExitWindowsEx(13, 0)
        Else
            bRet = ExitWindowsEx(6, 0)
        End If

        If bRet = False Then
            MsgBox("Reboot failed")
        End If
        CloseHandle(hToken)

    End Sub

    Private Sub btnCal_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCal.Checked
        Try
            ' The calibration program is only launched when WRITEDRIVE is "D:\"; Shell with Wait
            ' set to True blocks this handler until the program exits.
            If WRITEDRIVE = "D:\" Then
                Interaction.Shell("C:\Program Files\Elo TouchSystems\EloVa.exe", AppWinStyle.NormalFocus, True)
            End If
        Catch ex As Exception
            MsgBox("Error in ELO Cal: " + ex.ToString)
        End Try
        btnCal.IsChecked = False
    End Sub

    ''' <summary>
    ''' Runs when the panel leaves the visual tree: stops the timer, offers to save pending edits,
    ''' then always releases the service screen.
    ''' </summary>
    Private Sub UCSetup_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        Tmr1.Stop()
        If mbDirty Then
            Dim WPM As WinPopupMsg = New WinPopupMsg(LocRM.GetString("SVCHG"), WinPopupMsg.MessageType.OKCancel, "320", 0, 0)
            WPM.ShowDialog()
            If WPM.Result = MessageBoxResult.OK Then
                ' The wait popup is shown non-modally so it stays visible while SaveSettings and
                ' the fixed 6-second sleep block the UI thread.
                Dim w As New WinPopupMsg(LocRM.GetString("sWaitBld"), WinPopupMsg.MessageType.None, "320", 0, 0)
                w.Show()
                w.BringIntoView()
                SaveSettings()
                Thread.Sleep(6000)
                w.Close()

                Me.btnSavSet.IsChecked = False
                imgSavSet.Source = imgSavOff.Source
                bVesselEdit = False
                bVesselChg = False
                bExtP1Edit = False
                bExtP2Edit = False
                bP4Edit = False
                mbDirty = False
                mbVolEdit = False
            Else
                ' The flags are cleared whether or not the user saved, so declined edits are
                ' discarded without a second prompt.
                bVesselEdit = False
                bVesselChg = False
                bExtP1Edit = False
                bExtP2Edit = False
                bP4Edit = False
                mbDirty = False
                mbVolEdit = False
            End If
        End If
        DisposeServiceScreen()
    End Sub

    ''' <summary>
    ''' The four ODO handlers are identical apart from the slot: each sets that slot's sensor to
    ''' LT_SSDO, marks settings dirty, fills its model and serial boxes from the unit for that probe
    ''' type and loop, and shows its ISM button.
    ''' </summary>
    Private Sub mnuS4ODO_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Sensor4OdoItem.Click
        txtSensor4.Text = Sensor4OdoItem.Header
        btnSensor4.IsChecked = False
        Sens4Sel = clsBF315Loop.LpType.LT_SSDO
        mbDirty = True
        txtISM4A.Text = _bf315Unit.ProbeModelNumber(PROBE_TYPE4, LOOP_4)
        txtISM4B.Text = _bf315Unit.ProbeSerialNumber(PROBE_TYPE4, LOOP_4)
        btnISM4.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub mnuS3ODO_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Sensor3OdoItem.Click
        txtSensor3.Text = Sensor3OdoItem.Header
        btnSensor3.IsChecked = False
        Sens3Sel = clsBF315Loop.LpType.LT_SSDO
        mbDirty = True
        txtISM3A.Text = _bf315Unit.ProbeModelNumber(PROBE_TYPE3, LOOP_3)
        txtISM3B.Text = _bf315Unit.ProbeSerialNumber(PROBE_TYPE3, LOOP_3)
        btnISM3.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub mnuS2ODO_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Sensor2OdoItem.Click
        txtSensor2.Text = Sensor2OdoItem.Header
        btnSensor2.IsChecked = False
        Sens2Sel = clsBF315Loop.LpType.LT_SSDO
        mbDirty = True
        txtISM2A.Text = _bf315Unit.ProbeModelNumber(PROBE_TYPE2, LOOP_2)
        txtISM2B.Text = _bf315Unit.ProbeSerialNumber(PROBE_TYPE2, LOOP_2)
        btnISM2.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub mnuS1ODO_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Sensor1OdoItem.Click
        txtSensor1.Text = Sensor1OdoItem.Header
        btnSensor1.IsChecked = False
        Sens1Sel = clsBF315Loop.LpType.LT_SSDO
        mbDirty = True
        txtISM1A.Text = _bf315Unit.ProbeModelNumber(PROBE_TYPE1, LOOP_1)
        txtISM1B.Text = _bf315Unit.ProbeSerialNumber(PROBE_TYPE1, LOOP_1)
        btnISM1.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Unchecks itself on every click so the toggle behaves like a plain push button.
    ''' </summary>
    Private Sub btnVolume_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVolume.Click
        If btnVolume.IsChecked Then
            btnVolume.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the click leaves the button checked; copies every selected update folder and
    ''' then offers a reboot.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnUpdate.Click

        Dim UpdateDir As String
        Dim sSource As String = ""
        Dim sDest As String = ""
        Dim suNCDest As String = ""
        Dim bFilesCopiedToSelf As Boolean = False
        Dim bFilesCopiedToSvr As Boolean = False
        Dim w As WinPopupMsg
        Dim Maindir As String = My.Computer.Name
        Dim iAt As Integer

        ' A non-modal wait popup stays up during the copy and is closed after the loop whether or
        ' not it failed.
        If (btnUpdate.IsChecked) Then
            w = New WinPopupMsg
            w.Header = "R320"
            w.Message = LocRM.GetString("sWaitUpd")
            Dim p As Point = Me.lblUpdates.PointToScreen(New Point(-30, 10))
            w.Left = p.X
            w.Top = p.Y
            w.Show()
            Try
            ' The single Try around the loop means one failing item stops the remaining ones,
            ' while the flags set by items already copied stay True.
            For Each c As System.Windows.Controls.ListBoxItem In lstRefresh.Items
                If c.IsSelected Then
                    iAt = InStr(c.Content, "UPDATE_R320GUI_")
                    If iAt > 0 Then
                        ' Each list entry's text is used directly as a directory path; only
                        ' entries containing "UPDATE_R320GUI_" are considered.
                        UpdateDir = c.Content & "\"
                        If Directory.Exists(UpdateDir) Then
                            ' the target directory may be different on each Loops 400 stations
                            ' since each station has it's own IP address.
                            sSource = UpdateDir + FindUpdateFolder(UpdateDir, "UPDATE_R320GUI_")

                            ' When the unit's alias equals this computer's name the files go to
                            ' the local GUIUPDATE folder (created if needed); otherwise they are
                            ' pushed to the SVRUPDATE share at the unit's IP address.
                            If UCase(_bf315Unit.AliasName) = UCase(Maindir) Then
                                sDest = WRITEDRIVE + "GUIUPDATE\"
                                If Directory.Exists(sDest) = False Then
                                    Directory.CreateDirectory(sDest)
                                End If
                                CopyUpdateFiles(sSource, sDest)
                                bFilesCopiedToSelf = True
                            Else
                                sDest = "\\" + _bf315Unit.IPaddress + "\SVRUPDATE\"
                                CopyUpdateFiles(sSource, sDest)
                                bFilesCopiedToSvr = True
                            End If
                        End If
                    End If

                End If
            Next
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
            w.Close()
            If (bFilesCopiedToSelf Or bFilesCopiedToSvr) Then
                Dim rbw As New WinPopupMsg
                rbw.Header = LocRM.GetString("sUpdate")
                rbw.Message = LocRM.GetString("sRbtNow")
                rbw.OKButton = True
                rbw.CanButton = True
                p = Me.btnUpdate.PointToScreen(New Point(-200, 10))
                rbw.Left = p.X
                rbw.Top = p.Y
                rbw.ShowDialog()

                ' The unit reboot request is sent and given 5 seconds before this computer
                ' reboots, so a local reboot cannot cut the request short.
                If rbw.Result = MessageBoxResult.OK Then
                    If bFilesCopiedToSvr Then
                        ''*** Request updates be copied from ServerMe to UNC of ServerMe
                        _bf315Unit.RebootUnit = True
                        Thread.Sleep(5000)
                    End If

                    If bFilesCopiedToSelf Then
                        'Disable EWF is volume exists.
                        DisableEWF()
                        RebootComputer()
                    End If
                End If
            End If

            btnUpdate.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Opens the C: volume through the EWF manager, disables its protection, commits and closes;
    ''' returns True only when every step succeeds, and shows a message and returns False otherwise.
    ''' </summary>
    Private Function DisableEWF() As Boolean
        Dim ProtHandle As Integer
        Dim InBuff(40) As Byte
        Dim VName As String
        Dim bRet As Boolean

        Try
            VName = "\\.\C:"
            ' The manager takes a null-terminated wide-character name, so "\\.\C:" (6 characters)
            ' fills bytes 0–11 of the 41-byte buffer and bytes 12–13 terminate it.
            BuildUnicodeArray(VName, InBuff)
            ProtHandle = EwfMgrOpenProtected(InBuff)
            If ProtHandle = -1 Then
                MsgBox("EwfMgrOpenProtected failed - make sure volume exists.")
                Return False
            End If

            bRet = EwfMgrDisable(ProtHandle, False)

            If Not bRet Then
                MsgBox("EwfMgrDisable failed")
                EwfMgrClose(ProtHandle)
                Return False
            End If
            ' Commit is called before Close; on the disable-failure path the handle is closed
            ' without committing.
            EwfMgrCommit(ProtHandle)
            EwfMgrClose(ProtHandle)
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes each character's Asc code into the low byte and 0 into the high byte, which matches
    ''' little-endian UTF-16 only for characters in the single-byte range.
    ''' </summary>
    Private Sub BuildUnicodeArray(ByVal Str As String, ByRef OutArray() As Byte)
        Dim i As Integer
        Dim iAsc As Integer

        Dim lLen As Integer = Len(Str)
        ' Requires room for the characters plus a two-byte terminator: a 6-character string needs
        ' UBound of at least 13; when it does not fit, the Exit Sub leaves the array untouched,
        ' terminator included.
        If UBound(OutArray) < (lLen * 2 + 1) Then
            MsgBox("Cannot fit string in buffer")
            Exit Sub
        Else
            For i = 0 To lLen - 1
                iAsc = Asc(Mid(Str, i + 1, 1))
                OutArray(i * 2) = iAsc
                OutArray((i * 2) + 1) = 0
            Next i
        End If

        'Null terminate the string. 
        OutArray(lLen * 2) = 0
        OutArray((lLen * 2) + 1) = 0

    End Sub


    ''' <summary>
    ''' The single-use warning is only advisory and does not stop the save; a duplicate-sensor error
    ''' does, and resets the button and its image.
    ''' </summary>
    Private Sub btnSavSet_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSavSet.Click
        If bVesselChg And (btnVesselType.Tag = 1) Then
            Me.imgSavSet.Source = Me.imgSavOn.Source
            MsgBox(LocRM.GetString("SingleUseWarning"))
        End If
        If mbDupSens Then
            Dim WPM As WinPopupMsg = New WinPopupMsg("Cannot save settings until sensor configuration error is cleared.", _
                                                     WinPopupMsg.MessageType.OK, "320", 0, 0)
            WPM.ShowDialog()
            WPM.BringIntoView()
            Me.btnSavSet.IsChecked = False
            imgSavSet.Source = imgSavOff.Source
        ElseIf btnSavSet.IsChecked Then
            'implement egauge pause
            Me.btnPump1.IsChecked = False
            Thread.Sleep(100)
            Me.imgSavSet.Source = Me.imgSavOn.Source
            Dim w As New WinPopupMsg(LocRM.GetString("sWaitBld"), WinPopupMsg.MessageType.None, "320", 0, 0)
            w.Show()
            w.BringIntoView()
            SaveSettings()
            ' The fixed 6-second sleep on the UI thread keeps the wait popup up while the unit
            ' applies the settings; the flag reset that follows must stay in step with the one in
            ' the Unloaded handler.
            Thread.Sleep(6000)
            w.Close()

            Me.btnSavSet.IsChecked = False
            imgSavSet.Source = imgSavOff.Source
            bVesselEdit = False
            bVesselChg = False
            bExtP1Edit = False
            bExtP2Edit = False
            bP4Edit = False
            mbDirty = False
            mbVolEdit = False
        End If
    End Sub

    Private Sub btnExP1Asgn_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExP1Asgn.Checked
        ' Checking the button opens its context menu; the menu's Closed handler unchecks it again,
        ' so the button shows whether the menu is open.
        btnExP1Asgn.ContextMenu.IsOpen = True
    End Sub

    Private Sub btnExP2Asgn_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExP2Asgn.Checked
        btnExP2Asgn.ContextMenu.IsOpen = True
    End Sub

    ''' <summary>
    ''' The four external-pump choices copy the menu header into the text box and mark that pump's
    ''' assignment edited and the settings dirty, which enables the save prompt on unload.
    ''' </summary>
    Private Sub mnuEx1No_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuEx1No.Click
        btnExP1Asgn.IsChecked = False
        txtExP1Asgn.Text = mnuEx1No.Header
        bExtP1Edit = True
        mbDirty = True
    End Sub

    Private Sub mnuEx1Yes_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuEx1Yes.Click
        btnExP1Asgn.IsChecked = False
        txtExP1Asgn.Text = mnuEx1Yes.Header
        bExtP1Edit = True
        mbDirty = True
    End Sub

    Private Sub mnuEx2No_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuEx2No.Click
        btnExP2Asgn.IsChecked = False
        txtExP2Asgn.Text = mnuEx2No.Header
        bExtP2Edit = True
        mbDirty = True
    End Sub

    Private Sub mnuEx2Yes_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuEx2Yes.Click
        btnExP2Asgn.IsChecked = False
        txtExP2Asgn.Text = mnuEx2Yes.Header
        bExtP2Edit = True
        mbDirty = True
    End Sub

    Private Sub mnuExP1Asgn_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuExP1Asgn.Closed
        btnExP1Asgn.IsChecked = False
    End Sub

    Private Sub mnuExP2Asgn_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuExP2Asgn.Closed
        btnExP2Asgn.IsChecked = False
    End Sub

    Private Sub mnuMotor_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMotor.Closed
        btnMotor.IsChecked = False
    End Sub

    Private Sub mnuRange_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuRange.Closed
        btnRange.IsChecked = False
    End Sub


    Private Sub btnTMFCs_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTMFCs.Checked
        btnTMFCs.ContextMenu.IsOpen = True
    End Sub

    ''' <summary>
    ''' The TMFC count choices only copy the header into the text box and close the menu; they leave
    ''' mbDirty and the edit flags untouched.
    ''' </summary>
    Private Sub mnu1TMFC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnu1TMFC.Click
        txtTMFCs.Text = mnu1TMFC.Header
        btnTMFCs.IsChecked = False
    End Sub

    Private Sub mnu3TMFC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnu3TMFC.Click
        txtTMFCs.Text = mnu3TMFC.Header
        btnTMFCs.IsChecked = False
    End Sub

    Private Sub mnu4TMFC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnu4TMFC.Click
        txtTMFCs.Text = mnu4TMFC.Header
        btnTMFCs.IsChecked = False
    End Sub

    ''' <summary>
    ''' Checking raises the configuration request (value 1) and disables the disconnect button; a
    ''' click that unchecks it is reversed at once, so this handler never clears the request.
    ''' </summary>
    Private Sub btnCfgTMFC_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCfgTMFC.Click
        If (btnCfgTMFC.IsChecked) Then
            _tmfcConfigRequest = 1
            btnDiscTMFC.IsEnabled = False
        Else
            btnCfgTMFC.IsChecked = True
        End If
    End Sub

End Class
