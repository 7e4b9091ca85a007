' Runs a stepwise TMFC configuration sequence and switches the maintenance screen between its
' System, Software, Recipe, Hardware, Diagnostic and Service tabs. DoTMFCCfgStep is a state
' machine keyed on TMFCCfgState: each call runs one state, writes a command string into
' _bf315Unit.SpargeConfig, and in polling states waits for the unit to replace that string with a
' matching PASS reply, logging each result to txtTMFCStat. The tab handlers follow one pattern:
' uncheck the other tab toggles and hide the other panels. Leaving the Service tab goes through
' DisposeServiceScreen, and opening the Hardware tab puts the TMFC state machine back at its first
' state.
Imports System.Data.SqlTypes
Imports System.Drawing.Imaging
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Each call runs only the branch for the current TMFCCfgState, so the sequence needs repeated
    ''' calls. The path on success is 0, 1, 2, 20, 3, 4, 5, 25, 6, 26, 7, 8, 9, 10, 11, 12 and back
    ''' to 0. States 1, 20, 25, 26 and 10 only set up a command, and the next state polls for its
    ''' PASS reply. A failed C-step jumps to 25 and a failed S-step jumps to 10, except a missing
    ''' TMFC1, which returns to 0.
    ''' </summary>
    Private Sub DoTMFCCfgStep()
        ' Retry counter for the polling loops. It is zero at the start of every call, so each
        ' branch's loop begins from 0.
        Dim Conn As Integer

        Select Case TMFCCfgState
            Case 0
                _tmfcConfigRequest = 2
                btnCfgTMFC.IsChecked = False
                TMFCCfgState = 1
                txtTMFCStat.Text = ""
                ' Clears the status log at the start of a run so only this run's results show.
                txtTMFCStat.Text = txtTMFCStat.Text & "Beginning TMFC Config" & vbCrLf
            Case 1
                txtTMFCPrmpt.Text = "Please wait..." & vbCrLf & "Approximately 90 seconds remaining.."
                ' Sets the command that state 2 polls for. The unit is expected to overwrite
                ' SpargeConfig with "CCFG1PASS" when the step succeeds.
                _bf315Unit.SpargeConfig = "CCFG1"
                TMFCCfgState = 2
                _tmfcConfigRequest = 10
            Case 2
                _bf315Unit.RequestUnitCfg = True
                Conn = 0
                ' Waits at most 10 rounds of 2 seconds, about 20 seconds, blocking the calling
                ' thread throughout. For example, if the reply arrives during the third sleep, the
                ' loop exits with Conn = 3 after about 6 seconds.
                While _bf315Unit.SpargeConfig <> "CCFG1PASS" And Conn < 10
                    Conn += 1
                    Thread.Sleep(2000)
                    ' Repeats the configuration request each round, so a reply missed on one
                    ' request can still arrive on a later one.
                    _bf315Unit.RequestUnitCfg = True
                End While
                ' Tests the reply again because the loop also ends when the 10 rounds run out
                ' without a PASS.
                If _bf315Unit.SpargeConfig = "CCFG1PASS" Then
                    txtTMFCStat.Text = txtTMFCStat.Text & "Set TMFC1 address to 0" & vbCrLf
                    _tmfcConfigRequest = 2
                    btnCfgTMFC.IsChecked = False
                    ' On success the next call enters state 20, which issues the second command.
                    TMFCCfgState = 20
                Else
                    txtTMFCStat.Text = txtTMFCStat.Text & "TMFC1 not found." & vbCrLf
                    ' A missing TMFC1 abandons the whole sequence, so the next call starts over
                    ' from state 0.
                    TMFCCfgState = 0
                    btnCfgTMFC.IsChecked = False
                End If
            Case 20
                txtTMFCPrmpt.Text = "Please wait..." & vbCrLf & "Approximately 80 seconds remaining.."
                _bf315Unit.SpargeConfig = "CCFG2"
                TMFCCfgState = 3
                _tmfcConfigRequest = 10
            Case 3
                _bf315Unit.RequestUnitCfg = True
                Conn = 0
                While _bf315Unit.SpargeConfig <> "CCFG2PASS" And Conn < 10
                    Conn += 1
                    Thread.Sleep(2000)
                    _bf315Unit.RequestUnitCfg = True
                End While
                ' On success, states 3 and 4 issue the next command in the same call, with no
                ' separate setup state in between.
                If _bf315Unit.SpargeConfig = "CCFG2PASS" Then
                    txtTMFCStat.Text = txtTMFCStat.Text & "Set TMFC2 address to 0" & vbCrLf
                Else
                    txtTMFCStat.Text = txtTMFCStat.Text & "TMFC2 not found." & vbCrLf
                    _tmfcConfigRequest = 2
                    btnCfgTMFC.IsChecked = False
                    ' A missing TMFC2 skips the remaining CCFG steps and goes straight to the SCFG
                    ' phase at state 25.
                    TMFCCfgState = 25
                    Exit Sub
                End If
                txtTMFCPrmpt.Text = "Please wait..." & vbCrLf & "Approximately 70 seconds remaining.."
                _bf315Unit.SpargeConfig = "CCFG3"
                TMFCCfgState = 4
                _tmfcConfigRequest = 10
            Case 4
                _bf315Unit.RequestUnitCfg = True
                Conn = 0
                While _bf315Unit.SpargeConfig <> "CCFG3PASS" And Conn < 10
                    Conn += 1
                    Thread.Sleep(2000)
                    _bf315Unit.RequestUnitCfg = True
                End While
                If _bf315Unit.SpargeConfig = "CCFG3PASS" Then
                    txtTMFCStat.Text = txtTMFCStat.Text & "Set TMFC3 address to 0" & vbCrLf
                Else
                    txtTMFCStat.Text = txtTMFCStat.Text & "TMFC3 not found." & vbCrLf
                    _tmfcConfigRequest = 2
                    btnCfgTMFC.IsChecked = False
                    ' Like state 3, a failure here skips ahead to the SCFG phase.
                    TMFCCfgState = 25
                    Exit Sub
                End If
                txtTMFCPrmpt.Text = "Please wait..." & vbCrLf & "Approximately 60 seconds remaining.."
                _bf315Unit.SpargeConfig = "CCFG4"
                TMFCCfgState = 5
                _tmfcConfigRequest = 10
            Case 5
                _bf315Unit.RequestUnitCfg = True
                Conn = 0
                While _bf315Unit.SpargeConfig <> "CCFG4PASS" And Conn < 10
                    Conn += 1
                    Thread.Sleep(2000)
                    _bf315Unit.RequestUnitCfg = True
                End While
                ' Both outcomes lead to state 25, because this is the last CCFG step.
                If _bf315Unit.SpargeConfig = "CCFG4PASS" Then
                    txtTMFCStat.Text = txtTMFCStat.Text & "Set TMFC4 address to 0" & vbCrLf
                    _tmfcConfigRequest = 2
                    btnCfgTMFC.IsChecked = False
                    TMFCCfgState = 25
                Else
                    txtTMFCStat.Text = txtTMFCStat.Text & "TMFC4 not found." & vbCrLf
                    _tmfcConfigRequest = 2
                    btnCfgTMFC.IsChecked = False
                    TMFCCfgState = 25
                    Exit Sub
                End If
            ' Starts the second phase. Its SCFG commands correspond to the nonzero addresses
            ' reported in the log (4, 5, 6, 7).
            Case 25
                txtTMFCPrmpt.Text = "Please wait..." & vbCrLf & "Approximately 50 seconds remaining.."
                _bf315Unit.SpargeConfig = "SCFG1"
                TMFCCfgState = 6
                _tmfcConfigRequest = 10
            Case 6
                _bf315Unit.RequestUnitCfg = True
                Conn = 0
                While _bf315Unit.SpargeConfig <> "SCFG1PASS" And Conn < 10
                    Conn += 1
                    Thread.Sleep(2000)
                    _bf315Unit.RequestUnitCfg = True
                End While
                If _bf315Unit.SpargeConfig = "SCFG1PASS" Then
                    txtTMFCStat.Text = txtTMFCStat.Text & "Set TMFC1 address to 4" & vbCrLf
                    _tmfcConfigRequest = 2
                    btnCfgTMFC.IsChecked = False
                    TMFCCfgState = 26
                Else
                    txtTMFCStat.Text = txtTMFCStat.Text & "TMFC1 not found." & vbCrLf
                    ' A missing TMFC1 in this phase also restarts from state 0, unlike later SCFG
                    ' failures, which continue to the overlay step.
                    TMFCCfgState = 0
                    btnCfgTMFC.IsChecked = False
                    Exit Sub
                End If
            Case 26
                txtTMFCPrmpt.Text = "Please wait..." & vbCrLf & "Approximately 40 seconds remaining.."
                _bf315Unit.SpargeConfig = "SCFG2"
                TMFCCfgState = 7
                _tmfcConfigRequest = 10
            Case 7
                _bf315Unit.RequestUnitCfg = True
                ' Conn has no explicit reset here, but it is still 0 because each call enters only
                ' this branch.
                While _bf315Unit.SpargeConfig <> "SCFG2PASS" And Conn < 10
                    Conn += 1
                    Thread.Sleep(2000)
                    _bf315Unit.RequestUnitCfg = True
                End While
                If _bf315Unit.SpargeConfig = "SCFG2PASS" Then
                    txtTMFCStat.Text = txtTMFCStat.Text & "Set TMFC2 address to 5" & vbCrLf
                Else
                    txtTMFCStat.Text = txtTMFCStat.Text & "TMFC2 not found." & vbCrLf
                    _tmfcConfigRequest = 2
                    btnCfgTMFC.IsChecked = False
                    ' A missing TMFC2 skips the remaining SCFG steps and goes to the overlay setup
                    ' at state 10.
                    TMFCCfgState = 10
                    Exit Sub
                End If
                txtTMFCPrmpt.Text = "Please wait..." & vbCrLf & "Approximately 30 seconds remaining.."
                _bf315Unit.SpargeConfig = "SCFG3"
                TMFCCfgState = 8
                _tmfcConfigRequest = 10
            Case 8
                _bf315Unit.RequestUnitCfg = True
                Conn = 0
                While _bf315Unit.SpargeConfig <> "SCFG3PASS" And Conn < 10
                    Conn += 1
                    Thread.Sleep(2000)
                    _bf315Unit.RequestUnitCfg = True
                End While
                ' As in state 7, success continues in the same call by issuing SCFG4 and moving to
                ' state 9.
                If _bf315Unit.SpargeConfig = "SCFG3PASS" Then
                    txtTMFCStat.Text = txtTMFCStat.Text & "Set TMFC3 address to 6" & vbCrLf
                Else
                    txtTMFCStat.Text = txtTMFCStat.Text & "TMFC3 not found." & vbCrLf
                    _tmfcConfigRequest = 2
                    btnCfgTMFC.IsChecked = False
                    TMFCCfgState = 10
                    Exit Sub
                End If
                txtTMFCPrmpt.Text = "Please wait..." & vbCrLf & "Approximately 20 seconds remaining.."
                _bf315Unit.SpargeConfig = "SCFG4"
                TMFCCfgState = 9
                _tmfcConfigRequest = 10
            Case 9
                _bf315Unit.RequestUnitCfg = True
                Conn = 0
                While _bf315Unit.SpargeConfig <> "SCFG4PASS" And Conn < 10
                    Conn += 1
                    Thread.Sleep(2000)
                    _bf315Unit.RequestUnitCfg = True
                End While
                ' Both outcomes of the last SCFG step lead to state 10.
                If _bf315Unit.SpargeConfig = "SCFG4PASS" Then
                    txtTMFCStat.Text = txtTMFCStat.Text & "Set TMFC4 address to 7" & vbCrLf
                    _tmfcConfigRequest = 2
                    Thread.Sleep(100)
                    btnCfgTMFC.IsChecked = False
                    TMFCCfgState = 10
                Else
                    txtTMFCStat.Text = txtTMFCStat.Text & "TMFC4 not found." & vbCrLf
                    _tmfcConfigRequest = 2
                    btnCfgTMFC.IsChecked = False
                    TMFCCfgState = 10
                    Exit Sub
                End If
            Case 10
                ' Clears the status log again, so the lines logged for the earlier steps are no
                ' longer shown once the overlay step begins.
                txtTMFCStat.Text = ""
                txtTMFCPrmpt.Text = "Please wait..." & vbCrLf & "Approximately 10 seconds remaining.."
                ' The overlay command is polled for in state 11, where the expected reply is
                ' "CCFGOPASS".
                _bf315Unit.SpargeConfig = "CCFGOVL"
                TMFCCfgState = 11
                _tmfcConfigRequest = 10
            Case 11
                _bf315Unit.RequestUnitCfg = True
                Conn = 0
                While _bf315Unit.SpargeConfig <> "CCFGOPASS" And Conn < 10
                    Conn += 1
                    Thread.Sleep(2000)
                    _bf315Unit.RequestUnitCfg = True
                End While
                ' The overlay result is only logged. Found or not, the sequence proceeds to state
                ' 12.
                If _bf315Unit.SpargeConfig = "CCFGOPASS" Then
                    txtTMFCStat.Text = txtTMFCStat.Text & "Set Ovly TMFC address to 8" & vbCrLf
                Else
                    txtTMFCStat.Text = txtTMFCStat.Text & "Ovly TMFC not found." & vbCrLf
                End If
                _tmfcConfigRequest = 2
                btnCfgTMFC.IsChecked = False
                TMFCCfgState = 12
            Case 12
                ' The second assignment appends to the first, so both sentences show together in
                ' the prompt.
                txtTMFCPrmpt.Text = "TMFC configuration is complete."
                txtTMFCPrmpt.Text = txtTMFCPrmpt.Text & "Touch 'Configure TMFCs' to start a new configuration process."
                ' Leaves SpargeConfig as "DISCOVER", re-enables the discover button, and resets to
                ' state 0 so the next press starts a fresh run.
                _bf315Unit.SpargeConfig = "DISCOVER"
                btnDiscTMFC.IsEnabled = True
                TMFCCfgState = 0
                btnCfgTMFC.IsChecked = False

        End Select

    End Sub
    Private Sub btnDrive_Checked(sender As Object, e As RoutedEventArgs) Handles btnDrive.Checked
        ' Checking the toggle opens its context menu. Unchecking it does not close the menu.
        btnDrive.ContextMenu.IsOpen = True
    End Sub

    ''' <summary>
    ''' Unlike the other tab handlers, this one neither sets mbUpdateIP nor calls
    ''' DisposeServiceScreen, because it is the Service screen being shown.
    ''' </summary>
    Private Sub tabService_Click(sender As Object, e As RoutedEventArgs) Handles tabService.Click
        tabSystem.IsChecked = False
        tabSoftware.IsChecked = False
        tabRecipe.IsChecked = False
        tabHardware.IsChecked = False
        tabDiagnostic.IsChecked = False
        tabService.IsChecked = True

        pnlSystem.Visibility = Windows.Visibility.Hidden
        pnlSoftware.Visibility = Windows.Visibility.Hidden
        pnlHardware.Visibility = Windows.Visibility.Hidden
        pnlRecipe.Visibility = Windows.Visibility.Hidden
        pnlDiagnostic.Visibility = Windows.Visibility.Hidden

        ' Builds the AnalogIoPanel only once and reuses it on repeated clicks. It is placed in row
        ' 0, column 0 of MainGrid, spanning 4 columns, over the hidden panels.
        If _servicePanel Is Nothing Then
            _servicePanel = New AnalogIoPanel(_bf315Unit)
            Grid.SetRow(_servicePanel, 0)
            Grid.SetColumn(_servicePanel, 0)
            Grid.SetColumnSpan(_servicePanel, 4)
            MainGrid.Children.Add(_servicePanel)
        End If

    End Sub
    ''' <summary>
    ''' Delegates to ShowSystemTab so the same setup can be reached without a click.
    ''' </summary>
    Private Sub tabSystem_Click(sender As Object, e As RoutedEventArgs) Handles tabSystem.Click
        ShowSystemTab()
    End Sub
    ''' <summary>
    ''' Selects the System tab, tears down any Service screen and shows pnlSystem.
    ''' </summary>
    Private Sub ShowSystemTab()
        tabSoftware.IsChecked = False
        tabHardware.IsChecked = False
        tabRecipe.IsChecked = False
        tabService.IsChecked = False
        tabDiagnostic.IsChecked = False
        tabSystem.IsChecked = True
        mbUpdateIP = True
        DisposeServiceScreen()
        pnlSystem.Visibility = Windows.Visibility.Visible
        pnlSoftware.Visibility = Windows.Visibility.Hidden
        pnlHardware.Visibility = Windows.Visibility.Hidden
        pnlRecipe.Visibility = Windows.Visibility.Hidden
        pnlDiagnostic.Visibility = Windows.Visibility.Hidden
        ' Asks the unit for its hardware, unit and loop configuration so the System panel can show
        ' current values.
        _bf315Unit.RequestHdwCfg = True
        _bf315Unit.RequestUnitCfg = True
        _bf315Unit.RequestLoopCfg = True
        ' Drops the diagnostic collections and status object so they are built again when the
        ' Diagnostic tab is next used.
        ocDiagParams = Nothing
        oMaintStatus = Nothing
        lcvDiagParams = Nothing

        RefSysTmr = 1
    End Sub

    ''' <summary>
    ''' Used by every tab except Service so that the service panel never stays alive behind another
    ''' tab.
    ''' </summary>
    Private Sub DisposeServiceScreen()
        If _servicePanel IsNot Nothing Then
            ' Overrides are released before the panel is removed and the reference cleared.
            ' Skipping this would leave whatever the panel overrode in place after the screen
            ' closes.
            _servicePanel.ReleaseServiceOverrides()
            _servicePanel.Visibility = Windows.Visibility.Hidden
            If MainGrid.Children.Contains(_servicePanel) Then
                MainGrid.Children.Remove(_servicePanel)
            End If
            ' Clearing the field makes the next Service click build a new AnalogIoPanel.
            _servicePanel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shows the Software panel, refreshes its contents and sets the maintenance mode display from
    ''' the shared timer.
    ''' </summary>
    Private Sub tabSoftware_Click(sender As Object, e As RoutedEventArgs) Handles tabSoftware.Click
        tabSystem.IsChecked = False
        tabHardware.IsChecked = False
        tabRecipe.IsChecked = False
        tabService.IsChecked = False
        tabDiagnostic.IsChecked = False
        tabSoftware.IsChecked = True
        mbUpdateIP = True

        DisposeServiceScreen()
        pnlSystem.Visibility = Windows.Visibility.Hidden
        pnlSoftware.Visibility = Windows.Visibility.Visible
        pnlHardware.Visibility = Windows.Visibility.Hidden
        pnlRecipe.Visibility = Windows.Visibility.Hidden
        pnlDiagnostic.Visibility = Windows.Visibility.Hidden
        RefreshSoftware()
        ' Both labels get an opaque dark grey brush (alpha 255, RGB 61, 61, 63).
        lblDate.Foreground = New SolidColorBrush(Color.FromArgb(255, 61, 61, 63))
        lblTime.Foreground = New SolidColorBrush(Color.FromArgb(255, 61, 61, 63))
        ' Any positive MaintModeTimer shows maintenance mode as set. Zero or a negative value
        ' resets it.
        If PublicData.MaintModeTimer > 0 Then
            SetMaintMode()
        Else
            ResetMaintMode()
        End If

    End Sub

    ''' <summary>
    ''' Shows the Recipe panel and reloads the recipe list each time the tab is opened.
    ''' </summary>
    Private Sub tabRecipe_Click(sender As Object, e As RoutedEventArgs) Handles tabRecipe.Click
        tabSystem.IsChecked = False
        tabHardware.IsChecked = False
        tabSoftware.IsChecked = False
        tabService.IsChecked = False
        tabDiagnostic.IsChecked = False
        tabRecipe.IsChecked = True
        mbUpdateIP = True

        DisposeServiceScreen()
        pnlSystem.Visibility = Windows.Visibility.Hidden
        pnlSoftware.Visibility = Windows.Visibility.Hidden
        pnlHardware.Visibility = Windows.Visibility.Hidden
        pnlDiagnostic.Visibility = Windows.Visibility.Hidden
        pnlRecipe.Visibility = Windows.Visibility.Visible
        RefreshRecipes()

    End Sub

    ''' <summary>
    ''' Opening the Hardware tab hides the scan button and shows the Hardware panel.
    ''' </summary>
    Private Sub tabHardware_Click(sender As Object, e As RoutedEventArgs) Handles tabHardware.Click
        btnScan.Visibility = Windows.Visibility.Hidden
        ' Resets the TMFC sequence and _tmfcConfigRequest to 0, so any configuration run in
        ' progress is abandoned and the next one starts from state 0.
        TMFCCfgState = 0
        _tmfcConfigRequest = 0
        tabSystem.IsChecked = False
        tabSoftware.IsChecked = False
        tabRecipe.IsChecked = False
        tabService.IsChecked = False
        tabDiagnostic.IsChecked = False
        tabHardware.IsChecked = True
        DisposeServiceScreen()
        pnlSystem.Visibility = Windows.Visibility.Hidden
        pnlSoftware.Visibility = Windows.Visibility.Hidden
        pnlHardware.Visibility = Windows.Visibility.Visible
        pnlRecipe.Visibility = Windows.Visibility.Hidden
        pnlDiagnostic.Visibility = Windows.Visibility.Hidden
        RefreshHardware()

    End Sub
End Class
