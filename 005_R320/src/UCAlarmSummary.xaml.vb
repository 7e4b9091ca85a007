' A WPF user control with three tabs over one unit: a grouped summary of per-loop alarm settings,
' a list of open alarms and an alarm history, the last two parsed from the unit's XML alarm log
' string. A DispatcherTimer started on Loaded refreshes only the selected tab; the first summary
' refresh after each load rebuilds the rows, after which ticks run every 3000 ms until Unloaded
' resets the timer. Clicks on summary cells open numeric or setup dialogs that write values
' straight back to the unit's loop objects, and a later summary tick displays them. Editing and
' acknowledging only happen when SingleView is True. Both log refreshes rebuild the shared LpInd
' array, which maps each listed row back to its log loop number for acknowledgement.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml

Partial Public Class AlarmSummaryControl
    Event ChildEvnt(ByVal unit As clsBF315Unit)
    Event GaugeEvnt(unit As clsBF315Unit, LpNum As clsBF315Loop.LoopNumber)

    ''' <summary>
    ''' Drives all refreshing. The constructor creates it at 10 ms so the first tick follows Loaded
    ''' quickly. Update_Status slows it to 3000 ms after the first summary refresh, and Unloaded
    ''' sets it back to 10 ms.
    ''' </summary>
    Dim dpTimer As System.Windows.Threading.DispatcherTimer

    Dim mbSingleView As Boolean
    ''' <summary>
    ''' When True, rows are named by each loop's AliasName, and cell clicks may open editing dialogs
    ''' and acknowledge alarms. When False, rows show LpName and the grids only display. The
    ''' constructor sets it before the first build, and later changes only affect names at the next
    ''' rebuild.
    ''' </summary>
    Public Property SingleView() As Boolean
        Get
            Return mbSingleView
        End Get
        Set(ByVal value As Boolean)
            mbSingleView = value
        End Set
    End Property

    Dim mo315Unit As clsBF315Unit
    ''' <summary>
    ''' The unit that every row, dialog and log parse reads from. mo315Unit and BF315Unit are the
    ''' same object reached through two names.
    ''' </summary>
    Public Property BF315Unit() As clsBF315Unit
        Get
            Return mo315Unit
        End Get
        Set(ByVal value As clsBF315Unit)
            mo315Unit = value
        End Set
    End Property

    ''' <summary>
    ''' Backing store of summary rows. lcvAlarmParams is the view over it that the summary grid
    ''' binds to, grouped by LpType. Update_Status refreshes rows in place, and only CreateTable
    ''' replaces them.
    ''' </summary>
    Private ocAlarmParams As ObservableCollection(Of AlarmParameters)
    Public lcvAlarmParams As System.Windows.Data.ListCollectionView
    ''' <summary>
    ''' Rebuilds the summary rows from the unit's 32 loops. A loop gets a row only if its type is
    ''' not LT_NONE and its index lies outside 6 to 11, so those six indexes never appear. The Id is
    ''' the loop index, and LpType is a localized group heading chosen by index range: index 15
    ''' falls in 13 to 17 and goes under sSparge, and index 23 goes under sSensors. Two rows with no
    ''' loop, Id 40 and 41, are appended at the end.
    ''' </summary>
    Private Sub CreateTable()
        ' Clearing rather than creating a new collection keeps the existing view and grid binding
        ' attached.
        ocAlarmParams.Clear()
        For i As Int16 = 0 To 31
            If mo315Unit.Loops(i).LoopType <> clsBF315Loop.LpType.LT_NONE Then

                If i > 5 And i < 12 Then

                Else
                    Dim row As New AlarmParameters(mo315Unit.Loops(i), mo315Unit)
                    row.Id = i
                    If SingleView = True Then
                        row.LpName = mo315Unit.Loops(i).AliasName
                    Else
                        row.LpName = mo315Unit.Loops(i).LpName
                    End If
                    If i < 2 Then
                        row.LpType = PublicData.LocRM.GetString("sBasic")
                    ElseIf (i > 1) And (i < 6) Then
                        row.LpType = PublicData.LocRM.GetString("sSensors")
                    ElseIf (i > 5) And (i < 12) Then
                        row.LpType = PublicData.LocRM.GetString("sPumps")
                    ElseIf i = 12 Then
                        row.LpType = PublicData.LocRM.GetString("sBasic")
                    ElseIf (i > 12) And (i < 18) Then
                        row.LpType = PublicData.LocRM.GetString("sSparge")
                    ElseIf (i > 17) And (i < 23) Then
                        row.LpType = PublicData.LocRM.GetString("sOverlay")
                    ElseIf i = 23 Then
                        row.LpType = PublicData.LocRM.GetString("sSensors")
                    Else
                        row.LpType = PublicData.LocRM.GetString("sUserDefined")
                    End If
                    ocAlarmParams.Add(row)
                End If
            End If
        Next

        ' Ids 40 and 41 lie outside 0 to 31, so Update_Status and the cell handlers test for them
        ' before any Loops lookup. Their values come from the unit's Level2 and Level3 properties,
        ' and their loop argument is Nothing.
        Dim row4 As New AlarmParameters(Nothing, mo315Unit)
        row4.Id = 40
        row4.LpName = PublicData.LocRM.GetString("sLevel2")
        row4.LpType = PublicData.LocRM.GetString("sSensors")
        ocAlarmParams.Add(row4)
        Dim row5 As New AlarmParameters(Nothing, mo315Unit)
        row5.Id = 41
        row5.LpName = PublicData.LocRM.GetString("sLevel3")
        row5.LpType = PublicData.LocRM.GetString("sSensors")
        ocAlarmParams.Add(row5)
    End Sub

    ''' <summary>
    ''' Load counter. It is 0 before Loaded, 1 after Loaded until the first summary refresh, then 2.
    ''' The value 1 triggers a one-time rebuild in Update_Status, so each reload reads the loop
    ''' configuration afresh.
    ''' </summary>
    Private frmloaded As Integer = 0
    ''' <summary>
    ''' Skip counter for summary refreshes. While it is non-zero, Update_Status leaves row values
    ''' untouched, and Timer_Tick counts it down by one per summary tick.
    ''' </summary>
    Dim timerCount As Int16 = 0
    ''' <summary>
    ''' Called on a mouse-up inside the summary tab. Setting the counter to 1 makes the next summary
    ''' tick skip its value refresh and bring the counter back to 0, so the refresh runs again on
    ''' the tick after that. At the 3000 ms interval, values therefore stay unchanged for between 3
    ''' and 6 seconds after the click.
    ''' </summary>
    Private Sub SlowTimer()
        timerCount = 1
    End Sub
    ''' <summary>
    ''' Copies the unit's current alarm settings into each summary row in place. On the first call
    ''' after Loaded it first rebuilds the rows and switches the timer to 3000 ms. The level rows
    ''' must be tested before the final Else, because that branch indexes Loops by row.Id, which is
    ''' only valid for the ids 0 to 31 that CreateTable produces.
    ''' </summary>
    Private Sub Update_Status()

        Try
            ' Only the first summary tick after Loaded sees 1, and incrementing to 2 stops later
            ' ticks from rebuilding. Resetting timerCount here also drops any pending SlowTimer
            ' skip, so the rebuilt rows are filled at once.
            If frmloaded = 1 Then
                Init()
                frmloaded = frmloaded + 1
                dpTimer.Interval = TimeSpan.FromMilliseconds(3000)
                timerCount = 0
            End If

            For Each row As AlarmParameters In ocAlarmParams
                Select Case (frmloaded)
                    Case Else
                        ' A pending SlowTimer skip leaves every row as it was for this tick.
                        If timerCount = 0 Then
                            ' Level rows show blank limit cells and no deviation enable. They
                            ' count as enabled whenever the unit's mode string is anything other
                            ' than "Off", and one audible flag feeds both audible columns.
                            If row.Id = 40 Then   'level 2
                                row.AbsLow = ""
                                row.AbsHigh = ""
                                If BF315Unit.Level2AlarmMode = "Off" Then
                                    row.AbsEnabled = False
                                Else
                                    row.AbsEnabled = True
                                End If
                                If row.AbsEnabled Then
                                    row.LpFillAbsEn = CType(Me.FindResource("bkBlue"), SolidColorBrush)
                                Else
                                    row.LpFillAbsEn = CType(Me.FindResource("bkWhite"), SolidColorBrush)
                                End If
                                row.LpABSAUD = BF315Unit.Level2Audible
                                row.LpSPDevLo = ""
                                row.LpSPDevHi = ""
                                row.LpSPDevEn = Nothing
                                row.LpSPDevAud = BF315Unit.Level2Audible
                                row.LpNotiEn = BF315Unit.Level2Notify
                                ' GetShutdownLoops(40) also sets btnLvl2's checked state from the
                                ' level 2 shutdown mask, so the button follows the mask on every
                                ' summary refresh.
                                row.LpShutEn = GetShutdownLoops(40)
                                If row.LpShutEn Is Nothing Then
                                    row.LpShutEn = "+"
                                End If
                                If BF315Unit.Level2AlarmMode <> "Off" Then
                                    row.LpRefMode = 1

                                Else
                                    row.LpRefMode = 0
                                End If
                            ElseIf row.Id = 41 Then   'level 3
                                row.AbsLow = ""
                                row.AbsHigh = ""
                                If BF315Unit.Level3AlarmMode = "Off" Then
                                    row.AbsEnabled = False
                                Else
                                    row.AbsEnabled = True
                                End If
                                If row.AbsEnabled Then
                                    row.LpFillAbsEn = CType(Me.FindResource("bkBlue"), SolidColorBrush)
                                Else
                                    row.LpFillAbsEn = CType(Me.FindResource("bkWhite"), SolidColorBrush)
                                End If
                                row.LpABSAUD = BF315Unit.Level3Audible
                                row.LpSPDevLo = ""
                                row.LpSPDevHi = ""
                                row.LpSPDevEn = Nothing
                                row.LpSPDevAud = BF315Unit.Level3Audible
                                row.LpNotiEn = BF315Unit.Level3Notify
                                row.LpShutEn = GetShutdownLoops(41)
                                If row.LpShutEn Is Nothing Then
                                    row.LpShutEn = "+"
                                End If
                                If BF315Unit.Level3AlarmMode <> "Off" Then
                                    row.LpRefMode = 1
                                Else
                                    row.LpRefMode = 0
                                End If
                            Else
                                ' Limits are formatted in fixed point with the loop's
                                ' DecimalPlaces: with DecimalPlaces 2 the format is "F2" and 7.5
                                ' shows as "7.50", and with 0 the value 12 shows as "12".
                                row.AbsLow = mo315Unit.Loops(row.Id).ABSLowLimit.ToString("F" & mo315Unit.Loops(row.Id).DecimalPlaces)
                                row.AbsHigh = mo315Unit.Loops(row.Id).ABSHighLimit.ToString("F" & mo315Unit.Loops(row.Id).DecimalPlaces)
                                row.AbsEnabled = mo315Unit.Loops(row.Id).ABSEnable
                                If row.AbsEnabled Then
                                    row.LpFillAbsEn = CType(Me.FindResource("bkBlue"), SolidColorBrush)
                                Else
                                    row.LpFillAbsEn = CType(Me.FindResource("bkWhite"), SolidColorBrush)
                                End If
                                row.LpABSAUD = mo315Unit.Loops(row.Id).ABSAudible
                                row.LpSPDevLo = mo315Unit.Loops(row.Id).DEVLowLimit.ToString("F" & mo315Unit.Loops(row.Id).DecimalPlaces)
                                row.LpSPDevHi = mo315Unit.Loops(row.Id).DEVHighLimit.ToString("F" & mo315Unit.Loops(row.Id).DecimalPlaces)
                                row.LpSPDevEn = mo315Unit.Loops(row.Id).DEVEnable
                                row.LpSPDevAud = mo315Unit.Loops(row.Id).DEVAudible
                                row.LpNotiEn = mo315Unit.Loops(row.Id).NotifyEnabled
                                row.LpShutEn = GetShutdownLoops(row.Id)
                                If row.LpShutEn Is Nothing Then
                                    row.LpShutEn = "+"
                                End If
                                ' LpRefMode is 1 when either the absolute or the deviation alarm
                                ' is enabled, and 0 when neither is.
                                If mo315Unit.Loops(row.Id).ABSEnable Or mo315Unit.Loops(row.Id).DEVEnable Then
                                    row.LpRefMode = 1
                                Else
                                    row.LpRefMode = 0
                                End If
                            End If
                        End If
                End Select
            Next

        Catch ex As System.Exception
            ' Errors are shown in a popup only when debug popups are on, and are always written to
            ' the file log with the method name. The timer keeps running, so the next tick tries
            ' again from the first row.
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Sets the summary grid's ten column widths, using narrower widths when a vertical scroll bar
    ''' is reported. The two sets total 1007.6 and 974.6 units, 33 apart. This runs on Loaded and on
    ''' every summary tick, so a scroll bar that appears later is picked up within one interval.
    ''' Each call also resets the minimum row heights of all three grids and makes columns 1 and 3
    ''' editable.
    ''' </summary>
    Private Sub Frm_Resize()

        Try
            ' With no rows, the widths are left as they were, but the minimum heights and
            ' read-only settings below still apply.
            If dgvAlSummary.Items.Count > 0 Then
                If PublicData.HasVerticalScroll(dgvAlSummary) = False Then
                    dgvAlSummary.Columns(0).Width = 160
                    dgvAlSummary.Columns(1).Width = 134
                    dgvAlSummary.Columns(2).Width = 134
                    dgvAlSummary.Columns(3).Width = 44.4
                    dgvAlSummary.Columns(4).Width = 134
                    dgvAlSummary.Columns(5).Width = 134
                    dgvAlSummary.Columns(6).Width = 44.4
                    dgvAlSummary.Columns(7).Width = 134
                    dgvAlSummary.Columns(8).Width = 44.4
                    dgvAlSummary.Columns(9).Width = 44.4
                Else
                    dgvAlSummary.Columns(0).Width = 160
                    dgvAlSummary.Columns(1).Width = 127
                    dgvAlSummary.Columns(2).Width = 127
                    dgvAlSummary.Columns(3).Width = 44.4
                    dgvAlSummary.Columns(4).Width = 127
                    dgvAlSummary.Columns(5).Width = 127
                    dgvAlSummary.Columns(6).Width = 44.4
                    dgvAlSummary.Columns(7).Width = 129
                    dgvAlSummary.Columns(8).Width = 44.4
                    dgvAlSummary.Columns(9).Width = 44.4
                End If
            End If
            dgvAlSummary.MinRowHeight = 44.2
            dgvAlHistory.MinRowHeight = 45.1
            dgvCurrAlarms.MinRowHeight = 43

            dgvAlSummary.Columns(3).IsReadOnly = False
            dgvAlSummary.Columns(1).IsReadOnly = False
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes only the tab that is showing. The summary path refreshes values, counts down a
    ''' pending skip and refits the columns. The other two tabs rebuild their whole list from the
    ''' alarm log on every tick, and any tab other than the summary and current-alarm tabs is
    ''' treated as history.
    ''' </summary>
    Private Sub Timer_Tick()
        Try
            If tbAlSumm.IsSelected Then
                Update_Status()
                ' The Int16 counter is used as a Boolean, where any non-zero value is True. A
                ' pending skip is counted down to zero and stops there.
                If timerCount Then
                    timerCount = timerCount - 1
                End If
                Frm_Resize()
            ElseIf tbAlCurr.IsSelected Then
                RefreshGrid()
            Else
                RefreshAlHistory()
            End If
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Fills headers and captions from the localized resource manager. It runs once in the
    ''' constructor, after InitializeComponent has created these named elements. The level buttons
    ''' use the same sLevel2 and sLevel3 keys as the summary's level rows.
    ''' </summary>
    Private Sub Localize()
        Try
            SPLowCol.Header = PublicData.LocRM.GetString("sSPLow")
            LoopCol.Header = PublicData.LocRM.GetString("sLoop")
            SPHighCol.Header = PublicData.LocRM.GetString("sSPHigh")
            ABSLowCol.Header = PublicData.LocRM.GetString("ABL")
            ABSHighCol.Header = PublicData.LocRM.GetString("ABH")
            IntCol.Header = PublicData.LocRM.GetString("sInterlock")

            LoopColCA.Header = PublicData.LocRM.GetString("sLoop")
            AlarmTypeCol.Header = PublicData.LocRM.GetString("sAlType")
            TimestampCol.Header = PublicData.LocRM.GetString("sTimestamp")
            ValueCol.Header = PublicData.LocRM.GetString("sPV")
            AcknowledgeCol.Header = PublicData.LocRM.GetString("ACK")

            LoopColAH.Header = PublicData.LocRM.GetString("sLoop")
            AlarmTypeColAH.Header = PublicData.LocRM.GetString("sAlType")
            TimestampColAH.Header = PublicData.LocRM.GetString("sTimestamp")
            ValueColAH.Header = PublicData.LocRM.GetString("sPV")
            NormalCol.Header = PublicData.LocRM.GetString("sNormal")
            AcknowledgeColAH.Header = PublicData.LocRM.GetString("ACK")

            btnPurge.Content = PublicData.LocRM.GetString("PRG")
            tbAlHis.Header = PublicData.LocRM.GetString("AHIS")
            tbAlSumm.Header = PublicData.LocRM.GetString("sAS")
            tbAlCurr.Header = PublicData.LocRM.GetString("sCA")

            btnLvl2.Content = PublicData.LocRM.GetString("sLevel2")
            btnLvl3.Content = PublicData.LocRM.GetString("sLevel3")
            lblLvl3Int.Text = PublicData.LocRM.GetString("sInterlock")
            lblLvl2Int.Text = PublicData.LocRM.GetString("sInterlock")
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here. The unit, SingleView and ocAlarmParams must all be set before Init,
    ''' because CreateTable reads all three. Update_Status then fills the rows once while frmloaded
    ''' is still 0, so it does not rebuild. The timer is created here but only started by Loaded,
    ''' and the history and current-alarm grids stay hidden until their tab is first selected.
    ''' </summary>
    Sub New(unit As clsBF315Unit, SingleViewl As Boolean)

        ' This call is required by the designer.
        InitializeComponent()
        Localize()
        ' Add any initialization after the InitializeComponent() call.
        lst = New List(Of String)
        BF315Unit = unit
        SingleView = SingleViewl
        ocAlarmParams = New ObservableCollection(Of AlarmParameters)()
        lcvAlarmParams = New ListCollectionView(ocAlarmParams)
        Init()
        Update_Status()

        dgvAlSummary.ItemsSource = lcvAlarmParams
        ' Groups appear in order of first occurrence and rows keep collection order within a
        ' group. This gives Basic with loops 0, 1 and 12, then Sensors with loops 2 to 5 and 23
        ' followed by the level rows, then Sparge, Overlay and user defined.
        lcvAlarmParams.GroupDescriptions.Add(New System.Windows.Data.PropertyGroupDescription("LpType"))

        dpTimer = New System.Windows.Threading.DispatcherTimer()
        dpTimer.Interval = TimeSpan.FromMilliseconds(10)
        AddHandler dpTimer.Tick, AddressOf Timer_Tick
        dgvAlHistory.Visibility = Windows.Visibility.Hidden
        dgvCurrAlarms.Visibility = Windows.Visibility.Hidden
    End Sub
    Dim BindingSource1 As System.Windows.Data.Binding
    Dim lst As List(Of String)

    ''' <summary>
    ''' Wraps CreateTable so that a failure while building rows is logged instead of escaping from
    ''' the constructor or the timer tick.
    ''' </summary>
    Private Sub Init()
        Try
            CreateTable()
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Raising frmloaded from 0 to 1 makes the next summary tick rebuild the rows. The timer then
    ''' starts at the 10 ms interval set by the constructor or by Unloaded.
    ''' </summary>
    Private Sub UCAlarmSummary_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        frmloaded = frmloaded + 1

        Frm_Resize()
        dpTimer.Start()

    End Sub
    ''' <summary>
    ''' Stops the timer and restores both the fast first tick and the rebuild trigger, so a later
    ''' Loaded behaves like the first one.
    ''' </summary>
    Private Sub UCAlarmSummary_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        dpTimer.Stop()
        dpTimer.Interval = TimeSpan.FromMilliseconds(10)
        frmloaded = 0
    End Sub
    ''' <summary>
    ''' SelectionChanged is a bubbling routed event, so selection changes inside the child data
    ''' grids also arrive here. Only changes whose original source is a TabControl set up a tab.
    ''' Entering the current or history tab creates fresh collections and views, while the summary
    ''' rows persist across tab switches. Exceptions in this handler are discarded without logging.
    ''' </summary>
    Private Sub TabControl_SelectionChanged_1(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            If TypeOf e.OriginalSource Is TabControl Then
                If tbAlCurr.IsSelected Then
                    SetupCurrALarms()
                ElseIf tbAlHis.IsSelected Then
                    SetupAlHistory()
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Restores the sender cell to its white background and border with mAnthrazit text, undoing
    ''' the blue highlight that GetLoopId applies. A cell that is being edited is left alone.
    ''' </summary>
    Private Sub UnHighlightCell(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim dep As DependencyObject = e.OriginalSource
            While (Not dep Is Nothing And Not TypeOf dep Is DataGridCell And Not TypeOf dep Is DataGridColumnHeader)
                dep = VisualTreeHelper.GetParent(dep)
            End While
            Dim c As DataGridCell = sender
            If Not c Is Nothing And Not c.IsEditing Then
                c.Background = Me.FindResource("mWhite")
                c.BorderBrush = Me.FindResource("mWhite")
                c.Content.Foreground = Me.FindResource("mAnthrazit")
            End If
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Maps a click on a summary cell to the Id of its row, highlighting the cell in blue as a side
    ''' effect; callers must restore the colours afterwards. It walks up the visual tree from the
    ''' clicked element to the enclosing cell, then on to the DataGridRow whose Item is the bound
    ''' AlarmParameters. It returns -1 when the cell is being edited and when anything in the lookup
    ''' throws.
    ''' </summary>
    Private Function GetLoopId(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) As Int16
        Try
            Dim dep As DependencyObject = e.OriginalSource
            While (Not dep Is Nothing And Not TypeOf dep Is DataGridCell And Not TypeOf dep Is DataGridColumnHeader)
                dep = VisualTreeHelper.GetParent(dep)
            End While
            Dim c As DataGridCell = sender
            If Not c Is Nothing And Not c.IsEditing Then
                c.Background = Me.FindResource("mBlue")
                c.BorderBrush = Me.FindResource("mBlue")
                c.Content.Foreground = Me.FindResource("mWhite")
                Dim caption = CType(CType(c.Column, DataGridBoundColumn).Binding, System.Windows.Data.Binding).Path.Path
                Dim row As DataGridRow = Nothing
                Dim cell = TryCast(dep, DataGridCell)
                ' If the walk stopped at a column header instead of a cell, row stays Nothing and
                ' the lookups below throw. The Catch turns that into -1.
                If Not cell Is Nothing Then
                    While (Not dep Is Nothing And Not TypeOf dep Is DataGridRow)
                        dep = VisualTreeHelper.GetParent(dep)
                    End While
                    row = dep
                End If
                Dim ctl As DataGrid = ItemsControl.ItemsControlFromItemContainer(row)
                Dim index As Integer = ctl.ItemContainerGenerator.IndexFromContainer(row)
                Return CType(row.Item, AlarmParameters).Id
            Else
                Return -1
            End If

        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Edits the loop's ABSLowLimit from a cell click. For level rows 40 and 41 the highlight is
    ''' cleared and nothing is edited. Outside SingleView, or for an LT_NONE loop, only the
    ''' highlight is cleared. The numeric dialog starts from the cell's displayed text and is
    ''' bounded from 0 to the loop's SPHighLimit, or -2000 to 2000 for LT_REDOX loops. Only an OK
    ''' result writes the value, and a later summary refresh displays it.
    ''' </summary>
    Private Sub EnterSPLo(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim c As DataGridCell = sender
            If Not c Is Nothing And Not c.IsEditing Then
                Dim LpId As Int16 = GetLoopId(sender, e)
                If LpId = 40 Or LpId = 41 Then
                    c.Background = Me.FindResource("mWhite")
                    c.BorderBrush = Me.FindResource("mWhite")
                    c.Content.Foreground = Me.FindResource("mAnthrazit")
                    Return
                End If
                ' A -1 from GetLoopId means no row was found, so nothing is edited.
                If LpId >= 0 Then

                    If SingleView AndAlso BF315Unit.Loops(LpId).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                        Dim win = New WinNum(sender, False, False)
                        win.SetExistingValue("Setpoint", sender.Content.Text)
                        If Not BF315Unit.Loops(LpId).LoopType = clsBF315Loop.LpType.LT_REDOX Then
                            win.SetLimits(0, mo315Unit.Loops(LpId).SPHighLimit)
                        Else
                            win.SetLimits(-2000, 2000)
                        End If
                        ' ShowDialog returns a nullable Boolean. Comparing with True treats both
                        ' False and Nothing as cancel.
                        Dim result As Boolean? = win.ShowDialog()
                        If result = True Then
                            Dim tf As Single = win.ReturnValue
                            BF315Unit.Loops(LpId).ABSLowLimit = tf
                        End If
                    End If

                    c.Background = Me.FindResource("mWhite")
                    c.BorderBrush = Me.FindResource("mWhite")
                    c.Content.Foreground = Me.FindResource("mAnthrazit")
                End If
            End If

        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Same flow and bounds as EnterSPLo, but the result is written to ABSHighLimit.
    ''' </summary>
    Private Sub EnterSPHi(sender As Object, e As MouseButtonEventArgs)
        Try

            Dim c As DataGridCell = sender
            If Not c Is Nothing And Not c.IsEditing Then
                Dim LpId As Int16 = GetLoopId(sender, e)
                If LpId = 40 Or LpId = 41 Then
                    c.Background = Me.FindResource("mWhite")
                    c.BorderBrush = Me.FindResource("mWhite")
                    c.Content.Foreground = Me.FindResource("mAnthrazit")
                    Return
                End If
                If LpId >= 0 Then

                    If SingleView AndAlso BF315Unit.Loops(LpId).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                        Dim win = New WinNum(sender, False, False)
                        win.SetExistingValue("Setpoint", sender.Content.Text)
                        If Not BF315Unit.Loops(LpId).LoopType = clsBF315Loop.LpType.LT_REDOX Then
                            win.SetLimits(0, mo315Unit.Loops(LpId).SPHighLimit)
                        Else
                            win.SetLimits(-2000, 2000)
                        End If
                        Dim result As Boolean? = win.ShowDialog()
                        If result = True Then
                            Dim tf As Single = win.ReturnValue
                            BF315Unit.Loops(LpId).ABSHighLimit = tf
                        End If
                    End If

                    c.Background = Me.FindResource("mWhite")
                    c.BorderBrush = Me.FindResource("mWhite")
                    c.Content.Foreground = Me.FindResource("mAnthrazit")
                End If
            End If

        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as the absolute-limit handlers, except the dialog is bounded 0 to 100 for every
    ''' loop type, LT_REDOX included. The result goes to DEVLowLimit.
    ''' </summary>
    Private Sub EnterDevLo(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim c As DataGridCell = sender
            If Not c Is Nothing And Not c.IsEditing Then
                Dim LpId As Int16 = GetLoopId(sender, e)
                If LpId = 40 Or LpId = 41 Then
                    c.Background = Me.FindResource("mWhite")
                    c.BorderBrush = Me.FindResource("mWhite")
                    c.Content.Foreground = Me.FindResource("mAnthrazit")
                    Return
                End If
                If LpId >= 0 Then

                    If SingleView AndAlso BF315Unit.Loops(LpId).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                        Dim win = New WinNum(sender, False, False)
                        win.SetExistingValue("Setpoint", sender.Content.Text)
                        win.SetLimits(0, 100)
                        Dim result As Boolean? = win.ShowDialog()
                        If result = True Then
                            Dim tf As Single = win.ReturnValue
                            BF315Unit.Loops(LpId).DEVLowLimit = tf
                        End If
                    End If

                    c.Background = Me.FindResource("mWhite")
                    c.BorderBrush = Me.FindResource("mWhite")
                    c.Content.Foreground = Me.FindResource("mAnthrazit")
                End If
            End If

        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Deviation counterpart that writes DEVHighLimit, using the same 0 to 100 bounds.
    ''' </summary>
    Private Sub EnterDevHi(sender As Object, e As MouseButtonEventArgs)
        Try

            Dim c As DataGridCell = sender
            If Not c Is Nothing And Not c.IsEditing Then
                Dim LpId As Int16 = GetLoopId(sender, e)
                If LpId = 40 Or LpId = 41 Then
                    c.Background = Me.FindResource("mWhite")
                    c.BorderBrush = Me.FindResource("mWhite")
                    c.Content.Foreground = Me.FindResource("mAnthrazit")
                    Return
                End If
                If LpId >= 0 Then

                    If SingleView AndAlso BF315Unit.Loops(LpId).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                        Dim win = New WinNum(sender, False, False)
                        win.SetExistingValue("Setpoint", sender.Content.Text)
                        win.SetLimits(0, 100)
                        Dim result As Boolean? = win.ShowDialog()
                        If result = True Then
                            Dim tf As Single = win.ReturnValue
                            BF315Unit.Loops(LpId).DEVHighLimit = tf
                        End If
                    End If

                    c.Background = Me.FindResource("mWhite")
                    c.BorderBrush = Me.FindResource("mWhite")
                    c.Content.Foreground = Me.FindResource("mAnthrazit")
                End If
            End If

        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Opens the alarm setup dialog for the clicked row, only in SingleView. It repeats GetLoopId's
    ''' row lookup without the blue highlight, so no colour needs restoring. If the cell is being
    ''' edited, the lookup is skipped and the dialog opens with -1. Level rows pass 40 and 41, the
    ''' same Ids the level interlock buttons use.
    ''' </summary>
    Private Sub EnterEn(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim LpId As Int16 = -1
            If SingleView Then
                Dim dep As DependencyObject = e.OriginalSource
                While (Not dep Is Nothing And Not TypeOf dep Is DataGridCell And Not TypeOf dep Is DataGridColumnHeader)
                    dep = VisualTreeHelper.GetParent(dep)
                End While
                Dim c As DataGridCell = sender
                If Not c Is Nothing And Not c.IsEditing Then
                    Dim caption = CType(CType(c.Column, DataGridBoundColumn).Binding, System.Windows.Data.Binding).Path.Path
                    Dim row As DataGridRow = Nothing
                    Dim cell = TryCast(dep, DataGridCell)
                    If Not cell Is Nothing Then
                        While (Not dep Is Nothing And Not TypeOf dep Is DataGridRow)
                            dep = VisualTreeHelper.GetParent(dep)
                        End While
                        row = dep
                    End If
                    Dim ctl As DataGrid = ItemsControl.ItemsControlFromItemContainer(row)
                    Dim index As Integer = ctl.ItemContainerGenerator.IndexFromContainer(row)
                    LpId = CType(row.Item, AlarmParameters).Id

                End If
                Dim win = New WinAlarmSetup(BF315Unit, LpId, Me)
                win.ShowDialog()

            End If


        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try

    End Sub
    ''' <summary>
    ''' Opens the same setup dialog from the shutdown column. GetLoopId highlights the cell and
    ''' supplies the Id, which may be -1 or a level row Id. UnHighlightCell restores the colours
    ''' once the modal dialog closes.
    ''' </summary>
    Private Sub EnterLpShutdown(sender As Object, e As MouseButtonEventArgs)
        Try
            If SingleView Then
                Dim LpId As Int16 = GetLoopId(sender, e)
                Dim win = New WinAlarmSetup(BF315Unit, LpId, Me)
                win.ShowDialog()
                UnHighlightCell(sender, e)
            End If
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' Turns a shutdown bit mask into a comma-separated list of loop names, where bit i names loop
    ''' i. Ids below 32 use the loop's own mask and 40 and 41 use the unit's level masks; any other
    ''' Id leaves the mask at 0 and yields an empty string. For example, a mask of 5 has bits 0 and
    ''' 2 set and gives the names of loops 0 and 2 joined by ", ". Only bits 0 to 31 are read.
    ''' </summary>
    Private Function GetShutdownLoops(LpNum As Integer) As String
        Try
            Dim Mask As Long
            If LpNum < 32 Then
                Mask = BF315Unit.Loops(LpNum).AlarmShutDnMask
            ElseIf LpNum = 40 Then
                Mask = BF315Unit.Level2ShutDnMask
                ' The level button's checked state mirrors whether any shutdown bit is set, and
                ' this runs on every summary refresh.
                If BF315Unit.Level2ShutDnMask > 0 Then
                    btnLvl2.IsChecked = True
                Else
                    btnLvl2.IsChecked = False
                End If
            ElseIf LpNum = 41 Then
                Mask = BF315Unit.Level3ShutDnMask
                If BF315Unit.Level3ShutDnMask > 0 Then
                    btnLvl3.IsChecked = True
                Else
                    btnLvl3.IsChecked = False
                End If
            End If
            Dim Loopstr As String = ""
            For i As Integer = 0 To 31
                ' 2 ^ i is a Double and is converted for the And with the Long mask; it is exact
                ' for every i from 0 to 31.
                If (Mask And 2 ^ i) > 0 Then
                    If Loopstr IsNot Nothing Then
                        If Loopstr = "" Then
                            Loopstr = BF315Unit.Loops(i).LpName
                        Else
                            Loopstr = Loopstr & ", " & BF315Unit.Loops(i).LpName
                        End If
                    Else
                        Loopstr = BF315Unit.Loops(i).LpName
                    End If
                End If
            Next

            Return Loopstr
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
            ' On failure an empty string is returned, so the row shows no shutdown loops.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Preview events tunnel, so this handler sees mouse-ups on every element inside the summary
    ''' tab, grid cells included, before those elements do.
    ''' </summary>
    Private Sub tbAlSumm_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) Handles tbAlSumm.PreviewMouseUp
        SlowTimer()
    End Sub


#Region "Button lvl2"

    Private Sub btnLvl2_Click(sender As Object, e As RoutedEventArgs) Handles btnLvl2.Click
        Try
            If BF315Unit.Level2ShutDnMask > 0 Then
                btnLvl2.IsChecked = True
            Else
                btnLvl2.IsChecked = True
            End If
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub

#End Region

#Region "Button lvl3"

    Private Sub btnLvl3_Click(sender As Object, e As RoutedEventArgs) Handles btnLvl3.Click
        Try
            If BF315Unit.Level3ShutDnMask > 0 Then
                btnLvl3.IsChecked = True
            Else
                btnLvl3.IsChecked = True
            End If
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub

#End Region

#Region "Button Int Lvl2"

    ''' <summary>
    ''' In SingleView, opens the alarm setup dialog for the level 2 row, Id 40. The toggle shows as
    ''' checked while the modal dialog is open and is unchecked after the Try, even when an error
    ''' was logged.
    ''' </summary>
    Private Sub Lvl2Int_Click(sender As Object, e As RoutedEventArgs) Handles Lvl2Int.Click
        Try
            Lvl2Int.IsChecked = True
            If SingleView Then
                Dim win = New WinAlarmSetup(BF315Unit, 40, Me)
                win.ShowDialog()
            End If
            If BF315Unit.Level2ShutDnMask > 0 Then
                btnLvl2.IsChecked = True
            Else
                btnLvl2.IsChecked = True
            End If
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
        Lvl2Int.IsChecked = False
    End Sub

#End Region
#Region "Button Int Lvl3"

    ''' <summary>
    ''' Level 3 counterpart of Lvl2Int_Click, using Id 41.
    ''' </summary>
    Private Sub Lvl3Int_Click(sender As Object, e As RoutedEventArgs) Handles Lvl3Int.Click
        Try
            Lvl3Int.IsChecked = True
            If SingleView Then
                Dim win = New WinAlarmSetup(BF315Unit, 41, Me)
                win.ShowDialog()
            End If
            If BF315Unit.Level3ShutDnMask > 0 Then
                btnLvl3.IsChecked = True
            Else
                btnLvl3.IsChecked = True
            End If
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
        Lvl3Int.IsChecked = False
    End Sub

#End Region

#Region "Current alarms"
    ''' <summary>
    ''' Rebuilds the current-alarm list from the unit's XML alarm log. A non-empty element whose
    ''' name starts with "ALARM" opens a record, and each empty item element inside it supplies one
    ''' key/value pair. LoopNumber is accepted only while a record is open, and other keys are held
    ''' in locals until AckTimestamp decides whether the record becomes a row. Each added row also
    ''' appends its log loop number to LpInd, so LpInd(n) belongs to obCurrAlarms(n).
    ''' </summary>
    Private Sub RefreshGrid()
        Dim strxml As String
        Dim xr As XmlTextReader
        Dim s As String
        Dim msin As IO.MemoryStream
        Dim bytes() As Byte

        Dim value As String
        Dim itmIdx As Integer = -1
        Dim txtLoopId As String = ""
        Dim txtAlarmType As String = ""
        Dim txtTimestamp As String = ""
        Dim valueAlarm As String = ""
        Dim txtNormalTimestamp As String = ""
        Dim iItem As Integer
        Dim iAlmIdx As Int32 = 0
        msin = New IO.MemoryStream
        strxml = mo315Unit.AlarmLog
        obCurrAlarms.Clear()

        Try

            bytes = System.Text.Encoding.UTF8.GetBytes(strxml)
            msin = New IO.MemoryStream(bytes)
            msin.Position = 0
            xr = New Xml.XmlTextReader(msin)
            While xr.Read
                If xr.IsStartElement Then
                    If xr.IsEmptyElement Then
                        If xr.Name = "item" Then
                            s = xr.GetAttribute("key")
                            value = xr.GetAttribute("value")
                            If s = "LoopNumber" And itmIdx >= 0 Then
                                ' In the log, numbers below 32 are loops, 33 and 34 are shown as
                                ' level 2 and level 3, and anything else is shown as a system
                                ' entry. These numbers differ from the summary's level row Ids 40
                                ' and 41.
                                iItem = CType(value, Integer)

                                If iItem < 32 Then
                                    txtLoopId = mo315Unit.Loops(iItem).LpName
                                ElseIf iItem = 33 Then
                                    txtLoopId = PublicData.LocRM.GetString("sLevel2")

                                ElseIf iItem = 34 Then
                                    txtLoopId = PublicData.LocRM.GetString("sLevel3")

                                Else
                                    txtLoopId = PublicData.LocRM.GetString("sSystem")

                                End If
                            ElseIf s = "AlarmType" Then
                                txtAlarmType = value
                            ElseIf s = "Timestamp" Then
                                txtTimestamp = value
                            ElseIf s = "AlarmValue" Then
                                valueAlarm = value
                            ElseIf s = "NormalTimestamp" Then
                                txtNormalTimestamp = value
                            ElseIf s = "AckTimestamp" Then
                                ' Entries 33, 34 and 40 are listed whenever their normal timestamp
                                ' is still "none", without consulting any loop state. Unlike loop
                                ' entries, their timestamp is converted without an IsDate check,
                                ' so a value that is not a date ends the refresh in the Catch.
                                If iItem = 33 Or iItem = 34 Or iItem = 40 Then  'Level 2 or 3

                                    If txtNormalTimestamp = "none" Then
                                        Dim row As New AlarmStatus()
                                        row.LpName = txtLoopId
                                        row.AlarmType = txtAlarmType
                                        row.Timestamp = CDate(txtTimestamp)
                                        row.AlarmValue = valueAlarm
                                        If IsDate(value) Then
                                            row.AckTimestamp = CDate(value)
                                        Else
                                            row.AckTimestamp = Nothing
                                        End If
                                        ' ReDim Preserve grows LpInd by one per row and keeps
                                        ' earlier entries, so the index written matches the
                                        ' position the row has just taken in obCurrAlarms.
                                        ReDim Preserve LpInd(iAlmIdx)
                                        obCurrAlarms.Add(row)
                                        LpInd(iAlmIdx) = iItem
                                        iAlmIdx = iAlmIdx + 1
                                        ' Resetting itmIdx closes the record, so any further
                                        ' LoopNumber items are ignored until the next ALARM
                                        ' element.
                                        itmIdx = -1
                                    End If

                                Else
                                    ' A loop alarm is listed only while the unit also reports that
                                    ' loop in alarm. An entry still open in the log is hidden once
                                    ' the loop's AlarmStatus is ALARM_NONE. Other log numbers from
                                    ' 32 up have no loop and are not listed here.
                                    If iItem < 32 AndAlso mo315Unit.Loops(iItem).AlarmStatus <> clsBF315Loop.AlarmSource.AL_NONE And txtNormalTimestamp = "none" Then
                                        Dim row As New AlarmStatus()
                                        row.LpName = txtLoopId
                                        row.AlarmType = txtAlarmType
                                        If IsDate(txtTimestamp) Then
                                            row.Timestamp = CDate(txtTimestamp)
                                        Else
                                            row.Timestamp = Nothing
                                        End If
                                        row.AlarmValue = valueAlarm
                                        If IsDate(value) Then
                                            row.AckTimestamp = CDate(value)
                                        Else
                                            row.AckTimestamp = Nothing
                                        End If
                                        ReDim Preserve LpInd(iAlmIdx)
                                        obCurrAlarms.Add(row)
                                        LpInd(iAlmIdx) = iItem
                                        iAlmIdx = iAlmIdx + 1
                                        itmIdx = -1
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Any other non-empty element, including the enclosing root, also closes
                        ' the current record.
                        If Left(xr.Name, 5) = "ALARM" Then
                            itmIdx = 1
                        Else
                            itmIdx = -1
                        End If
                    End If
                End If
            End While
            lstCurrAlarms.SortDescriptions.Add(New System.ComponentModel.SortDescription("Timestamp", System.ComponentModel.ListSortDirection.Descending))
            xr.Close()
            msin.Dispose()

        Catch ex As System.Exception
            ' Parse and conversion errors are logged and end this refresh. Rows added before the
            ' error stay listed, and the next tick starts again from a cleared list.
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Runs each time the current-alarm tab is selected. It shows the grid, binds it to a new
    ''' collection viewed newest first by Timestamp, fills it, then sizes the five columns. With
    ''' more than 12 rows every column is 197 wide (985 in total); otherwise column 3 is 165 and the
    ''' rest 214 (1021). Widths are set only here, so a list that passes 12 rows while the tab stays
    ''' open keeps its earlier widths.
    ''' </summary>
    Private Sub SetupCurrALarms()
        dgvCurrAlarms.Visibility = Windows.Visibility.Visible
        obCurrAlarms = New ObservableCollection(Of AlarmStatus)()
        lstCurrAlarms = New System.Windows.Data.ListCollectionView(obCurrAlarms)
        lstCurrAlarms.SortDescriptions.Add(New System.ComponentModel.SortDescription("Timestamp", System.ComponentModel.ListSortDirection.Descending))
        dgvCurrAlarms.ItemsSource = lstCurrAlarms
        RefreshGrid()
        For i As Int16 = 0 To 4
            If obCurrAlarms.Count > 12 Then
                dgvCurrAlarms.Columns(i).Width = 197
            Else
                If i = 3 Then
                    dgvCurrAlarms.Columns(i).Width = 165
                Else
                    dgvCurrAlarms.Columns(i).Width = 214
                End If
            End If
        Next


    End Sub
    ''' <summary>
    ''' Maps a row position in obCurrAlarms to its log loop number through LpInd and sets that
    ''' loop's AckAlarm flag on the unit. Any exception, such as a position of -1 outside LpInd, is
    ''' discarded without logging.
    ''' </summary>
    Private Sub AckAlarm(RowIdx As Integer)
        Try
            Dim Lpid As Integer = LpInd(RowIdx)
            mo315Unit.Loops(Lpid).AckAlarm = True
        Catch ex As Exception

        End Try
    End Sub


    Private Sub Button_ACKCclick(sender As Object, e As RoutedEventArgs)
        Try
            If SingleView Then
                ' The button's DataContext is its AlarmStatus row. IndexOf searches the unsorted
                ' backing collection, whose order matches LpInd, because the Timestamp sort exists
                ' only in the view. A row no longer in the collection gives -1, which AckAlarm
                ' discards.
                Dim index As Integer = obCurrAlarms.IndexOf(CType(CType(sender, Primitives.ToggleButton).DataContext, AlarmStatus))
                AckAlarm(index)
            End If
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub
#End Region


#Region "Alarm History"
    ''' <summary>
    ''' Rebuilds the history list from the same alarm log, parsing records the same way as
    ''' RefreshGrid but keeping the opposite set: entries whose NormalTimestamp is not "none",
    ''' whatever their loop. The AlarmValue key is ignored, so rows get an empty value. The normal
    ''' and acknowledge times are each Nothing when they are not dates. This also rebuilds LpInd,
    ''' replacing the current-alarm mapping.
    ''' </summary>
    Private Sub RefreshAlHistory()
        Dim strxml As String
        Dim xr As XmlTextReader
        Dim s As String
        Dim msin As IO.MemoryStream
        Dim bytes() As Byte

        Dim value As String
        Dim itmIdx As Integer = -1
        Dim txtLoopId As String = ""
        Dim txtAlarmType As String = ""
        Dim txtTimestamp As String = ""
        Dim txtNormalTimestamp As String = ""
        Dim iItem As Integer
        Dim iAlmIdx As Int32 = 0
        msin = New IO.MemoryStream
        strxml = mo315Unit.AlarmLog
        obAlHistory.Clear()

        Try

            bytes = System.Text.Encoding.UTF8.GetBytes(strxml)
            msin = New IO.MemoryStream(bytes)
            msin.Position = 0
            xr = New Xml.XmlTextReader(msin)
            While xr.Read
                If xr.IsStartElement Then
                    If xr.IsEmptyElement Then
                        If xr.Name = "item" Then
                            s = xr.GetAttribute("key")
                            value = xr.GetAttribute("value")
                            If s = "LoopNumber" And itmIdx >= 0 Then
                                iItem = CType(value, Integer)

                                If iItem < 32 Then
                                    txtLoopId = mo315Unit.Loops(iItem).LpName
                                ElseIf iItem = 33 Then
                                    txtLoopId = PublicData.LocRM.GetString("sLevel2")
                                ElseIf iItem = 34 Then
                                    txtLoopId = PublicData.LocRM.GetString("sLevel3")
                                ElseIf iItem = 42 Then
                                    txtLoopId = "Trend file corrupt"
                                ElseIf iItem = 43 Then
                                    txtLoopId = "System file corrupt"
                                ElseIf iItem = 41 Then
                                    txtLoopId = "Alarm file corrupt"
                                Else
                                    txtLoopId = PublicData.LocRM.GetString("sSystem")
                                End If
                            ElseIf s = "AlarmType" Then
                                txtAlarmType = value
                            ElseIf s = "Timestamp" Then
                                txtTimestamp = value
                            ElseIf s = "AlarmValue" Then

                            ElseIf s = "NormalTimestamp" Then
                                txtNormalTimestamp = value
                            ElseIf s = "AckTimestamp" Then
                                If txtNormalTimestamp <> "none" Then
                                    Dim row As New AlarmStatus()
                                    row.LpName = txtLoopId
                                    row.AlarmType = txtAlarmType
                                    If IsDate(txtTimestamp) Then
                                        row.Timestamp = CDate(txtTimestamp)
                                    Else
                                        row.Timestamp = Nothing
                                    End If
                                    row.AlarmValue = ""
                                    If IsDate(txtNormalTimestamp) Then
                                        row.NormalTimestamp = CDate(txtNormalTimestamp)
                                    Else
                                        row.NormalTimestamp = Nothing
                                    End If

                                    If IsDate(value) Then
                                        row.AckTimestamp = CDate(value)
                                    Else
                                        row.AckTimestamp = Nothing
                                    End If
                                    ReDim Preserve LpInd(iAlmIdx)
                                    obAlHistory.Add(row)
                                    LpInd(iAlmIdx) = iItem
                                    iAlmIdx = iAlmIdx + 1
                                    itmIdx = -1
                                End If
                            End If
                        End If
                    Else
                        If Left(xr.Name, 5) = "ALARM" Then
                            itmIdx = 1
                        Else
                            itmIdx = -1
                        End If
                    End If
                End If
            End While
            obAlHistory.Reverse()
            lstAlHistory.SortDescriptions.Add(New System.ComponentModel.SortDescription("Timestamp", System.ComponentModel.ListSortDirection.Descending))
            xr.Close()
            msin.Dispose()
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' After OK in the confirmation popup, sets the unit's PurgeAlarmLog flag. The list is not
    ''' changed here and shows whatever the log holds on later refreshes. The toggle is unchecked
    ''' whatever the answer.
    ''' </summary>
    Private Sub btnPurge_Click(sender As Object, e As RoutedEventArgs) Handles btnPurge.Click
        Try
            If PublicData.MsgBox(PublicData.LocRM.GetString("sAlmPurge"), WinPopupMsg.MessageType.OKCancel, Nothing) = MessageBoxResult.OK Then
                BF315Unit.PurgeAlarmLog = True
            End If
            btnPurge.IsChecked = False
        Catch ex As System.Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' History counterpart of SetupCurrALarms for six columns. With more than 12 rows each column
    ''' is 163 wide (978 in total); otherwise each is 170 except column 3 at 162 (1012). The purge
    ''' caption is set here as well as in Localize.
    ''' </summary>
    Private Sub SetupAlHistory()
        dgvAlHistory.Visibility = Windows.Visibility.Visible
        btnPurge.Content = PublicData.LocRM.GetString("PRG")
        obAlHistory = New ObservableCollection(Of AlarmStatus)()
        lstAlHistory = New System.Windows.Data.ListCollectionView(obAlHistory)
        lstAlHistory.SortDescriptions.Add(New System.ComponentModel.SortDescription("Timestamp", System.ComponentModel.ListSortDirection.Descending))
        dgvAlHistory.ItemsSource = lstAlHistory
        RefreshAlHistory()
        For i As Int16 = 0 To 5
            If obAlHistory.Count > 12 Then
                dgvAlHistory.Columns(i).Width = 163
            Else
                If i = 3 Then
                    dgvAlHistory.Columns(i).Width = 162
                Else
                    dgvAlHistory.Columns(i).Width = 170
                End If
            End If
        Next


    End Sub
#End Region

#Region "Variables"
    ''' <summary>
    ''' SetupCurrALarms creates this collection anew, and each RefreshGrid clears it. It is Nothing
    ''' until the current-alarm tab is first selected.
    ''' </summary>
    Private obCurrAlarms As ObservableCollection(Of AlarmStatus)
    Private lstCurrAlarms As System.Windows.Data.ListCollectionView
    ''' <summary>
    ''' Shared map from row position to log loop number, rebuilt by whichever of RefreshGrid and
    ''' RefreshAlHistory ran last. Only AckAlarm reads it, for current-alarm rows.
    ''' </summary>
    Private LpInd() As Int32
    Private obAlHistory As ObservableCollection(Of AlarmStatus)
    Private lstAlHistory As System.Windows.Data.ListCollectionView
#End Region
End Class
