' Backs the settings panel: it shows the network details of this machine, lets the operator edit
' and apply the system date and time, and fills the e-mail and SMS notification fields from a
' unit. LoadSettings is the entry point. It refreshes the date and time fields from the clock and,
' when mbUpdateIP is set, reaches the adapter query through IPAddresses. Edits to the date go
' through numeric picker dialogs and the month context menu, which keeps the chosen month number
' in btnMonth.Tag. btnSetDate_Checked reads those fields and writes the clock. The shared
' DateTimeEditFlag stops LoadSettings from overwriting edits that have not been applied yet.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Windows.Interop
Imports System.Xml.XPath
Imports System.Windows.Markup
Imports System.Windows.Media.Animation


Partial Public Class SettingsPanel
    Inherits UserControl


    ''' <summary>
    ''' Asks WMI for every adapter configuration with IP enabled and copies its first IP address,
    ''' first gateway, first subnet and DHCP state into txtIP, txtDG, txtMSK and chkDHCP. Each
    ''' matching adapter overwrites the same controls, so the last one enumerated is what stays on
    ''' screen; if none match, the controls keep their old values. The function returns Nothing on
    ''' every path, so callers use it only for its effect on the controls.
    ''' </summary>
    Private Function GetMgmtTCPIPInfo() As String()

        ' Only ManagementException is caught here; any other error, such as a failed array cast,
        ' propagates to the caller's handler in IPAddresses.
        Try
            Dim mgmtobjcol As Management.ManagementObjectCollection
            Dim mgmtobj As Management.ManagementObject
            ' Queries the root\CIMV2 namespace; the WHERE clause limits the result to adapters
            ' bound to TCP/IP.
            Dim mgmtobjsearch As New Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True")
            mgmtobjcol = mgmtobjsearch.Get

            For Each mgmtobj In mgmtobjcol
                ' These WMI properties are string arrays, or Nothing when the adapter has no
                ' value. The Nothing branch assigns Nothing to Text, and the other branch takes
                ' element 0 of the array.
                If mgmtobj("IPAddress") Is Nothing Then
                    txtIP.Text = mgmtobj("IPAddress")
                Else
                    Dim arIPAddresses As String()
                    arIPAddresses = mgmtobj("IPAddress")
                    txtIP.Text = arIPAddresses(0)
                End If

                If mgmtobj("DefaultIPGateway") Is Nothing Then
                    txtDG.Text = mgmtobj("DefaultIPGateway")
                Else
                    Dim arlIPGateway As String()
                    arlIPGateway = mgmtobj("DefaultIPGateway")
                    txtDG.Text = arlIPGateway(0)
                End If

                If mgmtobj("IPSubnet") Is Nothing Then
                    txtMSK.Text = mgmtobj("IPSubnet")
                Else
                    Dim arlSubnet As String()
                    arlSubnet = mgmtobj("IPSubnet")
                    txtMSK.Text = arlSubnet(0)
                End If

                ' A missing DHCPEnabled value is shown as unchecked, the same as an explicit
                ' False.
                If mgmtobj("DHCPEnabled") Is Nothing Then
                    chkDHCP.IsChecked = CBool("False")
                ElseIf CBool(mgmtobj("DHCPEnabled")) Then
                    chkDHCP.IsChecked = CBool("True")
                Else
                    chkDHCP.IsChecked = CBool("False")
                End If

            Next

        Catch ex As Management.ManagementException
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Resolves the given host name through DNS, then refreshes the adapter fields and copies the
    ''' IP of server unit 1 into msIPString when that unit is connected. Any failure, including a
    ''' host name that DNS cannot resolve, is shown in a message box no matter the value of
    ''' debugMsg_Popup, and the rest of the method is skipped.
    ''' </summary>
    Private Sub IPAddresses(ByVal server As String)
        Try
            Dim ascii As New System.Text.ASCIIEncoding()
            Dim ipEntry As System.Net.IPHostEntry
            ipEntry = System.Net.Dns.GetHostEntry(server)

            ' The return value is ignored; this call only updates the network controls.
            GetMgmtTCPIPInfo()


            ' ContainsKey is checked first because reading a missing key from the dictionary would
            ' throw, and AndAlso keeps Connected from being read on a missing unit.
            If ServerUnits.ContainsKey(1) AndAlso ServerUnits.Item(1).Connected Then
                msIPString = ServerUnits(1).IPaddress
            End If


        Catch exp As System.Exception
            MsgBox(exp.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Reads the gateway of the first interface that NetworkInterface.GetAllNetworkInterfaces
    ''' reports, whatever order the system gives. It returns Nothing when there is no interface at
    ''' all, and an empty string when that interface has no gateway, so callers can tell the two
    ''' cases apart.
    ''' </summary>
    Public Shared Function GetDefaultGateway() As String
        Dim card = NetworkInterface.GetAllNetworkInterfaces().FirstOrDefault()
        If card Is Nothing Then
            Return Nothing
        Else
            Dim address = card.GetIPProperties().GatewayAddresses.FirstOrDefault()
            If address Is Nothing Then
                Return ""
            End If
            Return address.Address.ToString()
        End If
    End Function

    Public Shared Function GetSubnetMask(ByVal address As IPAddress) As String
        For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            For Each unicastIPAddressInformation As UnicastIPAddressInformation In adapter.GetIPProperties().UnicastAddresses
                ' The family check skips IPv6 entries, whose IPv4Mask does not apply.
                If unicastIPAddressInformation.Address.AddressFamily = AddressFamily.InterNetwork Then
                    If address.Equals(unicastIPAddressInformation.Address) Then
                        Return unicastIPAddressInformation.IPv4Mask.ToString()
                    End If
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Prepares the panel each time it is loaded. It resets the date and time label colours,
    ''' refreshes the date fields unless an edit is pending, and, only when mbUpdateIP is True, sets
    ''' the localized network labels and reloads the adapter information.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            lblDate.Foreground = New SolidColorBrush(Color.FromArgb(255, 61, 61, 63))
            lblTime.Foreground = New SolidColorBrush(Color.FromArgb(255, 61, 61, 63))


            ' While DateTimeEditFlag is True the operator has edited fields that are not yet
            ' applied, so they are left alone rather than overwritten by the current clock.
            If DateTimeEditFlag = False Then
                Call RefreshdateTime()
            End If

            '========== Network Settings ===================
            If mbUpdateIP = True Then
                Dim sHostName As String = Nothing
                ' The local host name is what IPAddresses resolves; a DNS failure is handled
                ' inside IPAddresses, not here.
                sHostName = System.Net.Dns.GetHostName()

                lblIP.Text = LocRM.GetString("IPADD")
                lblMSK.Text = LocRM.GetString("SUBADD")
                lblDG.Text = LocRM.GetString("DLFGTWY")

                IPAddresses(sHostName)
            End If
        Catch ex As Exception
            ' The popup appears only in debug mode, but the error is written to the file log in
            ' every case; the same pattern is used by the handlers below.
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
#Region "System DateTime"
#Region "Code"
    ''' <summary>
    ''' Copies the current local time into the editable fields. The month goes in twice: its number
    ''' in btnMonth.Tag, which btnSetDate_Checked uses for checking and building the date, and its
    ''' localized name in txtMonth for display.
    ''' </summary>
    Private Sub RefreshdateTime()
        Try
            ' =========== System Time  =====================
            Dim dt As DateTime = Now

            Me.txtYear.Text = dt.Year
            Me.txtDate.Text = dt.Day
            Me.txtHour.Text = dt.Hour
            ' Only the minute is padded: 9:05 shows hour "9" and minute "05".
            Me.txtMinute.Text = Format(dt.Minute, "00")

            ' Tag holds the month as a number from 1 to 12; the Select below maps that same number
            ' to a resource key.
            Me.btnMonth.Tag = dt.Month
            Select Case dt.Month
                Case 1
                    Me.txtMonth.Text = LocRM.GetString("sJan")
                Case 2
                    Me.txtMonth.Text = LocRM.GetString("sFeb")
                Case 3
                    Me.txtMonth.Text = LocRM.GetString("sMar")
                Case 4
                    Me.txtMonth.Text = LocRM.GetString("sApr")
                Case 5
                    Me.txtMonth.Text = LocRM.GetString("sMay")
                Case 6
                    Me.txtMonth.Text = LocRM.GetString("sJun")
                Case 7
                    Me.txtMonth.Text = LocRM.GetString("sJul")
                Case 8
                    Me.txtMonth.Text = LocRM.GetString("sAug")
                Case 9
                    Me.txtMonth.Text = LocRM.GetString("sSep")
                Case 10
                    Me.txtMonth.Text = LocRM.GetString("sOct")
                Case 11
                    Me.txtMonth.Text = LocRM.GetString("sNov")
                Case 12
                    Me.txtMonth.Text = LocRM.GetString("sDec")
            End Select

        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try


    End Sub


    ''' <summary>
    ''' Applies the edited date and time to the system clock. The day is first checked against the
    ''' real length of the chosen month: with year 2023, Tag 2 and day 29, DaysInMonth returns 28
    ''' and the date is refused, while year 2024 gives 29 and the date passes. After OK in the
    ''' confirmation box, each connected server unit gets the new time.
    ''' </summary>
    Private Sub btnSetDate_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSetDate.Checked
        Dim sDate, sTime As String
        Try
            ' A day past the end of the chosen month, such as 31 April, cannot be set.
            If CInt(txtDate.Text) > Date.DaysInMonth(CInt(txtYear.Text), CInt(btnMonth.Tag)) Then
                MsgBox("Enter a valid date.", WinPopupMsg.MessageType.OK, Nothing)
            ElseIf MsgBox(LocRM.GetString("sTimeCnfm"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then
                ' Builds month-day-year and hour:minute:00 from the fields. For example, Tag 3,
                ' day 7, year 2025, hour 9 and minute 05 give "3-7-2025" and "9:05:00", which the
                ' Visual Basic DateString and TimeString properties use to set the system date and
                ' time.
                sDate = CStr(btnMonth.Tag) & "-" & txtDate.Text & "-" & txtYear.Text
                sTime = txtHour.Text & ":" & txtMinute.Text & ":00"
                DateString = sDate
                TimeString = sTime
                Try
                    ' DateTime.Now is read after the clock has been set, so each unit gets the
                    ' newly applied time. One exception ends the loop, so units later in the
                    ' enumeration are not updated, and the error is not reported.
                    For Each oUnit As Integer In ServerUnits.Keys
                        If ServerUnits.Item(oUnit).Connected Then ServerUnits.Item(oUnit).ServerDateTime = DateTime.Now
                    Next
                Catch exp As System.Exception
                End Try
            End If

            ' This runs whether the operator pressed OK or Cancel, or the date was not valid. On
            ' Cancel or a bad date any edited fields are discarded and replaced with the current
            ' clock.
            DateTimeEditFlag = False
            ' Unchecking resets the toggle so its Checked event fires again the next time the
            ' operator presses it.
            Me.btnSetDate.IsChecked = False

            Call RefreshdateTime()
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the numeric picker for the day and, on OK, stores the new value and marks an edit as
    ''' pending. The button is kept checked while the dialog is open and unchecked afterwards; the
    ''' year, minute and hour pickers follow the same pattern.
    ''' </summary>
    Private Sub btnDate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDate.Click
        Try

            Me.btnDate.IsChecked = True
            Dim oWin As New WinNum(CType(sender, FrameworkElement), False, False)
            oWin.SetExistingValue("Date", Me.txtDate.Text)
            ' The limit of 1 to 31 does not depend on the month; a day too large for the chosen
            ' month is caught only when the date is applied in btnSetDate_Checked.
            oWin.SetLimits(1, 31)
            ' DateTimeEditFlag is set only when the dialog returns True, so a cancelled picker
            ' leaves the pending state as it was.
            If oWin.ShowDialog Then
                DateTimeEditFlag = True

                Me.txtDate.Text = oWin.ReturnValue
            End If

            Me.btnDate.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Drops all pending date and time edits by clearing the flag and reloading the fields from the
    ''' clock, then unchecks the toggle so it can be pressed again.
    ''' </summary>
    Private Sub btnCanDate_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCanDate.Checked
        Try
            DateTimeEditFlag = False
            Me.btnCanDate.IsChecked = False

            Call RefreshdateTime()
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Picks the year within 2012 to 2100 and marks an edit as pending on OK.
    ''' </summary>
    Private Sub btnYear_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnYear.Click
        Try
            Me.btnYear.IsChecked = True
            Dim oWin As New WinNum(CType(sender, FrameworkElement), False, False)
            oWin.SetExistingValue("Year", Me.txtYear.Text)
            oWin.SetLimits(2012, 2100)
            If oWin.ShowDialog Then
                DateTimeEditFlag = True
                Me.txtYear.Text = oWin.ReturnValue
            End If
            Me.btnYear.IsChecked = False

        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the minute within 0 to 59; the returned value is stored as given, without the
    ''' two-digit padding RefreshdateTime applies.
    ''' </summary>
    Private Sub btnMinute_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMinute.Click
        Try
            Me.btnMinute.IsChecked = True
            Dim oWin As New WinNum(CType(sender, FrameworkElement), False, False)
            oWin.SetExistingValue("Minute", Me.txtMinute.Text)
            oWin.SetLimits(0, 59)
            If oWin.ShowDialog Then
                DateTimeEditFlag = True
                Me.txtMinute.Text = oWin.ReturnValue
            End If

            Me.btnMinute.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the hour within 0 to 23 and marks an edit as pending on OK.
    ''' </summary>
    Private Sub btnHour_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHour.Click
        Try
            Me.btnHour.IsChecked = True
            Dim oWin As New WinNum(CType(sender, FrameworkElement), False, False)
            oWin.SetExistingValue("Year", Me.txtHour.Text)
            oWin.SetLimits(0, 23)
            If oWin.ShowDialog Then
                DateTimeEditFlag = True
                Me.txtHour.Text = oWin.ReturnValue
            End If
            Me.btnHour.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecks the month button whenever its menu closes, including when it closes without a
    ''' choice, so the button can open the menu again.
    ''' </summary>
    Private Sub mnuMonth_Closed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMonth.Closed
        Try
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Opening the month menu counts as an edit, so DateTimeEditFlag becomes True here even if the
    ''' menu is then closed without a choice.
    ''' </summary>
    Private Sub btnMonth_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMonth.Checked
        Try
            DateTimeEditFlag = True
            Me.btnMonth.ContextMenu.IsOpen = True
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each month item stores both the localized name for display and the month number in Tag;
    ''' btnSetDate_Checked reads only Tag, so the two must be set together.
    ''' </summary>
    Private Sub mnuJan_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuJan.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sJan")
            Me.btnMonth.Tag = 1
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub mnuFeb_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuFeb.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sFeb")
            Me.btnMonth.Tag = 2
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuMar_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMar.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sMar")
            Me.btnMonth.Tag = 3
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuApr_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuApr.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sApr")
            Me.btnMonth.Tag = 4
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuMay_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMay.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sMay")
            Me.btnMonth.Tag = 5
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuJun_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuJun.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sJun")
            Me.btnMonth.Tag = 6
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuJul_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuJul.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sJul")
            Me.btnMonth.Tag = 7
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuAug_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuAug.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sAug")
            Me.btnMonth.Tag = 8
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuSep_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSep.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sSep")
            Me.btnMonth.Tag = 9
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuOct_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuOct.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sOct")
            Me.btnMonth.Tag = 10
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuNov_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuNov.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sNov")
            Me.btnMonth.Tag = 11
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub mnuDec_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuDec.Click
        Try
            Me.txtMonth.Text = LocRM.GetString("sDec")
            Me.btnMonth.Tag = 12
            Me.btnMonth.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

#End Region
#End Region



#Region "Notificaiton Recipients"
    ''' <summary>
    ''' Fills the notification fields from the given unit: sender, server, port, SSL choice, user
    ''' and password, then the e-mail and SMS recipient lists.
    ''' </summary>
    Private Sub LoadNotificationSetup(ByVal unit As clsBF315Unit)

        Try
            txteMailSender.Text = unit.EMailSender
            txtMailServer.Text = unit.EMailServer
            txtPort.Text = unit.EMailServerPort


            ' The two SSL toggle buttons are always set to opposite states, so exactly one of them
            ' shows the unit's setting.
            If unit.EMailSecureLogon Then
                btnSSLEn.IsChecked = True
                btnSSLDis.IsChecked = False
            Else
                btnSSLEn.IsChecked = False
                btnSSLDis.IsChecked = True
            End If



            txtUser.Text = unit.EMailUser
            txtPswd.Password = unit.EMailPassword

            Dim arrEmailAddress() As String
            lstEmail.Items.Clear()
            ' A Visual Basic string compared with Nothing is treated as "", so both Nothing and an
            ' empty list skip this branch.
            If unit.EMailToList <> Nothing Then
                arrEmailAddress = unit.EMailToList.Split(New Char() {","c})
                For dx As Integer = 0 To arrEmailAddress.Length - 1

                    If arrEmailAddress(dx) <> "" Then
                        Dim strData As String = arrEmailAddress(dx)
                        lstEmail.Items.Add(strData)
                    End If
                Next
            End If

            ' The SMS list is rebuilt from SMSToList with the same comma splitting and the same
            ' rule for empty entries as the e-mail list.
            lstSMS.Items.Clear()
            If unit.SMSToList <> Nothing Then
                Dim arrSMSAddress() As String = unit.SMSToList.Split(New Char() {","c})

                For dx As Integer = 0 To arrSMSAddress.Length - 1
                    If arrSMSAddress(dx) <> "" Then
                        Dim strData As String = arrSMSAddress(dx)
                        lstSMS.Items.Add(strData)
                    End If
                Next
            End If

        Catch exp As System.Exception
            ' Errors are handled like those in LoadSettings: a popup only in debug mode, and an
            ' entry in the file log in every case.
            If debugMsg_Popup Then MsgBox(exp.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & exp.ToString)
        End Try

    End Sub

#End Region


End Class
