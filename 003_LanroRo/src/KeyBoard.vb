''' <summary>
''' On-screen keyboard. Every key edits lblName. With ProcID = 0 the caller reads the edited text back
''' from lblName after the dialog closes (Enter closes it); with the ID of a started process each key
''' is also typed into that process (Enter sends the line and clears lblName).
''' </summary>
Public Class KeyBoard
    Inherits System.Windows.Forms.Form

    Public ProcID As Integer
    Friend lblName As System.Windows.Forms.Label
    Private mbShift As Boolean

    Private Shared ReadOnly KeyRows() As String = {"1234567890-_", "qwertyuiop\", "asdfghjkl:", "zxcvbnm,./"}

    ''' <summary>
    ''' A key that never takes the focus, so typed keys go to the target and not to the keyboard.
    ''' </summary>
    Private Class KeyButton
        Inherits System.Windows.Forms.Button
        Public Sub New()
            MyBase.New()
            SetStyle(ControlStyles.Selectable, False)
        End Sub
    End Class

    Public Sub New()
        MyBase.New()
        Dim Row As Integer, Col As Integer

        lblName = New System.Windows.Forms.Label
        lblName.BorderStyle = BorderStyle.Fixed3D
        lblName.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        lblName.Location = New System.Drawing.Point(8, 8)
        lblName.Size = New System.Drawing.Size(584, 28)
        Me.Controls.Add(lblName)
        For Row = 0 To KeyRows.Length - 1
            For Col = 0 To KeyRows(Row).Length - 1
                AddKey(KeyRows(Row).Substring(Col, 1), 8 + Row * 16 + Col * 48, 44 + Row * 48, 44)
            Next
        Next
        AddKey("Shift", 8, 236, 92)
        AddKey("Space", 104, 236, 188)
        AddKey("Back", 296, 236, 92)
        AddKey("Enter", 392, 236, 100)
        AddKey("Close", 496, 236, 96)
        Me.ClientSize = New System.Drawing.Size(600, 288)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.Text = "KeyBoard"
    End Sub

    Private Sub AddKey(ByVal KeyText As String, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer)
        Dim Key As New KeyButton
        Key.Text = KeyText
        Key.Location = New System.Drawing.Point(X, Y)
        Key.Size = New System.Drawing.Size(Width, 44)
        AddHandler Key.Click, AddressOf Key_Click
        Me.Controls.Add(Key)
    End Sub

    Private Sub Key_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim KeyText As String = CType(sender, Button).Text
        Dim Ctl As Control

        Select Case KeyText
            Case "Shift"
                mbShift = Not mbShift
                For Each Ctl In Me.Controls
                    If TypeOf Ctl Is KeyButton AndAlso Ctl.Text.Length = 1 Then
                        Ctl.Text = IIf(mbShift, Ctl.Text.ToUpper, Ctl.Text.ToLower)
                    End If
                Next
            Case "Space"
                lblName.Text &= " "
                TypeIntoProcess(" ")
            Case "Back"
                If lblName.Text.Length > 0 Then
                    lblName.Text = lblName.Text.Substring(0, lblName.Text.Length - 1)
                End If
                TypeIntoProcess("{BACKSPACE}")
            Case "Enter"
                If ProcID = 0 Then
                    Me.Close()
                Else
                    TypeIntoProcess("{ENTER}")
                    lblName.Text = ""
                End If
            Case "Close"
                Me.Close()
            Case Else
                lblName.Text &= KeyText
                ' Braces make SendKeys take its special characters literally.
                If "+^%~(){}[]".Contains(KeyText) Then KeyText = "{" & KeyText & "}"
                TypeIntoProcess(KeyText)
        End Select
    End Sub

    ''' <summary>
    ''' Brings the target process to the front, types the keys into it and takes the front back.
    ''' </summary>
    Private Sub TypeIntoProcess(ByVal Keys As String)
        If ProcID = 0 Then Exit Sub
        Try
            AppActivate(ProcID)
            SendKeys.SendWait(Keys)
            Me.Activate()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
