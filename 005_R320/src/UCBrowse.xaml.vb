' Lets the user search the network for data servers and assign them to eight numbered unit slots,
' or remove them again. A browse click starts a BackgroundWorker whose DoWork runs
' EnumerateComputers: first a basic pass, then an extended pass if the list is still empty. Each
' qualifying server is handed over through the shared FoundName field plus ReportProgress(1), and
' Worker_ProgressChanged adds it to lstServers and resets FoundName. A modal popup waits during
' the search; cancelling sets PublicData.CancelWorker, which the enumeration checks between
' entries and the completion handler clears. selectedUnit holds the chosen slot (0 for none) and
' is shared by the slot buttons and btnRemove_Click.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

Partial Public Class SettingsPanel
    Inherits System.Windows.Controls.UserControl

    Dim RemoteConnectionFlag As String = "RemoteConnection.txt"
    Dim InListClick As Boolean = False
    ''' <summary>
    ''' An upper bound of 23 gives 24 elements, indices 0 through 23.
    ''' </summary>
    Public ServerAssign(23) As String

    Private DateTimeEditFlag As Boolean = False
    Private mbUpdateIP As Boolean = True
    Private invalid As Boolean = False

#Region "Enumeration Props"
    '' Enumerates devices on network for servers. Returns in two stages.
    Private Sub EnumerateComputers(Extended As Boolean)
        ' Called from Worker_DoWork, so it runs on the worker's thread and passes each find to the
        ' UI through FoundName and ReportProgress. Extended is passed straight on to
        ' clsNetEnum.Browse.
        Dim xdCli As xmldanet.XmlServer
        Dim CompSettings As List(Of clsNetEnum.ComputerSettings)
        Dim Stat As xmldanet.xmlda.ServerStatus

        ' Any exception outside the per-entry handler ends the whole pass; it is logged and the
        ' worker then completes normally.
        Try
            ' Add Local Machine to the list. Local does not get picked up in the enumerated list??
            If Not (lstServers.Items.Contains(My.Computer.Name)) And Not (SvrListContains(My.Computer.Name)) Then
                xdCli = New xmldanet.XmlServer("http://localhost/R320XMLSvr/opcxmldaserver.asmx")
                Stat = Nothing
                Try
                    ' GetStatus fills Stat by reference. If the call throws, Stat stays Nothing,
                    ' so an unreachable server is dropped by the Nothing test below instead of
                    ' stopping the search.
                    xdCli.GetStatus("en-us", "0", Stat)
                Catch exLsvr As Exception      ' find server object if exists but QUAVOVEX is closed
                End Try
                If Stat IsNot Nothing Then
                    ' Filter out only QUAVOVEX servers
                    If ServerConnectedToQUAVOVEXEquip(xdCli) Then
                        ' FoundName must be set before ReportProgress, because the progress
                        ' handler reads it and then sets it back to Nothing.
                        FoundName = My.Computer.Name
                        worker.ReportProgress(1)
                    End If
                End If
            End If
            DoEvents()
            ' Enumerate the Network for Server objects
            Dim enm = New clsNetEnum()
            ' Browse fills LstSettings. When it finds nothing, LstSettings may be Nothing, which
            ' the test below skips.
            enm.Browse(Extended)
            CompSettings = enm.LstSettings

            If Not CompSettings Is Nothing Then
                For Each Elem As clsNetEnum.ComputerSettings In CompSettings
                    ' The cancel flag is read once per entry, so a cancel only takes effect after
                    ' the current server probe has finished.
                    If PublicData.CancelWorker Then
                        Exit Sub
                    End If
                    ' Add Networked Servers to the list
                    If Elem.ServerNames.Contains("320".ToUpper) Then
                        Try
                            ' An entry for this machine is probed at its listed IP address. This
                            ' happens even in simulation mode, and only if the opening check has
                            ' not already listed it.
                            If Elem.ServerNames = My.Computer.Name Then
                                If Not (lstServers.Items.Contains(Elem.ServerNames)) And Not (SvrListContains(Elem.ServerNames)) Then
                                    ' The endpoint URL is built from the entry's IPAddresses, so
                                    ' the probe goes to that address rather than resolving the
                                    ' name.
                                    xdCli = New xmldanet.XmlServer("http://" & Elem.IPAddresses & "/R320XMLSvr/opcxmldaserver.asmx")
                                    Dim Stat2 As xmldanet.xmlda.ServerStatus = Nothing
                                    Try
                                        xdCli.GetStatus("en-us", "0", Stat2)
                                    Catch ex As Exception      ' find server object if exists but QUAVOVEX is closed
                                    End Try
                                    If Stat2 IsNot Nothing Then
                                        ' Filter out only QUAVOVEX servers
                                        If ServerConnectedToQUAVOVEXEquip(xdCli) Then
                                            FoundName = Elem.ServerNames
                                            worker.ReportProgress(1)
                                        End If
                                    End If
                                End If
                            Else
                                ' In simulation mode, remote servers are never probed or listed.
                                If PublicData.Simulation = False Then
                                    If Not (lstServers.Items.Contains(Elem.ServerNames)) And Not (SvrListContains(Elem.ServerNames)) Then
                                        xdCli = New xmldanet.XmlServer("http://" & Elem.IPAddresses & "/R320XMLSvr/opcxmldaserver.asmx")
                                        Dim Stat3 As xmldanet.xmlda.ServerStatus = Nothing
                                        Try
                                            xdCli.GetStatus("en-us", "0", Stat3)
                                        Catch ex As Exception      ' find server object if exists but QUAVOVEX is closed
                                            ' Only this probe shows its exception when debug
                                            ' popups are on; the other two probes swallow theirs
                                            ' silently.
                                            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
                                        End Try
                                        If Stat3 IsNot Nothing Then
                                            ' Filter out only QUAVOVEX servers
                                            If ServerConnectedToQUAVOVEXEquip(xdCli) Then
                                                FoundName = Elem.ServerNames
                                                worker.ReportProgress(1)
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            ' xdCli is shared across iterations. Clearing it after Dispose stops a
                            ' later entry that creates no client from disposing the same object
                            ' twice. The client from the local-machine check is also released
                            ' here, at the first entry that passes the name filter.
                            If xdCli IsNot Nothing Then
                                xdCli.Dispose()
                                xdCli = Nothing
                            End If
                        Catch ex As Exception
                            ' A failure on one entry is reported with its server name, and the
                            ' loop moves on to the next entry.
                            PublicData.MsgBox(ex.ToString & Elem.ServerNames)
                        End Try
                    End If
                Next
            End If

            ' Sets the label back to the localized heading once the pass is finished.
            lblBrowse.Content = PublicData.LocRM.GetString("sServers")
            Me.InvalidateVisual()
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The End statement stops the whole application at once, not just this panel.
    ''' </summary>
    Private Sub CloseClient()
        ' Close R320
        End
    End Sub

    ''' <summary>
    ''' Checks if ComputerName item is in the ServerUnits collection and returns True/False 
    ''' </summary>
    ''' <param name="ComputerName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function SvrListContains(ComputerName As String) As Boolean
        ' Scans every assigned unit and compares AliasName with the given name. It returns True at
        ' the first match. With no match, an empty ServerUnits, or an exception, the result stays
        ' False.
        Try
            SvrListContains = False
            For Each Unit In PublicData.ServerUnits.Values
                If Unit.AliasName = ComputerName Then
                    SvrListContains = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Function
#End Region

    Private Sub lstServers_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstServers.SelectionChanged

    End Sub

    ''' <summary>
    ''' Initialize add all new params to the existing form
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        AddControls()

        ' 10000 ms is a ten-second refresh. The timer is started in the Loaded handler, not here.
        dpTimer = New DispatcherTimer()
        dpTimer.Interval = TimeSpan.FromMilliseconds(10000)
        AddHandler dpTimer.Tick, Sub(a, b) Timer_Tick()

        ' Both flags are required. Without them, CancelAsync and ReportProgress throw
        ' InvalidOperationException.
        worker = New BackgroundWorker() With {
          .WorkerSupportsCancellation = True,
          .WorkerReportsProgress = True
        }

        ' RunWorkerAsync is called from btnBrowse_Click on the UI thread, so ProgressChanged and
        ' RunWorkerCompleted are raised back on that thread.
        AddHandler worker.DoWork, AddressOf Worker_DoWork
        AddHandler worker.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted
        AddHandler worker.ProgressChanged, AddressOf Worker_ProgressChanged

    End Sub

    Private Sub Worker_DoWork(sender As Object, e As DoWorkEventArgs)
        Try
            ' The cancel flag is checked before each stage, so a cancel during the basic pass also
            ' skips the extended pass.
            If PublicData.CancelWorker Then
                Exit Sub
            End If
            EnumerateComputers(False)
            If PublicData.CancelWorker Then
                Exit Sub
            End If
            ' lstServers only grows through the progress handler. If the basic pass added nothing,
            ' Items.Count is 0 and the slower extended pass EnumerateComputers(True) runs.
            If lstServers.Items.Count = 0 Then
                EnumerateComputers(True)
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub Worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Try
            ' Clearing the flag here is what lets btnBrowse_Click start a new search. Until then,
            ' browse clicks are refused.
            PublicData.CancelWorker = False
            ' Popup refers to whichever popup was created last: the modal wait dialog, or the
            ' non-modal please-wait shown after a cancel.
            Popup.Close()
            btnBrowse.IsChecked = False
            btnBrowse.Content = FindResource("btnBrowseOff")
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

#Region "WorkerProgress"
    Private Sub Worker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        Try
            ' The percentage is ignored. A report with FoundName still Nothing adds nothing.
            If Not FoundName Is Nothing Then
                ' Add Local Machine to the beginning of the list.
                If FoundName = My.Computer.Name Then
                    ' The local machine is appended like any other name, but it also becomes the
                    ' list selection and is given slot 1. btnGV11 is disabled so slot 1 cannot be
                    ' picked again.
                    lstServers.Items.Add(FoundName)
                    lstServers.SelectedItem = FoundName

                    AssignTouchHandler(txtGV11)
                    selectedUnit = 1
                    btnGV11.IsEnabled = False
                Else
                    lstServers.Items.Add(FoundName)
                End If
            End If
            ' Only one instance of a server name to add to the list so reset.
            FoundName = Nothing
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
#End Region

    Private Sub UCBrowse_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Order matters: the list is cleared and every slot button unchecked
            ' (HighlightSelected(0) matches no slot) before ShowNextUnitBtn runs.
            LocalizeForm()
            lstServers.Items.Clear()
            HighlightSelected(0)
            ShowNextUnitBtn()

            ' Only the administrator privilege level can use tbSec.
            If PublicData.CurrentPrivilegeLevel = USERLEVELS.ADMINSTRATOR Then       ' ADMIN
                tbSec.IsEnabled = True
            Else
                tbSec.IsEnabled = False
            End If
            ' Ticks once immediately, so the first refresh does not wait the ten seconds of the
            ' timer interval.
            Timer_Tick()
            dpTimer.Start()
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Searches for all servers in local network using clsNetEnum
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click
        Try
            ' The flag stays set from a cancel until the worker completes. A click in that window
            ' only keeps the button checked and starts nothing.
            If PublicData.CancelWorker Then
                btnBrowse.IsChecked = True
                Exit Sub
            End If
            lstServers.Items.Clear()
            btnBrowse.IsChecked = True
            btnBrowse.Content = FindResource("btnBrowseOn")
            Popup = New WinPopupMsg()
            Popup.CanButton = True
            Popup.Header = ""
            Popup.Message = PublicData.LocRM.GetString("sWait")
            Popup.WindowStartupLocation = WindowStartupLocation.CenterScreen
            ' The worker must start before ShowDialog, because ShowDialog blocks here until the
            ' popup closes, either by the user or by Worker_RunWorkerCompleted.
            worker.RunWorkerAsync()
            Dim result As Boolean? = Popup.ShowDialog()

            ' A Nothing result compared with False yields Nothing, which If treats as False, so it
            ' takes the Else branch. Cancel is only acted on while the button is still checked;
            ' the completion handler unchecks it when the search ends.
            If result = False And btnBrowse.IsChecked = True Then
                ' Replacing Popup means the completion handler closes this please-wait window once
                ' the worker actually stops.
                Popup = New WinPopupMsg()
                Popup.Message = PublicData.LocRM.GetString("sPlsWait")
                Popup.WindowStartupLocation = WindowStartupLocation.CenterScreen
                Popup.Show()
                worker.CancelAsync()
                ' Setting the shared flag is what EnumerateComputers and Worker_DoWork poll. It
                ' also blocks new browse clicks until completion clears it.
                PublicData.CancelWorker = True
            Else    ' OK pressed
                btnBrowse.IsChecked = False
                btnBrowse.Content = FindResource("btnBrowseOff")
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub btnRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnRemove.Click
        Try
            btnRemove.IsChecked = True
            btnRemove.Content = FindResource("btnLeftArrowOn")
            DoEvents()
            ' Only slots 1 to 8 are acted on. With selectedUnit 0 (nothing chosen), it just saves
            ' and resets the button.
            If selectedUnit > 0 And selectedUnit < 9 Then
                If PublicData.ServerUnits.ContainsKey(selectedUnit) Then
                    ' The removed unit's name goes back into the available list so it can be
                    ' assigned again.
                    lstServers.Items.Add(PublicData.ServerUnits(selectedUnit).AliasName)

                    ' Avoids lag on browse screen if not connected
                    If PublicData.ServerUnits(selectedUnit).Connected = True Then
                        ' Only a connected unit is detached from the server. The three-second
                        ' Sleep runs on the UI thread, so the panel freezes for that time.
                        PublicData.ServerUnits(selectedUnit).UnitNum = 0
                        PublicData.ServerUnits(selectedUnit).RemoveClient(My.Computer.Name)
                        Thread.Sleep(3000)
                    End If
                    'removes all data subscriptions
                    RaiseEvent ChildEvnt(selectedUnit)

                    ' The unit is disposed before it is removed, so the dictionary never keeps a
                    ' disposed entry.
                    PublicData.ServerUnits(selectedUnit).Dispose()
                    PublicData.ServerUnits.Remove(selectedUnit)

                End If

                ' The slot's text and check are cleared by number even when no unit was stored for
                ' it.
                Select Case selectedUnit
                    Case 1
                        txtGV11.Text = Nothing
                        btnGV11.IsChecked = False
                    Case 2
                        txtGV12.Text = Nothing
                        btnGV12.IsChecked = False
                    Case 3
                        txtGV13.Text = Nothing
                        btnGV13.IsChecked = False
                    Case 4
                        txtGV14.Text = Nothing
                        btnGV14.IsChecked = False
                    Case 5
                        txtGV21.Text = Nothing
                        btnGV21.IsChecked = False
                    Case 6
                        txtGV22.Text = Nothing
                        btnGV22.IsChecked = False
                    Case 7
                        txtGV23.Text = Nothing
                        btnGV23.IsChecked = False
                    Case 8
                        txtGV24.Text = Nothing
                        btnGV24.IsChecked = False
                End Select
                HideAvailableUnitBtns(selectedUnit)
            End If

            btnRemove.IsChecked = False
            btnRemove.Content = FindResource("btnLeftArrowOff")
            ' Save to Xml files
            PublicData.SaveDisplayAssgn()
            ' Resetting to 0 means the next remove click does nothing until a slot is chosen
            ' again.
            selectedUnit = 0
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Hides unavailable buttons on browse screen
    ''' </summary>
    ''' <param name="su"></param>
    ''' <remarks></remarks>
    Private Sub HideAvailableUnitBtns(su As Integer)
        ' A slot button is hidden only when its text is empty and its number is greater than su.
        ' For example, su = 3 hides empty slots 4 to 8 while slots 1 to 3 stay visible.
        Try
            If txtGV11.Text = Nothing And su < 1 Then
                btnGV11.Visibility = Visibility.Hidden
            End If
            If txtGV12.Text = Nothing And su < 2 Then
                btnGV12.Visibility = Visibility.Hidden
            End If
            If txtGV13.Text = Nothing And su < 3 Then
                btnGV13.Visibility = Visibility.Hidden
            End If
            If txtGV14.Text = Nothing And su < 4 Then
                btnGV14.Visibility = Visibility.Hidden
            End If

            If txtGV21.Text = Nothing And su < 5 Then
                btnGV21.Visibility = Visibility.Hidden
            End If
            If txtGV22.Text = Nothing And su < 6 Then
                btnGV22.Visibility = Visibility.Hidden
            End If
            If txtGV23.Text = Nothing And su < 7 Then
                btnGV23.Visibility = Visibility.Hidden
            End If
            If txtGV24.Text = Nothing And su < 8 Then
                btnGV24.Visibility = Visibility.Hidden
            End If

            ' The second group's header, txtGV2, follows the visibility of that group's first
            ' slot, btnGV21.
            If btnGV21.Visibility = Visibility.Hidden Then
                txtGV2.Visibility = Visibility.Hidden
            Else
                txtGV2.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

#Region "Unit Buttons Click"

    ''' <summary>
    ''' Unlike the other slots, slot 1 does not toggle. It is selected, unchecked at once, and
    ''' disabled until something re-enables it.
    ''' </summary>
    Private Sub btnGV11_Click(sender As Object, e As RoutedEventArgs) Handles btnGV11.Click
        Try
            btnGV11.IsChecked = True
            AssignTouchHandler(txtGV11)
            selectedUnit = 1
            btnGV11.IsChecked = False
            btnGV11.IsEnabled = False
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub btnGV12_Click(sender As Object, e As RoutedEventArgs) Handles btnGV12.Click
        Try
            ' Clicking the slot that is already selected deselects it. For example, with
            ' selectedUnit = 2, a click unchecks btnGV12 and sets selectedUnit to 0.
            If selectedUnit = 2 Then
                btnGV12.IsChecked = False
                selectedUnit = 0
                Exit Sub
            End If
            btnGV12.IsChecked = True
            DoEvents()
            AssignTouchHandler(txtGV12)
            selectedUnit = 2
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub btnGV13_Click(sender As Object, e As RoutedEventArgs) Handles btnGV13.Click
        Try
            ' Same toggle as slot 2, applied to slot 3.
            If selectedUnit = 3 Then
                btnGV13.IsChecked = False
                selectedUnit = 0
                Exit Sub
            End If
            btnGV13.IsChecked = True
            DoEvents()
            AssignTouchHandler(txtGV13)
            selectedUnit = 3
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub btnGV14_Click(sender As Object, e As RoutedEventArgs) Handles btnGV14.Click
        Try
            ' Same toggle as slot 2, applied to slot 4.
            If selectedUnit = 4 Then
                btnGV14.IsChecked = False
                selectedUnit = 0
                Exit Sub
            End If
            btnGV14.IsChecked = True
            DoEvents()
            AssignTouchHandler(txtGV14)
            selectedUnit = 4
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub btnGV21_Click(sender As Object, e As RoutedEventArgs) Handles btnGV21.Click
        Try
            ' Same toggle as slot 2, applied to slot 5, the first slot of the second group.
            If selectedUnit = 5 Then
                btnGV21.IsChecked = False
                selectedUnit = 0
                Exit Sub
            End If
            btnGV21.IsChecked = True
            DoEvents()
            AssignTouchHandler(txtGV21)
            selectedUnit = 5
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub btnGV22_Click(sender As Object, e As RoutedEventArgs) Handles btnGV22.Click
        Try
            ' Same toggle as slot 2, applied to slot 6.
            If selectedUnit = 6 Then
                btnGV22.IsChecked = False
                selectedUnit = 0
                Exit Sub
            End If
            btnGV22.IsChecked = True
            DoEvents()
            AssignTouchHandler(txtGV22)
            selectedUnit = 6
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub btnGV23_Click(sender As Object, e As RoutedEventArgs) Handles btnGV23.Click
        Try
            ' Same toggle as slot 2, applied to slot 7.
            If selectedUnit = 7 Then
                btnGV23.IsChecked = False
                selectedUnit = 0
                Exit Sub
            End If
            btnGV23.IsChecked = True
            DoEvents()
            AssignTouchHandler(txtGV23)
            selectedUnit = 7
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    Private Sub btnGV24_Click(sender As Object, e As RoutedEventArgs) Handles btnGV24.Click
        Try
            ' Same toggle as slot 2, applied to slot 8, the last slot.
            If selectedUnit = 8 Then
                btnGV24.IsChecked = False
                selectedUnit = 0
                Exit Sub
            End If
            btnGV24.IsChecked = True
            DoEvents()
            AssignTouchHandler(txtGV24)
            selectedUnit = 8
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Changes Color of Selected Unit button to Black
    ''' </summary>
    ''' <param name="tag"></param>
    ''' <remarks></remarks>
    Private Sub HighlightSelected(tag As Integer)
        ''Changes Color of Selected Unit button to black
        btnGV11.IsChecked = False
        btnGV12.IsChecked = False
        btnGV13.IsChecked = False
        btnGV14.IsChecked = False
        btnGV21.IsChecked = False
        btnGV22.IsChecked = False
        btnGV23.IsChecked = False
        btnGV24.IsChecked = False

        ' All eight buttons are unchecked first, so at most one ends up checked. A tag outside 1
        ' to 8, such as the 0 used on load, leaves them all unchecked.
        Select Case tag
            Case 1
                btnGV11.IsChecked = True
            Case 2
                btnGV12.IsChecked = True
            Case 3
                btnGV13.IsChecked = True
            Case 4
                btnGV14.IsChecked = True

            Case 5
                btnGV21.IsChecked = True
            Case 6
                btnGV22.IsChecked = True
            Case 7
                btnGV23.IsChecked = True
            Case 8
                btnGV24.IsChecked = True

        End Select
    End Sub

End Class
