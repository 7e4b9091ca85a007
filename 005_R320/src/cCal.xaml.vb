' Code-behind for a calibration panel: operators enter probe calibration values and set up, start
' and stop an automatic calibration run for DO-type loops, all stored on the shared _unit object.
' Each numeric entry opens a WinNum dialog with fixed or loop-derived limits. The value is written
' only when the dialog returns True. The auto-cal flow starts in BtnAutoCal_Click, which opens the
' setup panel. The option and setpoint handlers then write modes and setpoints, but the option
' handlers do so only while _unit.AutoCalState is CAL_IDLE. BtnOK_Click moves the state to
' CAL_POLARIZE, and BtnCancel_Click or a finished run leads to AutoCalDone, which restores the
' idle layout.
#Region " Imports "

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports SOLLETRO

#End Region 'Imports

Partial Public Class CalibrationPanel
    Inherits System.Windows.Controls.UserControl

#Region " Properties - Accessors "

    Dim _resourceManager As System.Resources.ResourceManager
    ''' <summary>
    ''' Holds the calibration data, loop table and auto-cal state (AutoCalState, AutoCalLpNum, modes
    ''' and setpoints) that every handler here reads and writes.
    ''' </summary>
    Dim _unit As clsBF315Unit
    ''' <summary>
    ''' Index into _unit.Loops; UpdateDOCalMode refreshes it from lstLoops. Valid loop indexes are 0
    ''' to NUM_LOOPS - 1.
    ''' </summary>
    Dim _selectedLoop As Integer
    ''' <summary>
    ''' Type of the selected loop; it decides which auto-cal controls are offered and whether the N2
    ''' zero mode is forced.
    ''' </summary>
    Dim meLpType As clsBF315Loop.LpType
    ''' <summary>
    ''' Cleared by AutoCalDone when a run or setup is closed.
    ''' </summary>
    Dim bShowAutoCal As Boolean
    ''' <summary>
    ''' Both the loop count and a sentinel: AutoCalLpNum = NUM_LOOPS means all loops are calibrated
    ''' together, and -1 means no loop.
    ''' </summary>
    Private Const NUM_LOOPS As Integer = 32

#End Region 'Properties - Accessors

#Region " Event Handlers "


#Region " Sensor presposal Cal "
    ''' <summary>
    ''' Records a second (span) calibration point for DG CO2 loops. It stores the live raw mV and
    ''' the pH typed by the user, limited to 2 to 12, next to the first point already held in
    ''' ProbeCalmV1/ProbeCalpH1.
    ''' </summary>
    Private Sub btnC2pHSpan_Click(sender As Object, e As RoutedEventArgs) Handles btnC2pHSpan.Click
        Dim myWinNum As WinNum
        Dim slot, chan As Integer
        btnC2pHSpan.IsChecked = True

        ' Guards the Loops lookups below: a loop must be selected and in the range 0 to 31,
        ' otherwise nothing happens and the button is simply unchecked.
        If _selectedLoop >= 0 And _selectedLoop < NUM_LOOPS Then

            slot = _unit.Loops(_selectedLoop).InputModule
            chan = _unit.Loops(_selectedLoop).InputDevice

            ' mbFreeze stays True for the whole time the dialog is open and is cleared at the end
            ' of the outer If.
            mbFreeze = True

            myWinNum = New WinNum(sender, False, False)

            'get a value from the user
            Select Case meLpType
                ' Only DG CO2 loops take a pH span here. For other types mbFreeze is still set and
                ' cleared, but nothing is stored.
                Case clsBF315Loop.LpType.LT_DGC2
                    myWinNum.SetExistingValue("Set Span", txtCalP4.Text)
                    myWinNum.SetLimits(2, 12)
                    If myWinNum.ShowDialog = True Then
                        ' txtRaw must hold a numeric string for CSng. A span reading equal to the
                        ' stored first-point mV leaves the two points with no mV difference, so no
                        ' slope exists between them. That case shows an error and stores nothing.
                        If (CSng(txtRaw.Text) - _unit.ProbeCalmV1(slot, chan)) = 0 Then
                            Dim popup = New WinPopupMsg() With {
                                        .Header = _resourceManager.GetString("R320"),
                                        .Message = _resourceManager.GetString("sSpanErr"),
                                        .OKButton = True
                                        }

                            Dim location As Point
                            ' Places the popup 200 px left of and 10 px below btnSpan's top-left
                            ' corner, in screen coordinates.
                            location = btnSpan.PointToScreen(New Point(-200, 10))
                            popup.Left = location.X
                            popup.Top = location.Y

                            popup.ShowDialog()
                        Else
                            ' The order matters: both span values are written before
                            ' SaveProbeCalData saves them for this slot and channel with the
                            ' current time.
                            _unit.ProbeCalmV2(slot, chan) = txtRaw.Text
                            _unit.ProbeCalpH2(slot, chan) = myWinNum.ReturnValue
                            _unit.SaveProbeCalData(slot, chan, DateTime.Now)
                            _unit.Loops(_selectedLoop).ZeroStandard = 0
                            ' Set to 5 after a successful span, the same value the option handlers
                            ' use after a mode change.
                            miRefreshDelay = 5
                        End If
                    End If

            End Select
            mbFreeze = False
        End If
        btnC2pHSpan.IsChecked = False
    End Sub

    ''' <summary>
    ''' Edits a Presens calibration parameter in the range 0 to 100 on screen only. Red text and
    ''' mbPreSensEdit mark it as pending until btnSavPre or btnCanPre is clicked.
    ''' </summary>
    Private Sub btnCalP6_Click(sender As Object, e As RoutedEventArgs) Handles btnCalP6.Click
        Dim preval As Single
        btnCalP6.IsChecked = True
        Dim myWinNum = New WinNum(sender, False, False)
        myWinNum.SetExistingValue("Presens Cal Param6", txtCalP6.Text)
        myWinNum.SetLimits(0, 100)
        If myWinNum.ShowDialog = True Then
            preval = myWinNum.ReturnValue
            ' F1 keeps one decimal, for example 42.26 is shown as "42.3".
            txtCalP6.Text = preval.ToString("F1")
            txtCalP6.Foreground = Me.FindResource("bkRed")
            mbPreSensEdit = True
        End If
        btnCalP6.IsChecked = False
    End Sub

    ''' <summary>
    ''' Edits the Opto DO calibration pressure in mBar (500 to 5000), whole numbers only, for
    ''' example 1013.4 becomes "1013". The value goes to the text box only, and the button's Tag is
    ''' set to "Freeze".
    ''' </summary>
    Private Sub btnCalP7_Click(sender As Object, e As RoutedEventArgs) Handles btnCalP7.Click

        Dim myWinNum As WinNum
        Dim slot As Integer
        btnCalP7.IsChecked = True

        slot = _unit.Loops(_selectedLoop).InputDevice

        myWinNum = New WinNum(sender, False, False)

        myWinNum.SetExistingValue("Opto DO Cal mBar", txtCalP7.Text)
        myWinNum.SetLimits(500, 5000)
        If myWinNum.ShowDialog = True Then
            txtCalP7.Text = myWinNum.ReturnValue.ToString("F0")
            btnCalP7.Tag = "Freeze"
        End If
        btnCalP7.IsChecked = False
    End Sub

    ''' <summary>
    ''' Discards pending Presens edits by returning the text of P1 to P6 to gray and clearing
    ''' mbPreSensEdit. The text boxes keep whatever values were typed.
    ''' </summary>
    Private Sub btnCanPre_Click(sender As Object, e As RoutedEventArgs) Handles btnCanPre.Click
        txtCalP1.Foreground = Me.FindResource("gmDarkGray")
        txtCalP2.Foreground = Me.FindResource("gmDarkGray")
        txtCalP3.Foreground = Me.FindResource("gmDarkGray")
        txtCalP4.Foreground = Me.FindResource("gmDarkGray")
        txtCalP5.Foreground = Me.FindResource("gmDarkGray")
        txtCalP6.Foreground = Me.FindResource("gmDarkGray")

        mbPreSensEdit = False
        btnCanPre.IsChecked = False
    End Sub

    ''' <summary>
    ''' Same reset as btnCanPre, but SavePresensCalData runs before mbPreSensEdit is cleared.
    ''' </summary>
    Private Sub btnSavPre_Click(sender As Object, e As RoutedEventArgs) Handles btnSavPre.Click
        txtCalP1.Foreground = Me.FindResource("gmDarkGray")
        txtCalP2.Foreground = Me.FindResource("gmDarkGray")
        txtCalP3.Foreground = Me.FindResource("gmDarkGray")
        txtCalP4.Foreground = Me.FindResource("gmDarkGray")
        txtCalP5.Foreground = Me.FindResource("gmDarkGray")
        txtCalP6.Foreground = Me.FindResource("gmDarkGray")

        SavePresensCalData()

        mbPreSensEdit = False
        btnSavPre.IsChecked = False
    End Sub

#End Region
    ''' <summary>
    ''' Turns the ISM module's info string into a number. It takes the last 10 characters and joins
    ''' characters 1-2, 4-5 and the final 4. For example, "12.34.5678" becomes "12345678", which
    ''' returns 12345678. Anything that is not numeric returns 0.
    ''' </summary>
    Private Function GetISMFWRev() As Long
        Dim ismFWRev As String
        ismFWRev = _unit.HdwModInfo(clsBF315Module.eType.ISM)
        ismFWRev = Microsoft.VisualBasic.Right(ismFWRev, 10)
        ismFWRev = Microsoft.VisualBasic.Left(ismFWRev, 2) + Mid(ismFWRev, 4, 2) + Microsoft.VisualBasic.Right(ismFWRev, 4)

        If IsNumeric(ismFWRev) Then
            Return CLng(ismFWRev)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns True unconditionally.
    ''' </summary>
    Private Function IsRawValStable() As Boolean
        Dim tmpBool As Boolean

        tmpBool = True
        Return tmpBool
    End Function

    ''' <summary>
    ''' Opens the auto-cal setup view. It shows Cal All and the auto-cal panel, hides the Presens
    ''' save/cancel buttons and disables the manual zero, span and std buttons. The two updates
    ''' below then run with mbDoAutoCal already True.
    ''' </summary>
    Private Sub BtnAutoCal_Click(sender As Object, e As RoutedEventArgs) Handles btnAutoCal.Click
        btnAutoCal.IsChecked = False
        btnAutoCal.Visibility = Visibility.Hidden
        btnCalAll.Visibility = Visibility.Visible
        grdStable.Visibility = Visibility.Hidden
        pnlAutoCal.Visibility = Visibility.Visible
        btnSavPre.Visibility = Visibility.Hidden
        btnCanPre.Visibility = Visibility.Hidden
        mbDoAutoCal = True
        btnZero.IsEnabled = False
        btnSpan.IsEnabled = False
        btnStd.IsEnabled = False
        ' With mode True and the unit idle, UpdateDOCalMode changes nothing for DO loops, so the
        ' layout set above remains. Non-DO loops have the auto-cal controls hidden again.
        UpdateDOCalMode(mbDoAutoCal)
        UpdateDOAUTOCal(mbDoAutoCal)
    End Sub
    ''' <summary>
    ''' Forces the zero mode to "N2" in two cases. The first is when the selected loop is DGDO or
    ''' SSDO. The second is when any of Loops(2) to Loops(5) is SSDO or DGDO and Cal All is checked.
    ''' Example: selected loop LT_DO, Loops(3) DGDO and Cal All checked gives N2; with Cal All
    ''' unchecked the mode is left as it was.
    ''' </summary>
    Private Sub UpdateDOAUTOCal(ByVal mbMode As Boolean)
        Dim strCurrZMode = _unit.AutoCalZeroMode
        Dim bDO As Boolean = False
        Dim type As clsBF315Loop.LpType
        Dim i As Integer
        For i = 0 To 3
            type = _unit.Loops(i + 2).LoopType
            If type = clsBF315Loop.LpType.LT_SSDO Or type = clsBF315Loop.LpType.LT_DGDO Then
                bDO = True
            End If
        Next
        Dim bTooLate As Boolean?
        ' optCalAll.IsChecked is a Boolean?; a Nothing value tests as False in the If below.
        bTooLate = If(bDO, optCalAll.IsChecked, False)
        bTooLate = If(meLpType = clsBF315Loop.LpType.LT_DGDO Or meLpType = clsBF315Loop.LpType.LT_SSDO, True, bTooLate)
        If bTooLate Then
            _unit.AutoCalZeroMode = "N2"
        End If
    End Sub

    ''' <summary>
    ''' Sets the auto-cal and manual buttons for the current loop. A DO loop with the unit idle and
    ''' mode False offers auto-cal and manual buttons. During a run, the controls lock only when
    ''' this loop or all loops (NUM_LOOPS) are being calibrated. Idle with mode True leaves the
    ''' layout untouched. Non-DO loops hide auto-cal entirely.
    ''' </summary>
    Private Sub UpdateDOCalMode(ByVal mbMode As Boolean)
        ' When an item is selected in lstLoops, it also refreshes _selectedLoop from that
        ' selection.
        Dim lp As LpItems = lstLoops.SelectedItem
        If lstLoops.SelectedItem IsNot Nothing Then _selectedLoop = lp.LpNum
        If meLpType = clsBF315Loop.LpType.LT_DO Or meLpType = clsBF315Loop.LpType.LT_DGDO Or meLpType = clsBF315Loop.LpType.LT_SSDO Then
            If (_unit.AutoCalState = AutoCalState.CAL_IDLE) And Not mbMode Then
                'does both individual and serves as an indication if it's ok to start auto cal
                btnAutoCal.Visibility = Visibility.Visible
                btnZero.IsEnabled = True
                btnSpan.IsEnabled = True
                btnStd.IsEnabled = True
            Else
                If _unit.AutoCalState <> AutoCalState.CAL_IDLE Then
                    ' While this loop or all loops are running, OK is disabled as well. BtnOK can
                    ' only act again once AutoCalDone re-enables it.
                    If (_selectedLoop = _unit.AutoCalLpNum) Or _unit.AutoCalLpNum = NUM_LOOPS Then
                        btnCalAll.Visibility = Visibility.Visible
                        pnlAutoCal.Visibility = Visibility.Visible
                        btnZero.IsEnabled = False
                        btnSpan.IsEnabled = False
                        btnStd.IsEnabled = False
                        btnOK.IsEnabled = False
                    Else
                        btnCalAll.Visibility = Visibility.Hidden
                        pnlAutoCal.Visibility = Visibility.Hidden
                        btnAutoCal.Visibility = Visibility.Visible
                        ' Another loop is under auto-cal, so the button is shown but cannot start
                        ' a second run.
                        btnAutoCal.IsEnabled = False
                    End If
                End If
            End If
        Else
            pnlAutoCal.Visibility = Visibility.Hidden
            btnCalAll.Visibility = Visibility.Hidden
            btnAutoCal.Visibility = Visibility.Hidden
            btnZero.IsEnabled = True
            btnSpan.IsEnabled = True
            btnStd.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Reacts according to state. When idle, it asks for confirmation and starts a run by setting
    ''' CAL_POLARIZE. At CAL_DONE or any higher state, it returns to idle and tidies the UI. Any
    ''' other state leaves everything as is.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        'first part of subroutine does buttons
        btnOK.Content = Me.FindResource("btnCheckOn")
        btnOK.IsChecked = True

        Select Case _unit.AutoCalState
            Case AutoCalState.CAL_IDLE
                ' start autocal for selected loop
                If PublicData.MsgBox(_resourceManager.GetString("sStartAutoCal"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then
                    ' Keeps the all-loops sentinel set by OptCalAll; otherwise the run targets the
                    ' selected loop.
                    If _unit.AutoCalLpNum <> NUM_LOOPS Then
                        _unit.AutoCalLpNum = _selectedLoop
                    End If
                    _unit.AutoCalState = AutoCalState.CAL_POLARIZE
                End If
            ' Sets CAL_IDLE before AutoCalDone, so AutoCalDone takes its idle branch and clears
            ' the lstLoops selection.
            Case Is >= AutoCalState.CAL_DONE
                'cleanup autocalend
                _unit.AutoCalState = AutoCalState.CAL_IDLE
                AutoCalDone()
        End Select

        btnOK.IsChecked = False
        btnOK.Content = Me.FindResource("btnCheckOff")
    End Sub

    ''' <summary>
    ''' With a state above zero, it stops the run after confirmation. Otherwise, if the Cal All
    ''' option is visible, it closes the setup panel and restores the manual buttons without
    ''' touching _unit. In any remaining case it calls AutoCalDone.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        btnCancel.IsChecked = True
        btnCancel.Content = Me.FindResource("btnCancelOn")

        If (_unit.AutoCalState > 0) Then
            If PublicData.MsgBox(_resourceManager.GetString("sStopAutoCal"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then
                AutoCalDone()
            End If
        Else
            ' This branch closes the setup panel when no run has started.
            If optCalAll.Visibility = Visibility.Visible Then
                'cancel calAllScreen
                pnlAutoCal.Visibility = Visibility.Hidden
                btnCalAll.Visibility = Visibility.Hidden
                btnAutoCal.Visibility = Visibility.Visible
                btnZero.IsEnabled = True
                btnSpan.IsEnabled = True
                btnStd.IsEnabled = True
            Else
                AutoCalDone()
            End If
        End If

        btnCancel.IsChecked = False
        btnCancel.Content = Me.FindResource("btnCancelOff")
    End Sub
    ''' <summary>
    ''' Returns everything to the idle layout: state CAL_IDLE, no target loop (-1), Cal All
    ''' unchecked, OK and Cancel enabled, and mbDoAutoCal False.
    ''' </summary>
    Private Sub AutoCalDone()
        ' Only an already idle unit clears the loop selection; a non-idle one is written -1 and
        ' then CAL_IDLE.
        If _unit.AutoCalState = AutoCalState.CAL_IDLE Then
            lstLoops.SelectedItem = Nothing
        Else
            _unit.AutoCalState = -1
        End If
        _unit.AutoCalState = AutoCalState.CAL_IDLE
        _unit.AutoCalLpNum = -1
        btnOK.IsEnabled = True
        bShowAutoCal = False
        optCalAll.IsChecked = False
        pnlAutoCal.Visibility = Visibility.Hidden
        btnCalAll.Visibility = Visibility.Hidden
        btnAutoCal.Visibility = Visibility.Visible
        btnAutoCal.IsEnabled = True
        mbDoAutoCal = False
        If Not btnCancel.IsEnabled Then
            btnCancel.IsEnabled = True
        End If
    End Sub
    ''' <summary>
    ''' Every option handler below returns at once unless the unit is idle, so modes cannot change
    ''' during a run.
    ''' </summary>
    Private Sub OptN2_Click(sender As Object, e As RoutedEventArgs) Handles optN2.Click

        If _unit.AutoCalState <> AutoCalState.CAL_IDLE Then Return

        _unit.AutoCalZeroMode = "N2"
        ' optN2 and optElec are kept mutually exclusive by hand by mirroring the clicked box's
        ' state.
        optElec.IsChecked = Not (optN2.IsChecked)
        refreshAutoCal()
        miRefreshDelay = 5
    End Sub
    Private Sub OptElec_Click(sender As Object, e As RoutedEventArgs) Handles optElec.Click

        If _unit.AutoCalState <> AutoCalState.CAL_IDLE Then Return
        'check for DO active, does not impact N2
        _unit.AutoCalZeroMode = "Electronic"
        optN2.IsChecked = Not (optElec.IsChecked)
        ' Runs after "Electronic" is written, so a DO setup that needs N2 switches the mode
        ' straight back to "N2".
        UpdateDOAUTOCal(mbDoAutoCal)
        refreshAutoCal()
        miRefreshDelay = 5
    End Sub
    Private Sub OptInV_Click(sender As Object, e As RoutedEventArgs) Handles optInV.Click

        If _unit.AutoCalState <> AutoCalState.CAL_IDLE Then Return

        _unit.AutoCal100Mode = "InVessel"
        refreshAutoCal()
        miRefreshDelay = 5
    End Sub
    Private Sub OptOutV_Click(sender As Object, e As RoutedEventArgs) Handles optOutV.Click

        If _unit.AutoCalState <> AutoCalState.CAL_IDLE Then Return

        _unit.AutoCal100Mode = "OutVessel"
        refreshAutoCal()
        miRefreshDelay = 5
    End Sub
    Private Sub OptAtm_Click(sender As Object, e As RoutedEventArgs) Handles optAtm.Click

        If _unit.AutoCalState <> AutoCalState.CAL_IDLE Then Return

        _unit.AutoCal100Mode = "Atmospheric"
        refreshAutoCal()
        miRefreshDelay = 5
    End Sub
    ''' <summary>
    ''' Toggles AutoCalLpNum between NUM_LOOPS (all) and -1. A specific loop number, such as 5, also
    ''' becomes NUM_LOOPS.
    ''' </summary>
    Private Sub OptCalAll_Click(sender As Object, e As RoutedEventArgs) Handles optCalAll.Click

        If _unit.AutoCalState <> AutoCalState.CAL_IDLE Then Return

        Dim iTmp As Integer = _unit.AutoCalLpNum
        If iTmp = NUM_LOOPS Then
            iTmp = -1
            _unit.AutoCalLpNum = iTmp
        Else
            iTmp = NUM_LOOPS
            _unit.AutoCalLpNum = iTmp
        End If
        Dim bTooLate As Boolean?
        bTooLate = optCalAll.IsChecked
        ' N2 is re-checked only when Cal All is checked and polProbeTypeCalAll is True.
        bTooLate = If(polProbeTypeCalAll, bTooLate, False)
        If bTooLate Then
            UpdateDOAUTOCal(mbDoAutoCal)
        End If
    End Sub

    ''' <summary>
    ''' Sets the auto-cal agitation setpoint within Loops(0)'s setpoint limits. Any exception is
    ''' shown with its stack trace and written to the event log file when a logger exists.
    ''' </summary>
    Private Sub BtnAgitSP_Click(sender As Object, e As RoutedEventArgs) Handles btnAgitSP.Click
        Try
            Dim miAgitLoLimit As Double = _unit.Loops(0).SPLowLimit
            Dim miAgitHiLimit As Double = _unit.Loops(0).SPHighLimit
            Dim myWinNum As WinNum
            btnAgitSP.IsChecked = True
            myWinNum = New WinNum(sender, False, False)
            myWinNum.SetExistingValue("Agitation SP", txtAgit.Text)
            myWinNum.SetLimits(miAgitLoLimit, miAgitHiLimit)
            If myWinNum.ShowDialog = True Then
                _unit.AutoCalAgitSP = myWinNum.ReturnValue
            End If
            btnAgitSP.IsChecked = False
            refreshAutoCal()
            miRefreshDelay = 3
        Catch ex As Exception
            PublicData.MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:AutoCal-Do-btnAgitSPClick")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the agitation handler, with limits taken from Loops(1).
    ''' </summary>
    Private Sub BtnTemp_Click(sender As Object, e As RoutedEventArgs) Handles btnTempSP.Click

        Try
            Dim miTempLoLimit As Double = _unit.Loops(1).SPLowLimit
            Dim miTempHiLimit As Double = _unit.Loops(1).SPHighLimit
            Dim myWinNum As WinNum
            btnTempSP.IsChecked = True
            myWinNum = New WinNum(sender, False, False)
            myWinNum.SetExistingValue("Temperature SP", txtTemp.Text)
            myWinNum.SetLimits(miTempLoLimit, miTempHiLimit)
            If myWinNum.ShowDialog = True Then
                _unit.AutoCalTempSP = myWinNum.ReturnValue
            End If
            btnTempSP.IsChecked = False
            refreshAutoCal()
            miRefreshDelay = 3
        Catch ex As Exception
            PublicData.MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:AutoCal-Do-btnTempSP")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    Private Sub BtnGasSP_Click(sender As Object, e As RoutedEventArgs) Handles btnGasSP.Click
        Try
            Dim miFlowLoLimit As Double
            Dim miFlowHiLimit As Double
            Dim iUnits As String
            ' A single TMFC uses Loops(13)'s setpoint limits. Otherwise the range runs from the
            ' unit's minimum mix flow to its total mix flow.
            If _unit.NumTMFCs = 1 Then
                miFlowLoLimit = _unit.Loops(13).SPLowLimit
                miFlowHiLimit = _unit.Loops(13).SPHighLimit
                iUnits = _unit.Loops(13).Units
            Else
                'TMFC Mix
                miFlowLoLimit = _unit.MinMixFlow
                miFlowHiLimit = _unit.MixTotalFlow
                iUnits = _unit.Loops(14).Units
            End If
            Dim myWinNum As WinNum
            btnGasSP.IsChecked = True
            myWinNum = New WinNum(sender, False, False)
            myWinNum.SetExistingValue("GasFlow SP", txtGas.Text)
            myWinNum.SetLimits(miFlowLoLimit, miFlowHiLimit)
            If myWinNum.ShowDialog = True Then
                _unit.AutoCalFlowSP = myWinNum.ReturnValue
                ' Reads the value back from _unit, so the box shows what the unit accepted rather
                ' than the raw dialog value.
                txtGas.Text = _unit.AutoCalFlowSP
            End If
            btnGasSP.IsChecked = False
            refreshAutoCal()
            miRefreshDelay = 3
        Catch ex As Exception
            PublicData.MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:AutoCal-Do-btnGasSP")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The 100-point calibration factor (-100 to 100) is stored in the selected loop's OnModeScale.
    ''' It is read back into txtCalFac after the write.
    ''' </summary>
    Private Sub BtnCalFac_Click(sender As Object, e As RoutedEventArgs) Handles btnCalFac.Click

        Dim myWinNum As WinNum
        btnCalFac.IsChecked = True
        myWinNum = New WinNum(sender, False, False)
        myWinNum.SetExistingValue("Cal Factor 100Pt", txtCalFac.Text)

        myWinNum.SetLimits(-100, 100)
        If myWinNum.ShowDialog = True Then
            _unit.Loops(_selectedLoop).OnModeScale = myWinNum.ReturnValue
            txtCalFac.Text = _unit.Loops(_selectedLoop).OnModeScale
        End If
        btnCalFac.IsChecked = False
        refreshAutoCal()
        miRefreshDelay = 3
    End Sub

    ''' <summary>
    ''' The 0-point calibration factor (-100 to 100) is stored in the selected loop's AgitBoostInc,
    ''' the same field BtnDefCalFac resets.
    ''' </summary>
    Private Sub BtnCalFacL_Click(sender As Object, e As RoutedEventArgs) Handles btnCalFacL.Click
        Dim myWinNum As WinNum
        btnCalFacL.IsChecked = True
        myWinNum = New WinNum(sender, False, False)
        myWinNum.SetExistingValue("Cal Factor 0Pt", txtCalFacL.Text)

        myWinNum.SetLimits(-100, 100)
        If myWinNum.ShowDialog = True Then
            _unit.Loops(_selectedLoop).AgitBoostInc = myWinNum.ReturnValue
            txtCalFacL.Text = _unit.Loops(_selectedLoop).AgitBoostInc
        End If
        btnCalFacL.IsChecked = False
        refreshAutoCal()
        miRefreshDelay = 3
    End Sub

    ''' <summary>
    ''' Polarization time for the run, 1 to 600, stored in AutoCalPolMins.
    ''' </summary>
    Private Sub BtnPolTime_Click(sender As Object, e As RoutedEventArgs) Handles btnPolTime.Click
        Try
            Dim myWinNum As WinNum
            btnPolTime.IsChecked = True
            myWinNum = New WinNum(sender, False, False)
            myWinNum.SetExistingValue("Polartizarion Time", txtPol.Text)
            myWinNum.SetLimits(1, 600)
            If myWinNum.ShowDialog Then
                _unit.AutoCalPolMins = myWinNum.ReturnValue
            End If
            btnPolTime.IsChecked = False
            refreshAutoCal()
            miRefreshDelay = 3
        Catch ex As Exception
            PublicData.MsgBox(ex.Message + vbCrLf + vbCrLf + ex.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:AutoCal-Do-btnPolTime")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, resets the selected loop's two calibration factors. The 0-point one
    ''' (AgitBoostInc) becomes 0.03 and the 100-point one (OnModeScale) becomes 0.3. Cancel unchecks
    ''' the button and changes nothing.
    ''' </summary>
    Private Sub BtnDefCalFac_Click(sender As Object, e As RoutedEventArgs) Handles btnDefCalFac.Click

        Dim newVal As Double


        If PublicData.MsgBox(_resourceManager.GetString("sSetCalDef"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.Cancel Then
            btnDefCalFac.IsChecked = False
            Return
        End If
        newVal = 0.03
        _unit.Loops(_selectedLoop).AgitBoostInc = newVal
        newVal = 0.3
        _unit.Loops(_selectedLoop).OnModeScale = newVal
        btnDefCalFac.IsChecked = False
    End Sub

#End Region 'Event Handlers

End Class
