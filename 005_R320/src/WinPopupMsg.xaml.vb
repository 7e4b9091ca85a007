' A WPF popup window that shows a message with optional OK and Cancel buttons and records which
' button closed it in Result. The parameterized constructor picks the buttons from a MessageType,
' stores the header and message text, and then either centers the window or places it at the given
' coordinates. While active, the window keeps itself topmost. When it loses focus while its owner
' is active, it may drop topmost status, depending on the owner's other owned windows.
Imports System.Windows
Imports System.Windows.Controls

Public Class WinPopupMsg
    Public Enum MessageType As Integer
        OK
        OKCancel
        None
    End Enum

    Private msHeader As String = "R320 Popup"
    Private msMsg As String = "Popup Message"
    ''' <summary>
    ''' Stays at its default (None) unless a button handler sets it, so closing the window any other
    ''' way leaves Result as None.
    ''' </summary>
    Private dlgResult As MessageBoxResult

    Public ReadOnly Property Result As MessageBoxResult
        Get
            Result = dlgResult
        End Get
    End Property

    Public Property Header As String
        Get
            Header = msHeader
        End Get
        Set(value As String)
            msHeader = value
        End Set
    End Property

    Public Property Message As String
        Get
            Message = msMsg
        End Get
        Set(value As String)
            msMsg = value
            txtPopup.Text = msMsg
            ' After the text changes, the window height is refitted to the content, so longer
            ' messages grow the window vertically.
            Me.SizeToContent = SizeToContent.Height
        End Set
    End Property

    Public Property OKButton As Boolean
        Get
            OKButton = btnOK.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            If value = True Then
                btnOK.Visibility = Visibility.Visible
            Else
                btnOK.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property


    Public Property CanButton As Boolean
        Get
            CanButton = btnCan.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            If value = True Then
                btnCan.Visibility = Visibility.Visible
            Else
                ' Hidden, unlike OK's Collapsed, keeps the Cancel button's layout space reserved
                ' even when it is not shown.
                btnCan.Visibility = Visibility.Hidden
            End If
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.btnOK.Visibility = Visibility.Collapsed
        Me.btnCan.Visibility = Visibility.Hidden

    End Sub

    Public Sub New(ByVal Msg As String, ByVal Type As MessageType,
                   Optional ByVal Msgheader As String = "",
                   Optional ByVal LeftPoint As Double = Nothing,
                   Optional ByVal TopPoint As Double = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.btnOK.Visibility = Visibility.Collapsed
        Me.btnCan.Visibility = Visibility.Hidden

        Select Case Type
            Case MessageType.OK
                Me.OKButton = True
            Case MessageType.OKCancel
                Me.OKButton = True
                Me.CanButton = True
            ' MessageType.None leaves both buttons invisible, so the window has to be closed by
            ' other means and Result stays None.
            Case Else

        End Select

        Me.Header = Msgheader
        Me.Message = Msg

        ' Nothing for a Double is 0, so centering happens only when both coordinates are 0. For
        ' example, (0, 200) places the window at Left 0, Top 200, while (0, 0) centers it.
        If LeftPoint = Nothing And TopPoint = Nothing Then
            Me.WindowStartupLocation = WindowStartupLocation.CenterScreen
        Else
            Me.Left = LeftPoint
            Me.Top = TopPoint
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        dlgResult = MessageBoxResult.OK
        Me.Close()
    End Sub

    Private Sub btnCan_Click(sender As Object, e As RoutedEventArgs) Handles btnCan.Click
        dlgResult = MessageBoxResult.Cancel
        Me.Close()
    End Sub

    Private Sub WinPopupMsg_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Try
            ' Any exception raised while setting Topmost is swallowed.
            Me.Topmost = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub WinPopupMsg_Deactivated(sender As Object, e As EventArgs) Handles Me.Deactivated
        Dim bIsWinOpen As Boolean

        Try
            If Not Me.Owner Is Nothing Then
                If Me.Owner.IsActive Then
                    bIsWinOpen = False
                    ' Topmost is cleared as soon as no active owned window has been seen so far in
                    ' the iteration.
                    For Each item As Window In Me.Owner.OwnedWindows
                        If item.IsActive Then
                            bIsWinOpen = True
                        End If
                        If bIsWinOpen = False Then
                            Me.Topmost = False
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub WinPopupMsg_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The height is refitted again once layout is loaded, covering text set before the window
        ' was shown.
        Me.SizeToContent = SizeToContent.Height
    End Sub
End Class
