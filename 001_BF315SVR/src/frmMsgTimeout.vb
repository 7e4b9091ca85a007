Public Class frmMsgTimeout
    Private sMsg As String
    Private iTime As Integer

    ' Expose dialog's configurable elements
    Public Property Message() As String
        Get
            Message = Me.sMsg
        End Get
        Set(ByVal Value As String)
            ' Message will be sent immediately to label control
            Me.sMsg = Value
            ' Setting Message before showing the form is enough to display it.
            Me.lblMsg.Text = Me.sMsg
        End Set
    End Property

    Private Sub frmMsgTimeout_Load _
    (ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load
        ' Set-up timer ready for use
        Me.iTime = 20
        ' Interval is in milliseconds, so each tick takes one second off the count.
        Me.Timer1.Interval = 1000
        Me.Timer1.Enabled = True        ' start the timer
    End Sub

    Private Sub frmMsgTimeout_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        ' Restart the count each time the form is shown again, and stop it while hidden
        If Me.Visible Then Me.iTime = 20
        Me.Timer1.Enabled = Me.Visible
    End Sub

    ''' <summary>
    ''' Ticks 1 to 19 count the label down from 19 to 1, and tick 20 hides the form, so it goes
    ''' after about twenty seconds.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Count down, updating label
        ' When it reaches one, hide the form
        If (Me.iTime > 1) Then
            Me.iTime -= 1
            Me.lblTime.Text = "System will continue automatically in " _
                + CStr(Me.iTime) + " seconds."
        Else
            ' Hide the form as we don't want to close it
            Me.Hide()
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Hide the form as we don't want to close it
        Me.Hide()
    End Sub
End Class
