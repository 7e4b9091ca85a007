' Runs the diagnostic tab of the maintenance panel. CreateDiagTable builds the rows of an
' ObservableCollection of DiagParameters once, in a fixed order, and binds them to dgvDiagSummary
' through a ListCollectionView. RefreshDiagnostics then walks the rows in that same order with a
' running itemIndex, writing a status into each row. Because of this, the build and refresh
' sequences must change together. The small handlers around them serve other controls: the Pump4
' and Volume toggles open yes/no context menus that mark the screen dirty, and ConfigMaintMode
' enables the maintenance reset buttons only while a maintenance key is present.
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl
#Region " DIAGNOSTIC PAGE EVENTS and SUB ROUTINES "
    '******************************************************************************
    ' Diag Screen Interface -  Diagnostic Function Screen 
    '
    '******************************************************************************
    '**  Diagnostic Menu Events *****************************************************

    Private Sub btnPump4_Checked(ByVal sender As System.Object, _
       ByVal e As System.Windows.RoutedEventArgs) Handles btnPump4.Checked

        ' Checking the toggle only opens its context menu. The menu's Closed handler unchecks it
        ' again, so every click raises Checked and reopens the menu instead of leaving the button
        ' latched.
        btnPump4.ContextMenu.IsOpen = True

    End Sub

    Private Sub mnuPump4_Closed(ByVal sender As System.Object, _
                        ByVal e As System.Windows.RoutedEventArgs) Handles mnuPump4.Closed

        ' Unchecking here is what lets the next click raise Checked again.
        btnPump4.IsChecked = False

    End Sub

    Private Sub mnuP4Yes_Click(ByVal sender As System.Object, _
         ByVal e As System.Windows.RoutedEventArgs) Handles mnuP4Yes.Click

        ' The chosen header becomes the text of txtPump4. CreateDiagTable later compares this text
        ' against mnuP4Yes.Header to decide whether the pump 4 maintenance controls are shown.
        btnPump4.IsChecked = False
        txtPump4.Text = mnuP4Yes.Header
        bP4Edit = True
        mbDirty = True

    End Sub

    Private Sub mnuP4No_Click(ByVal sender As System.Object, _
        ByVal e As System.Windows.RoutedEventArgs) Handles mnuP4No.Click

        btnPump4.IsChecked = False
        txtPump4.Text = mnuP4No.Header
        ' Either menu choice counts as an edit, even when the text does not change.
        bP4Edit = True
        mbDirty = True

    End Sub

    Private Sub btnVolume_Checked(ByVal sender As System.Object, _
  ByVal e As System.Windows.RoutedEventArgs) Handles btnVolume.Checked
        ' Same opener pattern as Pump4: the Closed handler below unchecks the button.
        btnVolume.ContextMenu.IsOpen = True
    End Sub

    Private Sub mnuVolume_Closed(ByVal sender As System.Object, _
                        ByVal e As System.Windows.RoutedEventArgs) Handles mnuVolume.Closed
        btnVolume.IsChecked = False

    End Sub

    Private Sub mnuVolYes_Click(ByVal sender As System.Object, _
    ByVal e As System.Windows.RoutedEventArgs) Handles mnuVolYes.Click
        btnVolume.IsChecked = False
        ' Picking either volume option sets mbVolEdit and mbDirty, just as the Pump4 menu sets its
        ' own flags.
        txtVolume.Text = mnuVolYes.Header
        mbVolEdit = True
        mbDirty = True

    End Sub

    Private Sub mnuVolNo_Click(ByVal sender As System.Object, _
        ByVal e As System.Windows.RoutedEventArgs) Handles mnuVolNo.Click
        btnVolume.IsChecked = False
        txtVolume.Text = mnuVolNo.Header
        mbVolEdit = True
        mbDirty = True

    End Sub
    '***************************************************************************************
    ' Procedure:   Click
    ' Parameters:  sender - Object - object that initiated the Click event
    '              e      - RoutedEventArgs - Event arguments
    '
    ' Returns:     Nothing
    ' Description: Loads the Maintenance Screen Tab
    '***************************************************************************************
    Private Sub TabDiagnostic_Click(ByVal sender As System.Object, _
                           ByVal e As System.Windows.RoutedEventArgs) Handles tabDiagnostic.Click

        ' The tab toggles behave as a radio group by hand: every other tab is unchecked before
        ' this one is checked.
        tabSystem.IsChecked = False
        tabHardware.IsChecked = False
        tabSoftware.IsChecked = False
        tabService.IsChecked = False
        tabRecipe.IsChecked = False
        tabDiagnostic.IsChecked = True
        mbUpdateIP = True
        ' The service screen is disposed before the panels are switched.
        DisposeServiceScreen()
        pnlSystem.Visibility = Windows.Visibility.Hidden
        pnlSoftware.Visibility = Windows.Visibility.Hidden
        pnlHardware.Visibility = Windows.Visibility.Hidden
        pnlRecipe.Visibility = Windows.Visibility.Hidden
        pnlDiagnostic.Visibility = Windows.Visibility.Visible
        ' Re-runs the diagnostic setup each time the tab is entered. The table itself is built
        ' only on the first visit, while values and maintenance mode are refreshed on every visit.
        InitDiagStatus()


    End Sub
    Private Sub BtnDiagMaint_Click(ByVal sender As System.Object, _
            ByVal e As System.Windows.RoutedEventArgs) Handles btnPreMain.Click
        ' ConfigMaintMode reads btnPreMain.IsChecked itself, so this handler only asks it to
        ' re-evaluate.
        ConfigMaintMode()
    End Sub
    Private Sub ConfigMaintMode()
        ' InitDiagStatus also calls this method, so entering the tab checks the key again whenever
        ' the toggle is still checked.
        If btnPreMain.IsChecked Then
            If MaintKeyPresent() Then
                ' Each time the mode is entered or confirmed, MaintModeTimer is set back to 300.
                MaintModeTimer = 300
                btnPreMaintHrs.IsEnabled = True
                btnRstRunHrs.IsEnabled = True
                btnRstPump1.IsEnabled = True
                btnRstPump2.IsEnabled = True
                btnRstPump3.IsEnabled = True
                btnRstPump4.IsEnabled = True
                SetMaintMode()
            Else
                ' Without the key, a message is shown and the reset buttons stay disabled. The
                ' btnPreMain toggle itself is left as it is.
                MsgBox(LocRM.GetString("sMaintKey"))
                btnPreMaintHrs.IsEnabled = False
                btnRstRunHrs.IsEnabled = False
                btnRstPump1.IsEnabled = False
                btnRstPump2.IsEnabled = False
                btnRstPump3.IsEnabled = False
                btnRstPump4.IsEnabled = False
            End If
        Else
            ' Leaving maintenance mode zeroes the timer, disables the reset buttons, then calls
            ' ResetMaintMode.
            MaintModeTimer = 0
            btnPreMaintHrs.IsEnabled = False
            btnRstRunHrs.IsEnabled = False
            btnRstPump1.IsEnabled = False
            btnRstPump2.IsEnabled = False
            btnRstPump3.IsEnabled = False
            btnRstPump4.IsEnabled = False
            ResetMaintMode()
        End If
    End Sub
    '
    '**************************************************************************

    Private Sub CreateDiagTable()
        Dim intIndex As Integer
        Dim loopIndex As Integer
        Dim FirstDiag As DiagParameters
        Dim DiagStatus As MStatus
        Dim MainIO As DiagParameters
        Dim IOStatus As MStatus
        Dim UAB As DiagParameters
        Dim UABStatus As MStatus
        Dim Mixer As DiagParameters
        Dim MixerStatus As MStatus
        Dim Temp As DiagParameters
        ' Everything, including the grid binding at the end, happens only while ocDiagParams is
        ' Nothing. The set of rows is therefore fixed at the first build, and later changes to
        ' loop types or maintenance flags do not add or remove rows.
        If ocDiagParams Is Nothing Then
            ocDiagParams = New ObservableCollection(Of DiagParameters)
            If oMaintStatus Is Nothing Then
                oMaintStatus = New ObservableCollection(Of MStatus)
            End If
            If lcvDiagParams Is Nothing Then
                lcvDiagParams = New ListCollectionView(ocDiagParams)
            End If

            For Each DiagParam As DiagParameters In ocDiagParams
                DiagParam.IsEnabled = True
            Next
            ' Row order is: maintenance, optional MAINTENANCE1 and MAINTENANCE2, main IO, UAB,
            ' agitation motor, temperature, loops 2-5, optical pH from loop 23, pumps from loops
            ' 6-9, TMFCs, then OTMFC. RefreshDiagnostics advances itemIndex in exactly this
            ' sequence.
            FirstDiag = New DiagParameters(Me)
            DiagStatus = New MStatus
            FirstDiag.LpId = clsBF315Loop.LpType.LT_TEMP
            FirstDiag.LpName = LocRM.GetString("dgMAINTENANCE")
            FirstDiag.Status(1)
            FirstDiag.IsEnabled = True
            ocDiagParams.Add(FirstDiag)
            ' For this first row, Count - 1 gives position 0. The entries below store Count after
            ' their Add, so with both optional maintenance rows present the MAINIO entry gets 4.
            DiagStatus.Index = ocDiagParams.Count - 1
            DiagStatus.Tag = "MAINTENANCE"
            oMaintStatus.Add(DiagStatus)

            ' The optional maintenance rows depend on loop 0's on-time flags as they stand at
            ' build time.
            If _bf315Unit.Loops(0).LoopOnTime1Enabled Then
                Dim Maint1Diag As DiagParameters = New DiagParameters(Me)
                Dim Maint1Status As MStatus = New MStatus
                Maint1Diag.LpId = clsBF315Loop.LpType.LT_TEMP
                Maint1Diag.LpName = LocRM.GetString("gdMAINTENANCE1")
                Maint1Diag.Status(1)
                Maint1Diag.IsEnabled = True
                ' RefreshDiagnostics tests this Tag to find out whether the row exists before
                ' stepping past it.
                Maint1Diag.Tag = "MAINTENANCE1"
                ocDiagParams.Add(Maint1Diag)
                ' Maint2Index is derived from Maint1Index, so it is 2 when both maintenance rows
                ' are enabled.
                oStatus.Maint1Index = 1
                oStatus.Maint1Enabled = True
                Maint1Status.Index = ocDiagParams.Count
                Maint1Status.Tag = "MAINTENANCE1"
                oMaintStatus.Add(Maint1Status)
            End If

            If _bf315Unit.Loops(0).LoopOnTime2Enabled Then
                Dim Maint2Diag As DiagParameters = New DiagParameters(Me)
                Dim Maint2Status As MStatus = New MStatus
                Maint2Diag.LpId = clsBF315Loop.LpType.LT_TEMP
                Maint2Diag.LpName = LocRM.GetString("gdMAINTENANCE2")
                Maint2Diag.Status(1)
                Maint2Diag.IsEnabled = True
                Maint2Diag.Tag = "MAINTENANCE2"
                ocDiagParams.Add(Maint2Diag)
                oStatus.Maint2Index = oStatus.Maint1Index + 1
                oStatus.Maint2Enabled = True
                Maint2Status.Index = ocDiagParams.Count
                Maint2Status.Tag = "MAINTENANCE2"
                oMaintStatus.Add(Maint2Status)
            End If

            MainIO = New DiagParameters(Me)
            MainIO.LpId = clsBF315Loop.LpType.LT_TEMP
            MainIO.LpName = LocRM.GetString("dgMIO")
            MainIO.Status(1)
            MainIO.IsEnabled = True
            MainIO.Tag = "MAINIO"
            ocDiagParams.Add(MainIO)
            IOStatus = New MStatus
            IOStatus.Index = ocDiagParams.Count
            IOStatus.Tag = "MAINIO"
            oMaintStatus.Add(IOStatus)

            UAB = New DiagParameters(Me)
            UAB.LpId = clsBF315Loop.LpType.LT_TEMP
            UAB.LpName = LocRM.GetString("dgUAB")
            UAB.Status(1)
            UAB.IsEnabled = True
            UAB.Tag = "UAB"
            ocDiagParams.Add(UAB)
            UABStatus = New MStatus
            UABStatus.Index = ocDiagParams.Count
            UABStatus.Tag = "UAB"
            oMaintStatus.Add(UABStatus)

            Mixer = New DiagParameters(Me)
            Mixer.LpId = clsBF315Loop.LpType.LT_AGIT
            Mixer.LpName = LocRM.GetString("sAgititation")
            Mixer.Status(1)
            Mixer.IsEnabled = True
            Mixer.Tag = "MOTOR"
            ocDiagParams.Add(Mixer)
            MixerStatus = New MStatus
            MixerStatus.Index = ocDiagParams.Count
            MixerStatus.Tag = "MOTOR"
            oMaintStatus.Add(MixerStatus)


            ' oMaintStatus gets entries only for the maintenance, IO, UAB, motor and loop 2-5
            ' rows. Its positions therefore do not match ocDiagParams from the temperature row
            ' onward.
            Temp = New DiagParameters(Me)
            Temp.LpId = clsBF315Loop.LpType.LT_TEMP
            Temp.LpName = LocRM.GetString("sTemperature")
            Temp.Status(1)
            Temp.IsEnabled = True
            Temp.Tag = "TEMPERATURE"
            ocDiagParams.Add(Temp)

            'Add Temps in Loops 2 - 5
            intIndex = 2
            ' Each loop from 2 to 5 whose type is not LT_NONE gets one row named after the loop.
            ' RefreshSensor later skips the same loops, so the rows stay aligned.
            For loopIndex = 2 To 5
                If _bf315Unit.Loops(loopIndex).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                    Dim TempItem As DiagParameters = New DiagParameters(Me)
                    Dim TempStatus As MStatus = New MStatus
                    TempItem.LpId = clsBF315Loop.LpType.LT_TEMP
                    TempItem.LpName = _bf315Unit.Loops(loopIndex).LpName
                    TempItem.Status(1)
                    TempItem.IsEnabled = True
                    ocDiagParams.Add(TempItem)
                    TempStatus.Index = ocDiagParams.Count
                    TempStatus.Tag = _bf315Unit.Loops(loopIndex).LpName
                    oMaintStatus.Add(TempStatus)
                    intIndex = intIndex + 1
                End If
            Next
            ' Loop 23 adds the optical pH row. Its LpId is the row's position in the collection
            ' rather than a loop type; for example, it is 9 when rows 0-8 already exist.
            loopIndex = 23
            If _bf315Unit.Loops(loopIndex).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                Dim TempItem As DiagParameters = New DiagParameters(Me)
                TempItem.LpId = ocDiagParams.Count
                TempItem.LpName = "Optical PH"
                TempItem.Status(1)
                TempItem.IsEnabled = True
                ocDiagParams.Add(TempItem)
                intIndex = intIndex + 1
            End If

            ' Loops 6 to 9 are the four pumps, and only configured ones get a row. As a side
            ' effect, each present pump also gets LoopOnTime1Enabled switched on.
            For loopIndex = 6 To 9
                If _bf315Unit.Loops(loopIndex).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                    ' Pump 4's maintenance label and buttons are shown only when loop 9 is active
                    ' and has a non-empty alias. If txtPump4 does not hold the Yes header, their
                    ' visibility is left untouched.
                    If loopIndex = 9 And txtPump4.Text = mnuP4Yes.Header Then
                        If _bf315Unit.Loops(loopIndex).Active And _bf315Unit.Loops(loopIndex).AliasName <> "" Then
                            lblMaintPump4.Visibility = Windows.Visibility.Visible
                            btnPump4RunTime.Visibility = Windows.Visibility.Visible
                            btnRstPump4.Visibility = Windows.Visibility.Visible
                        Else
                            lblMaintPump4.Visibility = Windows.Visibility.Collapsed
                            btnPump4RunTime.Visibility = Windows.Visibility.Collapsed
                            btnRstPump4.Visibility = Windows.Visibility.Collapsed
                        End If
                    End If
                    _bf315Unit.Loops(loopIndex).LoopOnTime1Enabled = True
                    Dim PumpItem As DiagParameters = New DiagParameters(Me)
                    PumpItem.LpId = ocDiagParams.Count
                    PumpItem.LpName = _bf315Unit.Loops(loopIndex).LpName
                    PumpItem.Status(1)
                    PumpItem.IsEnabled = True
                    ocDiagParams.Add(PumpItem)
                End If
            Next

            'Add TMFCs if they exist
            If _bf315Unit.NumTMFCs > 0 Then
                ' Adds one row per TMFC, named TMFC1 up to TMFCn. Status is not called, so each
                ' row keeps whatever status its constructor gave it until the first refresh.
                For TMFCIndex As Integer = 1 To _bf315Unit.NumTMFCs
                    Dim TMFCItem As DiagParameters = New DiagParameters(Me)
                    TMFCItem.LpId = ocDiagParams.Count
                    TMFCItem.LpName = "TMFC" & TMFCIndex.ToString()
                    TMFCItem.IsEnabled = True
                    ocDiagParams.Add(TMFCItem)
                Next

            End If

            'Add OTMFC if it exists

            If _bf315Unit.Loops(18).AliasName <> "" Then
                If _bf315Unit.HdwModActive(14) Then
                    Dim OTMFCItem As DiagParameters = New DiagParameters(Me)
                    OTMFCItem.LpId = ocDiagParams.Count
                    OTMFCItem.LpName = "OTMFC"
                    OTMFCItem.Status(1)
                    OTMFCItem.IsEnabled = True
                    ocDiagParams.Add(OTMFCItem)
                End If
            End If

            ' The grid is bound to the view only once, at first build.
            dgvDiagSummary.ItemsSource = lcvDiagParams
        End If

    End Sub
    ''' <summary>
    ''' Order matters. UpdateUserValues loads chkMaint1 and chkMaint2, which RefreshDiagnostics
    ''' reads. CreateDiagTable must come before RefreshDiagnostics, which exits while no table
    ''' exists. ConfigMaintMode then applies the toggle state.
    ''' </summary>
    Public Sub InitDiagStatus()
        UpdateUserValues()
        CreateDiagTable()
        RefreshDiagnostics()
        ConfigMaintMode()
    End Sub

    Private Sub UpdateUserValues()
        ' PMwDec chooses between one decimal place and none. UnitPMTime is divided by 86400 and
        ' the user timers by 3600; for example, 180000 shows as "2.1" or "2".
        If PMwDec Then
            lblPreMaintVal.Text = Format(_bf315Unit.UnitPMTime / 86400, "##0.0")
            lblUserPMTimer1.Text = Format(_bf315Unit.UserPMTime1 / 3600, "##0.0")
            lblUserPMTimer2.Text = Format(_bf315Unit.UserPMTime2 / 3600, "##0.0")
        Else
            lblPreMaintVal.Text = Format(_bf315Unit.UnitPMTime / 86400, "##0")
            lblUserPMTimer1.Text = Format(_bf315Unit.UserPMTime1 / 3600, "##0")
            lblUserPMTimer2.Text = Format(_bf315Unit.UserPMTime2 / 3600, "##0")
        End If
        ' These checkboxes mirror loop 0's on-time flags, and RefreshDiagnostics uses them to
        ' decide whether to write the optional maintenance statuses.
        chkMaint1.IsChecked = _bf315Unit.Loops(0).LoopOnTime1Enabled
        chkMaint2.IsChecked = _bf315Unit.Loops(0).LoopOnTime2Enabled
        ' The pump labels take the alias names of loops 6 to 9, in that order.
        lblMaintPump1.Text = _bf315Unit.Loops(6).AliasName
        lblMaintPump2.Text = _bf315Unit.Loops(7).AliasName
        lblMaintPump3.Text = _bf315Unit.Loops(8).AliasName
        lblMaintPump4.Text = _bf315Unit.Loops(9).AliasName

    End Sub
    Public Sub RefreshDiagnostics()
        Dim itemIndex As Integer = 0
        Dim PumpIndex As Integer
        Dim SensorType As Integer = 10
        Dim A As Double
        Try
            ' Does nothing until CreateDiagTable has built the collection.
            If ocDiagParams Is Nothing Then
                Exit Sub
            End If
            Dim UnitStartTime As DateTime = _bf315Unit.UnitRunTime
            ' Converts the seconds elapsed since UnitRunTime to days, truncated to one decimal:
            ' 100000 s gives 1.157, then 11 after Int, then 1.1. A start time later than Now makes
            ' Convert.ToUInt32 throw, and the Catch then skips every later step.
            A = Int(CInt(Convert.ToUInt32(DateDiff(DateInterval.Second, UnitStartTime, Now))) / 86400 * 10) / 10
            lblRunTimeVal.Text = Format(A, "##0.0")
            ' On-time in seconds becomes hours truncated to a tenth, so 5400 s shows as 1.5.
            A = Int(_bf315Unit.Loops(0).LoopOnTime1 / 3600 * 10) / 10
            lblMaint1Val.Text = Format(A, "##0.0")
            A = Int(_bf315Unit.Loops(0).LoopOnTime2 / 3600 * 10) / 10
            lblMaint2Val.Text = Format(A, "##0.0")
            'Premaint status
            ocDiagParams(itemIndex).Status(_bf315Unit.PreMaintAlarmState)
            itemIndex = itemIndex + 1
            ' The optional maintenance rows exist only if the loop 0 on-time flags were set when
            ' the table was first built. The Tag test keeps itemIndex in step; the checkbox, which
            ' UpdateUserValues loads from the same flags, only decides whether the status is written.
            If ocDiagParams(itemIndex).Tag = "MAINTENANCE1" Then
                If chkMaint1.IsChecked Then ocDiagParams(itemIndex).Status(_bf315Unit.Maint1AlarmState)
                itemIndex = itemIndex + 1
            End If
            If ocDiagParams(itemIndex).Tag = "MAINTENANCE2" Then
                If chkMaint2.IsChecked Then ocDiagParams(itemIndex).Status(_bf315Unit.Maint2AlarmState)
                itemIndex = itemIndex + 1
            End If
            ' Hardware module 0 drives the main IO row and module 1 drives the UAB row: eNI when
            ' the module is inactive, eGood otherwise.
            If _bf315Unit.HdwModActive(0) = False Then
                ocDiagParams(itemIndex).Status(MStatus.eMStatus.eNI)
            Else
                ocDiagParams(itemIndex).Status(MStatus.eMStatus.eGood)
            End If
            itemIndex = itemIndex + 1
            If _bf315Unit.HdwModActive(1) = False Then
                ocDiagParams(itemIndex).Status(MStatus.eMStatus.eNI)
            Else
                ocDiagParams(itemIndex).Status(MStatus.eMStatus.eGood)
            End If
            itemIndex = itemIndex + 1
            ' The agitation motor row is handed to RefreshAgit, and the caller itself moves past
            ' it and the temperature row.
            RefreshAgit(itemIndex)
            itemIndex = itemIndex + 1
            RefreshTemp(itemIndex)
            itemIndex = itemIndex + 1
            ' RefreshSensor and RefreshOpticalPH each return the index just past the rows they
            ' covered.
            itemIndex = RefreshSensor(itemIndex)
            itemIndex = RefreshOpticalPH(itemIndex)

            For PumpIndex = 0 To 3
                ' RefreshPump takes itemIndex ByRef, so each configured pump moves it forward even
                ' though the return value is discarded.
                RefreshPump(itemIndex, PumpIndex)
            Next
            'TMFCs
            If _bf315Unit.NumTMFCs > 0 Then
                ' SensorType, which is 10, is passed as the hardware module number of the first
                ' TMFC.
                RefreshTMFC(itemIndex, SensorType)
            End If
            'OTMFC
            If _bf315Unit.OverlayTMFC Then
                ' The OTMFC refresh is gated on OverlayTMFC, while the row was created from loop
                ' 18's alias and module 14.
                RefreshOTMFC(itemIndex)
            End If
            RefreshMaintenance()

        Catch ex As Exception
            ' Any exception is logged with the method name. Rows after the failing step keep their
            ' previous status.
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Walks loops 2 to 5 with the same LT_NONE test used when the rows were built, copying each
    ''' loop's SensorHealth into consecutive rows. If an exception occurs, it returns the index
    ''' reached so far.
    ''' </summary>
    Private Function RefreshSensor(ByVal itemIndex As Integer)
        Dim sensorOffset As Integer
        Dim FirstLoop As Integer = 2
        Try
            For sensorOffset = 0 To 3
                If _bf315Unit.Loops(sensorOffset + FirstLoop).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                    Dim Health As Integer = _bf315Unit.Loops(sensorOffset + FirstLoop).SensorHealth
                    ocDiagParams(itemIndex).Status(Health)
                    itemIndex = itemIndex + 1
                End If
            Next
        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
        Return itemIndex
    End Function

    ''' <summary>
    ''' Returns a health grade: 1, 2 (marginal) or 3 (poor), as the mass-scale branch labels them.
    ''' It stays 0 for LT_SSPH, LT_PRESSURE and any type not listed. In each ladder the later tests
    ''' override earlier ones, so the outer band wins.
    ''' </summary>
    Private Function UpdateSensorHealth(ByVal LoopNum As Integer, ByVal LoopType As clsBF315Loop.LpType)
        Dim SlopeVal As Double
        Dim SenType As Double
        Dim SenIndex As Integer = 0
        Dim InputModule As Integer
        Dim InputDevice As Integer
        Dim HdwModType As Integer
        Dim RSPVal As Double
        Dim SPLoLim As Double
        Dim SPHiLim As Double


        ' These reads happen before the Try, so a failure here is not caught by this method.
        InputModule = _bf315Unit.Loops(LoopNum).InputModule
        InputDevice = _bf315Unit.Loops(LoopNum).InputDevice
        HdwModType = _bf315Unit.HdwModType(1)
        RSPVal = _bf315Unit.Loops(LoopNum).CurrValue
        SPLoLim = _bf315Unit.Loops(LoopNum).SPLowLimit
        SPHiLim = _bf315Unit.Loops(LoopNum).SPHighLimit
        Try
            Select Case LoopType
                Case clsBF315Loop.LpType.LT_DGRX
                    'DGRX
                    SenIndex = 1
                    SlopeVal = _bf315Unit.Loops(LoopNum).CalSpanGain()
                    ' For DGRX, a span gain of 1.15 gives 2, 1.25 gives 3, 0.85 gives 2 and 0.75
                    ' gives 3; gains from 0.9 to 1.1 stay at 1.
                    If SlopeVal > 1.1 Then SenIndex = 2
                    If SlopeVal > 1.2 Then SenIndex = 3
                    If SlopeVal < 0.9 Then SenIndex = 2
                    If SlopeVal < 0.8 Then SenIndex = 3

                Case clsBF315Loop.LpType.LT_DGC2
                    'DGC2 could be CO2 or Chem
                    SenIndex = 1
                    SlopeVal = _bf315Unit.Loops(LoopNum).CalSpanGain()
                    If SlopeVal > 1.1 Then SenIndex = 2
                    ' A value outside the setpoint limits gives 2, but a span gain above 1.2,
                    ' tested last, still raises the grade to 3.
                    If RSPVal > SPHiLim Then SenIndex = 2     'DGC2 over range 
                    If RSPVal < SPLoLim Then SenIndex = 2     'DGC2 under range
                    If SlopeVal > 1.2 Then SenIndex = 3

                Case clsBF315Loop.LpType.LT_DO
                    'DO
                    SenIndex = 1
                    ' The gain is scaled by -30100 before the bands are applied. A gain of 0.003
                    ' gives -90.3, which is grade 1; a gain of 0.002 gives -60.2, which is grade
                    ' 2.
                    SlopeVal = _bf315Unit.Loops(LoopNum).CalSpanGain() * -30100
                    If SlopeVal > -70 Then SenIndex = 2
                    If SlopeVal > -50 Then SenIndex = 3
                    If SlopeVal < -110 Then SenIndex = 2
                    If SlopeVal < -130 Then SenIndex = 3

                Case clsBF315Loop.LpType.LT_DGDO
                    'DGDO
                    SenIndex = 1
                    ' DGDO uses the probe's stored DO calibration slope in place of the span gain,
                    ' with the same bands as DO.
                    SlopeVal = _bf315Unit.ProbeCalDOSlope(1, InputDevice)
                    If SlopeVal > -70 Then SenIndex = 2
                    If SlopeVal > -50 Then SenIndex = 3
                    If SlopeVal < -110 Then SenIndex = 2
                    If SlopeVal < -130 Then SenIndex = 3

                Case clsBF315Loop.LpType.LT_PH
                    'PH
                    SenIndex = 1
                    SlopeVal = _bf315Unit.Loops(LoopNum).CalSpanGain()
                    ' With the nominal 58.168, the bands are 52.35 to 63.98 for grade 1 and 46.53
                    ' to 69.80 for grade 2; anything beyond is 3.
                    SlopeVal = 1 / (SlopeVal * 36.98) 'corrects for electrode
                    SenType = 58.168
                    If SlopeVal < SenType * 0.9 Then SenIndex = 2
                    If SlopeVal < SenType * 0.8 Then SenIndex = 3
                    If SlopeVal > SenType * 1.1 Then SenIndex = 2
                    If SlopeVal > SenType * 1.2 Then SenIndex = 3

                Case clsBF315Loop.LpType.LT_REDOX
                    'Redox
                    SenIndex = 1
                    SlopeVal = _bf315Unit.Loops(LoopNum).CalSpanGain()
                    ' Redox span gain is grade 1 between -0.0836 and -0.0684, grade 2 out to
                    ' -0.0912 or -0.0608, and grade 3 beyond that.
                    If SlopeVal < -0.0836 Then SenIndex = 2
                    If SlopeVal < -0.0912 Then SenIndex = 3
                    If SlopeVal > -0.0684 Then SenIndex = 2
                    If SlopeVal > -0.0608 Then SenIndex = 3

                Case clsBF315Loop.LpType.LT_DGPH
                    'DGPh calculates a slope in mV/pH
                    Dim CalmV1, CalmV2, Calph1, Calph2, CalTemp As Double
                    CalmV1 = _bf315Unit.ProbeCalmV1(1, InputDevice)
                    CalmV2 = _bf315Unit.ProbeCalmV2(1, InputDevice)
                    Calph1 = _bf315Unit.ProbeCalpH1(1, InputDevice)
                    Calph2 = _bf315Unit.ProbeCalpH2(1, InputDevice)
                    CalTemp = _bf315Unit.ProbeCalTemp(1, InputDevice)
                    SenIndex = 1
                    ' The slope is the mV change per pH between the two calibration points, and
                    ' the nominal value grows with calibration temperature. At 25, the nominal is
                    ' 59.16; points of 0 mV at pH 7 and 177 mV at pH 4 give a slope of -59, which
                    ' negates to 59 and grade 1.
                    SlopeVal = (CalmV2 - CalmV1) / (Calph2 - Calph1)
                    SenType = 54.2 + 0.1984 * CalTemp
                    If SlopeVal * -1 < SenType * 0.9 Then SenIndex = 2
                    If SlopeVal * -1 < SenType * 0.8 Then SenIndex = 3
                    If SlopeVal * -1 > SenType * 1.1 Then SenIndex = 2
                    If SlopeVal * -1 > SenType * 1.2 Then SenIndex = 3

                Case clsBF315Loop.LpType.LT_SSDO
                    'DO with swing sampling is only good or failed
                    'if the low or high calibration failed
                    SenIndex = 1
                    ' Any nonzero last calibration error marks the probe poor; otherwise it is 1.
                    If _bf315Unit.OptoDOLastCalError(InputDevice) <> 0 Then SenIndex = 3

                Case clsBF315Loop.LpType.LT_MTSCALE
                    'Mass scale uses setpoint and vessel size to determine
                    'the health
                    SenIndex = 1
                    'Get current vessel size
                    VSize = _bf315Unit.VesselSize
                    'If the Mass is less than 0 or greater than 2X vessel volume poor
                    'if less than SP lo or greater than SP hi limited then marginal
                    If _bf315Unit.Loops(LoopNum).CurrValue < (-0.1 * VSize) Or _
                       _bf315Unit.Loops(LoopNum).CurrValue > (2 * VSize) Then
                        ' With VSize 10, a mass below -1 or above 20 is poor. A mass inside that
                        ' range but outside the setpoint limits is marginal.
                        SenIndex = 3   'poor
                    ElseIf _bf315Unit.Loops(LoopNum).CurrValue < _bf315Unit.Loops(LoopNum).SPLowLimit Or _bf315Unit.Loops(LoopNum).CurrValue > _bf315Unit.Loops(LoopNum).SPHighLimit Then
                        SenIndex = 2  'Marginal
                    End If

                Case clsBF315Loop.LpType.LT_SSPH

                Case clsBF315Loop.LpType.LT_PRESSURE
            End Select
        Catch ex As Exception
            ' After a logged exception, the method returns whatever grade was set before the
            ' failure.
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
        Return SenIndex
    End Function
    '
    '*******************************************************************************

    Private Function RefreshPump(ByRef itemIndex As Integer, ByVal offset As Integer)
        'Assumes itemIndex already incremented
        Dim LoopNum As Integer = 6
        Dim pumpRunTime As Decimal

        Try
            ' Offsets 0 to 3 map to pump loops 6 to 9. Each pump's run-time label is updated
            ' whether or not that pump has a row.
            LoopNum = LoopNum + offset
            Select Case LoopNum
                Case 6
                    ' Run time is LoopOnTime1 in seconds converted to hours, truncated to one
                    ' decimal: 7380 s gives 2.0.
                    pumpRunTime = Int(_bf315Unit.Loops(LoopNum).LoopOnTime1 / 3600 * 10) / 10
                    lblPump1RunTime.Text = Format(pumpRunTime, "##0.0")
                Case 7
                    pumpRunTime = Int(_bf315Unit.Loops(LoopNum).LoopOnTime1 / 3600 * 10) / 10
                    lblPump2RunTime.Text = Format(pumpRunTime, "##0.0")
                Case 8
                    pumpRunTime = Int(_bf315Unit.Loops(LoopNum).LoopOnTime1 / 3600 * 10) / 10
                    lblPump3RunTime.Text = Format(pumpRunTime, "##0.0")
                Case 9
                    pumpRunTime = Int(_bf315Unit.Loops(LoopNum).LoopOnTime1 / 3600 * 10) / 10
                    lblPump4RunTime.Text = Format(pumpRunTime, "##0.0")
            End Select


            ' Only configured pumps have rows, so only they get a status and advance the shared
            ' index.
            If _bf315Unit.Loops(LoopNum).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                ocDiagParams(itemIndex).Status(_bf315Unit.Loops(LoopNum).MaintAlarmState)
                itemIndex = itemIndex + 1
            End If
        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
        Return itemIndex
    End Function

    ''' <summary>
    ''' A single TMFC is read from loop 13. Two to four TMFCs are read from loops 14 upward, paired
    ''' with hardware modules starting at HdwMod. Any other count writes nothing and leaves
    ''' itemIndex unchanged.
    ''' </summary>
    Private Sub RefreshTMFC(ByRef itemIndex As Integer, ByVal HdwMod As Integer)
        'Handles  1 - 4 TMFCs
        Dim itemCnt As Integer = 0
        Dim Mass As Double
        Dim LowLim As Double
        Dim HiLim As Double
        Dim LoopNum As Integer

        Try

            LoopNum = 14
            moLoop = _bf315Unit.Loops(LoopNum)
            HiLim = moLoop.SPHighLimit
            LowLim = moLoop.SPLowLimit
            Mass = moLoop.CurrValue
            If _bf315Unit.NumTMFCs = 1 Then
                LoopNum = 13
                Dim TMFCName As String = _bf315Unit.Loops(LoopNum).AliasName
                moLoop = _bf315Unit.Loops(LoopNum)
                HiLim = moLoop.SPHighLimit
                LowLim = moLoop.SPLowLimit
                Mass = moLoop.CurrValue

                ' Grades are eNI when the module is inactive, eMarginal when the mass is outside
                ' the setpoint limits, and eGood otherwise.
                If _bf315Unit.HdwModActive(HdwMod) = False Then
                    ocDiagParams(itemIndex).Status(MStatus.eMStatus.eNI)
                ElseIf Mass < LowLim Or Mass > HiLim Then
                    ocDiagParams(itemIndex).Status(MStatus.eMStatus.eMarginal) 'OOR big time
                Else
                    ocDiagParams(itemIndex).Status(MStatus.eMStatus.eGood)
                End If
                itemIndex = itemIndex + 1

            ElseIf (_bf315Unit.NumTMFCs > 1) And (_bf315Unit.NumTMFCs < 5) Then
                While itemCnt < _bf315Unit.NumTMFCs
                    ' With 3 TMFCs and HdwMod 10, loops 14, 15 and 16 are checked against modules
                    ' 10, 11 and 12.
                    LoopNum = 14 + itemCnt
                    Dim TMFCName As String = _bf315Unit.Loops(LoopNum).AliasName
                    moLoop = _bf315Unit.Loops(LoopNum)
                    HiLim = moLoop.SPHighLimit
                    LowLim = moLoop.SPLowLimit
                    Mass = moLoop.CurrValue
                    If _bf315Unit.HdwModActive(HdwMod) = False Then
                        ocDiagParams(itemIndex).Status(MStatus.eMStatus.eNI)
                    ElseIf Mass < LowLim Or Mass > HiLim Then
                        ocDiagParams(itemIndex).Status(MStatus.eMStatus.eMarginal) 'OOR big time
                    Else
                        ocDiagParams(itemIndex).Status(MStatus.eMStatus.eGood)
                    End If

                    itemCnt = itemCnt + 1
                    HdwMod = HdwMod + 1
                    ' itemIndex is ByRef, so the caller sees it moved past every TMFC row written.
                    itemIndex = itemIndex + 1
                End While
            End If

        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try


    End Sub
    '
#End Region

End Class
