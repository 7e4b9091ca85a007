Partial Module PublicData

    ''' <summary>
    ''' The GUI's message box: a WinPopupMsg shown modal, with OK, OK and Cancel, or no button.
    ''' Returns the button pressed (MessageBoxResult.None if the window was closed otherwise).
    ''' </summary>
    Public Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As WinPopupMsg.MessageType = WinPopupMsg.MessageType.OK, Optional ByVal Title As Object = Nothing) As MessageBoxResult
        If Application.Current IsNot Nothing AndAlso Not Application.Current.Dispatcher.CheckAccess() Then
            Return CType(Application.Current.Dispatcher.Invoke(Function() MsgBox(Prompt, Buttons, Title)), MessageBoxResult)
        End If
        Dim win As New WinPopupMsg(CStr(Prompt), Buttons, If(Title Is Nothing, "", CStr(Title)))
        win.Topmost = True
        win.ShowDialog()
        Return win.Result
    End Function

    ''' <summary>
    ''' The same box for callers that pass VB MsgBoxStyle flags: OkCancel gives OK and Cancel,
    ''' anything else OK.
    ''' </summary>
    Public Function MsgBox(ByVal Prompt As Object, ByVal Buttons As Integer, Optional ByVal Title As Object = Nothing) As MessageBoxResult
        If (Buttons And 7) = MsgBoxStyle.OkCancel Then
            Return MsgBox(Prompt, WinPopupMsg.MessageType.OKCancel, Title)
        End If
        Return MsgBox(Prompt, WinPopupMsg.MessageType.OK, Title)
    End Function

    ''' <summary>
    ''' True when the grid's ScrollViewer shows its vertical scroll bar.
    ''' </summary>
    Public Function HasVerticalScroll(ByVal grid As DependencyObject) As Boolean
        Dim sv As ScrollViewer = FindScrollViewer(grid)
        Return sv IsNot Nothing AndAlso sv.ComputedVerticalScrollBarVisibility = Visibility.Visible
    End Function

    Private Function FindScrollViewer(ByVal element As DependencyObject) As ScrollViewer
        If TypeOf element Is ScrollViewer Then Return CType(element, ScrollViewer)
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(element) - 1
            Dim sv As ScrollViewer = FindScrollViewer(VisualTreeHelper.GetChild(element, i))
            If sv IsNot Nothing Then Return sv
        Next
        Return Nothing
    End Function

End Module
