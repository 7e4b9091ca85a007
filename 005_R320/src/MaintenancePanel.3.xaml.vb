' Backs the maintenance panel's service tab. It shows or hides the maintenance controls, tracked
' by PublicData.MaintModeTimer and allowed only when PublicData.MaintKeyPresent is set. It lists
' recipes held by _bf315Unit and recipes found under RECIPES\ on removable drives, and moves
' recipes between the two by saving, copying and loading. It also shows version information, lists
' update folders found on removable drives, and sets the system date and time. The unit list and
' the USB list clear each other's selection, so the copy and load handlers act on one list at a
' time.
#Region " Imports "

Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Management
Imports System.IO
Imports System.Threading

#End Region

Partial Public Class MaintenancePanel
    Inherits UserControl

    ' *************************************************************************************************
    ' Name: SetMaintMode
    '
    ' Description: Sets the software in Maintenance mode
    '
    ' Modification history:
    '
    '    Date     Reason
    ' 12/14/11    Fix tabDiagnostic width (issue during 2.33 Testing)
    ' *************************************************************************************************
    Private Sub SetMaintMode()
        ' Called from btnMaint_Click once the key check passes. The four main tabs shrink from 254
        ' to 203 each (4 × 254 = 1016 down to 4 × 203 = 812) to make room for the service tab.
        ' When PublicData.Brooklyn is set, five tabs, the diagnostic tab included, shrink from 202
        ' to 168.
        tabService.Visibility = Visibility.Visible

        ' The diagnostic tab has the same visibility here as in ResetMaintMode, so only the widths
        ' change between the two modes.
        If Not PublicData.Brooklyn Then
            tabSystem.Width = 203.0
            tabRecipe.Width = 203.0
            tabSoftware.Width = 203.0
            tabHardware.Width = 203.0
            tabDiagnostic.Visibility = System.Windows.Visibility.Collapsed

        Else
            tabSystem.Width = 168.0
            tabRecipe.Width = 168.0
            tabSoftware.Width = 168.0
            tabHardware.Width = 168.0
            tabDiagnostic.Width = 168.0
            tabDiagnostic.Visibility = System.Windows.Visibility.Visible
        End If

        'Brooklyn Added When use this mode we need to 
        'enable NewHardware Detection
        btnScan.Visibility = Visibility.Visible
        lblNewHdw.Visibility = Visibility.Visible

        'Brooklyn Added Load Default Button Need to select threshold values
        btnUtility.Visibility = Visibility.Visible
        btnLoadDef.Visibility = System.Windows.Visibility.Visible

        ' The label gets its text here but stays hidden in both modes.
        lblType.Content = "Software built - " + "Beta"
        lblType.Visibility = Visibility.Hidden


        'Brooklyn Added Need to manually turn On pump1 & pump 4
        btnPump1.Visibility = System.Windows.Visibility.Visible
        ' The pump buttons are enabled here and disabled again in ResetMaintMode, so they are
        ' active only while maintenance mode is on.
        btnPump1.IsEnabled = True
        lblPmp1.Visibility = Visibility.Visible

        'Brooklyn Added Need to manually turn On pump1 & pump 4
        btnPump4.Visibility = System.Windows.Visibility.Visible
        btnPump4.IsEnabled = True
        lblPmp4.Visibility = Visibility.Visible

        btnFactoryReset.Visibility = System.Windows.Visibility.Visible

    End Sub

    ' *************************************************************************************************
    ' Name: ResetMaintMode
    '
    ' Description: Reset's the software out of Maintenance mode
    '
    ' Modification history:
    '
    '    Date     Reason
    ' 12/14/11    Fix tabDiagnostic width (issue during 2.33 Testing)
    ' *************************************************************************************************
    Private Sub ResetMaintMode()
        ' Undoes SetMaintMode and restores the wider tabs. The maintenance buttons are set to
        ' Hidden rather than Collapsed, so WPF still reserves their layout space and the panel
        ' does not reflow.
        tabService.Visibility = Visibility.Collapsed
        If Not PublicData.Brooklyn Then
            tabSystem.Width = 254.0
            tabRecipe.Width = 254.0
            tabSoftware.Width = 254.0
            tabHardware.Width = 254.0
            tabDiagnostic.Visibility = System.Windows.Visibility.Collapsed
        Else
            tabSystem.Width = 202.0
            tabRecipe.Width = 202.0
            tabSoftware.Width = 202.0
            tabHardware.Width = 202.0
            tabDiagnostic.Width = 202.0
            tabDiagnostic.Visibility = System.Windows.Visibility.Visible
        End If

        'Brooklyn Added it is up to Maint mode delete
        btnScan.Visibility = Visibility.Hidden
        lblNewHdw.Visibility = Visibility.Hidden
        'Brooklyn Added it is up to Maint mode delete
        btnUtility.Visibility = Visibility.Hidden
        btnLoadDef.Visibility = Visibility.Hidden
        lblType.Visibility = Visibility.Hidden

        'Brooklyn Added Need to manually turn On pump1 & pump 4
        btnPump1.Visibility = System.Windows.Visibility.Hidden
        btnPump1.IsEnabled = False
        lblPmp1.Visibility = Visibility.Hidden

        'Brooklyn Added Need to manually turn On pump1 & pump 4
        btnPump4.Visibility = System.Windows.Visibility.Hidden
        btnPump4.IsEnabled = False
        lblPmp4.Visibility = Visibility.Hidden
        btnFactoryReset.Visibility = System.Windows.Visibility.Hidden
    End Sub

    ' *************************************************************************************************
    ' Name: btnMaint_Click
    '
    ' Description: Button to go into MaintMode
    ' *************************************************************************************************
    Private Sub btnMaint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMaint.Click

        ' btnMaint is a toggle, and its new checked state decides which way the mode switches.
        If btnMaint.IsChecked Then
            If PublicData.MaintKeyPresent Then
                ' RefreshMaintenance treats any timer value above zero as maintenance mode being
                ' on, so this value keeps the toggles checked when the panel refreshes.
                PublicData.MaintModeTimer = 300
                SetMaintMode()
            Else
                PublicData.MsgBox(PublicData.LocRM.GetString("sMaintKey"))
                ' Without the key the toggle is unchecked again and SetMaintMode is never called.
                btnMaint.IsChecked = False
            End If
        Else
            ' A zero timer makes RefreshMaintenance show both mode buttons unchecked.
            PublicData.MaintModeTimer = 0
            ResetMaintMode()
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the unit and USB recipe lists and puts back each list's previous selection if that
    ''' name is still present.
    ''' </summary>
    Private Sub RefreshRecipes()
        Dim sBuf As String
        Dim i As Integer
        Dim s As String
        Dim dirInfo As String
        Dim usbDrives As Collection
        Dim itm As Object

        sBuf = _bf315Unit.RecipeList
        ' The selection is read before Clear, because clearing the items drops it.
        s = lstUnitRcp.SelectedItem
        lstUnitRcp.Items.Clear()
        ' RecipeList holds names each ended by "|". For example, "MIX1|MIX2|" adds MIX1 and then
        ' MIX2, and the loop stops when InStr returns 0. A final name with no trailing "|" is not
        ' added, and a leading "|" (i = 1) ends the loop at once.
        i = InStr(sBuf, "|")
        Do While (i > 1)
            lstUnitRcp.Items.Add(Left(sBuf, i - 1))
            sBuf = Right$(sBuf, Len(sBuf) - i)
            i = InStr(sBuf, "|")
        Loop
        If Not s Is Nothing And lstUnitRcp.Items.Contains(s) Then
            lstUnitRcp.SelectedItem = s
        End If

        s = lstUSBRcp.SelectedItem
        lstUSBRcp.Items.Clear()
        ' USB entries are the drive root plus the upper-cased file name cut at its first dot. For
        ' example, E:\RECIPES\mix1.rcp is listed as "E:\MIX1". A name that starts with a dot (i =
        ' 1) is skipped.
        usbDrives = GetUSBDrives()

        For Each itm In usbDrives
            dirInfo = itm
            If dirInfo <> "" Then
                Try
                    Dim file As String
                    ' Dir with a path starts a new listing, and each Dir() with no arguments
                    ' returns the next match, or "" when none are left.
                    file = UCase(Dir(dirInfo + "RECIPES\", FileAttribute.Normal))
                    While file <> ""
                        If InStr(UCase(file), ".RCP") > 0 Then
                            i = InStr(file, ".")
                            If i > 1 Then
                                lstUSBRcp.Items.Add(dirInfo + Left(file, i - 1))
                            End If
                        End If
                        file = UCase(Dir())
                    End While
                Catch ex As Exception
                    ' A failure on one drive is reported, and the scan moves on to the next drive.
                    PublicData.MsgBox(ex.ToString)
                End Try

            End If
        Next

        If Not s Is Nothing And lstUSBRcp.Items.Contains(s) Then
            lstUSBRcp.SelectedItem = s
        End If

        txtActRcp.Text = _bf315Unit.ActiveRecipeFile

    End Sub

    ''' <summary>
    ''' Fills the version box and then refreshes the date fields, the update list and the
    ''' maintenance toggles, so one call brings the whole software tab up to date.
    ''' </summary>
    Private Sub RefreshSoftware()
        Dim strSoftware As String
        Dim BiosVendor As String = ""

        Try
            ' The WMI query of Win32_Bios keeps the Caption of the last object returned. If the
            ' query fails, BiosVendor stays blank and the rest of the text is still built.
            Dim BiosQuery As New ManagementObjectSearcher("Select * from Win32_Bios")
            Dim BiosCollection As ManagementObjectCollection
            Dim BiosObject As ManagementObject

            BiosCollection = BiosQuery.Get
            For Each BiosObject In BiosCollection
                BiosVendor = BiosObject("Caption")
            Next

        Catch ex As Exception
        End Try

        ' The first lines are separated by line feeds, and entries 0, 5 and 1 of HdwModInfo follow
        ' in that order, joined by carriage returns.
        strSoftware = "M1379-1203 " + PublicData.ClientVersion
        strSoftware += vbLf + _bf315Unit.SoftwareVersion
        strSoftware += vbLf + BiosVendor
        strSoftware += vbLf + _bf315Unit.HdwModInfo(0)
        strSoftware += vbCr + _bf315Unit.HdwModInfo(5)
        strSoftware += vbCr + _bf315Unit.HdwModInfo(1)

        txtVersion.Text = strSoftware

        RefreshdateTime()
        RefreshUpdates()
        RefreshMaintenance()
    End Sub

    Private Sub RefreshMaintenance()
        ' Setting IsChecked in code does not raise Click, so this only syncs btnMaint and
        ' btnPreMain with the timer and does not run SetMaintMode or ResetMaintMode.
        If PublicData.MaintModeTimer > 0 Then
            btnMaint.IsChecked = True
            btnPreMain.IsChecked = True
        Else
            btnMaint.IsChecked = False
            btnPreMain.IsChecked = False
        End If
    End Sub

    Private Sub RefreshdateTime()
        ' Now is read once, so every field comes from the same moment. Only the minute is padded
        ' (5 becomes "05"). The month number goes into btnMonth.Tag for btnSetDate_Checked, and
        ' the text box gets the localised month name.
        Dim d As Date = Now

        txtYear.Text = d.Year
        txtDate.Text = d.Day
        txtHour.Text = d.Hour
        txtMinute.Text = Format$(d.Minute, "00")
        btnMonth.Tag = d.Month
        Select Case d.Month
            Case 1
                txtMonth.Text = PublicData.LocRM.GetString("sJan")
            Case 2
                txtMonth.Text = PublicData.LocRM.GetString("sFeb")
            Case 3
                txtMonth.Text = PublicData.LocRM.GetString("sMar")
            Case 4
                txtMonth.Text = PublicData.LocRM.GetString("sApr")
            Case 5
                txtMonth.Text = PublicData.LocRM.GetString("sMay")
            Case 6
                txtMonth.Text = PublicData.LocRM.GetString("sJun")
            Case 7
                txtMonth.Text = PublicData.LocRM.GetString("sJul")
            Case 8
                txtMonth.Text = PublicData.LocRM.GetString("sAug")
            Case 9
                txtMonth.Text = PublicData.LocRM.GetString("sSep")
            Case 10
                txtMonth.Text = PublicData.LocRM.GetString("sOct")
            Case 11
                txtMonth.Text = PublicData.LocRM.GetString("sNov")
            Case 12
                txtMonth.Text = PublicData.LocRM.GetString("sDec")
        End Select

    End Sub

    ''' <summary>
    ''' Lists entries at the root of each removable drive whose upper-cased name contains either
    ''' update marker, shown as drive plus name.
    ''' </summary>
    Private Sub RefreshUpdates()
        Dim dirInfo As String, s As String, usbDrives As Collection
        Dim lbItem As ListBoxItem, itm As Object

        usbDrives = GetUSBDrives()

        lstRefresh.Items.Clear()

        For Each itm In usbDrives

            dirInfo = itm
            If dirInfo <> "" Then
                Try
                    ' Dir with the Directory attribute returns ordinary files as well as folders,
                    ' so a matching file name is listed too.
                    s = UCase(Dir(dirInfo, FileAttribute.Directory))
                    While s <> ""
                        If InStr(UCase(s), "UPDATE_R320SVR_") > 0 Then
                            lbItem = New ListBoxItem

                            lbItem.Content = dirInfo + s

                            lstRefresh.Items.Add(lbItem)
                        ElseIf InStr(UCase(s), "UPDATE_R320GUI_") > 0 Then
                            lbItem = New ListBoxItem

                            lbItem.Content = dirInfo + s

                            lstRefresh.Items.Add(lbItem)
                        End If
                        s = UCase(Dir())
                    End While
                Catch ex As Exception
                    PublicData.MsgBox(ex.ToString)
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Discards any edits by reloading the fields from the clock. The button is unchecked again so
    ''' it acts like a push button, and unchecking raises Unchecked, not Checked.
    ''' </summary>
    Private Sub btnCanDate_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCanDate.Checked
        DateTimeEditFlag = False
        btnCanDate.IsChecked = False
        RefreshdateTime()
    End Sub

    Private Sub btnSetDate_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSetDate.Checked
        Dim dateStr As String
        Dim timeStr As String

        dateStr = CStr(btnMonth.Tag) & "-" & txtDate.Text & "-" & txtYear.Text
        ' For example, hour "9" and minute "05" give "9:05:00".
        timeStr = txtHour.Text & ":" & txtMinute.Text & ":00"

        ' The date is set before the time. Seconds are always written as 00. A day past the end of
        ' the chosen month, such as 31 April, cannot be set.
        If CInt(txtDate.Text) > Date.DaysInMonth(CInt(txtYear.Text), CInt(btnMonth.Tag)) Then
            PublicData.MsgBox("Enter a valid date.")
        Else
            ' The VB DateString and TimeString properties write the system clock. The date is
            ' built in month-day-year order from btnMonth.Tag, txtDate and txtYear.
            DateString = dateStr
            TimeString = timeStr
        End If

        ' Whether the entry was accepted or rejected, editing ends and the fields are reloaded
        ' from the clock, so a rejected entry is discarded.
        DateTimeEditFlag = False
        btnSetDate.IsChecked = False
        RefreshdateTime()
    End Sub

    ''' <summary>
    ''' Saves the selected unit recipe under its own name by assigning SaveRecipeFile. Without a
    ''' selection, only the failure popup is shown.
    ''' </summary>
    Private Sub btnSave_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSave.Checked
        Dim popUp As WinPopupMsg
        If Not lstUnitRcp.SelectedItem Is Nothing Then
            _bf315Unit.SaveRecipeFile = lstUnitRcp.SelectedItem
            txtActRcp.Text = lstUnitRcp.SelectedItem
            popUp = New WinPopupMsg(PublicData.LocRM.GetString("SVCFM"), WinPopupMsg.MessageType.OK, "R320", 0, 0)
            popUp.ShowDialog()
        Else
            popUp = New WinPopupMsg(PublicData.LocRM.GetString("SVFAIL"), WinPopupMsg.MessageType.OK, "R320", 0, 0)
            popUp.ShowDialog()
        End If
        ' RefSysTmr is set to 3 whether or not the save took place.
        RefSysTmr = 3
        btnSave.IsChecked = False
    End Sub

    Private Sub btnSaveAs_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSaveAs.Checked
        Dim kbdInd As WinKbd
        kbdInd = New WinKbd(PublicData.LocRM.GetString("SVAS"), "", WinKbd.KeyboardMode.VALUE)
        kbdInd.ShowDialog()

        Dim s As String
        If kbdInd.ReturnValue IsNot Nothing Then
            s = kbdInd.ReturnValue
        Else
            s = ""
        End If
        ' A cancelled or empty entry saves nothing, like cancelling the overwrite below.
        If s = "" Then GoTo cl_up

        ' The name is cut at its first dot, so "MIX2.rcp" is saved as "MIX2". A name starting with
        ' a dot (n = 1) skips the save but still reaches the RefSysTmr line.
        Dim n As Integer = InStr(s, ".")
        If n > 1 Then
            s = Left$(s, n - 1)
        End If
        If n <= 0 Or n > 1 Then
            Dim fnd As Boolean = False
            Dim itm As String
            ' The duplicate check ignores case, so "mix2" matches "MIX2" and asks before
            ' overwriting.
            For Each itm In lstUnitRcp.Items
                If UCase(itm) = UCase(s) Then
                    fnd = True
                    Exit For
                End If
            Next
            If fnd Then
                Dim popup As New WinPopupMsg With {.Header = PublicData.LocRM.GetString("sReplace"), .Message = PublicData.LocRM.GetString("sCfmOverwrite"),
                                                    .OKButton = True, .CanButton = True}

                ' The confirmation popup is placed 100 units left of and 10 below the button's
                ' top-left corner, in screen coordinates.
                Dim mnuLoc As Windows.Point = btnSaveAs.PointToScreen(New Point(-100, 10))

                popup.Left = mnuLoc.X
                popup.Top = mnuLoc.Y

                popup.ShowDialog()
                If popup.Result = System.Windows.MessageBoxResult.Cancel Then
                    GoTo cl_up
                End If
            End If
            _bf315Unit.SaveRecipeFile = s
            txtActRcp.Text = s
        End If
        RefSysTmr = 3
' Every exit, whether a cancel, an empty name or a save, passes through here, so the toggle is
' always reset.
cl_up:
        btnSaveAs.IsChecked = False
    End Sub

    ''' <summary>
    ''' Selecting a unit recipe sets the copy direction text and makes sure the unit's selected
    ''' recipe matches this list. It also clears the USB selection so the two lists never both have
    ''' a selection.
    ''' </summary>
    Private Sub lstUnitRcp_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstUnitRcp.SelectionChanged
        Dim s As String
        Dim i As Integer

        If Not lstUnitRcp.SelectedItem Is Nothing Then
            txtCopy.Text = PublicData.LocRM.GetString("sCpyUSB")
            s = _bf315Unit.SelectedRecipeFile
            ' SelectedRecipeFile reads back as "name|content". Only the name part is compared, so
            ' an unchanged selection is not sent again. For example, "MIX1|…" compares as "MIX1".
            i = InStr(s, "|")
            If i > 1 Then s = Left$(s, i - 1)

            If s <> lstUnitRcp.SelectedItem Then
                _bf315Unit.SelectedRecipeFile = lstUnitRcp.SelectedItem
            End If

            If Not lstUSBRcp.SelectedItem Is Nothing Then
                lstUSBRcp.UnselectAll()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The reverse of the unit handler: it sets the unit-bound copy text and clears the unit
    ''' selection.
    ''' </summary>
    Private Sub lstUSBRcp_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstUSBRcp.SelectionChanged
        If Not lstUSBRcp.SelectedItem Is Nothing Then
            txtCopy.Text = PublicData.LocRM.GetString("sCpyUnit")
            If Not lstUnitRcp.SelectedItem Is Nothing Then
                lstUnitRcp.UnselectAll()
            End If
        End If
    End Sub

    Private Sub btnCopy_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCopy.Checked
        Dim popupMsg As WinPopupMsg

        Dim iSep As Integer = 0
        Dim sRecipe As String = ""

        ' The unit-to-USB direction. Only the first drive from GetUSBDrives (Collection indexes
        ' start at 1) is used, with RECIPES\ appended, for example "E:\RECIPES\".
        If Not lstUnitRcp.SelectedItem Is Nothing Then
            Dim usbDrives As Collection = GetUSBDrives()
            Dim s As String
            Dim buttonSelect As String

            If (usbDrives.Count >= 1) Then
                If (usbDrives.Item(1) Is Nothing) Then
                    s = ""
                Else
                    s = usbDrives.Item(1) & "RECIPES\"
                End If
            Else
                s = ""
            End If

            If s <> "" Then
                ' The RECIPES folder is created if missing, so the first copy to a fresh drive
                ' works.
                If Not Directory.Exists(s) Then
                    Directory.CreateDirectory(s)
                End If
                Dim ans As MsgBoxResult = MsgBoxResult.Ok

                If File.Exists(s & lstUnitRcp.SelectedItem & ".rcp") Then
                    Dim popup2 As New WinPopupMsg With {.Header = PublicData.LocRM.GetString("sReplace"), .Message = PublicData.LocRM.GetString("sCfmOverwrite"),
                                                        .OKButton = True, .CanButton = True}

                    Dim mnuLoc As Windows.Point = btnCopy.PointToScreen(New Point(-100, 10))

                    popup2.Left = mnuLoc.X
                    popup2.Top = mnuLoc.Y

                    popup2.ShowDialog()
                    ans = popup2.Result
                End If

                If ans = MsgBoxResult.Cancel Then
                    btnCopy.IsChecked = False
                    Return
                End If
                ' Polls up to five times, 2 seconds apart, until SelectedRecipeFile reports the
                ' selected name before its "|". On each miss it sends the selection again and, on
                ' the first four rounds, sets RequestUnitCfg. At worst the screen is blocked for
                ' about 10 seconds.
                Dim i As Integer = 0
                popupMsg = New WinPopupMsg(PublicData.LocRM.GetString("sPlsWait"), WinPopupMsg.MessageType.None, "", 0, 0)
                popupMsg.Show()
                Do While i < 5
                    Thread.Sleep(2000)
                    sRecipe = _bf315Unit.SelectedRecipeFile
                    iSep = InStr(sRecipe, "|")
                    If iSep > 1 Then
                        buttonSelect = Left$(sRecipe, iSep - 1)
                        If buttonSelect = lstUnitRcp.SelectedItem Then
                            i = 5
                            Exit Do
                        End If
                        _bf315Unit.SelectedRecipeFile = lstUnitRcp.SelectedItem
                    End If
                    i += 1
                    If i < 5 Then
                        _bf315Unit.RequestUnitCfg = True
                    End If
                Loop
                popupMsg.Hide()
                popupMsg = Nothing
                ' If the unit never reported the chosen name, nothing is written and the
                ' load-failure popup is shown.
                If buttonSelect <> lstUnitRcp.SelectedItem Then
                    Dim popup As New WinPopupMsg(PublicData.LocRM.GetString("LDFAIL"), WinPopupMsg.MessageType.OK, "R320", 0, 0)
                    popup.ShowDialog()
                    btnCopy.IsChecked = False
                    Return
                End If
                ' False makes StreamWriter replace an existing file rather than append to it.
                Dim rcpFile As New StreamWriter(s & lstUnitRcp.SelectedItem & ".rcp", False)
                ' Only the text after the first "|" is written. For example, "MIX1|data" writes
                ' "data".
                If iSep > 0 Then sRecipe = Right$(sRecipe, Len(sRecipe) - iSep)
                rcpFile.Write(sRecipe)
                rcpFile.Flush()
                rcpFile.Close()
            End If
        Else
            ' The USB-to-unit direction. An entry such as "E:\MIX1" is split at its first "\" into
            ' "E:\" and "MIX1", and the file read is E:\RECIPES\MIX1.rcp.
            If Not lstUSBRcp.SelectedItem Is Nothing Then
                Dim n As Integer = InStr(lstUSBRcp.SelectedItem, "\")
                Dim s As String
                Dim b As String
                If n > 1 Then
                    s = Left$(lstUSBRcp.SelectedItem, n)
                    b = Right$(lstUSBRcp.SelectedItem, Len(lstUSBRcp.SelectedItem) - n)
                Else
                    s = ""
                    b = ""
                End If
                If File.Exists(s + "RECIPES\" + b + ".rcp") Then
                    Dim file As New StreamReader(s + "RECIPES\" + b + ".rcp")
                    sRecipe = file.ReadToEnd
                    Dim bfound As Boolean = False
                    ' The overwrite check ignores case against the names currently in the unit
                    ' list.
                    For Each itm As String In lstUnitRcp.Items
                        Dim SelectedName As String
                        SelectedName = UCase(itm)
                        If SelectedName = UCase(b) Then
                            bfound = True
                            Exit For
                        End If
                    Next
                    If bfound Then
                        Dim popup2 As New WinPopupMsg With {.Header = PublicData.LocRM.GetString("sReplace"), .Message = PublicData.LocRM.GetString("sCfmOverwrite"),
                                                            .OKButton = True, .CanButton = True}

                        Dim mnuLoc As Windows.Point = btnCopy.PointToScreen(New Point(-100, 10))

                        popup2.Left = mnuLoc.X
                        popup2.Top = mnuLoc.Y

                        popup2.ShowDialog()
                        If popup2.Result = System.Windows.MessageBoxResult.Cancel Then
                            btnCopy.IsChecked = False
                            Return
                        End If
                    End If
                    ' The file's full text is sent to the unit under the name taken from the list
                    ' entry.
                    _bf315Unit.StoreRecipeFile((b), sRecipe)
                Else
                    Dim popup As New WinPopupMsg(PublicData.LocRM.GetString("LDFAIL"), WinPopupMsg.MessageType.OK, "R320", 0, 0)
                    popup.ShowDialog()
                End If
            End If
        End If
        ' Both lists are rebuilt after a copy so a new recipe shows on the other side.
        btnCopy.IsChecked = False
        RefreshRecipes()
    End Sub

    ''' <summary>
    ''' Activates a recipe. A unit recipe is activated by name after a 2-second wait. A USB recipe
    ''' is first stored on the unit, then after a 5-second wait activated under the same name.
    ''' </summary>
    Private Sub btnLoad_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLoad.Checked
        If Not lstUnitRcp.SelectedItem Is Nothing Then
            _bf315Unit.ActiveRecipeFile = lstUnitRcp.SelectedItem
            Dim popupMsg As WinPopupMsg
            popupMsg = New WinPopupMsg(PublicData.LocRM.GetString("sPlsWait"), WinPopupMsg.MessageType.None, "", 0, 0)
            popupMsg.Show()
            Thread.Sleep(2000)
            popupMsg.Hide()
            txtActRcp.Text = lstUnitRcp.SelectedItem
            Dim popup As New WinPopupMsg(PublicData.LocRM.GetString("LDCFM"), WinPopupMsg.MessageType.OK, "R320", 0, 0)
            popup.ShowDialog()
            ' The edit flags are cleared only after a successful load.
            mbDirty = False
            mbVolEdit = False
        ElseIf Not lstUSBRcp.SelectedItem Is Nothing Then
            Try
                Dim n As Integer = InStr(CType(lstUSBRcp.SelectedItem, String), "\")
                Dim s As String
                Dim drv As String
                Dim nam As String
                If n > 1 Then
                    drv = Left$(CType(lstUSBRcp.SelectedItem, String), n)
                    nam = Right$(CType(lstUSBRcp.SelectedItem, String), Len(lstUSBRcp.SelectedItem) - n)
                Else
                    drv = ""
                    nam = ""
                End If
                ' An entry with no "\" after its first character gives an empty drive and does
                ' nothing, without showing a message.
                If drv <> "" Then
                    s = drv + "RECIPES\" + nam + ".rcp"
                    If File.Exists(s) Then
                        Dim file As New StreamReader(s)
                        Dim readString As String
                        readString = file.ReadToEnd
                        _bf315Unit.StoreRecipeFile(nam, readString)
                        Dim popupMsg As WinPopupMsg
                        popupMsg = New WinPopupMsg(PublicData.LocRM.GetString("sPlsWait"), WinPopupMsg.MessageType.None, "", 0, 0)
                        popupMsg.Show()
                        Thread.Sleep(5000)
                        popupMsg.Hide()
                        _bf315Unit.ActiveRecipeFile = nam
                        txtActRcp.Text = nam
                        Dim popup As New WinPopupMsg(PublicData.LocRM.GetString("LDCFM"), WinPopupMsg.MessageType.OK, "R320", 0, 0)
                        popup.ShowDialog()
                        mbDirty = False
                        mbVolEdit = False
                    Else
                        Dim popup As New WinPopupMsg(PublicData.LocRM.GetString("LDFAIL"), WinPopupMsg.MessageType.OK, "R320", 0, 0)
                        popup.ShowDialog()
                    End If
                End If
            Catch ex As Exception
                PublicData.MsgBox(ex.ToString)
            End Try
        Else
            ' With nothing selected in either list, the load-failure popup is shown.
            Dim popup As New WinPopupMsg(PublicData.LocRM.GetString("LDFAIL"), WinPopupMsg.MessageType.OK, "R320", 0, 0)
            popup.ShowDialog()
        End If

        btnLoad.IsChecked = False
    End Sub

    ''' <summary>
    ''' Returns a 1-based Collection of root paths, such as "E:\", for drives that
    ''' PublicData.GetDriveType reports as removable, leaving out A:, C: and D:.
    ''' </summary>
    Private Function GetUSBDrives() As Collection
        Dim USBDrv As New Collection
        Dim s1 As String
        Try
            Dim lgcD() As String = System.IO.Directory.GetLogicalDrives

            For Each s1 In lgcD
                If PublicData.GetDriveType(s1) = DRIVE_REMOVABLE AndAlso (s1 <> "C:\" And s1 <> "D:\" And s1 <> "A:\") Then
                    Try
                        ' Dir runs inside its own Try before Add, so a drive whose listing throws
                        ' is left out and the loop goes on.
                        Dim dirName As String = UCase(Dir(s1, FileAttribute.Normal))
                        USBDrv.Add(s1)
                    Catch ex As Exception
                    End Try
                End If
            Next
            Return USBDrv
        Catch ex As Exception
            ' A failure while walking the drives returns whatever was collected so far, possibly
            ' nothing.
            Return USBDrv
        End Try
    End Function
End Class
