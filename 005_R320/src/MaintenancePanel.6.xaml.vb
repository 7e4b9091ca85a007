' Handles the maintenance panel's actions: exporting a service report and the unit's ACTIVE folder
' to the first USB drive, starting an external utility, picking a vessel size, editing network
' settings, and writing "DISCOVER" to SpargeConfig. The export reads live values from the shared
' _bf315Unit object, writes ServiceInfo.txt under WRITEDRIVE, closes it, then copies files to the
' drive. Network edits go through EditIPString, which keeps msIPString as one "ip|mask|gateway"
' string, or "DHCP". The handlers then push that string to _bf315Unit.IPString and pause the
' thread for ten seconds. Vessel-size items set VSize and the edit and dirty flags before calling
' VesselTypeChanged.
Imports System.Reflection
Imports System.Resources
Imports System.Threading
Imports System.Windows
Imports System.Windows.Interop
Imports R320.PublicData
Imports R320.mo315Unit
Imports System.Management
Imports System.IO
Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Builds the service report only when a USB drive is found; otherwise it shows the prompt
    ''' message and writes nothing.
    ''' </summary>
    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExport.Click

        Dim drive As String
        Dim wkstring As String
        Dim MachName As String = My.Computer.Name
        Dim TargetPath As String
        Dim ServiceInfoFile As String = WRITEDRIVE & "ACTIVE\ServiceInfo.txt"
        ' The result is a VB Collection, so index 1 is its first item; only that drive is used,
        ' and an empty collection or a Nothing first item leaves drive empty.
        Dim FromUSB As Collection = GetUSBDrives()
        If (FromUSB.Count >= 1) Then
            If FromUSB(1) IsNot Nothing Then
                drive = FromUSB(1)
            Else
                drive = ""
            End If
        Else
            drive = ""
        End If
        If drive <> "" Then
            ' Append is False, so each export overwrites the previous ServiceInfo.txt instead of
            ' adding to it.
            Dim sfi As New StreamWriter(ServiceInfoFile, False)
            sfi.WriteLine("R320 Service Information " & System.DateTime.Now)
            sfi.WriteLine()
            sfi.WriteLine("M1379-1203 " & ClientVersion)
            sfi.WriteLine(_bf315Unit.SoftwareVersion)

            wkstring = ""
            Try
                ' Reads the BIOS caption through WMI. If several objects are returned, the last
                ' one wins; any WMI failure is swallowed and leaves an empty line in the report.
                Using dsSearcher As New ManagementObjectSearcher("Select * from Win32_Bios")
                    Using col As ManagementObjectCollection = dsSearcher.Get()
                        For Each bios As ManagementObject In col
                            wkstring = bios("Caption")
                        Next
                    End Using
                End Using
            Catch ex As Exception

            End Try
            sfi.WriteLine(wkstring)
            sfi.WriteLine(_bf315Unit.HdwModInfo(0))
            sfi.WriteLine(_bf315Unit.HdwModInfo(5))
            sfi.WriteLine(_bf315Unit.HdwModInfo(1))
            sfi.WriteLine()
            ' One raw word carries both the supply voltage and the status bits.
            Dim rawstat As Integer = _bf315Unit.HdwModRawInput(4, 4)
            ' The high byte is an offset from 12.0 V in tenths. For example, raw 27652 has high
            ' byte 108, giving (108 + 120) / 10 = 22.8.
            Dim wksng As Single = ((rawstat \ 256) + 120) / 10
            sfi.WriteLine("24V Power supply: " & wksng.ToString("F1"))
            ' Bits 2, 8 and 16 mean Fault when set, but bit 4 means Ok when set. For example, raw
            ' 27652 has only bit 4 set, so it reports 12V Ok, Agit Ok and both pumps Ok.
            If ((rawstat And 2) <> 0) Then
                sfi.WriteLine("12V DC Status:  Fault")
            Else
                sfi.WriteLine("12V DC Status: Ok")
            End If
            If ((rawstat And 4) <> 0) Then
                sfi.WriteLine("Agit Motor Status: Ok")
            Else
                sfi.WriteLine("Agit Motor Status: Fault")
            End If
            ' Only the values 1, 2 and 3 produce a pump line; any other value writes nothing for
            ' pump type.
            If (_bf315Unit.Loops(6).AgitBoostStart = 1) Then
                sfi.WriteLine("Pump Type: 3x P0480-1125 WM 25RPM")
            ElseIf (_bf315Unit.Loops(6).AgitBoostStart = 2) Then
                sfi.WriteLine("Pump Type: 4x P0480-1124 WM 100RPM")
            ElseIf (_bf315Unit.Loops(6).AgitBoostStart = 3) Then
                sfi.WriteLine("Pump Type: 3x 1390801400 MK 25RPM")
            End If
            If ((rawstat And 8) <> 0) Then
                sfi.WriteLine("Ext Pump1 Status: Fault")
            Else
                sfi.WriteLine("Ext Pump1 Status: Ok")
            End If
            If ((rawstat And 16) <> 0) Then
                sfi.WriteLine("Ext Pump2 Status: Fault")
            Else
                sfi.WriteLine("Ext Pump2 Status: Ok")
            End If
            sfi.WriteLine()
            ' Temperature is stored in tenths, so 453 prints as 45.3. In each revision word, the
            ' low byte is printed as a character and the high byte as a number. For example, 321
            ' and 770 give "A.1.2.3".
            sfi.WriteLine("TMFC1 Max Int Temp: " & (CSng(_bf315Unit.HdwModRawInput(10, 4)) / 10.0).ToString("F1"))
            sfi.WriteLine("TMFC1 Software Rev: " & Chr(_bf315Unit.HdwModRawInput(10, 6) Mod 256) & "." & (_bf315Unit.HdwModRawInput(10, 6) \ 256) & "." & (_bf315Unit.HdwModRawInput(10, 7) Mod 256) & "." & (_bf315Unit.HdwModRawInput(10, 7) \ 256))
            ' A count of 2 or 3 writes TMFC2 and TMFC3; only a count of exactly 4 adds TMFC4.
            If (_bf315Unit.NumTMFCs > 1) Then
                sfi.WriteLine("TMFC2 Max Int Temp: " & (CSng(_bf315Unit.HdwModRawInput(11, 4)) / 10.0).ToString("F1"))
                sfi.WriteLine("TMFC2 Software Rev: " & Chr(_bf315Unit.HdwModRawInput(11, 6) Mod 256) & "." & (_bf315Unit.HdwModRawInput(11, 6) \ 256) & "." & (_bf315Unit.HdwModRawInput(11, 7) Mod 256) & "." & (_bf315Unit.HdwModRawInput(11, 7) \ 256))
                sfi.WriteLine("TMFC3 Max Int Temp: " & (CSng(_bf315Unit.HdwModRawInput(12, 4)) / 10.0).ToString("F1"))
                sfi.WriteLine("TMFC3 Software Rev: " & Chr(_bf315Unit.HdwModRawInput(12, 6) Mod 256) & "." & (_bf315Unit.HdwModRawInput(12, 6) \ 256) & "." & (_bf315Unit.HdwModRawInput(12, 7) Mod 256) & "." & (_bf315Unit.HdwModRawInput(12, 7) \ 256))
            End If
            If (_bf315Unit.NumTMFCs = 4) Then
                sfi.WriteLine("TMFC4 Max Int Temp: " & (CSng(_bf315Unit.HdwModRawInput(13, 4)) / 10.0).ToString("F1"))
                sfi.WriteLine("TMFC4 Software Rev: " & Chr(_bf315Unit.HdwModRawInput(13, 6) Mod 256) & "." & (_bf315Unit.HdwModRawInput(13, 6) \ 256) & "." & (_bf315Unit.HdwModRawInput(13, 7) Mod 256) & "." & (_bf315Unit.HdwModRawInput(13, 7) \ 256))
            End If
            ' The overlay entry is written only when OverlayTMFC is set, whatever NumTMFCs is.
            If (_bf315Unit.OverlayTMFC = True) Then
                sfi.WriteLine("OvlyTMFC Max Int Temp: " & (CSng(_bf315Unit.HdwModRawInput(14, 4)) / 10.0).ToString("F1"))
                sfi.WriteLine("OvlyTMFC Software Rev: " & Chr(_bf315Unit.HdwModRawInput(14, 6) Mod 256) & "." & (_bf315Unit.HdwModRawInput(14, 6) \ 256) & "." & (_bf315Unit.HdwModRawInput(14, 7) Mod 256) & "." & (_bf315Unit.HdwModRawInput(14, 7) \ 256))
            End If
            sfi.WriteLine()
            sfi.WriteLine("Analog Input1: " & _bf315Unit.HdwModRawInput(5, 0))
            sfi.WriteLine("Analog Input2: " & _bf315Unit.HdwModRawInput(5, 1))
            sfi.WriteLine("Analog Input3: " & _bf315Unit.HdwModRawInput(5, 2))
            sfi.WriteLine("Analog Input4: " & _bf315Unit.HdwModRawInput(5, 3))
            sfi.WriteLine("RTD Counts: " & _bf315Unit.HdwModRawInput(5, 4))
            sfi.WriteLine("Cal Counts: " & _bf315Unit.HdwModRawInput(5, 5))
            sfi.WriteLine("Scale Counts: " & _bf315Unit.HdwModRawInput(5, 6))
            sfi.WriteLine("Analog pH1: " & _bf315Unit.HdwModRawInput(1, 0))
            sfi.WriteLine("Analog DO1: " & _bf315Unit.HdwModRawInput(1, 1))
            sfi.WriteLine("Analog pH2: " & _bf315Unit.HdwModRawInput(1, 2))
            sfi.WriteLine("Analog DO2: " & _bf315Unit.HdwModRawInput(1, 3))
            ' Circ temp is also in tenths: 253 prints as 25.3.
            sfi.WriteLine("Circ Temp: " & (CSng(_bf315Unit.HdwModRawInput(0, 3)) / 10).ToString("F1"))
            sfi.WriteLine()
            sfi.WriteLine("Level 1 Sensitivity: " & _bf315Unit.HdwModOutPct(2, 0).ToString("F1"))
            ' Each level shows its output percentage as the sensitivity, and is reported Active
            ' when its raw input is any nonzero value.
            If (_bf315Unit.HdwModRawInput(2, 0) = 0) Then
                sfi.WriteLine("Level 1: Inactive")
            Else
                sfi.WriteLine("Level 1: Active")
            End If
            sfi.WriteLine("Level 2 Sensitivity: " & _bf315Unit.HdwModOutPct(2, 1).ToString("F1"))
            If (_bf315Unit.HdwModRawInput(2, 1) = 0) Then
                sfi.WriteLine("Level 2: Inactive")
            Else
                sfi.WriteLine("Level 2: Active")
            End If
            sfi.WriteLine("Level 3 Sensitivity: " & _bf315Unit.HdwModOutPct(2, 2).ToString("F1"))
            If (_bf315Unit.HdwModRawInput(2, 2) = 0) Then
                sfi.WriteLine("Level 3: Inactive")
            Else
                sfi.WriteLine("Level 3: Active")
            End If

            sfi.WriteLine()
            ' Writes one line for each of the 15 entries, 0 through 14.
            For i = 0 To 14
                ' Pads each name so the status column lines up at a fixed width. A 6-character
                ' name gets 19 spaces. Names longer than 25 characters would give Space a negative
                ' count, which it rejects.
                wkstring = _bf315Unit.HdwModName(i) & ":" & Space(25 - Len(_bf315Unit.HdwModName(i)))
                If (_bf315Unit.HdwModActive(i) = True) Then
                    wkstring = wkstring & "Active     "
                Else
                    wkstring = wkstring & "Inactive   "
                End If
                wkstring = wkstring & "Good: " & _bf315Unit.HdwModGoodCount(i) & "   "
                wkstring = wkstring & "Errors: " & _bf315Unit.HdwModErrCount(i)
                sfi.WriteLine(wkstring)
            Next
            ' Flushes and closes the file before the copy below, so the copied file holds the
            ' whole report.
            sfi.Flush()
            sfi.Close()

            ' The subfolder name is appended directly, so the drive string must already end with a
            ' path separator.
            drive = drive & "EXPORTLG\"
            If Not System.IO.Directory.Exists(drive) Then System.IO.Directory.CreateDirectory(drive)

            ' When the unit's alias matches this computer's name, ignoring case, the files are
            ' taken from the local ACTIVE folder. Otherwise they come from the ACTIVE share at the
            ' unit's IP address.
            If UCase(_bf315Unit.AliasName) = UCase(MachName) Then
                If Directory.Exists(WRITEDRIVE & "ACTIVE\") Then
                    TargetPath = WRITEDRIVE & "ACTIVE\"
                    CopyFilesRecursive(TargetPath, drive)
                End If
            Else
                If Directory.Exists("\\" & _bf315Unit.IPaddress & "\ACTIVE\") Then
                    TargetPath = "\\" & _bf315Unit.IPaddress & "\ACTIVE\"
                    CopyFilesRecursive(TargetPath, drive)
                    ' Only this remote branch copies ServiceInfo.txt explicitly, because the
                    ' report was written to the local WRITEDRIVE rather than to the share.
                    FileCopy(ServiceInfoFile, drive & "ServiceInfo.txt")
                End If
            End If

            MsgBox(New ResourceManager("R320.UCTrend", GetType(MainWindow).Assembly).GetString("sExCplt"), WinPopupMsg.MessageType.OK, "R320")
        Else
            MsgBox(New ResourceManager("R320.UCTrend", GetType(MainWindow).Assembly).GetString("sExpPrmpt"), WinPopupMsg.MessageType.OK, "R320")
        End If
        ' Unchecks the toggle button on both the success path and the no-drive path.
        btnExport.IsChecked = False
    End Sub

    Private Sub btnUtility_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnUtility.Click

        ' Starts the program only if it exists. Shell is called with Wait False, so the handler
        ' returns at once.
        If (System.IO.File.Exists("C:\NBSCTL\LanroRo.exe")) Then
            Call Interaction.Shell("C:\NBSCTL\LanroRo.exe ", AppWinStyle.NormalFocus, False)
        End If
        btnUtility.IsChecked = False
    End Sub

    Private Sub mnu10Micro_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnu10Micro.Click

        ' Each vessel-size handler sets VSize and marks the vessel as edited, changed and dirty
        ' before calling VesselTypeChanged, so those values are already in place when it runs.
        VSize = 12
        txtVesselSize.Text = mnu10Micro.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    Private Sub mnu10F_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size10FItem.Click

        VSize = 10.5
        ' Size10F and Size10HT share VSize 10.5; the only difference is Size10HtItem.Tag, which is
        ' 0 here and 1 in the HT handler.
        Size10HtItem.Tag = 0
        txtVesselSize.Text = Size10FItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    Private Sub mnu5Micro_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnu5Micro.Click

        VSize = 4
        txtVesselSize.Text = mnu5Micro.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    Private Sub mnu3F_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size3FItem.Click

        VSize = 3.5
        txtVesselSize.Text = Size3FItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    Private Sub mnu3HT_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size3HtItem.Click

        VSize = 3.75
        txtVesselSize.Text = Size3HtItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    Private Sub mnu10HT_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size10HtItem.Click

        VSize = 10.5
        ' Tag 1 marks the HT choice, since VSize alone matches the Size10F item.
        Size10HtItem.Tag = 1
        txtVesselSize.Text = Size10HtItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    Private Sub mnu1L_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size1LItem.Click

        VSize = 1.0
        txtVesselSize.Text = Size1LItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    Private Sub mnu1F_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size1FItem.Click

        VSize = 1.5
        txtVesselSize.Text = Size1FItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    ''' <summary>
    ''' Applies a new IP address; cancelling or entering an invalid value leaves msIPString and the
    ''' unit untouched.
    ''' </summary>
    Private Sub btnIP_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnIP.Click

        Try
            If (Not EditIPString("IP")) Then
                btnIP.IsChecked = False
                Exit Sub
            End If
            ' Turns the label red from the bkRed resource to mark the value as changed.
            lblIP.Foreground = Me.FindResource("bkRed")
            btnIP.IsChecked = False
            MsgBox(LocRM.GetString("sChgIP"))
            _bf315Unit.IPString = msIPString
            ' Blocks the calling UI thread for ten seconds after handing the new string to the
            ' unit, so the panel does not respond during that time.
            Thread.Sleep(10000)
        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Edits one part of msIPString, chosen by Param: "IP", "MSK", or anything else for the
    ''' gateway. It returns True only when a valid dotted address was entered and stored.
    ''' </summary>
    Private Function EditIPString(ByVal Param As String) As Boolean

        Dim tString As String
        Dim IPstr As String
        Dim MSKstr As String
        Dim DGstr As String
        Dim p As Integer
        Dim kbd As WinKbd
        Dim NewMsk As String
        Dim vret As Boolean
        Dim wkString As String
        Dim wknum As Integer

        tString = msIPString
        IPstr = ""
        MSKstr = ""
        DGstr = ""
        ' Splits "ip|mask|gateway". If there is no "|", or the string starts with one, the whole
        ' string is treated as the IP and mask and gateway become empty. For example, "DHCP" gives
        ' IP "DHCP" and two empty parts.
        p = InStr(tString, "|")
        If (p > 1) Then
            IPstr = Left(tString, p - 1)
            tString = Right(tString, Len(tString) - p)
            p = InStr(tString, "|")
            If (p > 0) Then
                MSKstr = Left(tString, p - 1)
                DGstr = Right(tString, Len(tString) - p)
            Else
                MSKstr = tString
                DGstr = ""
            End If
        Else
            IPstr = tString
            MSKstr = ""
            DGstr = ""
        End If

        If (Param = "IP") Then
            kbd = New WinKbd("IP Address", "", WinKbd.KeyboardMode.VALUE)
        ElseIf (Param = "MSK") Then
            kbd = New WinKbd("Subnet Mask", "255.255.255.0", WinKbd.KeyboardMode.VALUE)
        Else
            kbd = New WinKbd("Default Gateway", "0.0.0.0", WinKbd.KeyboardMode.VALUE)
        End If

        ' When the dialog result is False, the function returns with nothing changed.
        If (kbd.ShowDialog = False) Then
            Return False
        End If
        NewMsk = kbd.ReturnValue

        tString = NewMsk
        ' Checks for exactly four dot-separated numeric parts, each from 0 to 255. Because p > 1
        ' is required, an empty part such as a leading dot or ".." fails.
        p = InStr(tString, ".")
        If (p > 1) Then
            wkString = Left(tString, p - 1)
            If (IsNumeric(wkString) = True) Then
                wknum = CInt(wkString)
                If ((wknum >= 0) And (wknum < 256)) Then
                    tString = Right(tString, Len(tString) - p)
                    p = InStr(tString, ".")
                    If (p > 1) Then
                        wkString = Left(tString, p - 1)
                        If (IsNumeric(wkString) = True) Then
                            wknum = CInt(wkString)
                            If ((wknum >= 0) And (wknum < 256)) Then
                                tString = Right(tString, Len(tString) - p)
                                p = InStr(tString, ".")
                                If (p > 1) Then
                                    wkString = Left(tString, p - 1)
                                    If (IsNumeric(wkString) = True) Then
                                        wknum = CInt(wkString)
                                        If ((wknum >= 0) And (wknum < 256)) Then
                                            wkString = Right(tString, Len(tString) - p)
                                            ' The last part must contain no further dot, which
                                            ' rejects a five-part entry.
                                            If (IsNumeric(wkString) = True) And (InStr(wkString, ".") = 0) Then
                                                wknum = CInt(wkString)
                                                If ((wknum >= 0) And (wknum < 256)) Then
                                                    vret = True
                                                Else
                                                    vret = False
                                                End If
                                            Else
                                                vret = False
                                            End If
                                        Else
                                            vret = False
                                        End If
                                    Else
                                        vret = False
                                    End If
                                Else
                                    vret = False
                                End If
                            Else
                                vret = False
                            End If
                        Else
                            vret = False
                        End If
                    Else
                        vret = False
                    End If
                Else
                    vret = False
                End If
            Else
                vret = False
            End If
        Else
            vret = False
        End If

        If (vret = False) Then
            MsgBox("Enter a valid dotted IP Address.")
            Return False
        End If

        ' Only the edited part is replaced; the other two keep the values parsed above.
        If (Param = "IP") Then
            tString = NewMsk & "|" & MSKstr & "|" & DGstr
        ElseIf (Param = "MSK") Then
            tString = IPstr & "|" & NewMsk & "|" & DGstr
        Else
            tString = IPstr & "|" & MSKstr & "|" & NewMsk
        End If
        msIPString = tString
        ' The gateway text box is updated only when Param is exactly "DG", even though any other
        ' value also edits the gateway part.
        If (Param = "IP") Then
            txtIP.Text = NewMsk
        ElseIf (Param = "MSK") Then
            txtMSK.Text = NewMsk
        ElseIf (Param = "DG") Then
            txtDG.Text = NewMsk
        End If
        ' Cleared whenever an edit is accepted; mnuDHCPNo sets it True again when the IP edit is
        ' cancelled.
        mbUpdateIP = False
        Return True
    End Function

    Private Sub btnDG_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDG.Click

        If (Not EditIPString("DG")) Then
            btnDG.IsChecked = False
            Exit Sub
        End If
        lblDG.Foreground = Me.FindResource("bkRed")
        btnDG.IsChecked = False
        MsgBox(LocRM.GetString("sChgIP"))
        _bf315Unit.IPString = msIPString
        Thread.Sleep(10000)
    End Sub

    Private Sub btnMSK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMSK.Click

        If (Not EditIPString("MSK")) Then
            btnMSK.IsChecked = False
            Exit Sub
        End If
        lblMSK.Foreground = Me.FindResource("bkRed")
        btnMSK.IsChecked = False
        MsgBox(LocRM.GetString("sChgIP"))
        _bf315Unit.IPString = msIPString
        Thread.Sleep(10000)

    End Sub

    ''' <summary>
    ''' Checking the toggle opens its menu; closing the menu, by any choice, unchecks it again.
    ''' </summary>
    Private Sub btnDHCP_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDHCP.Checked
        btnDHCP.ContextMenu.IsOpen = True
    End Sub

    Private Sub mnuDHCP_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuDHCP.Closed
        btnDHCP.IsChecked = False
    End Sub

    Private Sub mnuDHCPYes_click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuDHCPYes.Click

        ' Hides the three static-address buttons, since the string now holds only "DHCP".
        msIPString = "DHCP"
        txtDHCP.Text = "DHCP"
        btnIP.Visibility = Windows.Visibility.Hidden
        btnMSK.Visibility = Windows.Visibility.Hidden
        btnDG.Visibility = Windows.Visibility.Hidden
        mbUpdateIP = False
        MsgBox(LocRM.GetString("sChgIP"))
        _bf315Unit.IPString = msIPString
        Thread.Sleep(10000)
    End Sub

    Private Sub mnuDHCPNo_click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuDHCPNo.Click

        ' Rebuilds msIPString from the text boxes first, so EditIPString then splits a three-part
        ' string instead of "DHCP".
        txtMSK.Text = "255.255.255.0"
        txtDG.Text = "0.0.0.0"
        msIPString = txtIP.Text & "|" & txtMSK.Text & "|" & txtDG.Text
        txtDHCP.Text = "STATIC"
        btnIP.Visibility = Windows.Visibility.Visible
        btnMSK.Visibility = Windows.Visibility.Visible
        btnDG.Visibility = Windows.Visibility.Visible
        mbUpdateIP = False
        ' If the IP edit is cancelled or invalid, the handler stops without sending anything to
        ' the unit.
        If (Not EditIPString("IP")) Then
            mbUpdateIP = True
            Exit Sub
        End If
        ' The result of the gateway edit is not checked; the string is sent whenever the IP edit
        ' succeeded.
        EditIPString("DG")
        MsgBox(LocRM.GetString("sChgIP"))
        _bf315Unit.IPString = msIPString
        Thread.Sleep(10000)
    End Sub

    Private Sub btnDiscTMFC_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDiscTMFC.Click

        btnDiscTMFC.IsChecked = False
        ' Unchecks the button first, then writes "DISCOVER" to the unit's SpargeConfig.
        _bf315Unit.SpargeConfig = "DISCOVER"
    End Sub


End Class
