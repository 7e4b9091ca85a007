' Shows a BF315 unit's EFT value as hours and minutes and lets the user turn the unit's RunBatch
' flag on or off with Start and Stop toggle buttons. A DispatcherTimer created in the constructor
' calls Timer_Tick every 500 ms, from when the window loads until it closes. Each tick re-reads
' EFT and RunBatch from the unit and redraws the time and both buttons, so any button state set by
' a click is kept only while it matches RunBatch. The Settings panel partial class only declares
' two event delegate types.
Option Strict On
Option Explicit On

Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data.SqlClient
Imports QUAVOVEXProtocol
Imports WpfApp

Partial Public Class SettingsPanel
    Inherits System.Windows.Controls.UserControl

    Public Delegate Sub SecEvntEventHandler(ByVal type As String)
    Public Delegate Sub ChildEvntEventHandler(ByVal type As Short)

End Class

Public Class WinEFT
    Inherits Window

    Private dpTimer As DispatcherTimer
    ''' <summary>
    ''' Backing field for BF315Unit; every handler checks it for Nothing before touching the unit.
    ''' </summary>
    Private mo315Unit As clsBF315Unit
    Public Property BF315Unit As clsBF315Unit
        Get
            Return mo315Unit
        End Get
        Set(f As clsBF315Unit)
            mo315Unit = f
        End Set
    End Property

    Public Sub New(unit As clsBF315Unit)

        MyBase.New()
        Me.InitializeComponent()

        BF315Unit = unit
        lblEFTTime.Text = PublicData.LocRM.GetString("sEFTLong")

        dpTimer = New DispatcherTimer()
        dpTimer.Interval = TimeSpan.FromMilliseconds(500)
        ' The lambda adapts the parameterless Timer_Tick to the Tick event's sender/args
        ' signature.
        AddHandler dpTimer.Tick, Sub() Timer_Tick()

    End Sub

    Private Sub WinEFT_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Ticks once at once so the time and buttons are filled in without waiting the first
            ' 500 ms interval.
            Timer_Tick()
            dpTimer.Start()
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub WinEFT_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Stops the polling so Tick no longer reads the unit or updates controls after the window
        ' has closed.
        dpTimer.Stop()
    End Sub

    Private Sub btnStart_Click(sender As Object, e As RoutedEventArgs) Handles btnStart.Click
        Try
            If BF315Unit IsNot Nothing Then
                If BF315Unit.RunBatch = False Then
                    BF315Unit.RunBatch = True
                End If
            End If
            ' The Start button is drawn as on even when no unit is set; the next tick redraws both
            ' buttons from RunBatch.
            btnStart.IsChecked = True
            btnStart.Content = Me.FindResource("btnStartOn")
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub btnStop_Click(sender As Object, e As RoutedEventArgs) Handles btnStop.Click
        Try
            If BF315Unit IsNot Nothing Then
                If BF315Unit.RunBatch Then
                    ' Stopping a running batch needs OK in the confirmation popup. On Cancel the
                    ' unit is left running, and the next tick puts the buttons back as they were.
                    If PublicData.MsgBox(PublicData.LocRM.GetString("sEFTCnfm"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then
                        BF315Unit.RunBatch = False
                        btnStop.IsChecked = True
                        btnStop.Content = Me.FindResource("btnStopOn")
                    Else
                        Return
                    End If
                Else
                    btnStop.IsChecked = True
                    btnStop.Content = Me.FindResource("btnStopOn")
                End If
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub Timer_Tick()

        Try
            If Me.BF315Unit IsNot Nothing Then
                ' EFT is taken as hours and turned into whole seconds; CLng rounds to the nearest
                ' whole number. For example, EFT 2.5 gives 9000 s, so min = 150, hr = 2, min Mod
                ' 60 = 30, and the text shows "02:30".
                Dim time As Long = CLng(BF315Unit.EFT * 3600)
                Dim sec As Long = time Mod 60
                Dim min As Long = time \ 60
                Dim hr As Long = (min \ 60)
                min = min Mod 60

                ' "###00" pads hours to at least two digits and lets them grow past 99.
                txtEFTTime.Text = Format(hr, "###00") & ":" & Format(min, "00")

                If BF315Unit.RunBatch Then
                    btnStart.IsChecked = True
                    btnStart.Content = Me.FindResource("btnStartOn")
                    btnStop.IsChecked = False
                    btnStop.Content = Me.FindResource("btnStopOff")
                Else
                    btnStart.IsChecked = False
                    btnStart.Content = Me.FindResource("btnStartOff")
                    btnStop.IsChecked = True
                    btnStop.Content = Me.FindResource("btnStopOn")
                End If
            End If

        Catch ex As Exception
            ' Errors here show only the message, whatever debugMsg_Popup is set to, and are not
            ' written to the event log.
            PublicData.MsgBox(ex.Message)
        End Try

    End Sub

End Class
