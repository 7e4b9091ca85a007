' The email and SMS part of a settings panel collects SMTP settings and recipient lists through
' on-screen keyboard dialogs, and pushes each accepted value straight to every entry in
' PublicData.ServerUnits whose Connected flag is True. Most handlers follow one shape: mark the
' toggle button checked, show a WinKbd or WinNum dialog, copy the result into a text box or list,
' uncheck the button, then loop over the connected units; exceptions are logged to file and shown
' only when debugMsg_Popup is on. Address entries pass through IsValidEmail, which rewrites the
' domain via DomainMapper and then reads the shared invalid field that DomainMapper may set. The
' test button builds an SmtpClient from the same text boxes once ValidateInput passes.
Imports System.IO
Imports System.Management
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class SettingsPanel
    Inherits UserControl

#Region "Email"
    ''' <summary>
    ''' Stops at the first of five required fields that is empty and shows the same localized
    ''' message for each, so the user is not told which field is missing. The test only compares
    ''' with "", so text made only of spaces passes. Port and SSL are not checked here.
    ''' </summary>
    Private Function ValidateInput() As Boolean

        If txteMailSender.Text = "" Then
            Call PublicData.MsgBox(PublicData.LocRM.GetString("sIncEntry"), WinPopupMsg.MessageType.OK, PublicData.LocRM.GetString("sIncHeader"))
            Return False
        End If

        If txtTestEmail.Text = "" Then
            Call PublicData.MsgBox(PublicData.LocRM.GetString("sIncEntry"), WinPopupMsg.MessageType.OK, PublicData.LocRM.GetString("sIncHeader"))
            Return False
        End If

        If txtMailServer.Text = "" Then
            Call PublicData.MsgBox(PublicData.LocRM.GetString("sIncEntry"), WinPopupMsg.MessageType.OK, PublicData.LocRM.GetString("sIncHeader"))
            Return False
        End If

        If txtUser.Text = "" Then
            Call PublicData.MsgBox(PublicData.LocRM.GetString("sIncEntry"), WinPopupMsg.MessageType.OK, PublicData.LocRM.GetString("sIncHeader"))
            Return False
        End If

        If txtPswd.Password = "" Then
            Call PublicData.MsgBox(PublicData.LocRM.GetString("sIncEntry"), WinPopupMsg.MessageType.OK, PublicData.LocRM.GetString("sIncHeader"))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sends one test message to txtTestEmail using the values currently in the panel's boxes, not
    ''' the values stored on the units. The wait popup is shown without blocking before validation,
    ''' so any ValidateInput message appears while it is still open.
    ''' </summary>
    Private Sub btnTest_Click(sender As Object, e As RoutedEventArgs) Handles btnTest.Click

        btnTest.IsChecked = True
        Popup = New WinPopupMsg
        Popup.Header = ""
        Popup.Message = PublicData.LocRM.GetString("sPlsWait")
        Popup.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
        Popup.Show()

        If ValidateInput() Then
            Dim Client As SmtpClient = Nothing
            Dim message As MailMessage = Nothing
            Try

                Dim netCred As NetworkCredential = New NetworkCredential(txtUser.Text, txtPswd.Password)

                ' IsNumeric accepts text such as "587" or "587.0", and CInt then converts it.
                ' Empty or non-numeric text falls back to the host-only constructor, which uses
                ' the client's default port. Numeric text too large for an Integer makes CInt
                ' throw, and the Catch shows that message.
                If IsNumeric(txtPort.Text) Then
                    Client = New SmtpClient(txtMailServer.Text, CInt(txtPort.Text))
                Else
                    Client = New SmtpClient(txtMailServer.Text)
                End If

                ' SSL is only ever switched on here, because a new SmtpClient starts with
                ' EnableSsl False, so the disabled state needs no branch.
                If btnSSLEn.IsChecked Then
                    Client.EnableSsl = True
                End If

                Client.Credentials = netCred

                ' The display name comes from resources. Malformed sender or recipient text makes
                ' MailAddress throw, which lands in the Catch and is shown to the user instead of
                ' being logged.
                Dim mailSender As MailAddress = New MailAddress(txteMailSender.Text, PublicData.LocRM.GetString("sEMailHeader"))
                message = New MailMessage()
                message.From = mailSender
                Dim recipient As MailAddress = New MailAddress(txtTestEmail.Text)
                message.To.Add(recipient)

                message.Subject = PublicData.LocRM.GetString("sTestAlrmSubject")
                message.Body = PublicData.LocRM.GetString("sTestAlrm")
                Client.Send(message)
                PublicData.MsgBox(PublicData.LocRM.GetString("msgSent"))
            Catch ex As Exception
                PublicData.MsgBox(ex.Message.ToString)
            Finally
                ' The message is disposed before the client. Both are null-checked because either
                ' constructor may have thrown before its variable was assigned.
                If message IsNot Nothing Then message.Dispose()
                If Client IsNot Nothing Then Client.Dispose()
            End Try
        End If

        ' Reached whether validation failed, the send succeeded or an exception was reported, so
        ' the wait popup and the button state are reset on each of those paths.
        Popup.Close()
        btnTest.IsChecked = False

    End Sub


    ''' <summary>
    ''' Only an explicit False from ShowDialog counts as cancel. A Nothing result makes the
    ''' comparison Nothing, which If treats as False, so that case falls through to the Else branch
    ''' and is used as accepted.
    ''' </summary>
    Private Sub btnMailServer_Click(sender As Object, e As RoutedEventArgs) Handles btnMailServer.Click
        Try
            Dim objKBD = New WinKbd("Server Address", "", WinKbd.KeyboardMode.VALUE)

            Dim lb As Boolean? = objKBD.ShowDialog()
            If lb = False Then
                btnMailServer.IsChecked = False
                Exit Sub
            Else
                ' The keyboard's text is taken as it is, with no format check, so an empty string
                ' is stored and broadcast like any other value.
                txtMailServer.Text = objKBD.ReturnValue
                btnMailServer.IsChecked = False

                'Set E-mail server to all currently connected units
                For Each key As Integer In PublicData.ServerUnits.Keys
                    If PublicData.ServerUnits.Item(key).Connected = True Then
                        PublicData.ServerUnits.Item(key).EMailServer = txtMailServer.Text
                    End If
                Next

            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the server button, applied to the user name and each connected unit's
    ''' EMailUser.
    ''' </summary>
    Private Sub btnUser_Click(sender As Object, e As RoutedEventArgs) Handles btnUser.Click
        Try
            Dim objKBD = New WinKbd("User Name", "", WinKbd.KeyboardMode.VALUE)

            Dim lb As Boolean? = objKBD.ShowDialog()
            If lb = False Then
                btnUser.IsChecked = False
                Exit Sub
            Else
                txtUser.Text = objKBD.ReturnValue
                btnUser.IsChecked = False

                'Set E-mail user to all currently connected units
                For Each key As Integer In PublicData.ServerUnits.Keys
                    If PublicData.ServerUnits.Item(key).Connected = True Then
                        PublicData.ServerUnits.Item(key).EMailUser = txtUser.Text
                    End If
                Next

            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the password keyboard mode and reads objKBD.Password rather than ReturnValue. The value
    ''' is held in a PasswordBox and copied to each connected unit's EMailPassword.
    ''' </summary>
    Private Sub btnPswd_Click(sender As Object, e As RoutedEventArgs) Handles PasswordButton.Click
        Try
            Dim objKBD = New WinKbd("Password", "", WinKbd.KeyboardMode.ENTPASSWORD)

            Dim lb As Boolean? = objKBD.ShowDialog()
            If lb = False Then
                PasswordButton.IsChecked = False
                Exit Sub
            Else
                txtPswd.Password = objKBD.Password
                PasswordButton.IsChecked = False

                'Set E-mail password to all currently connected units
                For Each key As Integer In PublicData.ServerUnits.Keys
                    If PublicData.ServerUnits.Item(key).Connected = True Then
                        PublicData.ServerUnits.Item(key).EMailPassword = txtPswd.Password
                    End If
                Next
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, the broadcast runs even when the dialog is cancelled, so the
    ''' existing port text is sent again. If that text is empty or not a number, CInt throws at the
    ''' first connected unit, so no unit is changed and the Catch logs the error.
    ''' </summary>
    Private Sub btnPort_Click(sender As Object, e As RoutedEventArgs) Handles btnPort.Click
        Try
            Dim objNum = New WinNum(btnPort, False, False)
            Dim lb As Boolean? = objNum.ShowDialog()
            If lb = True Then
                txtPort.Text = objNum.ReturnValue
            End If
            btnPort.IsChecked = False

            'Set E-mail server port to all currently connected units
            For Each key As Integer In PublicData.ServerUnits.Keys
                If PublicData.ServerUnits.Item(key).Connected = True Then
                    PublicData.ServerUnits.Item(key).EMailServerPort = CInt(txtPort.Text)
                End If
            Next
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' This handler and btnSSLDis_Click act as a radio pair: each one sets both check states
    ''' explicitly, so clicking the button that is already selected leaves it selected and sends the
    ''' same flag again.
    ''' </summary>
    Private Sub btnSSLEn_Click(sender As Object, e As RoutedEventArgs) Handles btnSSLEn.Click
        Try
            btnSSLEn.IsChecked = True
            btnSSLDis.IsChecked = False

            'Set secure logon to all currently connected units
            For Each key As Integer In PublicData.ServerUnits.Keys
                If PublicData.ServerUnits.Item(key).Connected = True Then
                    PublicData.ServerUnits.Item(key).EMailSecureLogon = True
                End If
            Next
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clears secure logon on each connected unit. Because btnTest_Click only turns SSL on when
    ''' btnSSLEn is checked, this choice also makes test sends go without SSL.
    ''' </summary>
    Private Sub btnSSLDis_Click(sender As Object, e As RoutedEventArgs) Handles btnSSLDis.Click
        Try
            btnSSLEn.IsChecked = False
            btnSSLDis.IsChecked = True

            'Set secure logon to all currently connected units
            For Each key As Integer In PublicData.ServerUnits.Keys
                If PublicData.ServerUnits.Item(key).Connected = True Then
                    PublicData.ServerUnits.Item(key).EMailSecureLogon = False
                End If
            Next
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The sender address must pass IsValidEmail before it is stored or broadcast. On a rejected
    ''' address the text box and the units keep their earlier value, and only the button is
    ''' unchecked.
    ''' </summary>
    Private Sub btneMailSender_Click(sender As Object, e As RoutedEventArgs) Handles btneMailSender.Click
        Try
            Dim objKBD = New WinKbd("E-Mail Address", "", WinKbd.KeyboardMode.VALUE)

            Dim lb As Boolean? = objKBD.ShowDialog()
            If lb = False Then
                btneMailSender.IsChecked = False
                Exit Sub
            Else
                If (IsValidEmail(objKBD.ReturnValue)) Then
                    txteMailSender.Text = objKBD.ReturnValue
                    btneMailSender.IsChecked = False

                    'Set Email address to all currently connected units
                    For Each key As Integer In PublicData.ServerUnits.Keys
                        If PublicData.ServerUnits.Item(key).Connected = True Then
                            PublicData.ServerUnits.Item(key).EMailSender = txteMailSender.Text
                        End If
                    Next
                Else
                    Call PublicData.MsgBox(PublicData.LocRM.GetString("SInvalidEmail"), WinPopupMsg.MessageType.OK, Nothing)
                    btneMailSender.IsChecked = False
                End If
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' The test recipient is kept only in txtTestEmail and is not pushed to any unit. btnTest_Click
    ''' is its only reader.
    ''' </summary>
    Private Sub btnTestEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnTestEmail.Click
        Try
            btnTestEmail.IsChecked = True
            Dim objKBD = New WinKbd("Send Test E-Mail to", "", WinKbd.KeyboardMode.VALUE)

            Dim lb As Boolean? = objKBD.ShowDialog()
            If lb = False Then
                btnTestEmail.IsChecked = False
                Exit Sub
            Else
                If (IsValidEmail(objKBD.ReturnValue)) Then
                    txtTestEmail.Text = objKBD.ReturnValue
                Else
                    Call PublicData.MsgBox(PublicData.LocRM.GetString("SInvalidEmail"), WinPopupMsg.MessageType.OK, Nothing)
                    ' This branch unchecks btnEmailAdd, while btnTestEmail itself is reset on the
                    ' next line for both the valid and invalid cases.
                    btnEmailAdd.IsChecked = False
                End If
                btnTestEmail.IsChecked = False
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Works in two stages: it first converts a Unicode domain to its ASCII form, then matches the
    ''' whole address against a format pattern. Either regex timeout returns False instead of
    ''' throwing, so callers only ever see True or False from the matching.
    ''' </summary>
    Public Function IsValidEmail(ByVal strIn As String) As Boolean
        ' invalid is a field that DomainMapper sets from inside Regex.Replace. It must be cleared
        ' at the start of each call, or a failure from an earlier address would reject this one.
        invalid = False
        If ([String].IsNullOrEmpty(strIn)) Then
            Return False
        End If

        ' Use IdnMapping class to convert Unicode domain names.
        Try
            strIn = Regex.Replace(strIn, "(@)(.+)$", New MatchEvaluator(AddressOf DomainMapper),
                                  RegexOptions.None, TimeSpan.FromMilliseconds(200))
        Catch e As RegexMatchTimeoutException
            Return False
        End Try

        If invalid Then
            Return False
        End If

        ' Return true if strIn is in valid e-mail format.
        Try
            Return Regex.IsMatch(strIn, "^(?(" & """" & ")(" & """" & ".+?(?<!\\)" & """" & "@)|(([0-9a-z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-z])@))(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-z][-\w]*[0-9a-z]*\.)+[a-z0-9][\-a-z0-9]{0,22}[a-z0-9]))$",
             RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(250))
        Catch e As RegexMatchTimeoutException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Called once for each match of the "(@)(.+)$" pattern. Group 1 is the "@" and group 2 is the
    ''' domain.
    ''' </summary>
    Private Function DomainMapper(ByVal match As Match) As String
        ' IdnMapping class with default property values.
        Dim idn As IdnMapping = New IdnMapping()

        Dim domainName As String = match.Groups(2).Value
        ' GetAscii throws ArgumentException for a domain it cannot map. Rather than letting that
        ' escape Regex.Replace, the mapper records it in invalid and returns the unconverted
        ' domain, and IsValidEmail checks the flag after the replace finishes.
        Try
            domainName = idn.GetAscii(domainName)
        Catch e As ArgumentException
            invalid = True
        End Try
        Return match.Groups(1).Value & domainName
    End Function

    Private Sub btnEmailAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnEmailAdd.Click
        Try
            btnEmailAdd.IsChecked = True
            Dim objKBD = New WinKbd("Enter E-mail Address", "", WinKbd.KeyboardMode.VALUE)

            Dim lb As Boolean? = objKBD.ShowDialog()
            If lb = False Then
                btnEmailAdd.IsChecked = False
                Exit Sub
            Else
                If (IsValidEmail(objKBD.ReturnValue)) Then
                    lstEmail.Items.Add(objKBD.ReturnValue)
                    btnEmailAdd.IsChecked = False

                    'Set E-mail list to all currently connected units
                    For Each key As Integer In PublicData.ServerUnits.Keys
                        If PublicData.ServerUnits.Item(key).Connected = True Then
                            Dim lsUnit As clsBF315Unit = PublicData.ServerUnits.Item(key)
                            Dim lsMailItems As String = ""
                            ' The string is rebuilt inside the unit loop, so it is built once per
                            ' connected unit. Each unit receives the same text.
                            For Each item As String In lstEmail.Items
                                lsMailItems &= item.ToString & ","
                            Next
                            lsUnit.EMailToList = lsMailItems
                        End If
                    Next
                Else
                    Call PublicData.MsgBox(PublicData.LocRM.GetString("SInvalidEmail"), WinPopupMsg.MessageType.OK, Nothing)
                    btnEmailAdd.IsChecked = False
                End If
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The delete image is switched to its "on" picture for the duration of the handler and
    ''' switched back before the broadcast.
    ''' </summary>
    Private Sub btnEmailDel_Click(sender As Object, e As RoutedEventArgs) Handles btnEmailDel.Click
        Try
            btnEmailDel.IsChecked = True
            imgEmailDel.Source = imgDelOn.Source

            ' Nothing selected gives a fixed English message. A selection asks for OK/Cancel
            ' confirmation, and only OK removes the item.
            If lstEmail.SelectedItem = Nothing Then
                Call PublicData.MsgBox("Please select e-mail from the list", WinPopupMsg.MessageType.OK, Nothing)
            Else
                If (PublicData.MsgBox(PublicData.LocRM.GetString("CnfrmDel") + PublicData.LocRM.GetString("sE-Mail") + "?", WinPopupMsg.MessageType.OKCancel, Nothing)) = MessageBoxResult.OK Then
                    lstEmail.Items.Remove(lstEmail.SelectedItem)
                End If
            End If
            btnEmailDel.IsChecked = False
            imgEmailDel.Source = imgDelOff.Source

            'Set E-mail list to all currently connected units
            For Each key As Integer In PublicData.ServerUnits.Keys
                If PublicData.ServerUnits.Item(key).Connected = True Then
                    Dim lsUnit As clsBF315Unit = PublicData.ServerUnits.Item(key)
                    Dim lsMailItems As String = ""
                    For Each item As String In lstEmail.Items
                        lsMailItems &= item.ToString & ","
                    Next
                    lsUnit.EMailToList = lsMailItems
                End If
            Next

        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' SMS entries go through the same e-mail format check, so an SMS target has to be written as
    ''' an address. A rejected entry gets the SMS-specific message instead of the e-mail one.
    ''' </summary>
    Private Sub btnSMSAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnSMSAdd.Click
        Try
            btnSMSAdd.IsChecked = True

            Dim objKBD = New WinKbd("Enter SMS Address", "", WinKbd.KeyboardMode.VALUE)

            Dim lb As Boolean? = objKBD.ShowDialog()
            If lb = False Then
                btnSMSAdd.IsChecked = False
                Exit Sub
            Else
                If (IsValidEmail(objKBD.ReturnValue)) Then
                    lstSMS.Items.Add(objKBD.ReturnValue)
                    btnSMSAdd.IsChecked = False

                    'Set SMS list to all currently connected units
                    For Each key As Integer In PublicData.ServerUnits.Keys
                        If PublicData.ServerUnits.Item(key).Connected = True Then
                            Dim lsUnit As clsBF315Unit = PublicData.ServerUnits.Item(key)
                            Dim lsMailItems As String = ""
                            ' Builds the same comma-joined form with a trailing comma as the
                            ' e-mail list, but stores it in SMSToList.
                            For Each item As String In lstSMS.Items
                                lsMailItems &= item.ToString & ","
                            Next
                            lsUnit.SMSToList = lsMailItems
                        End If
                    Next

                Else
                    Call PublicData.MsgBox(PublicData.LocRM.GetString("sInvalidSMS"), WinPopupMsg.MessageType.OK, Nothing)
                    btnSMSAdd.IsChecked = False
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the e-mail delete flow for lstSMS, using imgSmsDel for the on/off picture and
    ''' SMSToList as the unit field.
    ''' </summary>
    Private Sub btnSMSDel_Click(sender As Object, e As RoutedEventArgs) Handles btnSMSDel.Click
        Try
            btnSMSDel.IsChecked = True
            imgSmsDel.Source = imgDelOn.Source

            If lstSMS.SelectedItem = Nothing Then
                Call PublicData.MsgBox("Please select SMS number from the list", WinPopupMsg.MessageType.OK, Nothing)
            Else
                If (PublicData.MsgBox(PublicData.LocRM.GetString("CnfrmDel") + PublicData.LocRM.GetString("sSMS") + "?", WinPopupMsg.MessageType.OKCancel, Nothing)) = MessageBoxResult.OK Then
                    lstSMS.Items.Remove(lstSMS.SelectedItem)
                End If
            End If
            btnSMSDel.IsChecked = False
            imgSmsDel.Source = imgDelOff.Source

            'Set SMS list to all currently connected units
            For Each key As Integer In PublicData.ServerUnits.Keys
                If PublicData.ServerUnits.Item(key).Connected = True Then
                    Dim lsUnit As clsBF315Unit = PublicData.ServerUnits.Item(key)
                    Dim lsMailItems As String = ""
                    For Each item As String In lstSMS.Items
                        lsMailItems &= item.ToString & ","
                    Next
                    lsUnit.SMSToList = lsMailItems
                End If
            Next

        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Selects the tbConfig tab and stops dpTimer when the control leaves the visual tree. Any
    ''' exception from either step is discarded.
    ''' </summary>
    Private Sub UCBrowse_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Try
            tbConfig.IsSelected = True
            dpTimer.Stop()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub chkDHCP_Click(sender As Object, e As RoutedEventArgs) Handles chkDHCP.Click
        Try


            ' When DHCP is on, the three edit buttons are hidden so no static values can be
            ' entered. When it is off, they are shown and enabled again.
            If chkDHCP.IsChecked = True Then

                msIPString = "DHCP"

                lblDHCP.Foreground = Me.FindResource("bkRed")

                btnIP.Visibility = Windows.Visibility.Hidden
                btnMSK.Visibility = Windows.Visibility.Hidden
                btnDG.Visibility = Windows.Visibility.Hidden

                ' mbUpdateIP is cleared in both branches, and the label gets the same bkRed brush
                ' in both, so toggling changes only the string and the button visibility.
                mbUpdateIP = False

            Else
                ' The static form is read from the text boxes at the moment DHCP is unchecked.
                ' Later edits to those boxes do not change msIPString unless other code rebuilds
                ' it.
                msIPString = txtIP.Text & "|" & txtMSK.Text & "|" & txtDG.Text

                lblDHCP.Foreground = Me.FindResource("bkRed")


                btnIP.Visibility = Windows.Visibility.Visible
                btnMSK.Visibility = Windows.Visibility.Visible
                btnDG.Visibility = Windows.Visibility.Visible
                btnIP.IsEnabled = True
                btnMSK.IsEnabled = True
                btnDG.IsEnabled = True
                mbUpdateIP = False

            End If


        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

End Class
