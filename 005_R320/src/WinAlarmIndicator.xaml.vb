' Shows an alarm message and acknowledges it on the unit when the user presses the acknowledge
' button. The number given to the constructor picks the target. Values 0 to 31 index a loop in the
' unit's Loops, while 40 and 41 choose the level 2 and level 3 acknowledge flags. Any other number
' just returns True.
Imports System.Windows
Imports System.Windows.Controls

Public Class WinAlarmIndicator
    Private alrMsg As String
    Private lpNumber As Integer
    Private BF315Unit As clsBF315Unit

    Public Property AlarmMsg() As String
        Get
            Return alrMsg
        End Get
        Set(ByVal value As String)
            alrMsg = value
            ' Setting AlarmMsg also pushes the text straight into the label, so it can be set
            ' after construction.
            Me.lblAlarmMsg.Content = alrMsg
        End Set
    End Property
    Private Sub btnAck_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAck.Click
        Try
            ' DialogResult is set before the flag write, so it is True even if the write below
            ' throws and is logged.
            Me.DialogResult = True
            If lpNumber < 32 Then
                Me.BF315Unit.Loops(lpNumber).AckAlarm = True
            ElseIf lpNumber = 40 Then
                Me.BF315Unit.Level2AckAlarm = True
            ElseIf lpNumber = 41 Then
                Me.BF315Unit.Level3AckAlarm = True
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                                "Method- " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    Public Sub New(ByVal unit As clsBF315Unit, ByVal lpNum As Integer)
        InitializeComponent()
        ' The window is pinned near the top-left screen corner, 30 pixels down.
        Me.Top = 30
        Me.Left = 0

        Me.lpNumber = lpNum
        Me.BF315Unit = unit

    End Sub
End Class
