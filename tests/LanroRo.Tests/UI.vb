Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Drives LanroRo's forms inside the test process: each test body runs on its own STA thread, a click
''' raises the control's Click event, and a timer answers the dialogs that the click opens.
''' </summary>
Friend Module UI

    Public Sub RunUI(ByVal work As Action)
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    work()
                                Catch ex As Exception
                                    failure = ex
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        If Not t.Join(60000) Then Throw New TimeoutException("the UI thread did not finish")
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Public Function Find(ByVal frm As Control, ByVal name As String) As Control
        Return frm.Controls.Find(name, True)(0)
    End Function

    Public Function FindKey(ByVal frm As Form, ByVal text As String) As Control
        Return frm.Controls.Cast(Of Control)().First(Function(c) TypeOf c Is Button AndAlso c.Text = text)
    End Function

    ''' <summary>Raises Click as a mouse click does (also on hidden controls and keys that take no focus).</summary>
    Public Sub Click(ByVal ctl As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctl, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>Clicks the keys of the on-screen keyboard that type text (" " is Space, vbCr is Enter).</summary>
    Public Sub TypeKeys(ByVal kbd As Form, ByVal text As String)
        Dim shifted As Boolean = False
        For Each ch As Char In text
            If ch = " "c Then
                Click(FindKey(kbd, "Space"))
            ElseIf ch = vbCr Then
                Click(FindKey(kbd, "Enter"))
            Else
                If Char.IsLetter(ch) AndAlso Char.IsUpper(ch) <> shifted Then
                    Click(FindKey(kbd, "Shift"))
                    shifted = Not shifted
                End If
                Click(FindKey(kbd, ch.ToString()))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs work while every 100 ms the open dialogs are handled: message boxes are closed and their
    ''' texts returned, any other modal form goes to answer.
    ''' </summary>
    Public Function WithDialogs(ByVal work As Action, Optional ByVal answer As Action(Of Form) = Nothing) As List(Of String)
        Dim messages As New List(Of String)
        Dim busy As Boolean = False
        Dim tmr As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 If busy Then Exit Sub
                                 busy = True
                                 Try
                                     For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                         If f.GetType().Name = "MessageBoxForm" Then
                                             messages.Add(MessageText(f))
                                             f.Close()
                                         ElseIf f.Modal AndAlso answer IsNot Nothing Then
                                             answer(f)
                                         End If
                                     Next
                                 Finally
                                     busy = False
                                 End Try
                             End Sub
        tmr.Start()
        Try
            work()
            Application.DoEvents()
        Finally
            tmr.Stop()
            tmr.Dispose()
        End Try
        Return messages
    End Function

    Private Function MessageText(ByVal box As Form) As String
        Dim fld As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If fld Is Nothing Then Return box.Text
        Return CStr(fld.GetValue(box))
    End Function

    ''' <summary>Polls until cond holds or the seconds run out.</summary>
    Public Function WaitFor(ByVal cond As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until cond()
            If DateTime.Now > until Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function
End Module
