' Shows a unit's control loops as rows in a grouped, filtered WPF DataGrid and keeps those rows
' current from the unit on a DispatcherTimer. The constructor builds the row collection
' (CreateTable via Init), fills it once with Update_Status, binds it to the grid through a
' ListCollectionView grouped by LpType and filtered by CollFilter, and creates the timer. Loaded
' starts the timer and Unloaded stops it. Each tick refreshes the rows while the unit's
' RequestStatus flag is False, then sets it True and reapplies column layout. In single view, cell
' presses open setpoint dialogs or the On/Off mode menu or raise GaugeEvnt, and CellOfContextMenu
' and LpNumOfContextMenu carry the chosen cell and loop from the mouse handlers to the menu Click
' handlers.
Imports System.Data
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Threading

Public Class LoopSummaryControl


    ''' <summary>
    ''' Created by the constructor with a 10 ms interval so the first refresh after loading comes
    ''' quickly. Update_Status raises it to 500 ms after that first refresh, and Unloaded puts it
    ''' back to 10 ms.
    ''' </summary>
    Dim dpTimer As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Raised by the PreviewMouseDown handler on every press while SingleView is False.
    ''' </summary>
    Public Event ChildEvnt(unit As clsBF315Unit)
    ''' <summary>
    ''' Raised for loops 13 to 22 from the mode cell handlers, and for toggle buttons other than an
    ''' empty user-defined slot.
    ''' </summary>
    Public Event GaugeEvnt(unit As clsBF315Unit, LpNum As clsBF315Loop.LoopNumber)
    ''' <summary>
    ''' Raised with True just before the modal add-loop dialog opens and with False once it closes,
    ''' so listeners can bracket that dialog.
    ''' </summary>
    Public Event UserDefinedEvnt(unit As clsBF315Unit, UserDefines As Boolean)
    Private mo315Unit As clsBF315Unit

    ''' <summary>
    ''' Holds one row per loop id 0-5 and 12-31 (26 rows), in id order. CreateTable clears and
    ''' refills it, and Update_Status only changes rows already in it.
    ''' </summary>
    Private ocLoopParams As ObservableCollection(Of LoopParameters)
    ''' <summary>
    ''' Grid's ItemsSource, a view over ocLoopParams. The constructor adds grouping by LpType and
    ''' the CollFilter predicate, so rows appear under their type headings and unconfigured loops
    ''' are hidden.
    ''' </summary>
    Public lcvLoopParams As ListCollectionView

    Private mbSingleView As Boolean
    Private BindingSource1 As Binding

    Private mHasBorder As Boolean
    ''' <summary>
    ''' The setter applies a border only when SingleView is False. Both branches keep a thickness of
    ''' 3, so turning the border off just makes it transparent and the layout does not shift.
    ''' SingleView is read at assignment time, so it should be set first; a later SingleView change
    ''' does not re-run this setter.
    ''' </summary>
    Public Property HasBorder As Boolean
        Get
            Return mHasBorder
        End Get
        Set(value As Boolean)
            mHasBorder = value
            If mHasBorder Then
                If Not SingleView Then
                    Me.BorderBrush = FindResource("mBlue")
                    Me.BorderThickness = New Thickness(3, 3, 3, 3)
                End If
            Else
                If Not SingleView Then
                    Me.BorderBrush = Brushes.Transparent
                    Me.BorderThickness = New Thickness(3, 3, 3, 3)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain storage. CreateTable and Update_Status read it when they run, and Frm_Resize reads it
    ''' on every tick, so changing it after construction affects names and layout but does not
    ''' rebuild the rows.
    ''' </summary>
    Public Property SingleView As Boolean
        Get
            Return mbSingleView
        End Get
        Set(ByVal value As Boolean)
            mbSingleView = value
        End Set
    End Property

    ''' <summary>
    ''' Source of every loop value shown. Methods read the unit through this property and through
    ''' mo315Unit directly, and both refer to the same object. A Nothing unit makes those methods
    ''' throw, and their Catch blocks log the error.
    ''' </summary>
    Public Property BF315Unit As clsBF315Unit
        Get
            Return mo315Unit
        End Get
        Set(value As clsBF315Unit)
            mo315Unit = value
        End Set
    End Property

    ''' <summary>
    ''' With TimerDelay at 0, Timer_Tick skips its countdown branch and the next tick goes straight
    ''' to the RequestStatus check, so a change made by a dialog or menu shows up on the next
    ''' refresh.
    ''' </summary>
    Private Sub AddDelay()
        TimerDelay = 0
    End Sub

    Private lst As List(Of String)
    ''' <summary>
    ''' Must run after InitializeComponent, because it writes to the column objects that call
    ''' creates. Any failure is swallowed without logging, and the headers keep whatever text the
    ''' grid already had.
    ''' </summary>
    Private Sub Localize()
        Try
            LpNameCol.Header = PublicData.LocRM.GetString("sLoopName")
            Modecol.Header = PublicData.LocRM.GetString("sMode")
            SPCol.Header = PublicData.LocRM.GetString("sDispSP")
            PVCol.Header = PublicData.LocRM.GetString("sGM_PV")
            OutputCol.Header = PublicData.LocRM.GetString("sOU")
            UnitsCol.Header = PublicData.LocRM.GetString("sUN")
            CascadeCol.Header = PublicData.LocRM.GetString("CSCD")


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs only from the constructor, through Init. Clearing first keeps repeated calls from
    ''' duplicating rows. If the unit is not connected at that moment, the collection stays empty,
    ''' because Update_Status only updates existing rows and never adds any.
    ''' </summary>
    Private Sub CreateTable()
        Try
            ocLoopParams.Clear()
            If Not BF315Unit.Connected Then Exit Sub
            ' Ids 6 through 11 are skipped, so 26 of the 32 ids get a row.
            For i As Short = 0 To 31
                If Not (i > 5 And i < 12) Then 'dont generate table entries for pumps
                    Dim lopParams As New LoopParameters
                    lopParams.LpId = i
                    ' Name and units are filled only for configured loops. Unconfigured rows still
                    ' get LpType and LoopType, so CollFilter can decide their visibility.
                    If mo315Unit.Loops(i).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                        If (SingleView) Then
                            lopParams.LpName = mo315Unit.Loops(i).AliasName
                        Else
                            lopParams.LpName = mo315Unit.Loops(i).LpName
                        End If

                        ' The upper-cased units text is looked up as a resource key. The raw units
                        ' are shown when the lookup gives an empty result, and always for ids 24
                        ' and up. For example, id 25 keeps its units text exactly as the loop
                        ' reports it.
                        If PublicData.LocRM.GetString(mo315Unit.Loops(i).Units.ToUpper) = "" Or i >= 24 Then
                            lopParams.LpUnits = mo315Unit.Loops(i).Units
                        Else
                            lopParams.LpUnits = PublicData.LocRM.GetString(mo315Unit.Loops(i).Units.ToUpper)
                        End If
                    End If

                    ' Group heading by id: 0-1 and 12 use the sBasic key, 2-5 and 23 use sSensors,
                    ' 13-17 use sSparge, 18-22 use sOverlay, and 24-31 use sUserDefined. For
                    ' example, id 20 falls in the 17 < i < 23 branch and is grouped under
                    ' sOverlay.
                    If i < 2 Then 'assign loop types
                        lopParams.LpType = PublicData.LocRM.GetString("sBasic")
                    ElseIf i > 1 And i < 6 Then
                        lopParams.LpType = PublicData.LocRM.GetString("sSensors")
                    ElseIf i > 5 And i < 12 Then
                        lopParams.LpType = PublicData.LocRM.GetString("sPumps")
                    ElseIf i = 12 Then
                        lopParams.LpType = PublicData.LocRM.GetString("sBasic")
                    ElseIf i > 12 And i < 18 Then
                        lopParams.LpType = PublicData.LocRM.GetString("sSparge")
                    ElseIf i > 17 And i < 23 Then
                        lopParams.LpType = PublicData.LocRM.GetString("sOverlay")
                    ElseIf i = 23 Then
                        lopParams.LpType = PublicData.LocRM.GetString("sSensors")
                    Else
                        lopParams.LpType = PublicData.LocRM.GetString("sUserDefined")
                    End If
                    ' Stored even for LT_NONE loops, since CollFilter tests this value to hide the
                    ' row.
                    lopParams.LoopType = mo315Unit.Loops(i).LoopType
                    ocLoopParams.Add(lopParams)
                End If
            Next

        Catch ex As Exception
            ' Same error handling as the other methods: a popup only when debugMsg_Popup is set,
            ' and always a file log entry tagged with the method name.
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A row is visible when its loop is configured, or, in single view only, when it is a
    ''' user-defined slot (id 24 and up) even if empty. For example, id 26 with LT_NONE shows only
    ''' in single view, and id 3 with LT_NONE is hidden in both views. An item that is not
    ''' LoopParameters fails the cast and is hidden.
    ''' </summary>
    Private Function CollFilter(obj As Object) As Boolean
        Try
            Dim loopParams As LoopParameters = CType(obj, LoopParameters)
            If (loopParams.LoopType <> clsBF315Loop.LpType.LT_NONE) Or (loopParams.LpId >= 24 And SingleView) Then Return True
            Return False
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies live values from the unit into each row. The view re-runs CollFilter only when it is
    ''' refreshed, so a loop's visibility follows its LoopType only as of the one Refresh below,
    ''' done on the first update after loading.
    ''' </summary>
    Private Sub Update_Status()

        Try
            ' While disconnected the rows keep their last values instead of being blanked.
            If Not BF315Unit.Connected Then Exit Sub

            ' One-time step after Loaded sets frmloaded to 1. It re-syncs LoopType, re-filters the
            ' view, moves frmloaded to 2 so this block is skipped afterwards, and slows the timer
            ' to 500 ms.
            If frmloaded = 1 Then
                For Each item As LoopParameters In ocLoopParams
                    item.LoopType = mo315Unit.Loops(item.LpId).LoopType
                Next
                lcvLoopParams.Refresh()
                frmloaded = frmloaded + 1
                dpTimer.Interval = TimeSpan.FromMilliseconds(500)
            End If

            For Each item As LoopParameters In ocLoopParams

                item.LoopType = mo315Unit.Loops(item.LpId).LoopType
                If mo315Unit.Loops(item.LpId).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                    If (SingleView) Then
                        item.LpName = mo315Unit.Loops(item.LpId).AliasName
                    Else
                        item.LpName = mo315Unit.Loops(item.LpId).LpName
                    End If
                    If PublicData.LocRM.GetString(mo315Unit.Loops(item.LpId).Units.ToUpper) = "" Or item.LpId >= 24 Then
                        item.LpUnits = mo315Unit.Loops(item.LpId).Units
                    Else
                        item.LpUnits = PublicData.LocRM.GetString(mo315Unit.Loops(item.LpId).Units.ToUpper)
                    End If
                    ' DecimalPlaces builds the format string. For example, 2 gives "F2", so a
                    ' setpoint of 7.456 shows as "7.46".
                    item.LpSPs = mo315Unit.Loops(item.LpId).SetPoint.ToString("F" & mo315Unit.Loops(item.LpId).DecimalPlaces)
                    item.LpPVs = mo315Unit.Loops(item.LpId).CurrValue.ToString("F" & mo315Unit.Loops(item.LpId).DecimalPlaces)

                    ' Mode text priority: a supervisory shutdown wins. Next comes cascade, when it
                    ' is enabled and the mode is neither mix nor off. Auto then maps to the CM_ON
                    ' key, and any other mode uses its enum name as the resource key. For example,
                    ' CascadeEnable True with CM_OFF skips the cascade text and looks up "CM_OFF".
                    If mo315Unit.Loops(item.LpId).SupvShutDown Then
                        item.LpMode = PublicData.LocRM.GetString("sShDn")
                    Else
                        If mo315Unit.Loops(item.LpId).CascadeEnable = True And
                            mo315Unit.Loops(item.LpId).ControlMode <> clsBF315Loop.ContMode.CM_MIX And
                            mo315Unit.Loops(item.LpId).ControlMode <> clsBF315Loop.ContMode.CM_OFF Then
                            item.LpMode = PublicData.LocRM.GetString("sGM_Casc")
                        Else
                            If mo315Unit.Loops(item.LpId).ControlMode = clsBF315Loop.ContMode.CM_AUTO Then
                                item.LpMode = PublicData.LocRM.GetString("CM_ON")
                            Else
                                item.LpMode = PublicData.LocRM.GetString(mo315Unit.Loops(item.LpId).ControlMode.ToString)
                            End If

                        End If
                    End If

                    ' LpRefMode is AUTO for any mode other than OFF and OFF for OFF, and the alarm
                    ' check below overrides both with MANUAL. For example, a loop in auto with any
                    ' active alarm ends up MANUAL.
                    If mo315Unit.Loops(item.LpId).ControlMode <> clsBF315Loop.ContMode.CM_OFF Then
                        item.LpRefMode = clsBF315Loop.ContMode.CM_AUTO
                    Else
                        item.LpRefMode = clsBF315Loop.ContMode.CM_OFF
                    End If

                    If mo315Unit.Loops(item.LpId).AlarmStatus <> clsBF315Loop.AlarmSource.AL_NONE Then
                        item.LpRefMode = clsBF315Loop.ContMode.CM_MANUAL
                    End If

                    ' Output percent always has one decimal. For example, 42.37 shows as "42.4".
                    item.LpOutput = mo315Unit.Loops(item.LpId).OutPercent.ToString("F1")

                    ' While AutoCalState is 1 to 6, loops 0, 1 and 13-22 show the calibration
                    ' text, whatever their CascadeFrom is. Otherwise a positive CascadeFrom is
                    ' either one of the unit's special cascade constants or a loop index whose
                    ' alias or name is shown. A CascadeFrom of 0 shows "None", or the sEFT text
                    ' when a profile is enabled.
                    Dim scalIndx As Integer = mo315Unit.AutoCalState
                    If scalIndx > 0 And scalIndx < 7 And
                        (item.LpId = 0 Or item.LpId = 1 Or (item.LpId >= 13 And item.LpId <= 22)) Then
                        item.CscFromLpName = PublicData.LocRM.GetString("sDOCal")
                    ElseIf mo315Unit.Loops(item.LpId).CascadeFrom > 0 Then
                        If mo315Unit.Loops(item.LpId).CascadeFrom = clsBF315Unit.DOCasc Then
                            item.CscFromLpName = PublicData.LocRM.GetString("DO")
                        ElseIf mo315Unit.Loops(item.LpId).CascadeFrom = clsBF315Unit.PHCasc Then
                            item.CscFromLpName = PublicData.LocRM.GetString("PH")
                        ElseIf mo315Unit.Loops(item.LpId).CascadeFrom = clsBF315Unit.RDCasc Then
                            item.CscFromLpName = PublicData.LocRM.GetString("sRDX")
                        ElseIf mo315Unit.Loops(item.LpId).CascadeFrom = clsBF315Unit.C2Casc Then
                            item.CscFromLpName = PublicData.LocRM.GetString("sCO2")
                        Else
                            If (SingleView) Then
                                ' Here CascadeFrom is used directly as an index into Loops, so it
                                ' must name an existing loop. An out-of-range value throws, and
                                ' the exception is logged for the whole refresh.
                                item.CscFromLpName = mo315Unit.Loops(mo315Unit.Loops(item.LpId).CascadeFrom).AliasName
                            Else
                                item.CscFromLpName = mo315Unit.Loops(mo315Unit.Loops(item.LpId).CascadeFrom).LpName
                            End If

                        End If
                    ElseIf mo315Unit.Loops(item.LpId).ProfileEnabled = False Then
                        item.CscFromLpName = "None"
                    Else
                        item.CscFromLpName = PublicData.LocRM.GetString("sEFT")
                    End If
                Else
                    ' Unconfigured loops have every displayed field cleared, so a loop that
                    ' becomes unconfigured does not keep showing stale values.
                    item.LpName = Nothing
                    item.LpUnits = Nothing
                    item.LpSPs = Nothing
                    item.LpPVs = Nothing
                    item.LpMode = Nothing
                    item.LpRefMode = 0
                    item.LpOutput = Nothing
                    item.CscFromLpName = Nothing
                End If

            Next
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Called on every tick and on Loaded, so column widths follow the vertical scrollbar as it
    ''' appears or disappears. Columns 0 to 6 must exist, otherwise the index throws and the
    ''' exception is logged. While disconnected it exits before the read-only and row-height
    ''' settings too.
    ''' </summary>
    Private Sub Frm_Resize()
        Try
            If Not BF315Unit.Connected Then Exit Sub
            If DataGrid.Items.Count > 0 Then
                ' Width depends on view and scrollbar. For example, single view with a scrollbar
                ' gives each of the seven columns 143.12, and without one 145.28. The other view
                ' uses 67.71 and 72.85.
                For i As Integer = 0 To 6
                    If PublicData.HasVerticalScroll(DataGrid) Then
                        If SingleView Then
                            DataGrid.Columns(i).Width = 143.12
                        Else
                            DataGrid.Columns(i).Width = 67.71
                        End If

                    Else
                        If SingleView Then
                            DataGrid.Columns(i).Width = 145.28
                        Else
                            DataGrid.Columns(i).Width = 72.85
                        End If

                    End If
                Next
            End If
            ' Single view makes columns 1 and 2 editable, leaves column 0 as it is, and uses
            ' taller rows of 43. The other view makes columns 0 to 2 read-only with rows of 24.
            If SingleView Then
                DataGrid.MinRowHeight = 43
                DataGrid.Columns(2).IsReadOnly = False
                DataGrid.Columns(1).IsReadOnly = False
            Else
                DataGrid.Columns(0).IsReadOnly = True
                DataGrid.Columns(1).IsReadOnly = True
                DataGrid.Columns(2).IsReadOnly = True
                DataGrid.MinRowHeight = 24
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Number of ticks to skip before refreshing. In the code shown it is only ever assigned 0, by
    ''' AddDelay.
    ''' </summary>
    Private TimerDelay As Integer
    ''' <summary>
    ''' Rows refresh only while the unit's RequestStatus is False, and this method then sets it to
    ''' True. This control never sets it back to False, so each refresh waits for that flag to be
    ''' cleared elsewhere. Layout is reapplied on every tick regardless.
    ''' </summary>
    Private Sub Timer_Tick()
        Try
            If TimerDelay > 0 Then
                TimerDelay = TimerDelay - 1
                Exit Sub
            End If
            If mo315Unit.RequestStatus = False Then
                Update_Status()
                mo315Unit.RequestStatus = True
            End If
            Frm_Resize()
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Order matters here. Headers are localized after InitializeComponent, and the collection and
    ''' view exist before Init and Update_Status fill them. Rows are built and filled before the
    ''' view is bound and filtered, and the timer is created but only started on Loaded. An
    ''' exception part way through leaves later steps undone. For example, with no timer the Loaded
    ''' handler's Start throws and is logged.
    ''' </summary>
    Sub New(unit As clsBF315Unit, SingleViewl As Boolean)
        Try

            InitializeComponent()
            Localize()
            lst = New List(Of String)
            BF315Unit = unit
            SingleView = SingleViewl
            ocLoopParams = New ObservableCollection(Of LoopParameters)
            lcvLoopParams = New ListCollectionView(ocLoopParams)

            Dim waitcount As Integer

            ' Polls RequestStatus with one-second sleeps on the constructing thread. waitcount
            ' reaches 6 after the sixth sleep, so construction can block for about six seconds
            ' before it logs and carries on anyway.
            While BF315Unit.RequestStatus = True
                waitcount = waitcount + 1
                Thread.Sleep(1000)
                If waitcount > 5 Then
                    PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - Summary screen waiting on refreshstatus property.")
                    waitcount = 0
                    Exit While
                End If

            End While

            Init()
            Update_Status()

            DataGrid.ItemsSource = lcvLoopParams
            ' The group key is the LpType text that CreateTable assigned. Setting Filter makes the
            ' view apply CollFilter at once, so unconfigured rows are hidden from the start.
            lcvLoopParams.GroupDescriptions.Add(New PropertyGroupDescription("LpType"))
            lcvLoopParams.Filter = AddressOf CollFilter

            dpTimer = New System.Windows.Threading.DispatcherTimer
            dpTimer.Interval = TimeSpan.FromMilliseconds(10)
            AddHandler dpTimer.Tick, AddressOf Timer_Tick


        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Single call kept inside its own error logging so that a table failure is logged without
    ''' stopping the constructor.
    ''' </summary>
    Private Sub Init()
        Try
            CreateTable()

        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Load-state counter: 0 after construction or unload, 1 once Loaded has run, and 2 after
    ''' Update_Status has done its one-time re-filter. If Loaded fires again without an unload, the
    ''' count passes 1 and that one-time step is skipped.
    ''' </summary>
    Private frmloaded As Integer

    ''' <summary>
    ''' Applies the layout before the first tick, then sets frmloaded to 1 so the first refresh
    ''' re-filters. Starting the timer here, not in the constructor, keeps ticks from running before
    ''' the control is shown.
    ''' </summary>
    Private Sub UCSummary_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            Frm_Resize()
            Dim priv As Integer = PublicData.CurrentPrivilegeLevel
            frmloaded = frmloaded + 1

            dpTimer.Start()
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Tunnelling PreviewMouseDown, so it runs before the grid sees the press. Outside single view
    ''' any press raises ChildEvnt. A press inside a cell or column header is then marked handled,
    ''' so the grid neither selects nor sorts. In single view this handler does nothing.
    ''' </summary>
    Private Sub UCSummary_Mouseup(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown


        Try
            If SingleView <> True Then
                RaiseEvent ChildEvnt(mo315Unit)
                Dim original As DependencyObject = CType(e.OriginalSource, DependencyObject)
                While (original IsNot Nothing) And
                       (Not TypeOf original Is DataGridCell) And
                       (Not TypeOf original Is Primitives.DataGridColumnHeader)
                    original = VisualTreeHelper.GetParent(original)
                End While
                If original IsNot Nothing Then
                    e.Handled = True
                End If
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Highlights the pressed cell, finds its row's loop id and, when editing is allowed, opens a
    ''' setpoint dialog. The colours are restored afterwards, so the cell stays blue while a dialog
    ''' is open. If the press did not resolve to a cell, parentDataGridRow stays Nothing, the
    ''' following lines throw, and the exception is logged with no dialog shown.
    ''' </summary>
    Private Sub EnterSP(sender As Object, e As MouseButtonEventArgs)
        Try

            ' Get the original clicked item from the original event args
            Dim original As DependencyObject = CType(e.OriginalSource, DependencyObject)
            ' Walk up the element tree to the nearest data grid cell.
            While (original IsNot Nothing) And
                   (Not TypeOf original Is DataGridCell) And
                   (Not TypeOf original Is Primitives.DataGridColumnHeader)
                original = VisualTreeHelper.GetParent(original)
            End While

            Dim dgCell As DataGridCell = CType(sender, DataGridCell)
            If dgCell IsNot Nothing And dgCell.IsEditing = False Then
                dgCell.Background = FindResource("mBlue")
                dgCell.BorderBrush = FindResource("mBlue")
                dgCell.Content.Foreground = FindResource("mWhite")
                Dim columnBound As DataGridBoundColumn = dgCell.Column
                Dim dispatchTo As String = CType(columnBound.Binding, Binding).Path.Path
                Dim parentDataGridRow As DataGridRow = Nothing
                If TypeOf original Is DataGridCell Then
                    Dim currentCell As DataGridCell = CType(original, DataGridCell)
                    While (original IsNot Nothing) And
                           (Not TypeOf original Is DataGridRow)
                        original = VisualTreeHelper.GetParent(original)
                    End While
                    parentDataGridRow = CType(original, DataGridRow)
                End If
                dgCell.IsEditing = False
                Dim rowIndex As Integer = CType(ItemsControl.ItemsControlFromItemContainer(parentDataGridRow), System.Windows.Controls.DataGrid).ItemContainerGenerator.IndexFromContainer(parentDataGridRow)
                Dim LpId As Short = CType(parentDataGridRow.Item, LoopParameters).LpId

                ' Editing is allowed only in single view, when the privilege level is not
                ' SUNDRYPERSN and OITLocked holds no entries, and only for configured loops.
                If SingleView = True And PublicData.CurrentPrivilegeLevel <> USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                    If mo315Unit.Loops(LpId).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                        ' Loops 13 to 22 go to the shared gas setpoint dialog. Any other loop gets
                        ' the numeric dialog seeded with its current setpoint and its SP limits,
                        ' and the unit is changed only when that dialog returns True.
                        If LpId >= 13 And LpId <= 22 Then
                            PublicData.DoChangeGasSPDialog(sender, BF315Unit, LpId)
                            AddDelay()
                        Else
                            Dim dlg1 As WinNum = New WinNum(sender, False, False)
                            dlg1.SetExistingValue("Setpoint", BF315Unit.Loops(LpId).SetPoint)
                            dlg1.SetLimits(BF315Unit.Loops(LpId).SPLowLimit, BF315Unit.Loops(LpId).SPHighLimit)
                            If dlg1.ShowDialog = True Then
                                Dim newValue As Single = dlg1.ReturnValue
                                BF315Unit.ChangeSetpoint(LpId, newValue)
                                AddDelay()
                            End If
                        End If
                    End If
                End If
                dgCell.Background = FindResource("mWhite")
                dgCell.BorderBrush = FindResource("mWhite")
                dgCell.Content.Foreground = FindResource("mAnthrazit")
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Cell and loop id chosen by a mouse or context-menu handler and consumed by mnuOn_Click or
    ''' mnuOff_Click. Nothing and -1 mean that no menu action is pending, and each handler resets
    ''' them after acting.
    ''' </summary>
    Private CellOfContextMenu As DataGridCell = Nothing
    Private LpNumOfContextMenu As clsBF315Loop.LoopNumber = -1

    ''' <summary>
    ''' Restores the highlighted cell's colours and clears the pending selection. Mode_MouseDown
    ''' calls it first so a cell left blue from an earlier press goes back to normal. Errors here
    ''' are swallowed without logging.
    ''' </summary>
    Private Sub mnu_closed()
        Try
            Dim cell = CellOfContextMenu
            If cell IsNot Nothing And cell.IsEditing = False Then
                cell.Background = FindResource("mWhite")
                cell.BorderBrush = FindResource("mWhite")
                cell.Content.Foreground = FindResource("mAnthrazit")
                LpNumOfContextMenu = -1
                CellOfContextMenu = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Records and highlights the cell, then, when changes are allowed, stores the row's loop id,
    ''' marks the event handled and restores the colours. When changes are not allowed, the cell
    ''' stays highlighted and only CellOfContextMenu is updated.
    ''' </summary>
    Private Sub ModeContextMenu_close(sender As Object, e As ContextMenuEventArgs)
        Try
            Dim original As DependencyObject = CType(e.OriginalSource, DependencyObject)
            ' Walk up the element tree to the nearest data grid cell.
            While (original IsNot Nothing) And
                   (Not TypeOf original Is DataGridCell) And
                   (Not TypeOf original Is Primitives.DataGridColumnHeader)
                original = VisualTreeHelper.GetParent(original)
            End While

            Dim dgCell As DataGridCell = CType(sender, DataGridCell)
            CellOfContextMenu = CType(sender, DataGridCell)

            If dgCell IsNot Nothing And dgCell.IsEditing = False Then
                dgCell.Background = FindResource("mBlue")
                dgCell.BorderBrush = FindResource("mBlue")
                dgCell.Content.Foreground = FindResource("mWhite")


                Dim columnBound As DataGridBoundColumn = dgCell.Column

                ' Here is your LoopParameters property
                Dim dispatchTo As String = CType(columnBound.Binding, Binding).Path.Path

                Dim parentDataGridRow As DataGridRow = Nothing
                If TypeOf original Is DataGridCell Then
                    Dim currentCell As DataGridCell = CType(original, DataGridCell)

                    ' Get the parent data grid row
                    While (original IsNot Nothing) And
                           (Not TypeOf original Is DataGridRow)
                        original = VisualTreeHelper.GetParent(original)
                    End While
                    parentDataGridRow = CType(original, DataGridRow)
                End If

                ' Here is your DataGrid row index in the ItemsSource
                Dim rowIndex As Integer = CType(ItemsControl.ItemsControlFromItemContainer(parentDataGridRow), System.Windows.Controls.DataGrid).ItemContainerGenerator.IndexFromContainer(parentDataGridRow)

                ' In case you then need the row item itself
                Dim dataItem As Object = parentDataGridRow.Item
                If SingleView = True And PublicData.CurrentPrivilegeLevel <> USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                    LpNumOfContextMenu = CType(dataItem, LoopParameters).LpId
                    e.Handled = True
                    dgCell.Background = FindResource("mWhite")
                    dgCell.BorderBrush = FindResource("mWhite")
                    dgCell.Content.Foreground = FindResource("mAnthrazit")
                End If
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Context-menu variant of Mode_MouseDown. Loops 13-22 mark the event handled and raise
    ''' GaugeEvnt instead of showing the menu, and unconfigured loops mark it handled with nothing
    ''' else. For a configured loop the event is left unhandled and the cell stays blue while the
    ''' menu proceeds.
    ''' </summary>
    Private Sub ModeContextMenu(sender As Object, e As ContextMenuEventArgs)
        Try

            Dim original As DependencyObject = CType(e.OriginalSource, DependencyObject)
            ' Walk up the element tree to the nearest data grid cell.
            While (original IsNot Nothing) And
                   (Not TypeOf original Is DataGridCell) And
                   (Not TypeOf original Is Primitives.DataGridColumnHeader)
                original = VisualTreeHelper.GetParent(original)
            End While

            Dim dgCell As DataGridCell = CType(sender, DataGridCell)
            CellOfContextMenu = CType(sender, DataGridCell)

            If dgCell IsNot Nothing And dgCell.IsEditing = False Then
                dgCell.Background = FindResource("mBlue")
                dgCell.BorderBrush = FindResource("mBlue")
                dgCell.Content.Foreground = FindResource("mWhite")


                Dim columnBound As DataGridBoundColumn = dgCell.Column

                ' Here is your LoopParameters property
                Dim dispatchTo As String = CType(columnBound.Binding, Binding).Path.Path

                Dim parentDataGridRow As DataGridRow = Nothing
                If TypeOf original Is DataGridCell Then
                    Dim currentCell As DataGridCell = CType(original, DataGridCell)

                    ' Get the parent data grid row
                    While (original IsNot Nothing) And
                           (Not TypeOf original Is DataGridRow)
                        original = VisualTreeHelper.GetParent(original)
                    End While
                    parentDataGridRow = CType(original, DataGridRow)
                End If

                ' Here is your DataGrid row index in the ItemsSource
                Dim rowIndex As Integer = CType(ItemsControl.ItemsControlFromItemContainer(parentDataGridRow), System.Windows.Controls.DataGrid).ItemContainerGenerator.IndexFromContainer(parentDataGridRow)

                ' In case you then need the row item itself
                Dim dataItem As Object = parentDataGridRow.Item
                If SingleView = True And PublicData.CurrentPrivilegeLevel <> USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                    Dim LpNum As clsBF315Loop.LoopNumber = CType(dataItem, LoopParameters).LpId
                    LpNumOfContextMenu = LpNum
                    If LpNum >= 13 And LpNum <= 22 Then
                        e.Handled = True
                        dgCell.Background = FindResource("mWhite")
                        dgCell.BorderBrush = FindResource("mWhite")
                        dgCell.Content.Foreground = FindResource("mAnthrazit")
                        RaiseEvent GaugeEvnt(BF315Unit, LpNum)
                    Else
                        If BF315Unit.Loops(LpNum).LoopType = clsBF315Loop.LpType.LT_NONE Then
                            e.Handled = True
                            dgCell.Background = FindResource("mWhite")
                            dgCell.BorderBrush = FindResource("mWhite")
                            dgCell.Content.Foreground = FindResource("mAnthrazit")
                        Else
                            dgCell.Background = FindResource("mBlue")
                            dgCell.BorderBrush = FindResource("mBlue")
                            dgCell.Content.Foreground = FindResource("mWhite")
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the On/Off mode menu on a mouse press. Loops 13-22 raise GaugeEvnt, and unconfigured
    ''' loops or a disallowed user just get their colours back. In every one of those cases the
    ''' press is marked handled and the method returns before the menu opens.
    ''' </summary>
    Private Sub Mode_MouseDown(sender As Object, e As MouseButtonEventArgs)
        Try
            mnu_closed()
            Dim original As DependencyObject = CType(e.OriginalSource, DependencyObject)
            ' Walk up the element tree to the nearest data grid cell.
            While (original IsNot Nothing) And
                   (Not TypeOf original Is DataGridCell) And
                   (Not TypeOf original Is Primitives.DataGridColumnHeader)
                original = VisualTreeHelper.GetParent(original)
            End While

            Dim dgCell As DataGridCell = CType(sender, DataGridCell)
            CellOfContextMenu = CType(sender, DataGridCell)

            If dgCell IsNot Nothing And dgCell.IsEditing = False Then
                dgCell.Background = FindResource("mBlue")
                dgCell.BorderBrush = FindResource("mBlue")
                dgCell.Content.Foreground = FindResource("mWhite")


                Dim columnBound As DataGridBoundColumn = dgCell.Column

                ' Here is your LoopParameters property
                Dim dispatchTo As String = CType(columnBound.Binding, Binding).Path.Path

                Dim parentDataGridRow As DataGridRow = Nothing
                If TypeOf original Is DataGridCell Then
                    Dim currentCell As DataGridCell = CType(original, DataGridCell)

                    ' Get the parent data grid row
                    While (original IsNot Nothing) And
                           (Not TypeOf original Is DataGridRow)
                        original = VisualTreeHelper.GetParent(original)
                    End While
                    parentDataGridRow = CType(original, DataGridRow)
                End If

                ' Here is your DataGrid row index in the ItemsSource
                Dim rowIndex As Integer = CType(ItemsControl.ItemsControlFromItemContainer(parentDataGridRow), System.Windows.Controls.DataGrid).ItemContainerGenerator.IndexFromContainer(parentDataGridRow)

                ' In case you then need the row item itself
                Dim dataItem As Object = parentDataGridRow.Item
                If SingleView = True And PublicData.CurrentPrivilegeLevel <> USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                    Dim LpNum As clsBF315Loop.LoopNumber = CType(dataItem, LoopParameters).LpId
                    LpNumOfContextMenu = LpNum
                    If LpNum >= 13 And LpNum <= 22 Then
                        e.Handled = True
                        dgCell.Background = FindResource("mWhite")
                        dgCell.BorderBrush = FindResource("mWhite")
                        dgCell.Content.Foreground = FindResource("mAnthrazit")
                        RaiseEvent GaugeEvnt(BF315Unit, LpNum)
                        Exit Sub
                    Else
                        If BF315Unit.Loops(LpNum).LoopType = clsBF315Loop.LpType.LT_NONE Then
                            e.Handled = True
                            dgCell.Background = FindResource("mWhite")
                            dgCell.BorderBrush = FindResource("mWhite")
                            dgCell.Content.Foreground = FindResource("mAnthrazit")
                            Exit Sub
                        Else
                            dgCell.Background = FindResource("mBlue")
                            dgCell.BorderBrush = FindResource("mBlue")
                            dgCell.Content.Foreground = FindResource("mWhite")
                        End If
                    End If
                Else
                    dgCell.Background = FindResource("mWhite")
                    dgCell.BorderBrush = FindResource("mWhite")
                    dgCell.Content.Foreground = FindResource("mAnthrazit")
                    e.Handled = True
                    Exit Sub
                End If
            End If
            ' Reached for a configured loop outside 13-22 when changes are allowed, or when the
            ' cell is already editing. The menu is opened in code and placed on the pressed cell.
            ' If no ContextMenu is found, menu is Nothing and the next line throws, which is
            ' logged.
            e.Handled = True
            Dim menu As ContextMenu = FindContextMenu(CType(sender, DependencyObject))
            menu.PlacementTarget = CType(sender, UIElement)
            menu.IsOpen = True
            CellOfContextMenu = CType(sender, DataGridCell)
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search that returns the ContextMenu set on the element itself or on the first
    ''' descendant that has one, or Nothing if there is none.
    ''' </summary>
    Private Function FindContextMenu(ByVal depObj As DependencyObject) As ContextMenu
        Dim ctxMenu As ContextMenu = TryCast(depObj.GetValue(FrameworkElement.ContextMenuProperty), ContextMenu)
        If ctxMenu IsNot Nothing Then Return ctxMenu
        For i As Int32 = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
            ctxMenu = FindContextMenu(VisualTreeHelper.GetChild(depObj, i))
            If ctxMenu IsNot Nothing Then Return ctxMenu
        Next i
        Return Nothing
    End Function

    ''' <summary>
    ''' CommandParameter carries the loop id. When changes are allowed, an empty user-defined slot
    ''' (24 to 31) opens the modal add-loop dialog between the two UserDefinedEvnt calls, and any
    ''' other id raises GaugeEvnt. Every path unchecks the toggle, so it acts as a push button.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            If SingleView = True And PublicData.CurrentPrivilegeLevel <> USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                Dim LpNum As Integer = CType(sender, ToggleButton).CommandParameter

                If LpNum >= 24 And LpNum <= 31 And BF315Unit.Loops(LpNum).LoopType = clsBF315Loop.LpType.LT_NONE Then
                    RaiseEvent UserDefinedEvnt(BF315Unit, True)
                    Dim dlg1 As WinAddLoop = New WinAddLoop(BF315Unit, 0)
                    dlg1.ShowDialog()
                    RaiseEvent UserDefinedEvnt(BF315Unit, False)
                    CType(sender, ToggleButton).IsChecked = False
                Else
                    CType(sender, ToggleButton).IsChecked = False          'bring up CalibrateGauge
                    RaiseEvent GaugeEvnt(BF315Unit, LpNum)
                End If

            Else
                CType(sender, ToggleButton).IsChecked = False
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the timer, restoring the 10 ms interval and resetting frmloaded means a later
    ''' reload repeats the quick first refresh and the one-time re-filter.
    ''' </summary>
    Private Sub UCSummary_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Try
            dpTimer.Stop()
            dpTimer.Interval = TimeSpan.FromMilliseconds(10)
            frmloaded = 0
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the pending loop on (CM_AUTO). If the loop is a pH-type or DO-type loop that is not
    ''' Primary, the user must first confirm. On OK every other loop of the same family is switched
    ''' off and this one is made Primary; on Cancel the selection is cleared and nothing changes.
    ''' With LpNumOfContextMenu still at -1, Loops(-1) throws and is logged.
    ''' </summary>
    Private Sub mnuOn_Click(sender As Object, e As RoutedEventArgs)
        Try

            Dim cell = CellOfContextMenu
            If cell IsNot Nothing And cell.IsEditing = False Then
                cell.Background = FindResource("mWhite")
                cell.BorderBrush = FindResource("mWhite")
                cell.Content.Foreground = FindResource("mAnthrazit")

                Dim num As clsBF315Loop.LoopNumber = LpNumOfContextMenu
                Dim Loop1 As clsBF315Loop = BF315Unit.Loops(num)
                If (Loop1.LoopType = clsBF315Loop.LpType.LT_PH Or Loop1.LoopType = clsBF315Loop.LpType.LT_DGPH Or Loop1.LoopType = clsBF315Loop.LpType.LT_SSPH) Then
                    If Loop1.Primary = False Then
                        If PublicData.MsgBox(PublicData.LocRM.GetString("pHPrimary"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then
                            Dim i As Integer
                            ' Loops are matched by LpNumber, not by index. For example, with
                            ' pH-type loops A and B where B is primary, turning A on sets B to
                            ' OFF, sets A's Primary, and then puts A into auto.
                            For i = 0 To 31
                                If (BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_PH Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DGPH Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_SSPH) Then
                                    If BF315Unit.Loops(i).LpNumber <> Loop1.LpNumber Then
                                        BF315Unit.Loops(i).ControlMode = clsBF315Loop.ContMode.CM_OFF
                                        AddDelay()
                                    End If
                                End If
                            Next
                            Loop1.Primary = True
                        Else
                            LpNumOfContextMenu = -1
                            CellOfContextMenu = Nothing
                            Exit Sub
                        End If
                    End If
                End If
                If (Loop1.LoopType = clsBF315Loop.LpType.LT_DO Or Loop1.LoopType = clsBF315Loop.LpType.LT_DGDO Or Loop1.LoopType = clsBF315Loop.LpType.LT_SSDO) Then
                    If Loop1.Primary = False Then
                        If PublicData.MsgBox(PublicData.LocRM.GetString("DOPrimary"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then
                            Dim i As Integer
                            For i = 0 To 31
                                If (BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DO Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DGDO Or BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_SSDO) Then
                                    If BF315Unit.Loops(i).LpNumber <> Loop1.LpNumber Then
                                        BF315Unit.Loops(i).ControlMode = clsBF315Loop.ContMode.CM_OFF
                                        AddDelay()
                                    End If
                                End If
                            Next
                            Loop1.Primary = True
                        Else
                            LpNumOfContextMenu = -1
                            CellOfContextMenu = Nothing
                            Exit Sub
                        End If
                    End If
                End If
                ' Both branches set CM_AUTO, so every loop type ends up in auto here, and the
                ' selection is cleared afterwards.
                If (Loop1.LoopType = clsBF315Loop.LpType.LT_ANALOG Or Loop1.LoopType = clsBF315Loop.LpType.LT_AUXANALOG Or Loop1.LoopType = clsBF315Loop.LpType.LT_AUXOUT) Then

                    BF315Unit.Loops(num).ControlMode = clsBF315Loop.ContMode.CM_AUTO
                    AddDelay()
                Else
                    BF315Unit.Loops(num).ControlMode = clsBF315Loop.ContMode.CM_AUTO
                    AddDelay()
                End If
                LpNumOfContextMenu = -1
                CellOfContextMenu = Nothing
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the pending loop off without any Primary handling, then clears the selection so a
    ''' later click needs a fresh choice.
    ''' </summary>
    Private Sub mnuOff_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim dgCell = CellOfContextMenu
            If dgCell IsNot Nothing And dgCell.IsEditing = False Then
                dgCell.Background = FindResource("mWhite")
                dgCell.BorderBrush = FindResource("mWhite")
                dgCell.Content.Foreground = FindResource("mAnthrazit")

                BF315Unit.Loops(LpNumOfContextMenu).ControlMode = clsBF315Loop.ContMode.CM_OFF
                AddDelay()
                LpNumOfContextMenu = -1
                CellOfContextMenu = Nothing
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup = True Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub


End Class
