' Touch-screen keyboard dialog that collects either a plain value or user-name and password text,
' depending on the KeyboardMode given to the constructor. The constructor records one mode flag.
' The Loaded handler then runs Localize, which fills the character tables, creates forty key
' buttons, captions them and sets up the labels and boxes for the mode. Every key, space,
' backspace and clear press edits whichever box m_txtTarget points at. Password characters are
' also kept in m_PW or m_CFm, so the box itself can show asterisks, and tapping a box retargets
' and empties it. OK checks the password rules and closes with DialogResult True, after which the
' caller reads ReturnValue, UserName, Password or ConfirmText.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Collections.Generic

Partial Public Class WinKbd
    Inherits System.Windows.Window

    ''' <summary>
    ''' Chosen by the caller in the constructor; each value other than VALUE sets exactly one of the
    ''' four mode flags, and VALUE sets none, which FillButtons treats as plain value entry.
    ''' </summary>
    Public Enum KeyboardMode
        VALUE
        LOGON
        NEWUSER
        CNGPASSWORD
        ENTPASSWORD
    End Enum

    ''' <summary>
    ''' Which box the keys currently write to, held in m_txtTarget: USER is txtUserName, REGULAR and
    ''' PASSWORD both write txtvalorPswd (PASSWORD also records into m_PW), and CNFMPASSWORD writes
    ''' ConfirmTextBox with its real characters in m_CFm.
    ''' </summary>
    Private Enum TYPE
        USER
        REGULAR
        PASSWORD
        CNFMPASSWORD
        ENTPASSWORD
    End Enum

    ''' <summary>
    ''' Holds True or False as an Integer, so it is -1 after the constructor and 0 after the first
    ''' character key; while it is -1, the first character key empties txtvalorPswd, so a preset
    ''' value is replaced rather than extended.
    ''' </summary>
    Private m_FirstTime As Integer = 0      ' First Time through
    Private m_HighLim As Double = -1
    Private m_LowLim As Double = -1
    ''' <summary>
    ''' Copied from txtvalorPswd when OK is pressed, before the password checks, so it is updated
    ''' even when those checks keep the window open; it stays Nothing if OK is never pressed.
    ''' </summary>
    Private m_returnVal As String
    ''' <summary>
    ''' The caller's value and label, shown by FillSPButtons in the value box and header for every
    ''' mode except LOGON and NEWUSER.
    ''' </summary>
    Private m_ValueString As String = ""
    Private m_LabelString As String = ""
    Private m_Unit As Integer = 255
    Private m_Loop As Integer = 255
    Private m_iChangeItem As Integer = 255
    ''' <summary>
    ''' The forty generated key buttons; the list is created in the constructor and filled by
    ''' FillButtons, and FillButtonWithChars recaptions these buttons.
    ''' </summary>
    Private lstBtn As List(Of ToggleButton)
    ''' <summary>
    ''' Shift state: -1 means upper case and any other value means lower case; it starts at 1, so
    ''' the keyboard opens in lower case and the first Caps press turns upper case on.
    ''' </summary>
    Private m_Caps As Integer = 1       ' Shift state
    ''' <summary>
    ''' Character table filled by FillChars: 0-9 digits, 10-35 capitals, 40-65 small letters and
    ''' 80-97 fixed symbols; every other slot up to 99 holds an empty string.
    ''' </summary>
    Private sChar(100) As String            ' Character array
    ''' <summary>
    ''' Maps each button Tag (0-39) to an sChar index; FillBtnOrder rebuilds it whenever the shift
    ''' state changes.
    ''' </summary>
    Private iBtnOrder(40) As Integer            ' Button char position  order - maps charaacter to button
    ''' <summary>
    ''' Localized captions for the named keys; FillSPButtons puts slots 2 and 3 on btnClr and
    ''' btnSpace.
    ''' </summary>
    Private spChars(10) As String               ' special characters
    Private m_Logon As Boolean = False      ' If set- keyboard should operate like a logon window
    Private m_ChgPW As Boolean = False      ' SetPW - keyboard operates by entering new password
    Private m_SetPW As Boolean = False      ' SetPW - keyboard is used to set a new user/pw in QUAVOVEX
    Private m_entPw As Boolean = False      ' EnterPwd - keyboard shows only the password entry
    ''' <summary>
    ''' Set per mode by FillButtons and changed when a box is tapped; every key handler branches on
    ''' it.
    ''' </summary>
    Private m_txtTarget As TYPE
    ''' <summary>
    ''' Real password characters, kept apart from txtvalorPswd because that box may show only
    ''' asterisks; the Password property returns this.
    ''' </summary>
    Private m_PW As String = ""             ' Typed Password
    Private m_CFm As String = ""            ' Typed Password confirmation
    Private cmdBackSp As ToggleButton
    Private cmdCaps As ToggleButton
    Private cmdOk As ToggleButton
    Private cmdCancel As ToggleButton
    Private cmdClear As ToggleButton

    ''' <summary>
    ''' Meaningful only after OK has been pressed, since only btnOk_Click assigns it.
    ''' </summary>
    Public ReadOnly Property ReturnValue() As String
        Get

            Return m_returnVal
        End Get
    End Property

    ''' <summary>Sub Routine : FillButtons </summary>
    ''' <remarks>This method dynamically adds the buttons to the Window</remarks>
    Public Sub FillButtons()
        Try
            Dim i As Integer
            Dim j As Integer
            Dim iBtn As Integer

            iBtn = 0
            ' Four rows of ten give buttons btn0 to btn39; e.g. row j=2, column i=3 gets Tag 23,
            ' whose caption is sChar(iBtnOrder(23)), which with caps off is sChar(15+30) =
            ' sChar(45), the sixth character of SMALLCHRS.
            For j = 0 To 3
                For i = 0 To 9

                    Dim Name = New ToggleButton

                    Name.Name = "btn" & iBtn
                    Name.Style = CType(FindResource("HollNumButtonStyle"), Style)

                    Name.CommandParameter = j * 10 + i  ' CommandParameter is used to determine the char
                    Name.Tag = j * 10 + i               ' Tag is used for the iBtnOrder to get the char array position
                    ' Every key shares one click handler, which types the button's current
                    ' caption, so recaptioning on Caps changes what gets typed.
                    AddHandler Name.Click, AddressOf mycmdNumButtonHandler_Click
                    ' Lets mycmd_PreviewMouseDown swallow the second press of a double press.
                    AddHandler Name.PreviewMouseDown, AddressOf mycmd_PreviewMouseDown
                    lstBtn.Add(Name)
                    Me.mWrapPanel.Children.Add(Name)
                    iBtn += 1
                Next
            Next
            ' In LOGON the value box, labelled from sUserName, takes the name in clear, and the
            ' confirm box, labelled from sPswd, takes the password as asterisks; keys start on the
            ' value box and txtUserName is hidden.
            If m_Logon Then
                txtvalorPswd.Text = ""
                HeaderLabel.Content = PublicData.LocRM.GetString("sUNPSW")            ' Title
                HeaderLabel.HorizontalContentAlignment = HorizontalAlignment.Center
                txtUserName.Visibility = Windows.Visibility.Hidden
                PasswordLabel.Content = PublicData.LocRM.GetString("sUserName")        ' Name
                ConfirmLabel.Content = PublicData.LocRM.GetString("sPswd")         ' Password
                txtUserName.Background = FindResource("btnWhite")
                txtUserName.Width += 30
                m_txtTarget = TYPE.PASSWORD
            Else
                ' The other password modes pick the starting target: CNGPASSWORD starts on the
                ' new-password box, NEWUSER on txtUserName, and ENTPASSWORD on the single password
                ' box with the confirm box hidden.
                If m_ChgPW Or m_SetPW Or EnterPwd Then
                    ConfirmTextBox.Text = ""
                    If m_ChgPW Then
                        HeaderLabel.Content = PublicData.LocRM.GetString("sUserName")         ' Title
                        HeaderLabel.HorizontalContentAlignment = HorizontalAlignment.Left
                        PasswordLabel.Content = PublicData.LocRM.GetString("sOldPwsd")         ' Old Password
                        ConfirmLabel.Content = PublicData.LocRM.GetString("sNewPwsd")      ' New PassWord
                        m_txtTarget = TYPE.CNFMPASSWORD
                    ElseIf m_SetPW Then
                        HeaderLabel.Content = PublicData.LocRM.GetString("sUserName")         ' Title
                        HeaderLabel.HorizontalContentAlignment = HorizontalAlignment.Left
                        PasswordLabel.Content = PublicData.LocRM.GetString("sPswd")            ' Name
                        ConfirmLabel.Content = PublicData.LocRM.GetString("sCPSWD")        ' Password
                        m_txtTarget = TYPE.USER
                    ElseIf EnterPwd Then
                        m_txtTarget = TYPE.PASSWORD
                        ConfirmTextBox.Visibility = Windows.Visibility.Hidden
                        HeaderLabel.Content = PublicData.LocRM.GetString("sPswd")            ' Name
                        HeaderLabel.HorizontalContentAlignment = HorizontalAlignment.Center
                        PasswordLabel.Visibility = Windows.Visibility.Collapsed
                    End If

                Else
                    ' Plain value entry: only txtvalorPswd stays in use, so the confirm box and
                    ' its label are hidden and keys type in clear through the REGULAR target.
                    ConfirmLabel.Visibility = Windows.Visibility.Hidden
                    ConfirmTextBox.Visibility = Windows.Visibility.Hidden
                    txtUserName.Background = FindResource("btnWhite")
                    m_txtTarget = TYPE.REGULAR
                    PasswordLabel.Visibility = Windows.Visibility.Collapsed
                End If
            End If

        Catch ex As Exception
            ' The error is shown only when debugMsg_Popup is set but is always written to the
            ' event log file; the method then returns with whatever steps it had finished.
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                  "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub FillButtonWithChars()

        Try

            ' Only buttons whose names start with "btn" match the names given in FillButtons; each
            ' one's Tag indexes iBtnOrder, and that value indexes sChar.
            For Each btnItem As ToggleButton In lstBtn
                'Identify a ToggleButton based on "btn" in the ToggleButton Name
                If Strings.Left(btnItem.Name, 3) = "btn" Then btnItem.Content = sChar(iBtnOrder(btnItem.Tag))
            Next

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                              "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub FillBtnOrder()

        Try

            Dim oc As Integer
            Dim os As Integer
            Dim oi As Integer

            ' Upper case (m_Caps -1) uses the capitals (oc 0), moves the top row to symbols 84-93
            ' and the four outer keys to 94-97. Otherwise letters shift by 30 into the
            ' small-letter block, and the digits and symbols 80-83 stay in place.
            If m_Caps = -1 Then
                oc = 0      ' Caps Upper/Lower case
                os = 84     ' offset small letter from capital offset to small offset
                oi = 14     ' number -> ?%
            Else
                oc = 30     ' offset
                os = 0
                oi = 0
            End If
            ' Top row: buttons 0-8 take sChar 1-9 and button 9 takes sChar 0; e.g. with caps on,
            ' button 0 reads sChar(85), "!", and button 9 reads sChar(84), "?".
            iBtnOrder(0) = 1 + os
            iBtnOrder(1) = 2 + os
            iBtnOrder(2) = 3 + os
            iBtnOrder(3) = 4 + os
            iBtnOrder(4) = 5 + os
            iBtnOrder(5) = 6 + os
            iBtnOrder(6) = 7 + os
            iBtnOrder(7) = 8 + os
            iBtnOrder(8) = 9 + os
            iBtnOrder(9) = 0 + os

            ' Buttons 10-28 and 31-37 each take one of the 26 letter slots 10-35 exactly once, in
            ' a fixed keyboard order rather than slot order.
            iBtnOrder(10) = 26 + oc
            iBtnOrder(11) = 32 + oc
            iBtnOrder(12) = 14 + oc
            iBtnOrder(13) = 27 + oc
            iBtnOrder(14) = 29 + oc
            iBtnOrder(15) = 34 + oc
            iBtnOrder(16) = 30 + oc
            iBtnOrder(17) = 18 + oc
            iBtnOrder(18) = 24 + oc
            iBtnOrder(19) = 25 + oc

            iBtnOrder(20) = 10 + oc
            iBtnOrder(21) = 28 + oc
            iBtnOrder(22) = 13 + oc
            iBtnOrder(23) = 15 + oc
            iBtnOrder(24) = 16 + oc
            iBtnOrder(25) = 17 + oc
            iBtnOrder(26) = 19 + oc
            iBtnOrder(27) = 20 + oc
            iBtnOrder(28) = 21 + oc
            ' Buttons 29, 30, 38 and 39 are symbol keys: normally sChar 81, 80, 82 and 83 ("%",
            ' "@", ",", "."), and with caps on sChar 95, 94, 96 and 97 ("=", "'", "-", "+").
            iBtnOrder(29) = 81 + oi

            iBtnOrder(30) = 80 + oi
            iBtnOrder(31) = 35 + oc
            iBtnOrder(32) = 33 + oc
            iBtnOrder(33) = 12 + oc
            iBtnOrder(34) = 31 + oc
            iBtnOrder(35) = 11 + oc
            iBtnOrder(36) = 23 + oc
            iBtnOrder(37) = 22 + oc
            iBtnOrder(38) = 82 + oi
            iBtnOrder(39) = 83 + oi

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                              "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub FillSPChars()

        Try
            Dim i As Integer

            ' All ten slots start empty, so entries not set below give blank captions rather than
            ' Nothing.
            For i = 0 To 9
                spChars(i) = ""
            Next

            ' Captions come from resource lookups through LocRM, so their text follows the
            ' resources rather than this code.
            spChars(2) = PublicData.LocRM.GetString("CLR")
            spChars(3) = PublicData.LocRM.GetString("SPACE")
            spChars(4) = PublicData.LocRM.GetString("BKSP")
            spChars(5) = PublicData.LocRM.GetString("OK")
            spChars(6) = PublicData.LocRM.GetString("CAN")
            spChars(7) = "" '"SH"
            spChars(8) = "" '"DP"
            spChars(9) = ""
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                              "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub FillChars()

        Try
            Dim i As Integer
            Dim chrs As String

            ' Clearing first leaves gaps such as 36-39 and 66-79 as empty captions on any key
            ' mapped to them.
            For i = 0 To 99
                sChar(i) = ""
            Next

            ' Mid is 1-based, so resource character i+1 lands in slot i; a resource shorter than
            ' expected leaves the later slots empty, because Mid past the end returns an empty
            ' string.
            chrs = PublicData.LocRM.GetString("NUMBERS")
            For i = 0 To 9
                sChar(i) = Mid(chrs, i + 1, 1)      ' Numbers
            Next
            chrs = PublicData.LocRM.GetString("LARGECHRS")
            For i = 0 To 25
                sChar(i + 10) = Mid(chrs, i + 1, 1) ' Large letters
            Next

            chrs = PublicData.LocRM.GetString("SMALLCHRS")
            For i = 0 To 25
                sChar(i + 40) = Mid(chrs, i + 1, 1) ' Small letters
            Next
            sChar(36) = ""  ' "!'
            sChar(37) = ""  ' "#"
            sChar(66) = ""  ' "|"
            sChar(67) = ""  ' "["
            ' Symbols 80-97 are fixed here and not localized; FillBtnOrder reaches 80-83 in lower
            ' case and 84-97 in upper case.
            sChar(80) = "@"
            sChar(81) = "%"
            sChar(82) = ","
            sChar(83) = "."
            sChar(84) = "?"
            sChar(85) = "!"
            sChar(86) = "~"
            sChar(87) = "#"
            sChar(88) = "$"
            sChar(89) = "_"
            sChar(90) = "^"
            sChar(91) = "&"
            sChar(92) = "*"
            sChar(93) = "/"
            sChar(94) = "'" ' "'"
            sChar(95) = "="
            sChar(96) = "-"
            sChar(97) = "+"

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                              "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub FillSPButtons()

        Try
            btnClr.Content = spChars(2)
            btnSpace.Content = spChars(3)

            ' Runs after FillButtons. For VALUE, CNGPASSWORD and ENTPASSWORD it replaces the
            ' header text and alignment set there with the caller's label, shows the caller's
            ' value and hides txtUserName. LOGON and NEWUSER start with an empty value box.
            If Not (m_Logon) And Not (m_SetPW) Then
                txtvalorPswd.Text = m_ValueString
                HeaderLabel.Content = m_LabelString
                HeaderLabel.HorizontalContentAlignment = HorizontalAlignment.Center
                txtUserName.Visibility = Windows.Visibility.Hidden
            Else
                txtvalorPswd.Text = ""
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub Localize()
        Try
            ' Order matters: the character tables and iBtnOrder must exist before
            ' FillButtonWithChars reads them, buttons must be created before they are captioned,
            ' and FillSPButtons must follow FillButtons to override its header. Each step catches
            ' its own errors, so later steps still run after one fails.
            PlaceWindow()
            FillSPChars()   ' Special characters
            FillChars()
            FillBtnOrder()
            FillButtons()
            FillButtonWithChars()
            FillSPButtons() ' Named characters on the special buttons
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                              "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub PlaceWindow()

        Try
            Me.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        '--------------------------------------------------------------------------------
        '  Outputs:   Close the window
        '--------------------------------------------------------------------------------

        Try

            m_returnVal = txtvalorPswd.Text

            ' Unchecking keeps the toggle acting like a momentary key, since an early return below
            ' leaves the window open.
            btnOk.IsChecked = False

            ' NEWUSER requires both typed passwords to match, comparing the buffered real
            ' characters rather than the asterisks shown.
            If m_SetPW Then                             ' m_SetPW = True when a user is adding a new user 
                If m_PW <> m_CFm Then
                    PublicData.MsgBox("Password and Confirmation must match.", WinPopupMsg.MessageType.OK, "QUAVOVEX Security System")
                    Return
                End If
            End If

            ' NEWUSER and CNGPASSWORD require at least five characters in m_CFm; e.g. "abcd" is
            ' rejected and "abcde" passes. In CNGPASSWORD only the new-password buffer is
            ' measured.
            If m_SetPW Or m_ChgPW Then
                If Len(m_CFm) < 5 Then
                    PublicData.MsgBox("Password must be at least 5 characters.", WinPopupMsg.MessageType.OK, "QUAVOVEX Security System")
                    Return
                End If
            End If

            ' WPF allows setting DialogResult only when the window was opened with ShowDialog;
            ' otherwise it throws, and the catch below logs the error instead of closing.
            DialogResult = True
            Me.Close()
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub mycmd_PreviewMouseDown(ByVal sender As System.Object, ByVal e As MouseButtonEventArgs)
        '--------------------------------------------------------------------------------
        '  Purpose:
        '     Intercept double press events and treat as single press
        '--------------------------------------------------------------------------------

        Try
            ' A second press within the double-click time has ClickCount 2; marking its preview as
            ' handled keeps the button from seeing it, so a quick double tap types one character.
            If e.ClickCount >= 2 Then
                e.Handled = True

            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub mycmdNumButtonHandler_Click(sender As Object, e As RoutedEventArgs)
        '--------------------------------------------------------------------------------
        '  Purpose: Handles all of the Numeric ToggleButtons and adds numb to text string
        '--------------------------------------------------------------------------------
        Try

            ' Resolve QUAVOVEX bug affecting character
            txtUserName.IsEnabled = False
            txtUserName.IsEnabled = True
            txtvalorPswd.IsEnabled = False
            txtvalorPswd.IsEnabled = True
            ConfirmTextBox.IsEnabled = False
            ConfirmTextBox.IsEnabled = True


            ' Compares the Integer flag with True (-1); only the first character key after opening
            ' clears text, and it clears txtvalorPswd whatever the current target is.
            If m_FirstTime = True Then
                txtvalorPswd.Text = ""
            End If
            '--------> Handling of the value textbox by this keyboard <--------
            If m_txtTarget = TYPE.USER Then
                ' Content is the caption set by FillButtonWithChars, so the typed character
                ' follows the current shift state.
                txtUserName.Text = txtUserName.Text & CType(sender, ToggleButton).Content


                txtUserName.Focus()
                txtUserName.Select(txtUserName.Text.Length, 0)         ' move the cursor to the end
            ElseIf m_txtTarget = TYPE.REGULAR Then
                txtvalorPswd.Text = txtvalorPswd.Text & CType(sender, ToggleButton).Content

                txtvalorPswd.Focus()
                txtvalorPswd.Select(txtvalorPswd.Text.Length, 0)         ' move the cursor to the end

            ElseIf m_txtTarget = TYPE.PASSWORD Then

                ' NEWUSER and ENTPASSWORD show asterisks, while LOGON and CNGPASSWORD show the
                ' characters in clear; m_PW gets the real character in every case.
                If Not m_SetPW And Not EnterPwd Then
                    txtvalorPswd.Text = txtvalorPswd.Text & CType(sender, ToggleButton).Content
                Else
                    txtvalorPswd.Text = txtvalorPswd.Text & "*"
                End If
                txtvalorPswd.Select(txtvalorPswd.Text.Length, 0)         ' move the cursor to the end
                txtvalorPswd.Focus()
                m_PW = m_PW & CType(sender, ToggleButton).Content       ' just in case a char is converted to a *

            ElseIf m_txtTarget = TYPE.CNFMPASSWORD Then

                ' The confirm box always masks, while m_CFm keeps the real text that ConfirmText
                ' and the OK checks read.
                ConfirmTextBox.Text = ConfirmTextBox.Text & "*"
                ConfirmTextBox.Select(ConfirmTextBox.Text.Length, 0)         ' move the cursor to the end
                ConfirmTextBox.Focus()
                m_CFm = m_CFm & CType(sender, ToggleButton).Content       ' just in case a char is converted to a *
            End If

            ' Only character keys reset this flag; space, backspace and clear leave it set.
            m_FirstTime = False

            ' Unchecking resets the toggle so each key acts as a push button.
            CType(sender, ToggleButton).IsChecked = False
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub btnCan_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCan.Click
        '--------------------------------------------------------------------------------
        '  Outputs:   Sends the user back to the previous window (Close)
        '--------------------------------------------------------------------------------
        Try
            ' False tells the ShowDialog caller the entry was abandoned; ReturnValue keeps
            ' whatever it held before.
            DialogResult = False
            Me.Close()
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first so the named controls exist; the layout work waits for
    ''' Loaded.
    ''' </summary>
    Public Sub New(ByVal lbl As String, ByVal txtValue As String, Optional ByVal Kbdtype As KeyboardMode = KeyboardMode.VALUE)

        InitializeComponent()
        ' Pick up the top label
        m_LabelString = lbl

        ' Pick up the value string
        m_ValueString = txtValue

        ' Stored as -1 in the Integer field, so the first character key clears the preset value.
        m_FirstTime = True


        ' Only one flag is set per mode, and FillButtons tests the flags in the order LOGON,
        ' CNGPASSWORD, NEWUSER, ENTPASSWORD.
        Select Case Kbdtype

            Case KeyboardMode.LOGON
                Me.Logon = True
            Case KeyboardMode.NEWUSER
                Me.SetPW = True
            Case KeyboardMode.CNGPASSWORD
                ChgPW = True
            Case KeyboardMode.ENTPASSWORD
                Me.EnterPwd = True
            Case KeyboardMode.VALUE

        End Select

        ' Created here, before Loaded, because FillButtons adds the generated keys to it.
        lstBtn = New List(Of System.Windows.Controls.Primitives.ToggleButton)
    End Sub

    Private Property Logon() As Boolean
        Get
            Return m_Logon
        End Get
        Set(value As Boolean)
            m_Logon = value
        End Set
    End Property

    Private Property SetPW() As Boolean
        Get
            Return m_SetPW
        End Get
        Set(value As Boolean)
            m_SetPW = value
        End Set
    End Property

    Private Property ChgPW() As Boolean
        Get
            Return m_ChgPW
        End Get
        Set(value As Boolean)
            m_ChgPW = value
        End Set
    End Property

    Private Property EnterPwd() As Boolean
        Get
            Return m_entPw
        End Get
        Set(value As Boolean)
            m_entPw = value
        End Set
    End Property

    ''' <summary>
    ''' Text of txtUserName, which FillButtons and FillSPButtons leave visible only in NEWUSER mode.
    ''' </summary>
    Public ReadOnly Property UserName() As String
        Get

            Return txtUserName.Text
        End Get
    End Property

    ''' <summary>
    ''' Real characters typed while txtvalorPswd was a PASSWORD target, spaces included; it is reset
    ''' whenever that box is tapped or cleared.
    ''' </summary>
    Public ReadOnly Property Password() As String
        Get

            Return m_PW
        End Get
    End Property

    Public ReadOnly Property ConfirmText() As String
        Get

            Return m_CFm
        End Get
    End Property

    Private Sub btnClr_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClr.Click
        '--------------------------------------------------------------------------------
        '  Purpose:   Event Handler.  Handles a click event of the Clr key
        '             Handles 4 cases (USER, REGULAR, PASSWORD, CNFMPASSWORD)
        '--------------------------------------------------------------------------------
        Try

            ' Clears both the shown box and its matching buffer, so the two stay the same length
            ' for backspace.
            If m_txtTarget = TYPE.USER Then
                txtUserName.Text = ""
            ElseIf m_txtTarget = TYPE.REGULAR Then
                txtvalorPswd.Text = ""
            ElseIf m_txtTarget = TYPE.PASSWORD Then
                If Not m_SetPW And Not EnterPwd Then
                    txtvalorPswd.Text = ""
                Else
                    txtvalorPswd.Text = ""
                End If
                m_PW = ""
            ElseIf m_txtTarget = TYPE.CNFMPASSWORD Then
                ConfirmTextBox.Text = ""
                m_CFm = ""
            End If

            btnClr.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub btnCaps_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCaps.Click

        '--------------------------------------------------------------------------------
        '  Purpose:  Change the states of the buttons and what characters they hold
        '             Button content is alternated for the Caps key        
        '             Buttons change text to reflect the upper or lower case char
        '
        '  Inputs:  uses current control info to update it and the screen
        '--------------------------------------------------------------------------------
        Try

            ' Toggles between -1 and 0; e.g. the starting 1 becomes -1 (upper case) on the first
            ' press, and later presses alternate between 0 and -1.
            If m_Caps = -1 Then
                m_Caps = 0
                btnCaps.IsChecked = False
                btnCaps.Content = FindResource("btnUpArrowOff")
            Else
                m_Caps = -1
                btnCaps.IsChecked = True
                btnCaps.Content = FindResource("btnUpArrowOn")
            End If


            ' Both calls are needed: FillBtnOrder changes only the map, while FillButtonWithChars
            ' changes the captions that clicks actually type.
            FillBtnOrder()                  ' put the new letters in their place in the array
            FillButtonWithChars()           ' Put the caps into the Buttons 
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub btnSpace_Click(sender As Object, e As RoutedEventArgs) Handles btnSpace.Click

        '--------------------------------------------------------------------------------
        '  Purpose: Add a space to the box the keys go to, and to its buffer, as a key does
        '--------------------------------------------------------------------------------
        Try

            ' Mirrors the key handler: masked boxes show an asterisk while the buffer gets the
            ' real space, so box and buffer grow together.
            If m_txtTarget = TYPE.USER Then
                txtUserName.Text = txtUserName.Text & " "
            ElseIf m_txtTarget = TYPE.CNFMPASSWORD Then
                ConfirmTextBox.Text = ConfirmTextBox.Text & "*"
                m_CFm = m_CFm & " "
            ElseIf m_txtTarget = TYPE.PASSWORD And (m_SetPW Or EnterPwd) Then
                txtvalorPswd.Text = txtvalorPswd.Text & "*"
                m_PW = m_PW & " "
            Else
                txtvalorPswd.Text = txtvalorPswd.Text & " "
                ' LOGON and CNGPASSWORD show the space in clear but still record it in m_PW;
                ' REGULAR has no buffer to update.
                If m_txtTarget = TYPE.PASSWORD Then m_PW = m_PW & " "
            End If
            btnSpace.IsChecked = False
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub btnBkSpace_Click(sender As Object, e As RoutedEventArgs) Handles btnBkSpace.Click
        '--------------------------------------------------------------------------------
        '  Purpose:  move back and clear the last character
        '--------------------------------------------------------------------------------

        Try

            ' Box and buffer are trimmed separately, each only when non-empty, so a press on an
            ' empty box does nothing; e.g. Mid("abc", 1, 2) gives "ab".
            If m_txtTarget = TYPE.USER Then
                If Len(txtUserName.Text) > 0 Then
                    txtUserName.Text = Mid(txtUserName.Text, 1, Len(txtUserName.Text) - 1)
                End If

            ElseIf m_txtTarget = TYPE.REGULAR Then
                If Len(txtvalorPswd.Text) > 0 Then
                    txtvalorPswd.Text = Mid(txtvalorPswd.Text, 1, Len(txtvalorPswd.Text) - 1)
                End If
            ElseIf m_txtTarget = TYPE.PASSWORD Then
                If Len(txtvalorPswd.Text) > 0 Then
                    txtvalorPswd.Text = Mid(txtvalorPswd.Text, 1, Len(txtvalorPswd.Text) - 1)
                End If
                If Len(m_PW) > 0 Then
                    m_PW = Mid(m_PW, 1, Len(m_PW) - 1)
                End If
            ElseIf m_txtTarget = TYPE.CNFMPASSWORD Then
                If Len(ConfirmTextBox.Text) > 0 Then
                    ConfirmTextBox.Text = Mid(ConfirmTextBox.Text, 1, Len(ConfirmTextBox.Text) - 1)
                End If
                If Len(m_CFm) > 0 Then
                    m_CFm = Mid(m_CFm, 1, Len(m_CFm) - 1)
                End If
            End If
            btnBkSpace.IsChecked = False
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub WinKbd_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' All keys are built here rather than in the constructor, so the window has no
            ' character keys until it has loaded.
            Localize()      ' set up buttons

            ' Focus goes to the box that FillButtons picked as the starting target.
            If m_txtTarget = TYPE.USER Then
                txtUserName.Focus()
            ElseIf m_txtTarget = TYPE.REGULAR Then
                txtvalorPswd.Focus()
            ElseIf m_txtTarget = TYPE.PASSWORD Then
                txtvalorPswd.Focus()
            ElseIf m_txtTarget = TYPE.CNFMPASSWORD Then
                ConfirmTextBox.Focus()
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                          "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Tapping the value box makes it the target and discards both its text and m_PW, so entry
    ''' starts again from empty; in VALUE mode this also clears the preset value.
    ''' </summary>
    Private Sub txtvalorPswd_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles txtvalorPswd.PreviewMouseDown


        ' Any password mode routes keys through the PASSWORD branch, which fills m_PW, while VALUE
        ' uses REGULAR.
        If m_Logon Or m_SetPW Or m_ChgPW Or EnterPwd Then
            m_txtTarget = TYPE.PASSWORD
        Else
            m_txtTarget = TYPE.REGULAR
        End If
        txtvalorPswd.Text = ""
        m_PW = ""
    End Sub

    ''' <summary>
    ''' Tapping the confirmation box makes it the target and empties both it and m_CFm, so its
    ''' masked text and buffer restart together.
    ''' </summary>
    Private Sub txtPswCnfm_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles ConfirmTextBox.PreviewMouseDown

        m_txtTarget = TYPE.CNFMPASSWORD
        ConfirmTextBox.Text = ""
        m_CFm = ""

    End Sub

    ''' <summary>
    ''' Makes txtUserName the target; its text is cleared only in LOGON, CNGPASSWORD and NEWUSER,
    ''' and since WPF gives hidden controls no mouse input, the box can be tapped only in NEWUSER,
    ''' the one mode that leaves it visible.
    ''' </summary>
    Private Sub txtHdr_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles txtUserName.PreviewMouseDown

        m_txtTarget = TYPE.USER
        If m_Logon Or m_ChgPW Or m_SetPW Then
            txtUserName.Text = ""
        End If

    End Sub
End Class
