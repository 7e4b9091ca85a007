' Code-behind for a pop-up touch keypad dialog that builds a value in lblVal by appending each
' digit button's CommandParameter. In EFT mode the value is a free string with ':' in place of the
' decimal point. Otherwise it is a number that must stay numeric as it is typed. The constructor
' places the window beside the calling control. The caller may then call SetLimits and
' SetExistingValue before showing it. OK validates the text, clamps it to the limits unless both
' are -1, and publishes it through the Return properties with DialogResult True. Setting
' DialogResult requires the window to have been opened with ShowDialog.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input


Public Class WinNum

    ''' <summary>
    ''' Set only when AcceptNothing is False; as a Single it can hold less precision than
    ''' ReturnDouble, which gets the same value.
    ''' </summary>
    Property ReturnValue As Single
    ''' <summary>
    ''' Set only when AcceptNothing is True; it is Nothing when OK is pressed on an empty label.
    ''' </summary>
    Property ReturnValueNullable As Single?
    ''' <summary>
    ''' Filled only in EFT mode, with the raw label text and no numeric check.
    ''' </summary>
    Property ReturnString As String
    ''' <summary>
    ''' While 0, the next digit or sign press first empties the label, so a preloaded value is
    ''' replaced rather than appended to; the first such press raises it to 1.
    ''' </summary>
    Private m_FirstTime As Integer
    ''' <summary>
    ''' Clamping is skipped only when both limits are -1. A single -1 still acts as a real bound:
    ''' with limits (-1, 100), an entry of -5 becomes -1.
    ''' </summary>
    Private m_HighLim As Double
    Private m_LowLim As Double
    ''' <summary>
    ''' Text shown in the label by SetExistingValue; OK returns it unchanged if the user presses no
    ''' key.
    ''' </summary>
    Private m_ValueString As String
    Private m_LabelString As String
    Private m_EFTMode As Boolean

    Public locNum As System.Resources.ResourceManager

    ''' <summary>
    ''' The constructor overwrites this with its AcceptNone argument. When True, an empty label is
    ''' accepted instead of reported as non-numeric.
    ''' </summary>
    Public AcceptNothing As Boolean
    Property ReturnDouble As Double

    ''' <summary>
    ''' x is only stored; y is displayed. Because m_FirstTime stays 0, the first keypad press
    ''' discards y.
    ''' </summary>
    Public Sub SetExistingValue(ByVal x As String, ByVal y As String)
        Try
            m_ValueString = y
            m_LabelString = x

            lblVal.Content = m_ValueString
        Catch ex As Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:InNumber-SetExistingValue")
            If PublicData.EvLogger IsNot Nothing Then PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' The order is not checked. TestLimits applies the low bound and then the high one, so with
    ''' low 10 and high 5 an input of 7 becomes 10 and then 5.
    ''' </summary>
    Public Sub SetLimits(ByVal iLow As Double, ByVal iHigh As Double)

        Try
            m_LowLim = iLow
            m_HighLim = iHigh
        Catch ex As Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:InNumber-SetLimits")
            If PublicData.EvLogger IsNot Nothing Then PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
        End Try
    End Sub

    Private Sub Localize()
    End Sub

    ''' <summary>
    ''' Anchors the window 10 px up and left of the point at the control's right edge and vertical
    ''' middle. If it would run past the bottom of the primary screen it is bottom-aligned. If it
    ''' would run past the right edge it moves to the control's left. Example: right edge at x 1710
    ''' gives x 1700; with width 300 on a 1920 screen, 2000 &gt; 1920, so with control width 100,
    ''' Left = 1700 - 100 - 300 + 20 = 1320.
    ''' </summary>
    Private Sub PlaceWindow(ByVal control As FrameworkElement)
        Try
            WindowStartupLocation = Windows.WindowStartupLocation.Manual
            Dim x As Double, y As Double

            'NOTE:  PointToScreen is giving unreliable results
            Dim pt As Point = control.PointToScreen(New Point(control.ActualWidth, control.ActualHeight / 2))
            y = pt.Y - 10
            x = pt.X - 10

            'Vertical:
            If Me.Height + y > SystemParameters.FullPrimaryScreenHeight Then
                'place at bottom of screen
                Me.Top = SystemParameters.FullPrimaryScreenHeight - Me.Height
            Else
                'place at same height of control
                Me.Top = y
            End If

            'Horizontal:
            If Me.Width + x > SystemParameters.FullPrimaryScreenWidth Then
                'place to left of center of control
                Me.Left = x - control.ActualWidth - Me.Width + 20
            Else
                'place at same center of control
                Me.Left = x
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    '------ Update the -Ok- button ------------------------------------------
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' The button is drawn as checked while OK is processed and reset on every exit path: EFT
        ' return, input error and normal close.
        btnOk.Content = Me.FindResource("btnCheckOn")
        btnOk.IsChecked = True
        If m_EFTMode Then
            'should just return a string
            ReturnString = lblVal.Content
            DialogResult = True
            btnOk.IsChecked = False
            btnOk.Content = Me.FindResource("btnCheckOff")
            Me.Close()
            Exit Sub
        End If


        ' Without AcceptNothing an empty label falls through to the IsNumeric test and gets the
        ' error message.
        If AcceptNothing And lblVal.Content = "" Then
            ReturnValueNullable = Nothing

        ElseIf Not IsNumeric(lblVal.Content) Then
            ' No DialogResult is set, so the window stays open for re-entry.
            PublicData.MsgBox("Input Error - Value is not numeric.  Please re-enter.", WinPopupMsg.MessageType.OK, "QUAVOVEX Numeric Input")
            btnOk.IsChecked = False
            btnOk.Content = Me.FindResource("btnCheckOff")
            Exit Sub
        Else
            If m_LowLim = -1 And m_HighLim = -1 Then
                ' No limits apply, so the text is left as typed.
                lblVal.Content = lblVal.Content
            Else
                ' The clamped value is written back to the label and then read by Val below.
                ' Example: with limits 0..50, an entry of 75 becomes "50".
                lblVal.Content = CStr(TestLimits(CDbl(lblVal.Content)))
            End If

            If AcceptNothing Then
                ' Val reads the text with '.' as the decimal separator, which is what the digit
                ' handlers produce.
                ReturnValueNullable = Val(lblVal.Content)
                ReturnDouble = Val(lblVal.Content)
            Else
                ReturnValue = Val(lblVal.Content)
                ReturnDouble = Val(lblVal.Content)
            End If
        End If
        DialogResult = True

        btnOk.IsChecked = False
        btnOk.Content = Me.FindResource("btnCheckOff")
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clamps into [m_LowLim, m_HighLim]; on an exception it reports it and returns 0.
    ''' </summary>
    Private Function TestLimits(ByVal dValue As Double) As Double
        Try
            Dim dRetVal As Double
            dRetVal = dValue
            If dRetVal < m_LowLim Then
                dRetVal = m_LowLim
            End If
            If dRetVal > m_HighLim Then
                dRetVal = m_HighLim
            End If
            TestLimits = dRetVal
        Catch ex As Exception
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:InNumber-TestLimits")
            If PublicData.EvLogger IsNot Nothing Then PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            TestLimits = 0
        End Try
    End Function

    '------ All Digit-type buttons --------------------------------------------
    Private Sub mycmdNumButtontouchHandler_Click(sender As Object, e As TouchEventArgs) Handles btn1.TouchDown,
        btn2.TouchDown, btn3.TouchDown, btn4.TouchDown, btn5.TouchDown, btn6.TouchDown, btn7.TouchDown, btn8.TouchDown, btn9.TouchDown, btn0.TouchDown, btnDec.TouchDown
        ' Touch version of the Click handler below, with the same appending rules. It marks
        ' TouchDown handled so the event routes no further.
        Try
            ' The 1st time through for both means just put whatever touched into it:
            If m_FirstTime = 0 Then
                m_FirstTime += 1
                lblVal.Content = ""
            End If
            Dim s2 As String
            If m_EFTMode = False Then
                'only support numbers:
                s2 = CType(lblVal.Content & CType(sender, ToggleButton).CommandParameter, String)
                'This forces a 0 in front of the decimal point if it is not there
                If Mid(s2, 1, 1) = "." Then
                    s2 = "0" + s2
                ElseIf Mid(s2, 1, 2) = "-." Then
                    ' "-.5" becomes "-0" + Mid("-.5", 2, 2) = "-0.5".
                    s2 = "-0" + Mid(s2, 2, Len(s2) - 1)
                End If
                If IsNumeric(s2) Then
                    lblVal.Content = s2
                End If
            Else
                'support time with 'decimal' replaced by ':'
                If CType(sender, ToggleButton).CommandParameter = "." Then
                    'special case treatment for ':'
                    s2 = CType(lblVal.Content & ":", String)
                Else
                    s2 = CType(lblVal.Content & CType(sender, ToggleButton).CommandParameter, String)
                End If
                'This forces a 0 in front of the ':' if it is not there
                If Mid(s2, 1, 1) = ":" Then
                    ' A leading ':' gets a zero, so pressing the decimal key on an empty label
                    ' yields "0:".
                    s2 = "0" + s2
                End If
                lblVal.Content = s2
            End If

            ' Resetting IsChecked makes each toggle button behave like a momentary key.
            CType(sender, ToggleButton).IsChecked = False
            e.Handled = True
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub mycmdNumButtonHandlerPReview_Click(sender As Object, e As MouseButtonEventArgs) Handles btn1.PreviewMouseDown,
        btn2.PreviewMouseDown, btn3.PreviewMouseDown, btn4.PreviewMouseDown, btn5.PreviewMouseDown, btn6.PreviewMouseDown, btn7.PreviewMouseDown, btn8.PreviewMouseDown, btn9.PreviewMouseDown, btn0.PreviewMouseDown, btnDec.PreviewMouseDown
        Try

            ' The second press of a double-click is marked handled at the preview stage, so the
            ' button does not act on it.
            If e.ClickCount >= 2 Then
                e.Handled = True
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub mycmdNumButtonHandler_Click(sender As Object, e As RoutedEventArgs) Handles btn1.Click,
        btn2.Click, btn3.Click, btn4.Click, btn5.Click, btn6.Click, btn7.Click, btn8.Click, btn9.Click, btn0.Click, btnDec.Click
        Try
            ' The button is disabled while the label is updated and enabled again at the end.
            CType(sender, ToggleButton).IsEnabled = False
            ' The 1st time through for both means just put whatever touched into it:
            If m_FirstTime = 0 Then
                m_FirstTime += 1
                lblVal.Content = ""
            End If
            Dim s2 As String
            If m_EFTMode = False Then
                'only support numbers:
                s2 = CType(lblVal.Content & CType(sender, ToggleButton).CommandParameter, String)
                'This forces a 0 in front of the decimal point if it is not there
                If Mid(s2, 1, 1) = "." Then
                    s2 = "0" + s2
                ElseIf Mid(s2, 1, 2) = "-." Then
                    s2 = "-0" + Mid(s2, 2, Len(s2) - 1)
                End If
                If IsNumeric(s2) Then
                    lblVal.Content = s2
                End If
            Else
                'support time with 'decimal' replaced by ':'
                If CType(sender, ToggleButton).CommandParameter = "." Then
                    'special case treatment for ':'
                    s2 = CType(lblVal.Content & ":", String)
                Else
                    s2 = CType(lblVal.Content & CType(sender, ToggleButton).CommandParameter, String)
                End If
                'This forces a 0 in front of the ':' if it is not there
                If Mid(s2, 1, 1) = ":" Then
                    s2 = "0" + s2
                End If
                lblVal.Content = s2
            End If

            CType(sender, ToggleButton).IsChecked = False
            e.Handled = True
            CType(sender, ToggleButton).IsEnabled = True
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles a leading '-'. "" becomes "-0", "-12" becomes "12", and "7" becomes "-7". As a first
    ''' press on a preloaded "5" it clears the label first and gives "-0". EFT mode ignores it.
    ''' </summary>
    Private Sub btnSign_Click(sender As Object, e As RoutedEventArgs) Handles btnSign.Click
        Try
            Dim s1, s2 As String
            s1 = "" : s2 = ""
            If m_EFTMode Then
                'do nothing for now - should not have this button at all
                Exit Sub
            End If
            If m_FirstTime = 0 Then
                m_FirstTime += 1
                lblVal.Content = ""
            End If
            s1 = lblVal.Content
            If s1 = "" Then
                s2 = "-0"
            ElseIf Mid(s1, 1, 1) = "-" Then
                s2 = Mid(s1, 2)
            Else
                s2 = "-" & s1
            End If
            lblVal.Content = s2
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Only ReturnValue is reset; the nullable, double and string results keep whatever they held.
    ''' </summary>
    Private Sub btnCan_Click(sender As Object, e As RoutedEventArgs) Handles btnCan.Click
        ReturnValue = 0
        DialogResult = False
        Me.Close()
    End Sub

    Sub New(ByVal control As FrameworkElement, Optional ByVal EFTMode As Boolean = False, Optional ByVal AcceptNone As Boolean = False)

        ' Default state is no limits, no preloaded text, first-press replacement pending and empty
        ' entries rejected.
        m_FirstTime = 0
        m_HighLim = -1
        m_LowLim = -1
        m_ValueString = ""
        m_LabelString = ""
        AcceptNothing = False

        InitializeComponent()
        ' Resources are looked up under "R320.WinNum" in the assembly that contains MainWindow.
        locNum = New System.Resources.ResourceManager("R320.WinNum", GetType(MainWindow).Assembly)
        Localize()
        ' Runs after InitializeComponent because it reads the window's Height and Width.
        ' PointToScreen throws if the control is not yet on screen; that error is caught and
        ' logged inside PlaceWindow.
        PlaceWindow(control)
        m_FirstTime = 0
        'init values:
        m_EFTMode = EFTMode
        'maybe change the decimal button here:
        If m_EFTMode Then
            ' Only the caption changes; the button's CommandParameter is still ".", which the
            ' digit handlers map to ':' in EFT mode.
            btnDec.Content = ":"
        End If

        AcceptNothing = AcceptNone
    End Sub


    ''' <summary>
    ''' Empties the label without touching m_FirstTime; any exception is ignored.
    ''' </summary>
    Private Sub btnClr_Click(sender As Object, e As RoutedEventArgs) Handles btnClr.Click
        Try
            lblVal.Content = ""
            btnClr.IsChecked = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub WinNum_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

    End Sub

    ''' <summary>
    ''' Activates the window and then moves keyboard focus to the first element in tab order,
    ''' starting from whatever currently holds focus.
    ''' </summary>
    Private Sub WinNum_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Focus()
        Me.Activate()
        Dim request As New TraversalRequest(FocusNavigationDirection.First)
        Dim elementWithFocus As UIElement = TryCast(Keyboard.FocusedElement, UIElement)
        If elementWithFocus IsNot Nothing Then
            elementWithFocus.MoveFocus(request)
        End If
    End Sub

End Class
