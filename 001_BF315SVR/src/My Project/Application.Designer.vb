Namespace My
    ' The start: the WindowsForms application model runs the hidden frmMain, whose constructor
    ' does the whole start-up.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New Global.BF315SVR.QUAVOVEXController.frmMain()
            ' frmMain closes itself in its constructor when another copy of the server runs
            If Me.MainForm.IsDisposed Then End
        End Sub
    End Class
End Namespace
