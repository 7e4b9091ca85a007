' Drives the settings panel's tab switching and its security page: three user lists by privilege
' level, buttons to add, remove, promote and demote users, a switch for security, and an automatic
' log-off period chosen from a context menu. Each change goes to the shared gSecurityObj, and the
' lists are edited to match. RefreshAdminPage rebuilds the whole page from gSecurityObj.Users.
' gLogOffTime holds the period in seconds, and UpdateLogonTime turns it into a label. The
' MouseDown handlers keep one list selected for the buttons. Most handlers log exceptions with the
' method name and show them only when debugMsg_Popup is set.
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class SettingsPanel
    Inherits UserControl

#Region "Securty Data"
    ''' <summary>
    ''' Runs on each tab change. The security tab rebuilds the user page, the settings tab reloads
    ''' settings, and the notifications tab loads setup for the unit at index 1 of ServerUnits when
    ''' that unit is connected.
    ''' </summary>
    Private Sub TabControl_SelectionChanged_1(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Try
            ' SelectionChanged is a routed event that also bubbles up from lists and combo boxes
            ' inside the tabs. Only a change whose source is a TabControl counts as a tab switch;
            ' otherwise selecting a user in a list would reload the page.
            If (TypeOf e.OriginalSource Is TabControl) Then
                If tbSec.IsSelected Then
                    RefreshAdminPage()
                ElseIf tbSettings.IsSelected Then
                    ' mbUpdateIP is raised before LoadSettings on a tab switch; the timer path
                    ' below calls LoadSettings without setting it.
                    mbUpdateIP = True
                    LoadSettings()
                ElseIf tbNotifications.IsSelected Then
                    If ServerUnits.Count > 0 Then
                        ' A failure while loading notification setup is caught and logged here, so
                        ' the outer handler is not reached for it.
                        Try

                            If ServerUnits(1).Connected Then
                                Dim unit As clsBF315Unit = ServerUnits(1)
                                LoadNotificationSetup(unit)
                            End If
                        Catch ex As Exception
                            If debugMsg_Popup Then MsgBox(ex.ToString)
                            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
                        End Try

                    End If

                End If
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Reloads settings only while the settings tab is visible. Any exception here is discarded
    ''' with no popup or log entry, unlike the other handlers.
    ''' </summary>
    Private Sub Timer_Tick()
        Try
            If tbSettings.IsSelected Then
                LoadSettings()
            End If

        Catch ex As Exception

        End Try

    End Sub


#End Region


#Region "Security Administration"
    '''    ****************Security tab*************
    ''' <summary>
    ''' Add a user performs all actions neeced when creating a new user. 
    ''' </summary>
    Private Sub btnAddUsr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddUsr.Click
        Try
            ' The on-screen keyboard collects the name and password in NEWUSER mode. A dialog
            ' result other than True cancels the add.
            Dim kb = New WinKbd("", "", WinKbd.KeyboardMode.NEWUSER)
            If Not kb.ShowDialog() Then
                ' These are toggle buttons used as push buttons, so each normal exit path clears
                ' IsChecked to leave the button unpressed.
                btnAddUsr.IsChecked = False
                Exit Sub
            End If

            ' An empty name is refused with a message before the security object is consulted.
            If kb.UserName = "" Then
                MsgBox(LocRM.GetString("USERMSG"), WinPopupMsg.MessageType.OK, LocRM.GetString("SECSYS"))
                btnAddUsr.IsChecked = False
                Exit Sub
            End If

            If gSecurityObj IsNot Nothing Then
                ' A duplicate is found by asking the security object for an existing user with
                ' that name; nothing is then added to the list or the store.
                If gSecurityObj.GetUserByName(kb.UserName) IsNot Nothing Then
                    MsgBox(LocRM.GetString("USREXISTS"), WinPopupMsg.MessageType.OK, LocRM.GetString("SECSYS"))
                    btnAddUsr.IsChecked = False
                    Exit Sub
                End If
                ' The list shows the name upper-cased while AddUser receives it as typed. For
                ' input "bob" the list shows "BOB" until RefreshAdminPage reloads the names from
                ' gSecurityObj.Users. The new entry is selected and the other two lists are
                ' cleared, so the remove and promote buttons act on it.
                lstOper.Items.Add(UCase(kb.UserName))
                lstOper.SelectedIndex = lstOper.Items.Count - 1
                SupervisorsList.SelectedIndex = -1
                lstAdmins.SelectedIndex = -1
                ' New users always start at operator level; the promotion buttons move them up
                ' afterwards.
                gSecurityObj.AddUser(kb.UserName, kb.Password, PublicData.PRIV.OPERATOR)

            End If

            btnAddUsr.IsChecked = False

        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Promotes the selected operator to supervisor. The moved name is selected in its new list, so
    ''' clicking this and then the supervisor-to-admin button takes one user from operator to admin.
    ''' </summary>
    Private Sub btnOtoS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOtoS.Click
        Try
            Dim user As String

            ' Without a security object there is nothing to change, so the button is just
            ' released.
            If gSecurityObj Is Nothing Then
                btnOtoS.IsChecked = False
                Exit Sub
            End If

            If lstOper.SelectedIndex >= 0 Then
                user = lstOper.SelectedItem
                ' The logged-on user may not change their own level. Names are compared
                ' upper-cased because a list entry can differ in case from the stored name.
                If UCase(gSecurityObj.CurrentUser.UserName) = UCase(user) Then
                    CantChangeMsg()
                    btnOtoS.IsChecked = False
                    Exit Sub
                End If
                lstOper.Items.Remove(user)
                lstOper.SelectedIndex = -1
                SupervisorsList.Items.Add(user)
                SupervisorsList.SelectedIndex = SupervisorsList.Items.Count - 1
                gSecurityObj.ChangePermissionLevel(user, PublicData.PRIV.SUPERVISOR)
            End If
            btnOtoS.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Tells the user that their own account cannot be changed here, joining two localized strings
    ''' into one message.
    ''' </summary>
    Private Sub CantChangeMsg()
        Try
            MsgBox(LocRM.GetString("USRATT") + LocRM.GetString("USRLOGOFFON"), WinPopupMsg.MessageType.OK, LocRM.GetString("SECSYS"))


        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Promotes the selected supervisor to admin, with the same self-change guard and list
    ''' bookkeeping as the operator promotion.
    ''' </summary>
    Private Sub btnStoA_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStoA.Click
        Try
            Dim user As String
            If gSecurityObj Is Nothing Then
                btnStoA.IsChecked = False
                Exit Sub
            End If

            If SupervisorsList.SelectedIndex >= 0 Then
                user = SupervisorsList.SelectedItem
                If UCase(gSecurityObj.CurrentUser.UserName) = UCase(user) Then
                    CantChangeMsg()
                    btnStoA.IsChecked = False
                    Exit Sub
                End If
                SupervisorsList.Items.Remove(user)
                SupervisorsList.SelectedIndex = -1
                lstAdmins.Items.Add(user)
                lstAdmins.SelectedIndex = lstAdmins.Items.Count - 1
                gSecurityObj.ChangePermissionLevel(user, PublicData.PRIV.ADMIN)
            End If
            btnStoA.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Demotes the selected supervisor back to operator; the name ends up selected in the operator
    ''' list.
    ''' </summary>
    Private Sub btnStoO_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStoO.Click
        Try
            Dim user As String
            If gSecurityObj Is Nothing Then
                btnStoO.IsChecked = False
                Exit Sub
            End If

            If SupervisorsList.SelectedIndex >= 0 Then
                user = SupervisorsList.SelectedItem
                If UCase(gSecurityObj.CurrentUser.UserName) = UCase(user) Then
                    CantChangeMsg()
                    btnStoO.IsChecked = False
                    Exit Sub
                End If
                SupervisorsList.Items.Remove(user)
                SupervisorsList.SelectedIndex = -1
                lstOper.Items.Add(user)
                lstOper.SelectedIndex = lstOper.Items.Count - 1
                gSecurityObj.ChangePermissionLevel(user, PublicData.PRIV.OPERATOR)
            End If
            btnStoO.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Demotes the selected admin to supervisor. The current-user check stops an admin from
    ''' demoting themselves.
    ''' </summary>
    Private Sub btnAtoS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAtoS.Click
        Try
            Dim user As String
            If gSecurityObj Is Nothing Then
                btnAtoS.IsChecked = False
                Exit Sub
            End If

            If lstAdmins.SelectedIndex >= 0 Then
                user = lstAdmins.SelectedItem
                If UCase(gSecurityObj.CurrentUser.UserName) = UCase(user) Then
                    CantChangeMsg()
                    btnAtoS.IsChecked = False
                    Exit Sub
                End If
                lstAdmins.Items.Remove(user)
                lstAdmins.SelectedIndex = -1
                SupervisorsList.Items.Add(user)
                SupervisorsList.SelectedIndex = SupervisorsList.Items.Count - 1
                gSecurityObj.ChangePermissionLevel(user, PublicData.PRIV.SUPERVISOR)

            End If
            btnAtoS.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Brings the whole security page in line with gSecurityObj, and the checkbox mirrors Enabled.
    ''' When security is on, each list is cleared and refilled from gSecurityObj.Users and the user
    ''' buttons are enabled. When it is off, the lists are emptied and the controls disabled.
    ''' </summary>
    Private Sub RefreshAdminPage()
        Try
            If gSecurityObj Is Nothing Then Exit Sub

            chkSecurityOn.IsChecked = PublicData.gSecurityObj.Enabled
            ' IsChecked is a nullable Boolean; Nothing takes the Else branch just like False.
            If chkSecurityOn.IsChecked Then

                'Users
                lstOper.IsEnabled = True
                lstOper.Items.Clear()
                SupervisorsList.IsEnabled = True
                SupervisorsList.Items.Clear()
                lstAdmins.IsEnabled = True
                lstAdmins.Items.Clear()
                btnAddUsr.IsEnabled = True
                RemoveUserButton.IsEnabled = True
                btnAtoS.IsEnabled = True
                btnStoA.IsEnabled = True
                btnStoO.IsEnabled = True
                btnOtoS.IsEnabled = True
                Dim user As clsUserInfo
                ' Each user is placed by PrivilegeLevel; a user whose level is none of the three
                ' appears in no list.
                For Each user In gSecurityObj.Users
                    If user.PrivilegeLevel = PRIV.OPERATOR Then
                        lstOper.Items.Add(user.UserName)
                    ElseIf user.PrivilegeLevel = PRIV.SUPERVISOR Then
                        SupervisorsList.Items.Add(user.UserName)
                    ElseIf user.PrivilegeLevel = PRIV.ADMIN Then
                        lstAdmins.Items.Add(user.UserName)
                    End If

                Next

                'Logon Options
                mnuNone.Header = LocRM.GetString("NONE")
                ' The menu captions are set from the resource manager on every refresh. They use
                ' the same keys that UpdateLogonTime uses for the button label.
                mnu5MIn.Header = LocRM.GetString("MIN5")
                Logoff15MinItem.Header = LocRM.GetString("MIN15")
                Logoff30MinItem.Header = LocRM.GetString("MIN30")
                Logoff1HourItem.Header = LocRM.GetString("HR1")
                Logoff2HoursItem.Header = LocRM.GetString("HR2")
                Logoff4HoursItem.Header = LocRM.GetString("HR4")

                btnLogOffTime.IsEnabled = True
                ' Shows the current log-off period on the button once the menu captions are set.
                UpdateLogonTime()

            Else 'Security is off
                'Operator Level
                lstOper.Items.Clear()
                lstOper.IsEnabled = False
                'Supervisor Level
                SupervisorsList.Items.Clear()
                SupervisorsList.IsEnabled = False
                'Admin Level
                lstAdmins.Items.Clear()
                lstAdmins.IsEnabled = False
                btnAddUsr.IsEnabled = False
                RemoveUserButton.IsEnabled = False

                btnLogOffTime.IsEnabled = False

                'Disables
                btnAtoS.IsEnabled = False
                btnStoA.IsEnabled = False
                btnStoO.IsEnabled = False
                btnOtoS.IsEnabled = False

            End If
            ' SecEvnt is raised on every refresh, whether security is on or off. This includes
            ' refreshes where nothing changed, such as simply opening the security tab.
            RaiseEvent SecEvnt("Security Change")

        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub


    ''''*********************** Log On Options
    Private Sub UpdateLogonTime()
        Try
            ' Maps gLogOffTime, in seconds, to a label; for example, 1800 is 30 * 60 and shows the
            ' MIN30 string. Only the seven values the menu handlers set are matched, and any other
            ' value leaves the button content as it was.
            If gLogOffTime = 0 Then
                btnLogOffTime.Content = LocRM.GetString("NONE")
            ElseIf gLogOffTime = 300 Then
                btnLogOffTime.Content = LocRM.GetString("MIN5")
            ElseIf gLogOffTime = 900 Then
                btnLogOffTime.Content = LocRM.GetString("MIN15")
            ElseIf gLogOffTime = 1800 Then
                btnLogOffTime.Content = LocRM.GetString("MIN30")
            ElseIf gLogOffTime = 3600 Then
                btnLogOffTime.Content = LocRM.GetString("HR1")
            ElseIf gLogOffTime = 7200 Then
                btnLogOffTime.Content = LocRM.GetString("HR2")
            ElseIf gLogOffTime = 14400 Then
                btnLogOffTime.Content = LocRM.GetString("HR4")
            End If

        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    '*************Single List Selection
    Private Sub lstAdmins_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lstAdmins.MouseDown
        ' Clicking one list clears the selection in the other two, leaving at most one selected
        ' user for the remove and move buttons.
        Try
            SupervisorsList.SelectedIndex = -1
            lstOper.SelectedIndex = -1
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Same single-selection rule as the admin list, applied from the operator list.
    ''' </summary>
    Private Sub lstOper_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles lstOper.MouseDown
        Try
            lstAdmins.SelectedIndex = -1
            SupervisorsList.SelectedIndex = -1
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Same single-selection rule, applied from the supervisor list.
    ''' </summary>
    Private Sub lstSupv_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles SupervisorsList.MouseDown
        Try
            lstAdmins.SelectedIndex = -1
            lstOper.SelectedIndex = -1
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the one selected user after a confirmation. The button is held checked and shows the
    ''' btnDelOn resource while messages are up. Each normal exit restores btnDelOff and unchecks
    ''' it.
    ''' </summary>
    Private Sub btnRmvUsr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RemoveUserButton.Click
        Try
            RemoveUserButton.IsChecked = True
            RemoveUserButton.Content = FindResource("btnDelOn")
            Dim user As String = ""
            ' The lists are checked admin first, then supervisor, then operator. The MouseDown and
            ' move handlers normally leave only one of them with a selection.
            If lstAdmins.SelectedIndex >= 0 Then
                user = lstAdmins.SelectedItem
            ElseIf SupervisorsList.SelectedIndex >= 0 Then
                user = SupervisorsList.SelectedItem
            ElseIf lstOper.SelectedIndex >= 0 Then
                user = lstOper.SelectedItem
            End If
            ' When no list has a selection, a prompt is shown and nothing is removed.
            If user = "" Then
                MsgBox(LocRM.GetString("USRREM"), WinPopupMsg.MessageType.OK, LocRM.GetString("SECSYS"))
                RemoveUserButton.Content = FindResource("btnDelOff")
                RemoveUserButton.IsChecked = False
                Exit Sub
            End If
            If gSecurityObj IsNot Nothing Then
                If UCase(gSecurityObj.CurrentUser.UserName) = UCase(user) Then
                    CantChangeMsg()
                    RemoveUserButton.Content = FindResource("btnDelOff")
                    RemoveUserButton.IsChecked = False
                    Exit Sub
                End If
                ' The confirmation text places the user name between two localized fragments and
                ' offers OK and Cancel.
                Dim res As MessageBoxResult = MsgBox(LocRM.GetString("USRREMC") + user + LocRM.GetString("USRREMC1"), WinPopupMsg.MessageType.OKCancel, LocRM.GetString("SECSYS"))
                If res = MessageBoxResult.OK Then
                    gSecurityObj.RemoveUser(user)
                    ' After removal the page is rebuilt from the security object rather than by
                    ' removing a single list entry.
                    RefreshAdminPage()
                End If

            End If
            RemoveUserButton.Content = FindResource("btnDelOff")
            RemoveUserButton.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the checkbox state into gSecurityObj.Enabled; RefreshAdminPage then reads it back to
    ''' enable or disable the page.
    ''' </summary>
    Private Sub btnSecurityOn_Click(sender As Object, e As RoutedEventArgs) Handles chkSecurityOn.Click
        Try
            If gSecurityObj Is Nothing Then
                Exit Sub
            End If
            If chkSecurityOn.IsChecked Then
                gSecurityObj.Enabled = True
            Else
                gSecurityObj.Enabled = False
            End If
            RefreshAdminPage()

        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub mnuNone_Click(sender As Object, e As RoutedEventArgs) Handles mnuNone.Click
        Try

            ' 0 seconds means no automatic log-off and shows the NONE label.
            gLogOffTime = 0
            ' Each menu choice zeroes LogOffTimer along with setting the new gLogOffTime.
            LogOffTimer = 0
            UpdateLogonTime()
            ' Releases the dropdown button that btnLogOffTime_Checked left pressed when it opened
            ' this menu.
            btnLogOffTime.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub mnu5MIn_Click(sender As Object, e As RoutedEventArgs) Handles mnu5MIn.Click
        Try
            ' 5 * 60 = 300 seconds, the value UpdateLogonTime shows as MIN5.
            gLogOffTime = 5 * 60
            LogOffTimer = 0
            UpdateLogonTime()
            btnLogOffTime.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub mnu15MIn_Click(sender As Object, e As RoutedEventArgs) Handles Logoff15MinItem.Click
        Try
            ' 15 * 60 = 900 seconds, which UpdateLogonTime matches as MIN15.
            gLogOffTime = 15 * 60
            LogOffTimer = 0
            UpdateLogonTime()
            btnLogOffTime.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub mnu30MIn_Click(sender As Object, e As RoutedEventArgs) Handles Logoff30MinItem.Click
        Try
            ' 30 * 60 = 1800 seconds, which UpdateLogonTime matches as MIN30.
            gLogOffTime = 30 * 60
            LogOffTimer = 0
            UpdateLogonTime()
            btnLogOffTime.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub mnu1Hr_Click(sender As Object, e As RoutedEventArgs) Handles Logoff1HourItem.Click
        Try
            ' 3600 seconds is one hour, which UpdateLogonTime matches as HR1.
            gLogOffTime = 3600
            LogOffTimer = 0
            UpdateLogonTime()
            btnLogOffTime.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub mnu2Hrs_Click(sender As Object, e As RoutedEventArgs) Handles Logoff2HoursItem.Click
        Try
            ' 2 * 3600 = 7200 seconds, which UpdateLogonTime matches as HR2.
            gLogOffTime = 2 * 3600
            LogOffTimer = 0
            UpdateLogonTime()
            btnLogOffTime.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub mnu4Hrs_Click(sender As Object, e As RoutedEventArgs) Handles Logoff4HoursItem.Click
        Try
            ' 4 * 3600 = 14400 seconds, which UpdateLogonTime matches as HR4.
            gLogOffTime = 4 * 3600
            LogOffTimer = 0
            UpdateLogonTime()
            btnLogOffTime.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Makes the log-off button act as a dropdown by opening its context menu when checked. The
    ''' menu item handlers clear the check once a period is chosen.
    ''' </summary>
    Private Sub btnLogOffTime_Checked(sender As Object, e As RoutedEventArgs) Handles btnLogOffTime.Checked
        Try
            btnLogOffTime.IsChecked = True
            btnLogOffTime.ContextMenu.IsOpen = True
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

#End Region

End Class
