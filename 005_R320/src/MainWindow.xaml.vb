' Main window of a client that watches and drives up to eight units, each a clsBF315Unit held in
' the shared ServerUnits dictionary and assigned a display group from 1 to 8. The window shows
' either a parallel page of four unit panels (groups 1-4 or 5-8, picked by ParallelViewGP1) or a
' single full-size view of the unit in miselUnit. The toolbar buttons decide which screen control
' fills each slot. Controls on screen are tracked in mdFrms by group number, with key 20 for the
' settings panel, while frmArry caches single-view controls until the view goes back to parallel.
' A one-second timer refreshes the clock, unit clients, panel locks, idle logoff and the run-time
' readout; a three-second timer reports connection changes, loop alarms and maintenance due times
' through modal popups, and button enabling follows the panel lock first and the privilege level
' second.
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Timers
Imports System.Globalization
Imports System.Reflection
Imports System.ComponentModel
Imports R320.clsBF315Unit
Imports R320.clsBF315Loop
Imports System.IO
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml

Public Class MainWindow
    ''' <summary>
    ''' Alias name of the unit last opened in single view; SingleView is the only code here that
    ''' writes it.
    ''' </summary>
    Dim moSelectedView As Object
    Dim miCurrentView As Int32 = -1
    ''' <summary>
    ''' Selected unit, or Nothing when none is selected. The toolbar buttons, the EFT readout,
    ''' all-stop and single view all act on it.
    ''' </summary>
    Dim miselUnit As clsBF315Unit
    ''' <summary>
    ''' Controls now placed on the grid. In parallel view they are keyed by group number 1 to 8, in
    ''' single view by the selected unit's group, and the settings panel uses key 20. ClearGrid
    ''' keeps these entries so the same instances can be shown again, while DisposeAllFrms discards
    ''' them.
    ''' </summary>
    Private mdFrms As Dictionary(Of Integer, UserControl)
    ''' <summary>
    ''' Cache of single-view controls for the selected unit, indexed 1 summary, 2 synoptic, 4 trend,
    ''' 8 alarms, 9 setup, 13 sparge gas and 14 overlay gas. ClearFrmArry empties it when the window
    ''' returns to parallel view.
    ''' </summary>
    Dim frmArry() As UserControl
    ''' <summary>
    ''' True while one unit fills the grid. Most helpers branch on it, so callers set it before
    ''' calling them.
    ''' </summary>
    Private mbSingleView As Boolean = False
    ''' <summary>
    ''' Screen whose toolbar button ShowButtonActive last turned on, so the next call knows which
    ''' button to switch off.
    ''' </summary>
    Private currButton As ScreenName
    ''' <summary>
    ''' One-second timer that drives Timer_Tick.
    ''' </summary>
    Dim dpTimer As DispatcherTimer
    ''' <summary>
    ''' Three-second timer that drives Check_Alarms.
    ''' </summary>
    Dim alrmTimer As DispatcherTimer
    ''' <summary>
    ''' True while WinEFTPopup is open; MainWindow_PreviewMouseDown uses it to close the popup on
    ''' the next press.
    ''' </summary>
    Dim EFTPopup As Boolean = False
    Dim WinEFTPopup As WinEFT
    Dim SrvAlrmCount As Integer
    ''' <summary>
    ''' Counts Timer_Tick calls up to 60, then stays at -1.
    ''' </summary>
    Dim startupDelay As Integer = 0
    ''' <summary>
    ''' Latest connection state per key, filled by ConnectionstatusChanged and drained by
    ''' Check_Alarms.
    ''' </summary>
    Dim connectionChanged As Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' Wait popups for the parallel and single-view rebuilds; ParallelView and SingleView close
    ''' them once the grid is built.
    ''' </summary>
    Dim PopupMsgParallel As WinPopupMsg
    Dim PopupMsgSingle As WinPopupMsg
    ''' <summary>
    ''' Created in the constructor; its DoWork handler only posts a wait popup to the UI thread.
    ''' </summary>
    Private ReadOnly ParallelWorker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Idle-logoff countdown popup, kept so Timer_Tick can update its text instead of opening a new
    ''' window each second.
    ''' </summary>
    Dim PopupSecurityMsg As WinPopupMsg
    ''' <summary>
    ''' All-stop permission set by the lock and privilege checks; it is combined with LoopOn to
    ''' enable btnAllStop.
    ''' </summary>
    Dim bAllStopFlag As Boolean = False
    ''' <summary>
    ''' Number of loop passes to skip before the Brooklyn maintenance checks in Check_Alarms start.
    ''' </summary>
    Dim mlDiagStartDelay As Integer = 15
    ''' <summary>
    ''' Set when the factory-reset marker file was found at start. It sends the first single-view
    ''' request to the setup screen.
    ''' </summary>
    Dim mbFactoryResetScreen As Boolean = False


    'Working - 08-12-2017
    Private Sub DelLoop_Event()
        ' Handler for a loop gauge's ChildEvnt, wired in DisplayGuage. It replaces the gauge with
        ' the selected unit's summary, reusing the cached summary in frmArry(1) when one exists.
        Try
            SingleView_DisplaySelected(ScreenName.Summary)
        Catch ex As Exception
            ' Every handler in this window catches errors the same way: a message box only when
            ' debugMsg_Popup is on (the constructor sets it False), and one line in the client
            ' event log naming the method.
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working 
    Private Sub btnSummary_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSummary.Click


        ' In parallel view the button changes only the selected unit's panel. For group 0 the unit
        ' has no display slot, so the button is unchecked and the user is asked to pick a unit;
        ' the range check below then skips everything else. With no selection the window simply
        ' rebuilds the parallel view.
        Try
            If mbSingleView = False Then  ' Parallel View
                If miselUnit IsNot Nothing Then
                    If miselUnit.GroupNumber = 0 Then
                        btnSummary.IsChecked = False
                        MsgBox(LocRM.GetString("sSelectUnit"))
                    End If
                    If miselUnit.GroupNumber > 0 And miselUnit.GroupNumber < 9 Then
                        ' If the settings panel is up (Config and ParallelView both checked) or
                        ' the group has no panel yet, the whole page must be rebuilt. The screen
                        ' is then recorded on the unit and ParallelView creates the control;
                        ' otherwise only this one slot is swapped.
                        If Not (btnConfig.IsChecked And btnParallelView.IsChecked) And mdFrms.ContainsKey(miselUnit.GroupNumber) = True Then
                            ' A panel that is already the requested type is left alone. A panel of
                            ' any other type is removed from both the grid and mdFrms before the
                            ' replacement goes in, because DisplayUCInGrid updates mdFrms but
                            ' never removes the old control from the grid.
                            If mdFrms.Item(miselUnit.GroupNumber).GetType Is GetType(LoopSummaryControl) = False Then
                                'Clear Form so we can get a new one
                                Me.myGrid.Children.Remove(mdFrms.Item(miselUnit.GroupNumber))
                                mdFrms.Remove(miselUnit.GroupNumber)

                                ' CurrentScreen must be set here, because any later ParallelView
                                ' rebuilds each slot from its unit's CurrentScreen and casts the
                                ' stored panel by it.
                                miselUnit.CurrentScreen = ScreenName.Summary
                                Dim MyGridUC = New LoopSummaryControl(miselUnit, mbSingleView)


                                MyGridUC.HasBorder = True
                                ' ChildEvnt lets a click inside this panel make its unit the
                                ' selection through ChildEvntHndlr.
                                AddHandler MyGridUC.ChildEvnt, AddressOf ChildEvntHndlr
                                DisplayUCInGrid(miselUnit.GroupNumber, MyGridUC)

                            End If
                        Else
                            miselUnit.CurrentScreen = ScreenName.Summary
                            ParallelView()
                        End If
                        ' Runs for any group from 1 to 8, so Summary shows as the active screen on
                        ' both the swap path and the rebuild path.
                        Call ShowButtonActive(ScreenName.Summary)
                    End If
                Else
                    btnSummary.IsChecked = False
                    mbSingleView = False
                    ParallelView()
                End If
            Else
                ' In single view the choice goes straight to SingleView_DisplaySelected, which
                ' replaces the full-size control.
                SingleView_DisplaySelected(ScreenName.Summary)
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working 
    Private Sub ShowButtonActive(ByVal sn As ScreenName)
        ' The previous button, remembered in currButton, is unchecked and given its Off image;
        ' then the requested button is checked and given its On image. ScreenName.None matches no
        ' case, so it only switches the previous button off. Images are resource keys:
        ' FindResource throws for a missing key, and the catch logs it and leaves currButton
        ' unchanged.
        Try
            Select Case currButton
                Case ScreenName.Summary
                    btnSummary.IsChecked = False
                    btnSummary.Content = FindResource("btnSummaryOff")
                Case ScreenName.Synoptic
                    btnSynoptic.IsChecked = False
                    btnSynoptic.Content = FindResource("btnSynopticOff")
                Case ScreenName.Trend
                    btnTrend.IsChecked = False
                    btnTrend.Content = FindResource("btnTrendOff")
                Case ScreenName.Calibration
                    btnCalibrate.IsChecked = False
                    btnCalibrate.Content = FindResource("btnCalibrateOff")
                Case ScreenName.Cascade
                    btnCascade.IsChecked = False
                    btnCascade.Content = FindResource("btnCascadeOff")
                Case ScreenName.Pump
                    btnPumps.IsChecked = False
                    btnPumps.Content = FindResource("btnPumpOff")
                Case ScreenName.Alarm
                    btnAlarms.IsChecked = False
                    btnAlarms.Content = FindResource("btnAlarmOff")
                Case ScreenName.ScaleUp

                    btnScaleup.IsChecked = False
                    btnScaleup.Content = FindResource("btnScaleUpOff")
                Case ScreenName.Setup
                    btnConfig.IsChecked = False
                    btnConfig.Content = FindResource("btnConfigOff")
                Case ScreenName.Login
                    btnLogin.IsChecked = False
                    btnLogin.Content = FindResource("btnLoginOff")
            End Select
            Select Case sn
                Case ScreenName.Summary
                    btnSummary.IsChecked = True
                    btnSummary.Content = FindResource("btnSummaryOn")
                Case ScreenName.Synoptic
                    btnSynoptic.IsChecked = True
                    btnSynoptic.Content = FindResource("btnSynopticOn")
                Case ScreenName.Trend
                    btnTrend.IsChecked = True
                    btnTrend.Content = FindResource("btnTrendOn")
                Case ScreenName.Calibration
                    btnCalibrate.IsChecked = True
                    btnCalibrate.Content = FindResource("btnCalibrateOn")
                Case ScreenName.Cascade
                    btnCascade.IsChecked = True
                    btnCascade.Content = FindResource("btnCascadeOn")
                Case ScreenName.Pump
                    btnPumps.IsChecked = True
                    btnPumps.Content = FindResource("btnPumpOn")
                Case ScreenName.Alarm
                    btnAlarms.IsChecked = True
                    btnAlarms.Content = FindResource("btnAlarmOn")
                Case ScreenName.ScaleUp

                    btnScaleup.IsChecked = True
                    btnScaleup.Content = FindResource("btnScaleUpOn")
                Case ScreenName.Setup
                    btnConfig.IsChecked = True
                    btnConfig.Content = FindResource("btnConfigOn")
                Case ScreenName.Login
                    btnLogin.IsChecked = True
                    btnLogin.Content = FindResource("btnLoginOn")

            End Select
            ' Zoom and ParallelView mirror mbSingleView. The Alt images mark the second page,
            ' which holds groups 5 to 8.
            If mbSingleView = True Then
                btnZoom.IsChecked = True
                btnZoom.Content = FindResource("btnZoomOn")
                btnParallelView.IsChecked = False
                If ParallelViewGP1 = True Then
                    btnParallelView.Content = FindResource("btnParallelViewOff")
                Else
                    btnParallelView.Content = FindResource("btnParallelViewAltOff")
                End If
            Else
                btnZoom.IsChecked = False
                btnZoom.Content = FindResource("btnZoomOff")
                btnParallelView.IsChecked = True
                If ParallelViewGP1 = True Then
                    btnParallelView.Content = FindResource("btnParallelViewOn")
                Else
                    btnParallelView.Content = FindResource("btnParallelViewAltOn")
                End If
                ' The cascade, calibration, alarms and scale-up screens open only in single view,
                ' so these buttons are disabled whenever the parallel page is marked.
                ' CheckOITLOcked and CheckPrevildge also keep cascade, calibration and alarms off
                ' there, but CheckPrevildge turns scale-up back on.
                btnCascade.IsEnabled = False
                btnCalibrate.IsEnabled = False
                btnAlarms.IsEnabled = False
                btnScaleUp.IsEnabled = False
            End If
            Call Highlight_ActiveUnit()
            ' Recorded last, so the next call switches this button off.
            currButton = sn

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub Highlight_ActiveUnit()
        ' All four slot markers are reset, then, in parallel view only, the slot holding the
        ' selected unit is coloured. Slot n shows group n on page one and group n+4 on page two.
        ' For example, group 6 lights slot 2 only while ParallelViewGP1 is False, and nothing is
        ' lit when the selected group is not on the visible page. Single view leaves every marker
        ' plain.
        Try

            recUnit1.Fill = System.Windows.Media.Brushes.Transparent
            recUnit2.Fill = System.Windows.Media.Brushes.Transparent
            recUnit3.Fill = System.Windows.Media.Brushes.Transparent
            recUnit4.Fill = System.Windows.Media.Brushes.Transparent
            lblUnit1.Foreground = CType(FindResource("mAnthrazit"), System.Windows.Media.Brush)
            lblUnit2.Foreground = CType(FindResource("mAnthrazit"), System.Windows.Media.Brush)
            lblUnit3.Foreground = CType(FindResource("mAnthrazit"), System.Windows.Media.Brush)
            lblUnit4.Foreground = CType(FindResource("mAnthrazit"), System.Windows.Media.Brush)

            If mbSingleView = False Then
                If miselUnit IsNot Nothing Then
                    Select Case miselUnit.GroupNumber
                        Case 1, 5
                            If (miselUnit.GroupNumber = 1 And ParallelViewGP1 = True) Or (miselUnit.GroupNumber = 5 And ParallelViewGP1 = False) Then
                                recUnit1.Fill = CType(FindResource("mBlue"), System.Windows.Media.Brush)
                                lblUnit1.Foreground = CType(FindResource("mWhite"), System.Windows.Media.Brush)
                            End If
                        Case 2, 6
                            If (miselUnit.GroupNumber = 2 And ParallelViewGP1 = True) Or (miselUnit.GroupNumber = 6 And ParallelViewGP1 = False) Then
                                recUnit2.Fill = CType(FindResource("mBlue"), System.Windows.Media.Brush)
                                lblUnit2.Foreground = CType(FindResource("mWhite"), System.Windows.Media.Brush)
                            End If
                        Case 3, 7
                            If (miselUnit.GroupNumber = 3 And ParallelViewGP1 = True) Or (miselUnit.GroupNumber = 7 And ParallelViewGP1 = False) Then
                                recUnit3.Fill = CType(FindResource("mBlue"), System.Windows.Media.Brush)
                                lblUnit3.Foreground = CType(FindResource("mWhite"), System.Windows.Media.Brush)
                            End If
                        Case 4, 8

                            If (miselUnit.GroupNumber = 4 And ParallelViewGP1 = True) Or (miselUnit.GroupNumber = 8 And ParallelViewGP1 = False) Then
                                recUnit4.Fill = CType(FindResource("mBlue"), System.Windows.Media.Brush)
                                lblUnit4.Foreground = CType(FindResource("mWhite"), System.Windows.Media.Brush)
                            End If


                    End Select
                End If
            End If

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'working
    Private Sub btnSynoptic_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSynoptic.Click

        ' Same flow as the summary button, but for the synoptic screen. The new panel is built
        ' with single view False because this path only runs in parallel view.
        Try
            If mbSingleView = False Then  ' Parallel View
                If miselUnit IsNot Nothing Then
                    If miselUnit.GroupNumber = 0 Then
                        btnSynoptic.IsChecked = False
                        MsgBox(LocRM.GetString("sSelectUnit"))
                    End If
                    If miselUnit.GroupNumber > 0 And miselUnit.GroupNumber < 9 Then
                        If Not (btnConfig.IsChecked And btnParallelView.IsChecked) And mdFrms.ContainsKey(miselUnit.GroupNumber) = True Then
                            If mdFrms.Item(miselUnit.GroupNumber).GetType Is GetType(SynopticView) = False Then
                                'Clear Form so we can get a new one
                                Me.myGrid.Children.Remove(mdFrms.Item(miselUnit.GroupNumber))
                                mdFrms.Remove(miselUnit.GroupNumber)
                                miselUnit.CurrentScreen = ScreenName.Synoptic
                                Dim MyGridUC = New SynopticView(miselUnit, False)
                                MyGridUC.HasBorder = True
                                AddHandler MyGridUC.ChildEvnt, AddressOf ChildEvntHndlr
                                DisplayUCInGrid(miselUnit.GroupNumber, MyGridUC)
                            End If
                        Else
                            miselUnit.CurrentScreen = ScreenName.Synoptic
                            ParallelView()
                        End If
                        Call ShowButtonActive(ScreenName.Synoptic)
                    End If
                Else
                    btnSynoptic.IsChecked = False
                    mbSingleView = False
                    ParallelView()
                End If
            Else
                SingleView_DisplaySelected(ScreenName.Synoptic)
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub SetupUnits(s As Short)
        ' Handles ChildEvnt from the settings panel. A value from 1 to 8 names a group; if it is
        ' the selected unit's group, the selection is cleared. A value of 20 re-attaches
        ' ConnectedChanged to every unit; units already wired get a second handler, and
        ' ConnectionstatusChanged then just stores the same value twice. Any other value closes
        ' the settings panel and returns to the parallel page; if key 20 is absent, Item throws
        ' and the catch logs it at CRITICAL.
        Try
            If s > 0 And s < 9 Then
                If miselUnit IsNot Nothing Then
                    If miselUnit.GroupNumber = s Then
                        miselUnit = Nothing

                    End If
                End If
            ElseIf s = 20 Then 'System Config

                AssignUnitEvntHndlr()

            Else
                myGrid.Children.Remove(mdFrms.Item(20))
                mdFrms.Remove(20)
                ParallelView()
            End If

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub btnScaleUp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnScaleup.Click

        ' Scale-up, cascade, calibration and alarms act only in single view; in parallel view the
        ' click changes nothing.
        If mbSingleView = True Then
            SingleView_DisplaySelected(ScreenName.ScaleUp)
        End If
    End Sub

    'Working
    Private Sub btnConfig_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnConfig.Click

        ' In parallel view this opens the group-assignment settings panel across the whole grid.
        ' ClearGrid takes controls off the grid but keeps mdFrms, so an existing SettingsPanel at
        ' key 20 is simply shown again. Any other content at key 20 causes every entry to be
        ' dropped before a fresh panel is made. In single view the same button opens the selected
        ' unit's setup screen through SingleView_DisplaySelected.
        Try
            Call ShowButtonActive(ScreenName.Setup)
            If mbSingleView = False Then   'If parallel view 
                ClearGrid()

                lblViewName.Content = LocRM.GetString("sConfGroupView")


                Call ShowButtonActive(ScreenName.Setup)

                If mdFrms.ContainsKey(20) Then

                    If mdFrms(20).GetType Is GetType(SettingsPanel) Then
                        DisplayUCInGrid(0, mdFrms(20))
                        Exit Sub
                    End If
                    DisposeAllFrms()
                End If
                Dim GroupUC As New SettingsPanel
                ' SecEvnt runs CheckPrevildge, so button states are recomputed whenever the panel
                ' raises it.
                AddHandler GroupUC.ChildEvnt, AddressOf SetupUnits
                AddHandler GroupUC.SecEvnt, AddressOf CheckPrevildge
                mdFrms.Add(20, GroupUC)
                DisplayUCInGrid(0, GroupUC)
            Else  'Single View is true
                SingleView_DisplaySelected(ScreenName.Setup)

            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub SetupOITLocked()
        ' Keeps the shared OITLocked list in step with each connected unit's OITLocked flag and
        ' acts only on changes. The first time a unit reports locked, it is added, the status line
        ' shows the lock text, the buttons are restricted and the page is rebuilt. When a unit
        ' reports unlocked, it is removed; only when the list becomes empty are the status line
        ' cleared, the lock lifted, privileges re-applied and the page rebuilt. Disconnected units
        ' are skipped, so their entries stay in the list until they reconnect and report.
        Try
            For Each unitnum As Integer In ServerUnits.Keys
                If ServerUnits(unitnum).Connected = True Then
                    If ServerUnits(unitnum).OITLocked = True Then
                        If Not OITLocked.Contains(unitnum) Then
                            OITLocked.Add(unitnum)
                            lblStatus.Content = LocRM.GetString("sOITLock")
                            CheckOITLOcked(True)
                            ParallelView()

                        End If
                    Else
                        If OITLocked.Contains(unitnum) = True Then
                            OITLocked.Remove(unitnum)
                            If OITLocked.Count = 0 Then
                                lblStatus.Content = ""
                                CheckOITLOcked(False)
                                CheckPrevildge()
                                ParallelView()
                            End If

                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub Timer_Tick()
        ' Runs every second on the dispatcher thread. startupDelay counts ticks up to 60 and then
        ' parks at -1, where it stops counting.
        If startupDelay <> -1 Then
            startupDelay = startupDelay + 1
            If startupDelay = 60 Then
                startupDelay = -1
            End If
        End If
        ' The clock labels format with the thread culture set by LocalizeForm, so month names
        ' follow the chosen language.
        Me.lblCurrentDate.Content = Date.Now.ToString("d MMM yyyy")
        Me.lblCurrentTime.Content = Date.Now.ToString("HH:mm")

        ' Each connected unit is refreshed with this computer's name on every tick; disconnected
        ' units are not touched.
        For Each unitnum As Integer In ServerUnits.Keys
            If ServerUnits(unitnum).Connected = True Then
                ServerUnits(unitnum).RefreshClient(My.Computer.Name)
            End If
        Next
        Call SetupOITLocked()

        ' Idle logoff runs only when no unit has its panel locked, security is enabled and the
        ' logged-on level compares below SUNDRYPERSN. LogOffTimer counts seconds since the last
        ' mouse press or logon. With gLogOffTime 300, the countdown popup appears at 296 showing 4
        ' seconds left, counts down to 1 at 299 and closes at 300; logoff happens on the tick
        ' where the counter reaches 301.
        If OITLocked.Count = 0 Then
            If CurrentPrivilegeLevel < USERLEVELS.SUNDRYPERSN And gSecurityObj.Enabled = True Then
                If gLogOffTime > 0 Then
                    LogOffTimer = LogOffTimer + 1
                    If (gLogOffTime - LogOffTimer > 0) And (gLogOffTime - LogOffTimer < 5) Then
                        ' One popup is reused and its text updated each tick, rather than opening
                        ' a window every second.
                        If PopupSecurityMsg Is Nothing Then
                            PopupSecurityMsg = New WinPopupMsg()
                            PopupSecurityMsg.Header = ""
                            PopupSecurityMsg.Message = LocRM.GetString("Logofftime") & CType(gLogOffTime - LogOffTimer, String) & LocRM.GetString("Seconds")
                            PopupSecurityMsg.WindowStartupLocation = WindowStartupLocation.CenterScreen
                            PopupSecurityMsg.Show()
                            PopupSecurityMsg.BringIntoView()

                        Else
                            PopupSecurityMsg.Message = LocRM.GetString("Logofftime") & CType(gLogOffTime - LogOffTimer, String) & LocRM.GetString("Seconds")
                        End If
                    Else
                        If PopupSecurityMsg IsNot Nothing Then
                            PopupSecurityMsg.Close()
                            PopupSecurityMsg = Nothing
                        End If
                    End If


                    ' After logoff the counter restarts, button states drop to the no-user level,
                    ' and the page is rebuilt in parallel view, so a single-view session ends on
                    ' the overview.
                    If LogOffTimer > gLogOffTime Then
                        LogOffTimer = 0
                        If PopupSecurityMsg IsNot Nothing Then
                            PopupSecurityMsg.Close()
                            PopupSecurityMsg = Nothing
                        End If
                        LogOff()

                        Call CheckPrevildge()
                        ParallelView()

                    End If
                ElseIf gLogOffTime = 0 And PopupSecurityMsg IsNot Nothing Then
                    If PopupSecurityMsg IsNot Nothing Then
                        PopupSecurityMsg.Close()
                        PopupSecurityMsg = Nothing
                    End If
                End If
            Else
                If PopupSecurityMsg IsNot Nothing Then
                    PopupSecurityMsg.Close()
                    PopupSecurityMsg = Nothing
                End If

            End If
        End If

        ' All-stop needs both permission (bAllStopFlag, set by the lock and privilege checks) and
        ' at least one loop of the selected unit not in CM_OFF. The button therefore greys out
        ' once every loop is off.
        btnAllStop.IsEnabled = bAllStopFlag And LoopOn()

        Try
            If miselUnit IsNot Nothing Then
                Dim ts As Long
                Dim Minutes As Long
                Dim Hours As Long
                Dim Seconds As Long
                ' EFT is multiplied by 3600 to give whole seconds, then split with integer
                ' division. EFT 2.5 gives 9000 s, which is 150 minutes, 2 hours and 30 minutes,
                ' shown as 02:30. The ###00 format pads hours to at least two digits; only hours
                ' and minutes are displayed.
                ts = (miselUnit.EFT * 3600)


                Minutes = ts \ 60
                Seconds = ts Mod 60
                Hours = Minutes \ 60
                Minutes = Minutes Mod 60
                btnEFT.Content = LocRM.GetString("sEFT") & LocRM.GetString("sEFTFormat") & "  " & Format(Hours, "###00") & ":" & Format(Minutes, "00")
                ' The button appears pressed while the selected unit's RunBatch is True, and each
                ' tick overwrites any state the user set by hand.
                If miselUnit.RunBatch = True Then
                    btnEFT.IsChecked = True

                Else
                    btnEFT.IsChecked = False
                End If
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

        Call MaintTimerTick()

    End Sub

    'Working - 07-12-2017
    Private Sub Check_Alarms()

        ' Runs every three seconds. The first block reports connection changes collected by
        ' ConnectionstatusChanged: keys whose latest value is False go into a lost list and keys
        ' that are True into an established list, joined in enumeration order. For example,
        ' changes {2: False, 3: True, 5: False} give "Connection lost with Unit - 2, 5" and
        ' "Connection established with Unit - 3". Keys with no entry in ServerUnits are left out.
        Try
            If connectionChanged.Count > 0 Then
                Dim win As New WinPopupMsg
                win.Header = ""
                win.Topmost = True


                win.WindowStartupLocation = WindowStartupLocation.CenterScreen
                Dim list As String = ""
                Dim list1 As String = ""
                For Each unitnum As Integer In connectionChanged.Keys
                    If Not ServerUnits Is Nothing Then
                        If ServerUnits.ContainsKey(unitnum) Then
                            If connectionChanged(unitnum) = False Then
                                If list = "" Then
                                    list = unitnum
                                Else
                                    list = list & ", " & unitnum
                                End If
                            Else
                                If list1 = "" Then
                                    list1 = unitnum
                                Else
                                    list1 = list1 & ", " & unitnum
                                End If

                            End If
                        End If
                    End If
                Next
                If list <> "" Then
                    win.Message = "Connection lost with Unit - " & list
                    win.Show()
                    ' Each message stays up for five seconds by sleeping on the dispatcher thread,
                    ' so the window, both timers and all input wait during that time.
                    System.Threading.Thread.Sleep(5000)
                    win.Close()
                End If
                If list1 <> "" Then
                    ' A closed window cannot be shown again, so a second message gets a new one.
                    If list <> "" Then win = New WinPopupMsg With {.Header = "", .Topmost = True, .WindowStartupLocation = WindowStartupLocation.CenterScreen}
                    win.Message = "Connection established with Unit - " & list1
                    win.Show()
                    System.Threading.Thread.Sleep(5000)
                    win.Close()

                End If
                ' After any change the panels are discarded and recreated through ParallelView. In
                ' single view this happens only if the selected unit's group number is among the
                ' changed keys, or if nothing is selected; in parallel view it happens always.
                If mbSingleView = True Then
                    If miselUnit IsNot Nothing Then
                        If connectionChanged.ContainsKey(miselUnit.GroupNumber) Then
                            Call DisposeAllFrms()
                            ParallelView()
                        End If
                    Else
                        Call DisposeAllFrms()
                        ParallelView()
                    End If
                ElseIf mbSingleView = False Then
                    Call DisposeAllFrms()
                    ParallelView()
                End If


            End If
            ' The queue is emptied on every pass, so each change is reported once with its latest
            ' value.
            connectionChanged.Clear()
        Catch ex As Exception
        End Try
        Try
            For Each unitnum As Integer In ServerUnits.Keys
                If ServerUnits(unitnum).Connected = True Then

                    ' All 32 loop slots are checked, so Loops must hold at least 32 entries. An
                    ' active alarm the unit has not acknowledged opens a modal indicator on every
                    ' pass until AckAlarm turns True. ShowDialog runs a nested dispatcher loop, so
                    ' the one-second timer keeps ticking while the popup is open.
                    For aLoop As Short = 0 To 31
                        If ServerUnits(unitnum).Loops(aLoop).AlarmStatus <> AlarmSource.AL_NONE And ServerUnits(unitnum).Loops(aLoop).AckAlarm = False Then

                            Dim Popup As New WinAlarmIndicator(ServerUnits(unitnum), aLoop)
                            ' The alarm text is looked up in the resources by the AlarmSource
                            ' member name, so each member needs a matching resource string.
                            Popup.AlarmMsg = LocRM.GetString(ServerUnits(unitnum).Loops(aLoop).AlarmStatus.ToString) & " " & ServerUnits(unitnum).UnitName.ToString & " : " & LocRM.GetString("sLoop") & " - " & ServerUnits(unitnum).Loops(aLoop).AliasName
                            Popup.WindowStartupLocation = WindowStartupLocation.Manual
                            Popup.ShowDialog()
                        End If

                        ' The maintenance checks below run only in the Brooklyn variant. They sit
                        ' inside the loop over aLoop, so they run once per loop index:
                        ' mlDiagStartDelay, starting at 15, is used up within the first unit's
                        ' first pass, and each DelayTmr counter drops by up to 32 per pass.
                        If Brooklyn = True Then


                            If mlDiagStartDelay > 0 Then
                                mlDiagStartDelay = mlDiagStartDelay - 1
                            Else

                                Dim intPMAlarmState As Int32 = 0
                                Dim unitRunTimeDate As Date = ServerUnits(unitnum).UnitRunTime

                                ' DelayTmr holds off the run-time check. While it is above zero it
                                ' is counted down, and nothing else in the pre-maintenance check
                                ' happens.
                                If ServerUnits(unitnum).DelayTmr > 0 Then
                                    ServerUnits(unitnum).DelayTmr -= 1
                                Else
                                    'Unit PM time and Unit Run Time
                                    Dim intUnitPMTime As Integer = ServerUnits(unitnum).UnitPMTime
                                    Dim Time1 As Integer

                                    ' DateDiff gives the seconds since UnitRunTime. A negative
                                    ' difference (a run time in the future) or one beyond Integer
                                    ' range throws OverflowException during the conversions; the
                                    ' run-time origin is then reset to now, and Time1 stays 0 for
                                    ' this pass.
                                    Try

                                        Time1 = Convert.ToUInt32(DateDiff(DateInterval.Second, unitRunTimeDate, Now))
                                    Catch ex As OverflowException
                                        If debugMsg_Popup = True Then MsgBox(ex.ToString)
                                        EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
                                        ServerUnits(unitnum).UnitRunTime = Now()
                                    End Try
                                    ' The warning threshold is a percentage of UnitPMTime.
                                    ' UnitPMTime 1000 with PreMaintWarnLevel 80 gives 800, so
                                    ' Time1 850 with DelayTmrAck 1 raises the warning, and Time1
                                    ' 1000 raises the due alarm.
                                    Dim Time1inper As Double = ServerUnits(unitnum).UnitPMTime * ServerUnits(unitnum).PreMaintWarnLevel / 100
                                    intPMAlarmState = ServerUnits(unitnum).PreMaintAlarmState
                                    ' State 3 (due) is set once Time1 reaches UnitPMTime, and
                                    ' state 2 (warning) between the threshold and UnitPMTime. The
                                    ' acknowledgement counters are read from the unit checked,
                                    ' whether or not it is selected. A value of 1 allows
                                    ' the warning popup, which moves it to 2. Any value below 3
                                    ' allows the due popup, which moves it to 3. Each popup
                                    ' therefore shows at most once until the counter is set back
                                    ' outside this method.
                                    If Time1 >= intUnitPMTime Then
                                        intPMAlarmState = 3
                                        ServerUnits(unitnum).PreMaintAlarmState = 3
                                        If ServerUnits(unitnum).EnablePMNotify = True And ServerUnits(unitnum).DelayTmrAck < 3 Then
                                            Dim Win As New WinAlarmIndicator(Nothing, 100)
                                            Win.AlarmMsg = LocRM.GetString("sPreMaintAlarm")
                                            Win.WindowStartupLocation = WindowStartupLocation.Manual
                                            Win.ShowDialog()
                                            ServerUnits(unitnum).DelayTmrAck = 3

                                        End If
                                    ElseIf Time1 >= Time1inper And Time1 < intUnitPMTime And ServerUnits(unitnum).DelayTmrAck = 1 Then
                                        ' This branch needs DelayTmrAck = 1 before it is even
                                        ' tested. With the counter at 0 or 2 and Time1 below
                                        ' UnitPMTime, neither branch runs and the stored
                                        ' PreMaintAlarmState is written back unchanged.
                                        intPMAlarmState = 2
                                        ServerUnits(unitnum).PreMaintAlarmState = 2
                                        If ServerUnits(unitnum).EnablePMNotify = True And ServerUnits(unitnum).DelayTmrAck = 1 Then
                                            Dim win As New WinAlarmIndicator(Nothing, 100)
                                            win.rectPopup.Fill = New SolidColorBrush(Windows.Media.Colors.Yellow)
                                            win.AlarmMsg = LocRM.GetString("sPreMaintWarn")
                                            win.WindowStartupLocation = WindowStartupLocation.Manual
                                            win.ShowDialog()
                                            ServerUnits(unitnum).DelayTmrAck = 2

                                        End If
                                    End If
                                    ServerUnits(unitnum).PreMaintAlarmState = intPMAlarmState
                                End If
                                ' The two loop-time checks compare loop 0's LoopOnTime1 and
                                ' LoopOnTime2 with the user limits UserPMTime1 and UserPMTime2,
                                ' using the same 2 = warning, 3 = due scheme with their own delay
                                ' and acknowledgement counters. The warning level comes from
                                ' Loops(aLoop).MaintWarnLevel, the loop at the current index; for
                                ' example, UserPMTime1 500 at 90 percent warns from 450.
                                If ServerUnits(unitnum).Loops(0).LoopOnTime1Enabled = True Then
                                    Dim Time1 As Double
                                    Dim Time11 As Integer
                                    Dim Time1inper As Double
                                    Time1 = Convert.ToSingle(ServerUnits(unitnum).Loops(0).LoopOnTime1)
                                    Time11 = ServerUnits(unitnum).UserPMTime1
                                    Time1inper = Time11 * (ServerUnits(unitnum).Loops(aLoop).MaintWarnLevel / 100)
                                    intPMAlarmState = ServerUnits(unitnum).Maint1AlarmState
                                    If ServerUnits(unitnum).DelayTmr1 > 0 Then
                                        ServerUnits(unitnum).DelayTmr1 -= 1
                                    Else
                                        If Time1 >= Time11 Then
                                            intPMAlarmState = 3
                                            If ServerUnits(unitnum).EnablePMNotify = True And ServerUnits(unitnum).DelayTmr1Ack < 3 Then
                                                Dim Win As New WinAlarmIndicator(Nothing, 100)
                                                Win.AlarmMsg = LocRM.GetString("sMainInt1Alarm")
                                                Win.WindowStartupLocation = WindowStartupLocation.Manual
                                                Win.ShowDialog()
                                                ServerUnits(unitnum).DelayTmr1Ack = 3
                                            End If
                                        ElseIf Time1 >= Time1inper And Time1 < Time11 Then
                                            ' Unlike the pre-maintenance check, this warning
                                            ' branch does not require the acknowledgement counter
                                            ' to be 1; the counter decides only whether the popup
                                            ' shows.
                                            intPMAlarmState = 2
                                            If ServerUnits(unitnum).EnablePMNotify = True And ServerUnits(unitnum).DelayTmr1Ack = 1 Then
                                                Dim win As New WinAlarmIndicator(Nothing, 100)
                                                win.rectPopup.Fill = New SolidColorBrush(Windows.Media.Colors.Yellow)
                                                win.AlarmMsg = LocRM.GetString("sMainInt1Warn")
                                                win.WindowStartupLocation = WindowStartupLocation.Manual
                                                win.ShowDialog()
                                                ServerUnits(unitnum).DelayTmr1Ack = 2

                                            End If

                                        End If
                                        ' The state is written back only after the delay has run
                                        ' out. While DelayTmr1 counts down, Maint1AlarmState keeps
                                        ' its old value.
                                        ServerUnits(unitnum).Maint1AlarmState = intPMAlarmState
                                    End If
                                End If
                                If ServerUnits(unitnum).Loops(0).LoopOnTime2Enabled = True Then

                                    Dim Time1 As Double
                                    Dim Time12 As Integer
                                    Dim Time1inper As Double
                                    Time1 = Convert.ToSingle(ServerUnits(unitnum).Loops(0).LoopOnTime2)
                                    Time12 = ServerUnits(unitnum).UserPMTime2
                                    Time1inper = Time12 * (ServerUnits(unitnum).Loops(aLoop).MaintWarnLevel / 100)
                                    intPMAlarmState = ServerUnits(unitnum).Maint2AlarmState
                                    If ServerUnits(unitnum).DelayTmr2 > 0 Then
                                        ServerUnits(unitnum).DelayTmr2 -= 1
                                    Else
                                        If Time1 >= Time12 Then
                                            intPMAlarmState = 3

                                            If ServerUnits(unitnum).EnablePMNotify = True And ServerUnits(unitnum).DelayTmr2Ack < 3 Then
                                                Dim Win As New WinAlarmIndicator(Nothing, 100)
                                                Win.AlarmMsg = LocRM.GetString("sMainInt2Alarm")
                                                Win.WindowStartupLocation = WindowStartupLocation.Manual
                                                Win.ShowDialog()
                                                ServerUnits(unitnum).DelayTmr2Ack = 3
                                            End If
                                        ElseIf Time1 >= Time1inper And Time1 < Time12 Then
                                            intPMAlarmState = 2

                                            If ServerUnits(unitnum).EnablePMNotify = True And ServerUnits(unitnum).DelayTmr2Ack = 1 Then
                                                Dim win As New WinAlarmIndicator(Nothing, 100)
                                                win.rectPopup.Fill = New SolidColorBrush(Windows.Media.Colors.Yellow)
                                                win.AlarmMsg = LocRM.GetString("sMainInt2Warn")
                                                win.WindowStartupLocation = WindowStartupLocation.Manual
                                                win.ShowDialog()
                                                ServerUnits(unitnum).DelayTmr2Ack = 2

                                            End If
                                        End If
                                        ServerUnits(unitnum).Maint2AlarmState = intPMAlarmState
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' When the unit's RequestStatus is False, unacknowledged level 2 and level 3
                    ' wetting alarms each open their own modal indicator, tagged with the matching
                    ' WetingAlarms value.
                    If ServerUnits(unitnum).RequestStatus = False Then
                        If ServerUnits(unitnum).Level2AckAlarm = False Then
                            Dim Popup As New WinAlarmIndicator(ServerUnits(unitnum), WetingAlarms.Lvl2WetAlarm)
                            Popup.AlarmMsg = ServerUnits(unitnum).UnitName.ToString & " : " & LocRM.GetString("lvl2Wet")
                            Popup.WindowStartupLocation = WindowStartupLocation.Manual
                            Popup.ShowDialog()
                        End If

                        If ServerUnits(unitnum).Level3AckAlarm = False Then
                            Dim Popup As New WinAlarmIndicator(ServerUnits(unitnum), WetingAlarms.Lvl3WetAlarm)
                            Popup.AlarmMsg = ServerUnits(unitnum).UnitName.ToString & " : " & LocRM.GetString("lvl3Wet")
                            Popup.WindowStartupLocation = WindowStartupLocation.Manual
                            Popup.ShowDialog()
                        End If


                    End If

                End If
            Next

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Public Sub LogOff()
        ' Does nothing when the security object is missing or disabled. Otherwise the security
        ' object logs off, the level drops to SUNDRYPERSN and the user name leaves the status
        ' line. Callers re-apply the button states afterwards with CheckPrevildge.
        If gSecurityObj IsNot Nothing Then
            If gSecurityObj.Enabled Then
                gSecurityObj.LogOff()
                CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN
                lblStatus.Content = ""
            End If
        End If
    End Sub

    'Test
    Public Shared Sub DisableWPFTabletSupport()
        ' Get a collection of the tablet devices for this window.  
        Dim devices As TabletDeviceCollection = Tablet.TabletDevices

        ' Nothing happens on a machine with no tablet devices. The calls go through reflection to
        ' non-public WPF members, so a framework without the StylusLogic property or the
        ' OnTabletRemoved method makes InvokeMember throw.
        If (devices.Count > 0) Then
            ' Get the Type of InputManager.
            Dim inputManagerType As Type = GetType(InputManager)

            ' Call the StylusLogic property on InputManager to get the
            ' StylusLogic object that is used by 
            ' the current thread.
            Dim stylusLogic As Object = inputManagerType.InvokeMember("StylusLogic", (BindingFlags.GetProperty Or (BindingFlags.Instance Or BindingFlags.NonPublic)), Nothing, InputManager.Current, Nothing)

            ' If the StylusLogic object is not null then we can remove the 
            ' tablets, which will disable tablet support for the current dispatcher/thread.    
            If stylusLogic IsNot Nothing Then
                Dim type As Type = stylusLogic.GetType()

                ' "Remove" each tablet device.                   
                While (devices.Count > 0)
                    ' Index 0 is removed on each pass; the loop ends only when TabletDevices
                    ' becomes empty.
                    type.InvokeMember("OnTabletRemoved", (BindingFlags.InvokeMethod Or (BindingFlags.Instance Or BindingFlags.NonPublic)), Nothing, stylusLogic, New Object() {CType(0, UInt32)})
                End While
            End If
        End If
    End Sub

    'Test
    Public Sub ConnectionstatusChanged(GroupNumber As Integer, value As Boolean)
        ' Handler for each unit's ConnectedChanged event. It only records the newest state per
        ' key, and Check_Alarms reports and clears the queue on its next tick. Several changes
        ' within three seconds are therefore reported once, with the final state.
        Try
            If connectionChanged.ContainsKey(GroupNumber) Then
                connectionChanged(GroupNumber) = value
            Else
                connectionChanged.Add(GroupNumber, value)
            End If
        Catch ex As Exception

        End Try
    End Sub

    'Working
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Stylus.SetIsPressAndHoldEnabled(Me, False)

        ' LocRM, OITLocked and the dictionaries are shared by the handlers and both timers, so
        ' they are created before anything that can raise events or show text.
        LocRM = New System.Resources.ResourceManager("R320.BF315Resources", GetType(MainWindow).Assembly)
        OITLocked = New List(Of Integer)
        ' ReDim Preserve on an unallocated array gives frmArry slots 0 to 16.
        ReDim Preserve frmArry(16)


        ServerName = New Dictionary(Of String, String)
        ServerUnits = New Dictionary(Of Integer, clsBF315Unit)

        connectionChanged = New Dictionary(Of Integer, Boolean)
        mdFrms = New Dictionary(Of Integer, UserControl)
        ' An SBC Type registry value of DevDebug sends files to drive C; any other value, or none,
        ' uses drive D.
        If GetSBCType() = "DevDebug" Then
            WRITEDRIVE = "C:\"
        Else
            WRITEDRIVE = "D:\"
        End If


        ' The factory-reset marker file is used once. Its presence makes the first single-view
        ' request open the setup screen, and deleting it keeps later starts normal.
        Dim file As String = WRITEDRIVE & "Active\FactoryReset.txt"
        If IO.File.Exists(file) = True Then
            mbFactoryResetScreen = True
            IO.File.Delete(file)
        End If


        'Bio Vessel validation
        If IO.File.Exists(WRITEDRIVE & "Active\" & CustVesselFileName) = True Then
            'Creates BioBlu50c 20SLPM Tank
            BioBlu50c20SLPM = True
        End If
        ' The variant switch is on with a "Brooklyn=1" line in Active\R320.ini, read before LocalizeForm.
        Brooklyn = MainIni.Brooklyn

        ' The logger must exist before the XML load below, whose catch blocks write to it.
        EvLogger = New clsQUAVOVEXEventLogger((WRITEDRIVE & "Active\ClientEventLog.log"), "R320Client - Version - " & ClientVersion & " -")
        EvLogger.FilterLevel = clsQUAVOVEXEventLogger.LogType.CRITICAL
        debugMsg_Popup = False
        EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method name - " & MethodBase.GetCurrentMethod.Name)
        ' Outside DevDebug the constructor waits ten seconds before loading units, which also
        ' delays the window's first display.
        If GetSBCType() <> "DevDebug" Then
            Thread.Sleep(10000)
        End If

        Dim ClientFileName As String = WRITEDRIVE & "Active\ClientConfig.xml"
        If IO.File.Exists(ClientFileName) = True Then
            Try
                Dim ClientDoc As New System.Xml.XmlDocument()
                ' With no resolver set, the document loader does not fetch external DTDs or
                ' entities.
                ClientDoc.XmlResolver = Nothing
                ClientDoc.Load(ClientFileName)

                Dim UnitList As System.Xml.XmlNodeList
                Dim Units As System.Xml.XmlNode

                ' Each Unit element gives its dictionary key in the id attribute and its fields by
                ' child position: 0 unit name, 1 alias, 2 MAC address, 3 the name passed to the
                ' unit constructor, 4 group number. Reordering the child elements changes which
                ' field gets which value.
                UnitList = ClientDoc.SelectNodes("/Unit_Table/Unit")
                For Each Units In UnitList
                    ' Errors are caught per unit. A malformed entry, or a repeated id
                    ' (Dictionary.Add throws on a duplicate key), skips that unit while the rest
                    ' still load.
                    Try
                        Dim datasource As Integer = Units.Attributes.GetNamedItem("id").Value
                        Dim iName As String = Units.ChildNodes.Item(3).InnerText
                        Dim unit As New clsBF315Unit(iName, "Quavovex.BF315.1")
                        unit.UnitName = Units.ChildNodes.Item(0).InnerText
                        unit.AliasName = Units.ChildNodes.Item(1).InnerText
                        unit.MacAddress = Units.ChildNodes.Item(2).InnerText
                        unit.GroupNumber = Units.ChildNodes.Item(4).InnerText
                        ServerUnits.Add(datasource, unit)
                        ' UnitNum is set only for units connected at load time; ChildEvntHndlr
                        ' matches clicked panels to units by UnitNum.
                        If ServerUnits(datasource).Connected = True Then
                            ServerUnits(datasource).UnitNum = datasource
                        End If
                    Catch ex As Exception
                        If debugMsg_Popup = True Then MsgBox(ex.ToString)
                        EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
                    End Try
                Next

                ' Key 1, if it is connected, becomes the initial selection.
                If ServerUnits.Count > 0 And ServerUnits.ContainsKey(1) Then
                    If ServerUnits(1).Connected Then
                        miselUnit = ServerUnits(1)

                    End If
                End If

            Catch ex As Exception
                ' If the file cannot be read, it is replaced by an empty Unit_Table document, so
                ' the next start finds a valid file with no units. This run keeps whatever units
                ' were added before the failure.
                MsgBox(ex.ToString, WinPopupMsg.MessageType.OK, Nothing)
                MsgBox("Cannot open Client Config file, defaulting to new.", WinPopupMsg.MessageType.OK, Nothing)

                'Error with config file, delete it and create new
                IO.File.Delete(ClientFileName)


                Dim xmlsettings As Xml.XmlWriterSettings
                xmlsettings = New Xml.XmlWriterSettings
                xmlsettings.Indent = True
                Using newWriter As Xml.XmlWriter = Xml.XmlWriter.Create(ClientFileName, xmlsettings)
                    newWriter.WriteStartDocument()
                    newWriter.WriteStartElement("Unit_Table")
                    newWriter.WriteEndElement()
                    newWriter.WriteEndDocument()
                End Using
            End Try
        Else
            'No Client Config file, first time running on this BF315

            If AddThisComputer() = True Then
                ' On first run, when AddThisComputer returns True, the local machine becomes unit
                ' 1 in group 1. The unit is stored, and SaveDisplayAssgn writes the assignment,
                ' only if it connects.
                Dim unit As clsBF315Unit
                unit = New clsBF315Unit(My.Computer.Name, "Quavovex.BF315.1")
                If unit.Connected Then
                    unit.UnitName = "Unit 1"
                    unit.AliasName = My.Computer.Name
                    unit.MacAddress = ""
                    unit.GroupNumber = 1
                    ServerUnits.Add(1, unit)
                    Call SaveDisplayAssgn()
                End If
            End If

        End If


        'BackgroundWorker for creating Parallel views
        ParallelWorker = New System.ComponentModel.BackgroundWorker()
        ' The worker's DoWork posts the wait popup to the UI thread; its completion and progress
        ' handlers are empty.
        ParallelWorker.WorkerSupportsCancellation = True
        ParallelWorker.WorkerReportsProgress = True
        'Create event handlers for the BackgroundWorker
        AddHandler ParallelWorker.DoWork, AddressOf ParallelWorker_DoWork
        AddHandler ParallelWorker.RunWorkerCompleted, AddressOf ParallelWorker_RunWorkerCompleted
        AddHandler ParallelWorker.ProgressChanged, AddressOf ParallelWorker_ProgressChanged
        'Create a Timer to update display from setup collections

        dpTimer = New DispatcherTimer()
        ' Both timers are DispatcherTimers, so their ticks run on the UI thread and can touch
        ' controls directly.
        dpTimer.Interval = TimeSpan.FromMilliseconds(1000)
        AddHandler dpTimer.Tick, AddressOf Timer_Tick
        dpTimer.Start()


        'Alam timer
        alrmTimer = New DispatcherTimer()
        alrmTimer.Interval = TimeSpan.FromMilliseconds(3000)
        AddHandler alrmTimer.Tick, AddressOf Check_Alarms
        alrmTimer.Start()

        ' Wired last, after the unit dictionary is filled; SetupUnits(20) runs this again to wire
        ' the units present at that time.
        Call AssignUnitEvntHndlr()

    End Sub

    'Working
    Private Sub AssignUnitEvntHndlr()
        Try
            For Each unitnum As Integer In ServerUnits.Keys
                AddHandler ServerUnits(unitnum).ConnectedChanged, AddressOf ConnectionstatusChanged
            Next
        Catch ex As Exception

        End Try
    End Sub

    'Working
    Public Function GetSBCType() As String

        ' Reads the SBC Type value under the current user's SBC key. A missing key, a missing
        ' value or any registry error yields an empty string.
        Try
            Dim posKey As Microsoft.Win32.RegistryKey = Nothing
            Dim lCommPort As String = ""
            posKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\DorvoRia\CGBLU\SBC", False)

            If posKey IsNot Nothing Then

                Return posKey.GetValue("SBC Type", "")

            Else
                Return ""
            End If

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
            Return ""
        End Try

    End Function

    'Working
    Private Sub btnTrend_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTrend.Click
        ' Same flow as the summary button, but for the trend screen.
        Try
            If mbSingleView = False Then  ' Parallel View
                If miselUnit IsNot Nothing Or mdFrms.ContainsKey(20) = False Then
                    If miselUnit.GroupNumber = 0 Then
                        btnTrend.IsChecked = False
                        MsgBox(LocRM.GetString("sSelectUnit"))
                    End If
                    If miselUnit.GroupNumber > 0 And miselUnit.GroupNumber < 9 Then
                        If Not (btnConfig.IsChecked And btnParallelView.IsChecked) And mdFrms.ContainsKey(miselUnit.GroupNumber) = True Then
                            If mdFrms.Item(miselUnit.GroupNumber).GetType Is GetType(TrendView) = False Then
                                'Clear Form so we can get a new one
                                Me.myGrid.Children.Remove(mdFrms.Item(miselUnit.GroupNumber))
                                mdFrms.Remove(miselUnit.GroupNumber)
                                miselUnit.CurrentScreen = ScreenName.Trend
                                Dim MyGridUC = New TrendView(miselUnit, mbSingleView)
                                MyGridUC.HasBorder = True
                                AddHandler MyGridUC.ChildEvnt, AddressOf ChildEvntHndlr
                                DisplayUCInGrid(miselUnit.GroupNumber, MyGridUC)
                            End If
                        Else
                            miselUnit.CurrentScreen = ScreenName.Trend
                            ParallelView()
                        End If
                        Call ShowButtonActive(ScreenName.Trend)
                    End If
                Else
                    btnTrend.IsChecked = False
                    mbSingleView = False
                    ParallelView()
                End If
            Else
                SingleView_DisplaySelected(ScreenName.Trend)
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' CloseClient ends the process with End, so nothing after this handler in the closing
        ' sequence runs.
        Call CloseClient()
    End Sub

    'Working
    Private Sub CloseGuage(unit As clsBF315Unit, objLoop As clsBF315Loop, type As String)
        If type = "Close Gauge" Then
            Return

        End If


    End Sub

    'Working - 07-12-2017
    Private Sub DisplayGuage(unit As clsBF315Unit, LpNum As clsBF315Loop.LoopNumber)
        ' Raised through GaugeEvnt by the single-view summary, synoptic, trend and pump controls
        ' to open one loop full-size. The grid is cleared and the group's entry dropped first.
        ' ShowButtonActive(None) switches off the current toolbar button, because a gauge has no
        ' toolbar button.
        Try
            ClearGrid()

            Call DisposeOneFrm(unit.GroupNumber)
            Call ShowButtonActive(ScreenName.None)
            Dim uc As UserControl

            ' These range tests rely on the order of the LoopNumber values. GASFLOW through
            ' GASFLOW4 share the sparge gas panel, OVLYFLOW through OVLYGAS4 the overlay
            ' panel, and PUMP1 to PUMP6 the pump gauge.
            If LpNum >= clsBF315Loop.LoopNumber.GASFLOW And LpNum <= clsBF315Loop.LoopNumber.GASFLOW4 Then ' GAS FLOW

                ' The gas panels are cached in frmArry 13 and 14, which SingleView also pre-fills.
                ' The sparge and overlay panels therefore survive repeated gauge visits until
                ' ClearFrmArry.
                If frmArry(13) Is Nothing Then
                    uc = New GasMixPanel(unit, False)
                    frmArry(13) = uc
                Else
                    uc = frmArry(13)
                End If
                lblViewName.Content = unit.UnitName & " - " & LocRM.GetString("sDispGasSpargehdr")

            ElseIf LpNum >= clsBF315Loop.LoopNumber.OVLYFLOW And LpNum <= clsBF315Loop.LoopNumber.OVLYGAS4 Then


                If frmArry(14) Is Nothing Then
                    uc = New GasMixPanel(unit, True)
                    frmArry(14) = uc
                Else
                    uc = frmArry(14)
                End If
                lblViewName.Content = unit.UnitName & " - " & LocRM.GetString("sDispGasOverlayhdr")

            ElseIf LpNum >= clsBF315Loop.LoopNumber.PUMP1 And LpNum <= clsBF315Loop.LoopNumber.PUMP6 Then


                ' Pump and loop gauges are built new for each visit and carry the chosen loop
                ' number.
                uc = New UCPumpGauge(unit, LpNum)
                lblViewName.Content = unit.UnitName & " - " & unit.Loops(LpNum).AliasName


            Else
                uc = New UCLoopGauge(unit, LpNum)
                ' Only the loop gauge has a way back: its ChildEvnt returns to the summary through
                ' DelLoop_Event.
                AddHandler CType(uc, UCLoopGauge).ChildEvnt, AddressOf DelLoop_Event
                lblViewName.Content = unit.UnitName & " - " & unit.Loops(LpNum).AliasName

            End If

            ' The gauge takes the group's slot in mdFrms, so the next ClearGrid removes it from
            ' the grid.
            If mdFrms.ContainsKey(unit.GroupNumber) = False Then
                mdFrms.Add(unit.GroupNumber, uc)
            Else
                mdFrms.Remove(unit.GroupNumber)
                mdFrms.Add(unit.GroupNumber, uc)
            End If
            ' Group 0 with single view on places the control across the whole grid.
            DisplayUCInGrid(0, uc)

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'working
    Private Sub CloseClient()

        ' Every panel is removed from the grid, then End stops the process at once.
        DisposeAllFrms()
        End
    End Sub

    'Working
    Private Sub DisposeAllFrms()
        ' Unlike ClearGrid, this also empties mdFrms, so later views must build new controls. The
        ' slot labels go back to the first page's unit names.
        For Each val As KeyValuePair(Of Integer, UserControl) In mdFrms
            Me.myGrid.Children.Remove(val.Value)
        Next
        lblUnit1.Content = LocRM.GetString("sUnit1")
        lblUnit2.Content = LocRM.GetString("sUnit2")
        lblUnit3.Content = LocRM.GetString("sUnit3")
        lblUnit4.Content = LocRM.GetString("sUnit4")
        mdFrms.Clear()
    End Sub

    'Working
    Private Sub ClearGrid()
        Try
            ' Removes the controls from the grid but keeps mdFrms, so ParallelView and
            ' btnConfig_Click can put the same instances back. Errors are discarded.
            For Each val As KeyValuePair(Of Integer, UserControl) In mdFrms
                Me.myGrid.Children.Remove(val.Value)
            Next

            lblUnit1.Content = LocRM.GetString("sUnit1")
            lblUnit2.Content = LocRM.GetString("sUnit2")
            lblUnit3.Content = LocRM.GetString("sUnit3")
            lblUnit4.Content = LocRM.GetString("sUnit4")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes every panel except the one for ExceptGrpNumber. The keys are copied to a list first,
    ''' because removing entries while enumerating the dictionary throws InvalidOperationException.
    ''' </summary>
    Private Sub DisposeAllFrms(ExceptGrpNumber As Integer)
        Dim intList As New List(Of Integer)
        For Each val As KeyValuePair(Of Integer, UserControl) In mdFrms


            intList.Add(val.Key)
        Next
        For Each key As Integer In intList
            If key <> ExceptGrpNumber Then
                Me.myGrid.Children.Remove(mdFrms.Item(key))
                mdFrms.Remove(key)
            End If
        Next


    End Sub
    ''' <summary>
    ''' Forgets the group's control without taking it off the grid. Callers run ClearGrid first, so
    ''' the removed control is not left on screen.
    ''' </summary>
    Private Sub DisposeOneFrm(GrpNum As Integer)
        If mdFrms.ContainsKey(GrpNum) Then
            mdFrms.Remove(GrpNum)
        End If
    End Sub

    'Working
    Private Sub LocalizeForm()
        Dim myCultureInfo As System.Globalization.CultureInfo
        ' Maps the language setting to a culture; unknown values fall back to English. Chinese
        ' uses the Traditional script name zh-Hant.
        Select Case MainIni.Language
            Case LanguageSelection.English
                myCultureInfo = CultureInfo.CreateSpecificCulture("en")
            Case LanguageSelection.German
                myCultureInfo = CultureInfo.CreateSpecificCulture("de")
            Case LanguageSelection.French
                myCultureInfo = CultureInfo.CreateSpecificCulture("fr")
            Case LanguageSelection.Spanish
                myCultureInfo = CultureInfo.CreateSpecificCulture("es")
            Case LanguageSelection.Italian
                myCultureInfo = CultureInfo.CreateSpecificCulture("it")
            Case LanguageSelection.Chinese
                myCultureInfo = CultureInfo.CreateSpecificCulture("zh-Hant")
            Case Else
                myCultureInfo = CultureInfo.CreateSpecificCulture("en")
        End Select

        ' Both cultures are set: LocRM.GetString picks resources by CurrentUICulture, and date
        ' text follows CurrentCulture.
        System.Threading.Thread.CurrentThread.CurrentCulture = myCultureInfo
        System.Threading.Thread.CurrentThread.CurrentUICulture = myCultureInfo



        lblViewName.Content = LocRM.GetString("sWelcome")
        lblProductName.Content = LocRM.GetString("sProductName")

        mnuLogon.Header = LocRM.GetString("LOGON")
        mnuLogOff.Header = LocRM.GetString("LOGOFF")
        mnuChgPwd.Header = LocRM.GetString("CHNGPSWD")
        btnAllStop.Content = LocRM.GetString("sAllStop")

        ' All-stop and scale-up appear only in the Brooklyn variant. Hidden keeps their layout
        ' space in the toolbar.
        If Brooklyn = True Then

            btnAllStop.Visibility = Windows.Visibility.Visible
            btnScaleup.Visibility = Windows.Visibility.Visible
        Else
            btnAllStop.Visibility = Windows.Visibility.Hidden
            btnScaleup.Visibility = Windows.Visibility.Hidden

        End If
    End Sub

    'Working - 09-12-2017
    Private Sub ChildEvntHndlr(ByVal unit As clsBF315Unit)

        ' Runs when a parallel panel reports a click. The reporting unit, matched by UnitNum,
        ' becomes the selection and its panel gets a border, while every other connected unit's
        ' panel loses its border. Each panel is cast by its unit's CurrentScreen, so the control
        ' stored in mdFrms must match that screen; a mismatch throws InvalidCastException, the
        ' catch logs it, and the remaining units keep their old borders.
        Try


            mbSingleView = False  'Switch to chile event

            For Each unitnum As Integer In ServerUnits.Keys
                If ServerUnits(unitnum).Connected = True Then
                    If mdFrms.ContainsKey(ServerUnits(unitnum).GroupNumber) = True Then
                        If unitnum = unit.UnitNum Then
                            miselUnit = unit
                            Select Case ServerUnits(unitnum).CurrentScreen
                                Case ScreenName.Summary
                                    CType(mdFrms.Item(ServerUnits(unitnum).GroupNumber), LoopSummaryControl).HasBorder = True
                                Case ScreenName.Synoptic
                                    CType(mdFrms.Item(ServerUnits(unitnum).GroupNumber), SynopticView).HasBorder = True
                                Case ScreenName.Trend
                                    CType(mdFrms.Item(ServerUnits(unitnum).GroupNumber), TrendView).HasBorder = True 'Trend screen
                                Case ScreenName.Pump
                                    CType(mdFrms.Item(ServerUnits(unitnum).GroupNumber), PumpsSummaryControl).HasBorder = True
                            End Select


                            'Show Highlighted Unit
                            Call Highlight_ActiveUnit()
                            'Show Button Active to change the screen
                            Call ShowButtonActive(ServerUnits(unitnum).CurrentScreen)


                        Else
                            Select Case ServerUnits(unitnum).CurrentScreen
                                Case ScreenName.Summary
                                    CType(mdFrms.Item(ServerUnits(unitnum).GroupNumber), LoopSummaryControl).HasBorder = False
                                Case ScreenName.Synoptic
                                    CType(mdFrms.Item(ServerUnits(unitnum).GroupNumber), SynopticView).HasBorder = False
                                Case ScreenName.Trend
                                    CType(mdFrms.Item(ServerUnits(unitnum).GroupNumber), TrendView).HasBorder = False 'Trend screen
                                Case ScreenName.Pump
                                    CType(mdFrms.Item(ServerUnits(unitnum).GroupNumber), PumpsSummaryControl).HasBorder = False

                            End Select
                        End If
                    End If
                End If

            Next

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Retitles the header when the single-view summary raises UserDefinedEvnt: the user-defined
    ''' name for True, the summary name for False. Errors are ignored.
    ''' </summary>
    Private Sub UserDefinedEvntHndlr(unit As clsBF315Unit, UserDefined As Boolean)
        'ScaleUP screen diplay
        Try
            If UserDefined = True Then
                lblViewName.Content = unit.UnitName & " - " & LocRM.GetString("sUserDefined")
            Else
                lblViewName.Content = unit.UnitName & " - " & LocRM.GetString("SUM")
            End If
        Catch ex As Exception
        End Try

    End Sub
    'Working
    Private Sub NewLoopEvntHndlr(ByVal unit As clsBF315Unit)

    End Sub

    'Working
    Private Sub SingleView()
        ' Opens the selected unit full-size. The flag is set before clearing, so every helper
        ' below takes its single-view branch. The group's parallel panel is dropped from mdFrms so
        ' that SingleView_DisplaySelected can add its own.
        Try
            Dim TempUnit As clsBF315Unit = miselUnit
            mbSingleView = True
            Call ClearGrid()
            Call DisposeOneFrm(TempUnit.GroupNumber)
            If TempUnit.Connected = True Then
                moSelectedView = TempUnit.AliasName
                Call ShowButtonActive(CType(TempUnit.CurrentScreen, ScreenName))
                If TempUnit.Connected Then
                    ' Only the four screens available in parallel view carry over; any other
                    ' CurrentScreen opens the summary.
                    Select Case TempUnit.CurrentScreen
                        Case ScreenName.Summary
                            SingleView_DisplaySelected(ScreenName.Summary)
                        Case ScreenName.Synoptic
                            SingleView_DisplaySelected(ScreenName.Synoptic)
                        Case ScreenName.Trend
                            SingleView_DisplaySelected(ScreenName.Trend)
                        Case ScreenName.Pump
                            SingleView_DisplaySelected(ScreenName.Pump)
                        Case Else
                            SingleView_DisplaySelected(ScreenName.Summary)
                    End Select
                End If
                myGrid.UpdateLayout()


                ' Pre-creates the cached single-view controls in frmArry for the same unit,
                ' skipping slots already filled, so later toolbar switches reuse them instead of
                ' building new ones. Summary, synoptic and trend also get GaugeEvnt wired to
                ' DisplayGuage, and the summary gets UserDefinedEvnt.
                For grp As Integer = 1 To 16
                    Dim uc As UserControl
                    Select Case grp
                        Case 1
                            If frmArry(1) Is Nothing Then
                                uc = New LoopSummaryControl(miselUnit, mbSingleView)
                                AddHandler CType(uc, LoopSummaryControl).GaugeEvnt, AddressOf DisplayGuage
                                AddHandler CType(uc, LoopSummaryControl).UserDefinedEvnt, AddressOf UserDefinedEvntHndlr
                                frmArry(1) = uc
                            End If
                        Case 2
                            If frmArry(2) Is Nothing Then
                                uc = New SynopticView(miselUnit, mbSingleView)
                                AddHandler CType(uc, SynopticView).GaugeEvnt, AddressOf DisplayGuage
                                frmArry(2) = uc
                            End If
                        Case 4
                            If frmArry(4) Is Nothing Then
                                uc = New TrendView(miselUnit, mbSingleView)
                                AddHandler CType(uc, TrendView).GaugeEvnt, AddressOf DisplayGuage
                                frmArry(4) = uc

                            End If
                        Case 8
                            If frmArry(8) Is Nothing Then
                                uc = New AlarmSummaryControl(miselUnit, mbSingleView)
                                frmArry(8) = uc
                            End If
                        Case 17
                            If frmArry(17) Is Nothing Then
                                uc = New MaintenancePanel(miselUnit)
                                frmArry(17) = uc
                            End If
                        Case 9
                            If frmArry(9) Is Nothing Then
                                uc = New MaintenancePanel(miselUnit)
                                frmArry(9) = uc
                            End If
                        Case 13
                            If frmArry(13) Is Nothing Then
                                uc = New GasMixPanel(miselUnit, False)
                                frmArry(13) = uc
                            End If
                        Case 14
                            If frmArry(14) Is Nothing Then
                                uc = New GasMixPanel(miselUnit, True)
                                frmArry(14) = uc
                            End If
                    End Select
                Next
            End If
            ' Closes the wait popup opened by btnZoom_Click. Errors in this method show only their
            ' message in a box and are not logged.
            If PopupMsgSingle IsNot Nothing Then
                PopupMsgSingle.Close()
                PopupMsgSingle = Nothing
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Empties every cached single-view control, so the next single view builds controls bound to
    ''' whichever unit is selected then.
    ''' </summary>
    Private Sub ClearFrmArry()
        Try
            Dim vnt As Integer
            For vnt = 0 To 16
                frmArry(vnt) = Nothing
            Next
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    'Working
    Private Sub ParallelView()
        ' Rebuilds the four-slot page. The selection is checked first: a disconnected selected
        ' unit is dropped, and with no selection and exactly one unit, key 1 is selected if it is
        ' connected. If key 1 is missing, the lookup throws and the catch clears the selection.
        Try
            Dim start As Integer
            Dim ending As Integer
            Try
                If miselUnit IsNot Nothing Then
                    If miselUnit.Connected = False Then
                        miselUnit = Nothing
                    End If
                ElseIf ServerUnits.Count = 1 Then 'Only one
                    If ServerUnits(1).Connected = True Then
                        miselUnit = ServerUnits(1)
                    End If
                End If
            Catch ex As Exception
                miselUnit = Nothing
            End Try

            ' EFT and all-stop belong to single view, so every rebuild hides them;
            ' SingleView_DisplaySelected shows them again.
            btnEFT.Visibility = Windows.Visibility.Hidden

            If Brooklyn = True Then
                btnAllStop.Visibility = Windows.Visibility.Hidden

            End If
            If ServerUnits.Count > 0 Then

                ' When leaving single view, the page holding the selected unit is picked (a group
                ' below 5 means page one). The unit's single-view control is dropped and the
                ' frmArry cache is cleared, because those controls were built for single view.
                If mbSingleView = True Then
                    If miselUnit IsNot Nothing Then
                        If miselUnit.GroupNumber < 5 Then
                            ParallelViewGP1 = True
                        Else
                            ParallelViewGP1 = False
                        End If
                        Call ClearGrid()
                        Call DisposeOneFrm(miselUnit.GroupNumber)
                    Else
                        Call DisposeAllFrms()

                    End If
                    Call ClearFrmArry()
                Else
                    Call ClearGrid()
                End If
                mbSingleView = False


                ' Page one covers groups 1 to 4; page two covers groups 5 to 8.
                If ParallelViewGP1 = True Then
                    lblViewName.Content = LocRM.GetString("sGrpView1")
                    start = 1
                    ending = 4
                Else
                    lblViewName.Content = LocRM.GetString("sGrpView2")
                    start = 5
                    ending = 8
                End If

                ' Groups are walked in order, and for each one every unit with that GroupNumber is
                ' placed, so slots fill in group order. A unit whose group is 0 or above 8 never
                ' appears on either page.
                For group As Integer = start To ending
                    For Each unitnum As Integer In ServerUnits.Keys
                        If ServerUnits(unitnum).GroupNumber = group Then



                            If ServerUnits(unitnum).Connected = True Then

                                Dim uc As Object = Nothing

                                ' The selected unit's screen is limited to the four that parallel
                                ' panels can show; any other screen is reset to Summary before the
                                ' button row is lit.
                                If miselUnit IsNot Nothing Then
                                    If miselUnit.CurrentScreen = ScreenName.Summary Or miselUnit.CurrentScreen = ScreenName.Synoptic Or
                                        miselUnit.CurrentScreen = ScreenName.Pump Or miselUnit.CurrentScreen = ScreenName.Trend Then
                                    Else
                                        miselUnit.CurrentScreen = ScreenName.Summary

                                    End If
                                    Call ShowButtonActive(miselUnit.CurrentScreen)
                                Else

                                    Call ShowButtonActive(ServerUnits(unitnum).CurrentScreen)
                                End If

                                ' A panel already stored for the unit's group is reused when its
                                ' type matches the unit's CurrentScreen; otherwise a new one is
                                ' created. Reused panels keep their state, new ones start fresh.
                                Select Case ServerUnits(unitnum).CurrentScreen

                                    Case ScreenName.Summary
                                        If mdFrms.ContainsKey(ServerUnits(unitnum).GroupNumber) Then
                                            If TypeOf mdFrms(ServerUnits(unitnum).GroupNumber) Is LoopSummaryControl Then
                                                uc = mdFrms(ServerUnits(unitnum).GroupNumber)
                                            Else
                                                uc = New LoopSummaryControl(ServerUnits(unitnum), mbSingleView)
                                            End If
                                        Else
                                            uc = New LoopSummaryControl(ServerUnits(unitnum), mbSingleView)
                                        End If
                                        If miselUnit IsNot Nothing Then
                                            If miselUnit.GroupNumber = unitnum Then
                                                uc.HasBorder = True
                                            End If
                                        End If
                                        AddHandler CType(uc, LoopSummaryControl).ChildEvnt, AddressOf ChildEvntHndlr

                                    Case ScreenName.Pump
                                        If mdFrms.ContainsKey(ServerUnits(unitnum).GroupNumber) Then
                                            If TypeOf mdFrms(ServerUnits(unitnum).GroupNumber) Is PumpsSummaryControl Then
                                                uc = mdFrms(ServerUnits(unitnum).GroupNumber)
                                            Else
                                                uc = New PumpsSummaryControl(ServerUnits(unitnum), mbSingleView)
                                            End If
                                        Else
                                            uc = New PumpsSummaryControl(ServerUnits(unitnum), mbSingleView)
                                        End If
                                        If miselUnit IsNot Nothing Then
                                            If miselUnit.GroupNumber = unitnum Then
                                                uc.HasBorder = True
                                            End If
                                        End If
                                        AddHandler CType(uc, PumpsSummaryControl).ChildEvnt, AddressOf ChildEvntHndlr

                                    Case ScreenName.Synoptic
                                        If mdFrms.ContainsKey(ServerUnits(unitnum).GroupNumber) Then
                                            If TypeOf mdFrms(ServerUnits(unitnum).GroupNumber) Is SynopticView Then
                                                uc = mdFrms(ServerUnits(unitnum).GroupNumber)
                                            Else
                                                uc = New SynopticView(ServerUnits(unitnum), mbSingleView)
                                            End If
                                        Else
                                            uc = New SynopticView(ServerUnits(unitnum), mbSingleView)
                                        End If
                                        If miselUnit IsNot Nothing Then
                                            If miselUnit.GroupNumber = unitnum Then
                                                uc.HasBorder = True
                                            End If
                                        End If
                                        AddHandler CType(uc, SynopticView).ChildEvnt, AddressOf ChildEvntHndlr
                                    Case ScreenName.Trend
                                        If mdFrms.ContainsKey(ServerUnits(unitnum).GroupNumber) Then
                                            If TypeOf mdFrms(ServerUnits(unitnum).GroupNumber) Is TrendView Then
                                                uc = mdFrms(ServerUnits(unitnum).GroupNumber)
                                            Else
                                                ' Trend panels are always created with single view
                                                ' False.
                                                uc = New TrendView(ServerUnits(unitnum), False)
                                            End If
                                        Else
                                            uc = New TrendView(ServerUnits(unitnum), False)
                                        End If
                                        If miselUnit IsNot Nothing Then
                                            If miselUnit.GroupNumber = unitnum Then
                                                uc.HasBorder = True
                                            End If
                                        End If
                                        AddHandler CType(uc, TrendView).ChildEvnt, AddressOf ChildEvntHndlr

                                    ' A screen that cannot be shown in parallel falls back to a
                                    ' new summary panel. The unit's CurrentScreen is reset to
                                    ' Summary so later handlers cast the panel correctly.
                                    Case Else
                                        uc = New LoopSummaryControl(ServerUnits(unitnum), mbSingleView)
                                        ServerUnits(unitnum).CurrentScreen = ScreenName.Summary
                                        If miselUnit IsNot Nothing Then
                                            If miselUnit.GroupNumber = unitnum Then
                                                uc.HasBorder = True
                                            End If
                                        End If
                                        AddHandler CType(uc, LoopSummaryControl).ChildEvnt, AddressOf ChildEvntHndlr
                                End Select
                                Dim GrpNumber As Integer = ServerUnits(unitnum).GroupNumber

                                DisplayUCInGrid(GrpNumber, uc)
                            Else 'If the server is not connected 
                                ' A disconnected unit gets no panel, and the slot button picked
                                ' from the unit's key is collapsed.
                                Select Case unitnum
                                    Case 1, 5
                                        btnUnit1.Visibility = Windows.Visibility.Collapsed
                                    Case 2, 6
                                        btnUnit2.Visibility = Windows.Visibility.Collapsed
                                    Case 3, 7
                                        btnUnit3.Visibility = Windows.Visibility.Collapsed
                                    Case 4, 8
                                        btnUnit4.Visibility = Windows.Visibility.Collapsed

                                End Select
                            End If

                        End If
                    Next
                Next
            Else 'If no server connected
                'Completely dispose of the all Frames
                Call DisposeAllFrms()
                ' With no units at all, every panel is dropped and no toolbar screen is marked.
                Call ShowButtonActive(ScreenName.None)
            End If
            myGrid.UpdateLayout()
            ' Closes the wait popup from btnParallelView_Click once the page is built.
            If PopupMsgParallel IsNot Nothing Then
                PopupMsgParallel.Close()
                PopupMsgParallel = Nothing
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)

            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Places a control on the window grid. Single view and the settings panel span rows 1 to 4 and
    ''' both columns, without touching mdFrms. Otherwise the control replaces the group's mdFrms
    ''' entry and goes into its slot: groups 1 and 5 at row 2 column 0, 2 and 6 at row 2 column 1, 3
    ''' and 7 at row 4 column 0, and 4 and 8 at row 4 column 1.
    ''' </summary>
    Private Sub DisplayUCInGrid(grpNum As Integer, UC As UserControl)
        Try
            If mbSingleView = True Or TypeOf UC Is SettingsPanel Then
                Grid.SetRow(UC, 1)
                Grid.SetRowSpan(UC, 4)
                Grid.SetColumnSpan(UC, 2)
                myGrid.Children.Add(UC)
            Else
                If mdFrms.ContainsKey(grpNum) = True Then
                    mdFrms.Remove(grpNum)
                End If
                mdFrms.Add(grpNum, UC)
                ' All four unit buttons are shown first, then the one under the placed control is
                ' removed, so buttons remain only in empty slots. The slot labels switch to the
                ' page given by grpNum: groups below 5 use unit names 1 to 4, other groups use 5
                ' to 8.
                btnUnit1.Visibility = Windows.Visibility.Visible
                btnUnit2.Visibility = Windows.Visibility.Visible
                btnUnit3.Visibility = Windows.Visibility.Visible
                btnUnit4.Visibility = Windows.Visibility.Visible
                If grpNum < 5 Then
                    lblUnit1.Content = LocRM.GetString("sUnit1")
                    lblUnit2.Content = LocRM.GetString("sUnit2")
                    lblUnit3.Content = LocRM.GetString("sUnit3")
                    lblUnit4.Content = LocRM.GetString("sUnit4")
                Else
                    lblUnit1.Content = LocRM.GetString("sUnit5")
                    lblUnit2.Content = LocRM.GetString("sUnit6")
                    lblUnit3.Content = LocRM.GetString("sUnit7")
                    lblUnit4.Content = LocRM.GetString("sUnit8")
                End If
                Select Case grpNum


                    Case 1, 5
                        If grpNum = 1 Then
                            lblUnit1.Content = LocRM.GetString("sUnit1")
                        Else
                            lblUnit1.Content = LocRM.GetString("sUnit5")
                        End If

                        lblUnit1.Visibility = Windows.Visibility.Visible
                        ' Slot 1's button is Collapsed and takes no layout space, while slots 2 to
                        ' 4 use Hidden, which keeps the space.
                        btnUnit1.Visibility = Windows.Visibility.Collapsed
                        Grid.SetRow(UC, 2)
                        Grid.SetColumn(UC, 0)
                    Case 2, 6
                        If grpNum = 2 Then
                            lblUnit2.Content = LocRM.GetString("sUnit2")
                        Else
                            lblUnit2.Content = LocRM.GetString("sUnit6")
                        End If

                        lblUnit2.Visibility = Windows.Visibility.Visible
                        btnUnit2.Visibility = Windows.Visibility.Hidden
                        Grid.SetRow(UC, 2)
                        Grid.SetColumn(UC, 1)
                    Case 3, 7
                        If grpNum = 3 Then
                            lblUnit3.Content = LocRM.GetString("sUnit3")
                        Else
                            lblUnit3.Content = LocRM.GetString("sUnit7")
                        End If

                        lblUnit3.Visibility = Windows.Visibility.Visible
                        btnUnit3.Visibility = Windows.Visibility.Hidden
                        Grid.SetRow(UC, 4)
                        Grid.SetColumn(UC, 0)
                    Case 4, 8
                        If grpNum = 4 Then
                            lblUnit4.Content = LocRM.GetString("sUnit4")
                        Else
                            lblUnit4.Content = LocRM.GetString("sUnit8")
                        End If
                        lblUnit4.Visibility = Windows.Visibility.Visible
                        btnUnit4.Visibility = Windows.Visibility.Hidden
                        Grid.SetRow(UC, 4)
                        Grid.SetColumn(UC, 1)
                End Select
                myGrid.Children.Add(UC)
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub SingleView_DisplaySelected(ByVal sn As ScreenName)
        'showbuttonactive
        Try
            ' Shows screen sn for the selected unit full-size; with no selection it falls back to
            ' ParallelView. The grid is cleared and the group's entry removed first, so the Add
            ' below never meets an existing key.
            If miselUnit IsNot Nothing Then
                Call ShowButtonActive(sn)
                Call ClearGrid()
                Call DisposeOneFrm(miselUnit.GroupNumber)
                ' The factory-reset flag from the constructor forces the first request to the
                ' setup screen, once.
                If mbFactoryResetScreen = True Then
                    sn = ScreenName.Setup
                    mbFactoryResetScreen = False
                End If
                Dim uc As UserControl

                ' Summary, synoptic, trend, alarm and setup reuse their cached controls in frmArry
                ' slots 1, 2, 4, 8 and 9. Pump, cascade, calibration and scale-up are built new on
                ' each visit.
                Select Case sn
                    Case ScreenName.Summary
                        If frmArry(1) Is Nothing Then
                            uc = New LoopSummaryControl(miselUnit, mbSingleView)
                            AddHandler CType(uc, LoopSummaryControl).GaugeEvnt, AddressOf DisplayGuage
                            AddHandler CType(uc, LoopSummaryControl).UserDefinedEvnt, AddressOf UserDefinedEvntHndlr
                            frmArry(1) = uc
                        Else
                            uc = frmArry(1)
                        End If
                        lblViewName.Content = miselUnit.UnitName & " - " & LocRM.GetString("SUM")
                    Case ScreenName.Synoptic
                        If frmArry(2) Is Nothing Then
                            uc = New SynopticView(miselUnit, mbSingleView)
                            AddHandler CType(uc, SynopticView).GaugeEvnt, AddressOf DisplayGuage
                            frmArry(2) = uc
                        Else
                            uc = frmArry(2)
                        End If
                        lblViewName.Content = miselUnit.UnitName & " - " & LocRM.GetString("SYNB")
                    Case ScreenName.Trend
                        If frmArry(4) Is Nothing Then
                            uc = New TrendView(miselUnit, mbSingleView)
                            AddHandler CType(uc, TrendView).GaugeEvnt, AddressOf DisplayGuage
                            frmArry(4) = uc
                        Else
                            uc = frmArry(4)
                        End If
                        lblViewName.Content = miselUnit.UnitName & " - " & LocRM.GetString("TREND")
                    Case ScreenName.Pump
                        uc = New PumpsSummaryControl(miselUnit, mbSingleView)
                        AddHandler CType(uc, PumpsSummaryControl).GaugeEvnt, AddressOf DisplayGuage
                        lblViewName.Content = miselUnit.UnitName & " - " & LocRM.GetString("PUMP")
                    Case ScreenName.Cascade
                        uc = New CascadePanel(miselUnit)
                        lblViewName.Content = miselUnit.UnitName & " - " & LocRM.GetString("CSCD")
                    Case ScreenName.Calibration
                        uc = New CalibrationPanel(miselUnit)
                        lblViewName.Content = miselUnit.UnitName & " - " & LocRM.GetString("CALB")

                    Case ScreenName.ScaleUp
                        uc = New ScaleUpControl(miselUnit)
                        lblViewName.Content = LocRM.GetString("sScaleUp")
                    Case ScreenName.Alarm
                        If frmArry(8) Is Nothing Then
                            uc = New AlarmSummaryControl(miselUnit, mbSingleView)
                            frmArry(8) = uc
                        Else
                            uc = frmArry(8)
                        End If
                        lblViewName.Content = miselUnit.UnitName & " - " & LocRM.GetString("ALM")
                    Case ScreenName.Setup
                        If frmArry(9) Is Nothing Then
                            uc = New MaintenancePanel(miselUnit)
                            frmArry(9) = uc
                        Else
                            uc = frmArry(9)
                        End If
                        lblViewName.Content = miselUnit.UnitName & "- " & LocRM.GetString("SETUP")


                    Case Else
                        uc = New LoopSummaryControl(miselUnit, mbSingleView)
                        AddHandler CType(uc, LoopSummaryControl).GaugeEvnt, AddressOf DisplayGuage
                        AddHandler CType(uc, LoopSummaryControl).UserDefinedEvnt, AddressOf UserDefinedEvntHndlr
                        lblViewName.Content = miselUnit.UnitName & " - " & LocRM.GetString("SUM")

                End Select
                mdFrms.Add(miselUnit.GroupNumber, uc)
                ' CurrentScreen records the screen actually shown, including the setup override.
                ' ParallelView later resets any screen it cannot show to Summary.
                miselUnit.CurrentScreen = sn
                DisplayUCInGrid(0, uc)
                ' EFT and all-stop are visible only in single view; ParallelView hides them again.
                btnEFT.Visibility = Windows.Visibility.Visible
                If Brooklyn = True Then
                    btnAllStop.Visibility = Windows.Visibility.Visible

                End If
            Else
                Call ParallelView()
            End If

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub btnCascade_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCascade.Click


        ' In parallel view the click changes nothing; in single view it opens the cascade screen.
        If mbSingleView = True Then
            SingleView_DisplaySelected(ScreenName.Cascade)
        End If


    End Sub

    'Working
    Private Sub btnPumps_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPumps.Click

        ' Same flow as the summary button, but for the pumps screen.
        Try
            If mbSingleView = False Then   'If parallel view 
                If miselUnit IsNot Nothing Then
                    If miselUnit.GroupNumber = 0 Then
                        btnPumps.IsChecked = False
                        MsgBox(LocRM.GetString("sSelectUnit"))
                    End If
                    If miselUnit.GroupNumber > 0 And miselUnit.GroupNumber < 9 Then
                        If Not (btnConfig.IsChecked And btnParallelView.IsChecked) And mdFrms.ContainsKey(miselUnit.GroupNumber) = True Then
                            If mdFrms.Item(miselUnit.GroupNumber).GetType Is GetType(PumpsSummaryControl) = False Then
                                'Clear Form so we can get a new one
                                Me.myGrid.Children.Remove(mdFrms.Item(miselUnit.GroupNumber))
                                mdFrms.Remove(miselUnit.GroupNumber)
                                miselUnit.CurrentScreen = ScreenName.Pump
                                Dim MyGridUC = New PumpsSummaryControl(miselUnit, mbSingleView)
                                MyGridUC.HasBorder = True
                                AddHandler MyGridUC.ChildEvnt, AddressOf ChildEvntHndlr
                                DisplayUCInGrid(miselUnit.GroupNumber, MyGridUC)
                            End If
                        Else
                            miselUnit.CurrentScreen = ScreenName.Pump
                            ParallelView()
                        End If
                        Call ShowButtonActive(ScreenName.Pump)
                    End If
                Else
                    btnPumps.IsChecked = False
                    mbSingleView = False
                    ParallelView()
                End If
            Else  'Single View is true
                SingleView_DisplaySelected(ScreenName.Pump)
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub btnCalibrate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCalibrate.Click

        If mbSingleView = True Then
            SingleView_DisplaySelected(ScreenName.Calibration)

        End If
    End Sub

    'Working
    Private Sub btnAlarms_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAlarms.Click

        If mbSingleView = True Then
            SingleView_DisplaySelected(ScreenName.Alarm)
        End If
    End Sub

    'Working
    Private Sub previewparallelbtn(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles btnParallelView.PreviewMouseDown
        Try
            ' The second press of a double click is marked handled so it never reaches the button.
            ' Each click flips the page, so a double click would otherwise flip it twice.
            If e.ClickCount >= 2 Then
                e.Handled = True
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub ShowWait()
        ' Creates the wait popup in PopupMsgParallel, where ParallelView closes it.
        PopupMsgParallel = New WinPopupMsg("Please Wait.........", WinPopupMsg.MessageType.None, "", 0, 0)
        PopupMsgParallel.Show()
    End Sub

    'Working
    Private Sub ParallelWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        ' DoWork runs on a pool thread, so the popup is created through the button's dispatcher at
        ' Input priority.
        Try
            'First Show a Dialog Please Wait
            Me.btnParallelView.Dispatcher.BeginInvoke(New System.Action(AddressOf ShowWait), Windows.Threading.DispatcherPriority.Input)
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub ParallelWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
    End Sub

    'Working
    Private Sub ParallelWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
    End Sub

    'Working
    Private Sub btnParallelView_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnParallelView.Click
        ' A second page exists only when some unit key is above 4. In that case each click flips
        ' the page; otherwise page one is forced. With keys 1, 2 and 6 the clicks alternate pages;
        ' with keys 1 to 4 they always show page one.
        Dim CheckflagServer As Boolean
        If ServerUnits IsNot Nothing Then
            For Each unitnum As Short In ServerUnits.Keys
                If unitnum > 4 Then
                    CheckflagServer = True
                End If
            Next

        End If


        If CheckflagServer = True Then
            If ParallelViewGP1 = True Then
                ParallelViewGP1 = False
            Else
                ParallelViewGP1 = True
            End If
        Else
            ParallelViewGP1 = True
        End If

        If ParallelViewGP1 = True Then
            btnParallelView.Content = FindResource("btnParallelViewOn")
        Else
            btnParallelView.Content = FindResource("btnParallelViewAltOn")
        End If
        btnParallelView.IsChecked = True

        ' The wait popup is shown before the rebuild is queued with BeginInvoke, so this handler
        ' returns first. ParallelView closes the popup when it is done.
        PopupMsgParallel = New WinPopupMsg(LocRM.GetString("sPlsWait"), WinPopupMsg.MessageType.None, "", 0, 0)
        PopupMsgParallel.Owner = Window.GetWindow(Me)
        PopupMsgParallel.Show()
        btnParallelView.Dispatcher.BeginInvoke(New System.Action(AddressOf ParallelView), Windows.Threading.DispatcherPriority.Normal)


    End Sub

    'Working
    Private Sub btnZoom_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnZoom.Click


        ' The current toolbar button is switched off first, and a selected unit in group 0 cannot
        ' be zoomed. A connected selection shows a wait popup and queues SingleView, which closes
        ' it. A disconnected selection leaves the method before the button states are re-applied.
        ' With no selection the user is asked to pick a unit and the window stays in parallel
        ' view.
        ShowButtonActive(ScreenName.None)

        If miselUnit IsNot Nothing Then
            If miselUnit.GroupNumber = 0 Then
                MsgBox(LocRM.GetString("sSelectUnit"), WinPopupMsg.MessageType.OK, "R320")
                Exit Sub
            End If
        End If
        If miselUnit IsNot Nothing Then
            If miselUnit.Connected = True Then

                mbSingleView = True
                PopupMsgSingle = New WinPopupMsg()
                PopupMsgSingle.Header = ""
                PopupMsgSingle.Message = LocRM.GetString("sPlsWait")
                PopupMsgSingle.WindowStartupLocation = WindowStartupLocation.CenterScreen
                PopupMsgSingle.Show()
                btnZoom.Dispatcher.BeginInvoke(New System.Action(AddressOf SingleView), Windows.Threading.DispatcherPriority.Normal)
            Else
                Exit Sub
            End If
        Else
            MsgBox(LocRM.GetString("sSelectUnit"))
            mbSingleView = False
            ParallelView()
        End If

        ' mbSingleView is already True here for a connected selection, so the lock or privilege
        ' check enables the single-view buttons before the queued SingleView runs.
        If OITLocked.Count > 0 Then
            CheckOITLOcked(True)
        Else
            CheckPrevildge()
        End If

    End Sub

    'Working - 11-12-2017
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try

            ' Security is created on load. With no user already logged on, the level starts at
            ' SUNDRYPERSN and the logon dialog opens before any view is built.
            gSecurityObj = New clsSecurity

            If gSecurityObj IsNot Nothing Then
                Dim User As clsUserInfo = gSecurityObj.CurrentUser
                If User IsNot Nothing Then
                    CurrentPrivilegeLevel = User.PrivilegeLevel
                Else
                    CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN
                    DoLogonDialog()
                End If
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
        ' Localisation runs before the first view, so the header and the Brooklyn buttons are set;
        ' the views then overwrite the welcome header.
        LocalizeForm()

        ' A single connected unit, whatever its key, opens straight into single view. A single unit
        ' that is not connected gets no view here.
        If ServerUnits.Count = 1 Then
            If ServerUnits.Values.First.Connected = True Then
                miselUnit = ServerUnits.Values.First
                SingleView()
            End If
        Else
            ParallelView()
        End If

        ' Locks are read after the first view. Privileges are applied only when no unit is locked,
        ' so the lock's restrictions are not overridden.
        SetupOITLocked()
        If OITLocked.Count = 0 Then
            CheckPrevildge()
        End If
    End Sub

    'Working
    Private Sub CheckOITLOcked(Locked As Boolean)
        ' Applies button states for the panel lock. When unlocked, every screen button is enabled
        ' except the single-view-only screens in parallel view; in single view EFT, scale-up and
        ' all-stop permission are also restored. When locked, login, setup and the single-view
        ' tools are disabled, and all-stop permission is withdrawn in single view. Summary,
        ' synoptic, trend and pumps stay usable either way.
        Try
            If Locked = False Then

                btnLogin.IsEnabled = True

                If mbSingleView = False Then
                    btnSummary.IsEnabled = True
                    btnSynoptic.IsEnabled = True
                    btnTrend.IsEnabled = True
                    btnCascade.IsEnabled = False
                    btnCalibrate.IsEnabled = False
                    btnPumps.IsEnabled = True
                    btnAlarms.IsEnabled = False
                    btnConfig.IsEnabled = True
                Else
                    btnSummary.IsEnabled = True
                    btnSynoptic.IsEnabled = True
                    btnTrend.IsEnabled = True
                    btnCascade.IsEnabled = True
                    btnCalibrate.IsEnabled = True
                    btnPumps.IsEnabled = True
                    btnAlarms.IsEnabled = True
                    btnConfig.IsEnabled = True
                    btnEFT.IsEnabled = True
                    btnScaleUp.IsEnabled = True
                    bAllStopFlag = True
                    btnAllStop.IsEnabled = bAllStopFlag And LoopOn()

                End If

            Else
                btnLogin.IsEnabled = False
                If mbSingleView = False Then

                    btnSummary.IsEnabled = True
                    btnSynoptic.IsEnabled = True
                    btnTrend.IsEnabled = True
                    btnCascade.IsEnabled = False
                    btnCalibrate.IsEnabled = False
                    btnPumps.IsEnabled = True
                    btnAlarms.IsEnabled = False
                    btnConfig.IsEnabled = False
                Else
                    btnSummary.IsEnabled = True
                    btnSynoptic.IsEnabled = True
                    btnTrend.IsEnabled = True
                    btnCascade.IsEnabled = False
                    btnCalibrate.IsEnabled = False
                    btnPumps.IsEnabled = True
                    btnAlarms.IsEnabled = False
                    btnConfig.IsEnabled = False
                    btnEFT.IsEnabled = False
                    bAllStopFlag = False
                    btnAllStop.IsEnabled = bAllStopFlag And LoopOn()
                End If
            End If
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub CheckPrevildge()

        ' Login is enabled only when security is on. Operator, technician and administrator
        ' produce the same button states; only SUNDRYPERSN loses setup, EFT and all-stop
        ' permission. In parallel view the single-view-only screens stay off for every level while
        ' scale-up is enabled. A level not listed changes no button.
        Try
            If gSecurityObj.Enabled Then
                btnLogin.IsEnabled = True
            Else
                btnLogin.IsEnabled = False
                lblStatus.Content = ""

            End If


            Select Case CurrentPrivilegeLevel
                Case USERLEVELS.OPERATOR ' Operator Level
                    If mbSingleView = False Then


                        btnSummary.IsEnabled = True
                        btnSynoptic.IsEnabled = True
                        btnTrend.IsEnabled = True
                        btnCascade.IsEnabled = False
                        btnCalibrate.IsEnabled = False
                        btnPumps.IsEnabled = True
                        btnAlarms.IsEnabled = False
                        btnConfig.IsEnabled = True

                        btnScaleup.IsEnabled = True


                    Else
                        btnSummary.IsEnabled = True
                        btnSynoptic.IsEnabled = True
                        btnTrend.IsEnabled = True
                        btnCascade.IsEnabled = True
                        btnCalibrate.IsEnabled = True
                        btnPumps.IsEnabled = True
                        btnAlarms.IsEnabled = True
                        btnConfig.IsEnabled = True
                        btnEFT.IsEnabled = True

                        btnScaleup.IsEnabled = True
                        bAllStopFlag = True
                        btnAllStop.IsEnabled = bAllStopFlag And LoopOn()

                    End If
                Case USERLEVELS.TECHNICIAN ' Technician
                    If mbSingleView = False Then

                        btnSummary.IsEnabled = True
                        btnSynoptic.IsEnabled = True
                        btnTrend.IsEnabled = True
                        btnCascade.IsEnabled = False
                        btnCalibrate.IsEnabled = False
                        btnPumps.IsEnabled = True
                        btnAlarms.IsEnabled = False
                        btnConfig.IsEnabled = True
                        btnScaleup.IsEnabled = True
                    Else
                        btnSummary.IsEnabled = True
                        btnSynoptic.IsEnabled = True
                        btnTrend.IsEnabled = True
                        btnCascade.IsEnabled = True
                        btnCalibrate.IsEnabled = True
                        btnPumps.IsEnabled = True
                        btnAlarms.IsEnabled = True
                        btnConfig.IsEnabled = True
                        btnEFT.IsEnabled = True
                        btnScaleup.IsEnabled = True
                        bAllStopFlag = True
                        btnAllStop.IsEnabled = bAllStopFlag And LoopOn()
                    End If
                Case USERLEVELS.ADMINSTRATOR ' Adminstrator
                    If mbSingleView = False Then
                        btnSummary.IsEnabled = True
                        btnSynoptic.IsEnabled = True
                        btnTrend.IsEnabled = True
                        btnCascade.IsEnabled = False
                        btnCalibrate.IsEnabled = False
                        btnPumps.IsEnabled = True
                        btnAlarms.IsEnabled = False
                        btnConfig.IsEnabled = True
                        btnScaleup.IsEnabled = True
                    Else

                        btnSummary.IsEnabled = True
                        btnSynoptic.IsEnabled = True
                        btnTrend.IsEnabled = True
                        btnCascade.IsEnabled = True
                        btnCalibrate.IsEnabled = True
                        btnPumps.IsEnabled = True
                        btnAlarms.IsEnabled = True
                        btnConfig.IsEnabled = True
                        btnEFT.IsEnabled = True
                        btnScaleup.IsEnabled = True
                        bAllStopFlag = True
                        btnAllStop.IsEnabled = bAllStopFlag And LoopOn()

                    End If

                Case USERLEVELS.SUNDRYPERSN ' No level
                    If mbSingleView = False Then
                        btnSummary.IsEnabled = True
                        btnSynoptic.IsEnabled = True
                        btnTrend.IsEnabled = True
                        btnCascade.IsEnabled = False
                        btnCalibrate.IsEnabled = False
                        btnPumps.IsEnabled = True
                        btnAlarms.IsEnabled = False
                        btnConfig.IsEnabled = False
                        btnScaleup.IsEnabled = True
                    Else

                        btnSummary.IsEnabled = True
                        btnSynoptic.IsEnabled = True
                        btnTrend.IsEnabled = True
                        btnCascade.IsEnabled = False
                        btnCalibrate.IsEnabled = False
                        btnPumps.IsEnabled = True
                        btnAlarms.IsEnabled = False
                        btnConfig.IsEnabled = False
                        btnEFT.IsEnabled = False
                        btnScaleup.IsEnabled = True
                        bAllStopFlag = False
                        btnAllStop.IsEnabled = bAllStopFlag And LoopOn()
                    End If
            End Select
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working - 08-12-2017
    Private Sub DoLogonDialog()
        ' In LOGON mode the keyboard window returns the user name in ReturnValue and the password
        ' in ConfirmText. Cancelling, or a failed logon where Logon returns Nothing, leaves the
        ' level at SUNDRYPERSN. A successful logon takes the user's level and shows the name in
        ' the status line. Errors are discarded.
        Try
            Dim win = New WinKbd("test", "val", WinKbd.KeyboardMode.LOGON)
            If Not win.ShowDialog = True Then
                MsgBox(LocRM.GetString("USRLCAN"), WinPopupMsg.MessageType.OK, LocRM.GetString("SECSYS"))
                CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN
                Exit Sub
            End If
            Dim UserName As String = win.ReturnValue
            Dim Password As String = win.ConfirmText
            Dim User As clsUserInfo = gSecurityObj.Logon(UserName, Password)
            If User Is Nothing Then
                MsgBox(LocRM.GetString("USRINCOR"), WinPopupMsg.MessageType.OK, LocRM.GetString("SECSYS"))
                CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN
            Else
                CurrentPrivilegeLevel = User.PrivilegeLevel

                lblStatus.Content = LocRM.GetString("sUser") & User.UserName
            End If

        Catch ex As Exception

        End Try
    End Sub

    'Working
    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLogin.Checked
        ' Handles Checked rather than Click. The context menu opens and the button is unchecked at
        ' once, so the next press raises Checked again.
        btnLogin.ContextMenu.IsOpen = True
        btnLogin.IsChecked = False
    End Sub

    'Working
    Private Sub mnuLogon_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuLogon.Click
        ' After a logon attempt, button states and the page are rebuilt to match the new level.
        ' The idle counter restarts even when no security object exists.
        If Not gSecurityObj Is Nothing Then
            DoLogonDialog()
            Call CheckPrevildge()
            Call ParallelView()
        End If
        LogOffTimer = 0
    End Sub

    'Working
    Private Sub mnuLogOff_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuLogOff.Click
        ' LogOff runs before CheckPrevildge so the buttons follow the dropped level; ParallelView
        ' then leaves any single view.
        LogOff()
        Call CheckPrevildge()
        Call ParallelView()

    End Sub

    'Working
    Private Sub mnuChgPwd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuChgPwd.Click
        ' The typed old password is compared with the stored one. On a match, AddUser is called
        ' with the same user name and level and the new password; on a mismatch a message is
        ' shown. With no user logged on a message is shown instead, cancelling the keyboard window
        ' ends the method, and errors are discarded.
        Try
            If gSecurityObj Is Nothing Then
                Exit Sub
            End If
            Dim User As clsUserInfo = gSecurityObj.CurrentUser
            If User Is Nothing Then
                MsgBox(LocRM.GetString("CNGPSWD"), WinPopupMsg.MessageType.OK, LocRM.GetString("SECSYS"))
                Exit Sub
            End If


            Dim win = New WinKbd(User.UserName, "", WinKbd.KeyboardMode.CNGPASSWORD)


            If Not win.ShowDialog = True Then Exit Sub

            Dim OldPassword As String = win.Password
            Dim NewPassword As String = win.ConfirmText


            If User.Password = OldPassword Then
                gSecurityObj.AddUser(User.UserName, NewPassword, User.PrivilegeLevel)
            Else
                MsgBox(LocRM.GetString("OLDPWDM"), WinPopupMsg.MessageType.OK, LocRM.GetString("SECSYS"))
            End If

        Catch ex As Exception

        End Try
    End Sub

    'Working
    Private Sub MainWindow_PreviewMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.PreviewMouseDown
        ' Any press anywhere in the window counts as activity and restarts the idle logoff
        ' counter. It also closes an open EFT popup: a press on btnEFT itself closes the old popup
        ' here, and the Click that follows opens a new one.
        LogOffTimer = 0
        If EFTPopup = True Then
            WinEFTPopup.Close()
            WinEFTPopup = Nothing
            EFTPopup = False
            btnEFT.IsChecked = False
        End If
    End Sub

    'Working
    Private Sub btnEFT_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEFT.Click

        Try


            ' The popup is opened for the selected unit at a fixed screen position. EFTPopup flags
            ' it so the next mouse press in the main window closes it.
            WinEFTPopup = New WinEFT(miselUnit)
            WinEFTPopup.Left = 107
            WinEFTPopup.Top = 568


            EFTPopup = True
            WinEFTPopup.Show()

            btnEFT.IsChecked = True

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    'Working
    Private Sub btnUnit1_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnUnit1.Checked, btnUnit2.Checked, btnUnit3.Checked, btnUnit4.Checked
        Try

            ' Shared by the four empty-slot buttons. In parallel view a press drops every panel
            ' and opens the settings panel across the grid; because DisposeAllFrms empties mdFrms,
            ' adding key 20 cannot clash. The button is then unchecked so it can be pressed again.
            If mbSingleView = False Then  'If parallel view 

                Call DisposeAllFrms()

                lblViewName.Content = LocRM.GetString("sConfGroupView")
                Call ShowButtonActive(ScreenName.Setup)

                Dim GroupUC As New SettingsPanel
                AddHandler GroupUC.ChildEvnt, AddressOf SetupUnits
                AddHandler GroupUC.SecEvnt, AddressOf CheckPrevildge

                mdFrms.Add(20, GroupUC)
                DisplayUCInGrid(0, GroupUC)
            End If
            CType(sender, System.Windows.Controls.Primitives.ToggleButton).IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub


    'Working
    Private Sub BtnAllStop_Checked(sender As Object, e As RoutedEventArgs) Handles btnAllStop.Checked

        'Message if you want to STOP all loops?
        Dim Count As Integer = 0

        ' After confirmation, each of the selected unit's 32 loops is set to CM_OFF; with no
        ' selection nothing changes. The button is unchecked either way, and Timer_Tick then
        ' disables it once LoopOn finds no loop running.
        If MsgBox("Are you sure you want to STOP all loops?", WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then
            While Count < 32
                If miselUnit IsNot Nothing Then
                    miselUnit.Loops(Count).ControlMode = clsBF315Loop.ContMode.CM_OFF
                End If
                Count = Count + 1
            End While
        End If
        btnAllStop.IsChecked = False
    End Sub

    'Working
    Private Function LoopOn() As Boolean
        'Check if any loop is on for unit
        Dim Count As Integer = 0
        ' Returns True at the first of the 32 loops whose ControlMode is not CM_OFF; with no
        ' selected unit it returns False.
        Dim LoopONFound As Boolean = False
        While Count < 32
            If Not miselUnit Is Nothing Then
                If Not miselUnit.Loops(Count).ControlMode = clsBF315Loop.ContMode.CM_OFF Then
                    LoopONFound = True
                    Exit While
                End If
            End If
            Count = Count + 1
        End While
        If LoopONFound = False Then
            Return False
        Else
            Return True
        End If

    End Function
End Class
