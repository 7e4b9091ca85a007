' Shows the pump loops (loop numbers 6 to 11) of one connected unit as rows in a grouped WPF
' DataGrid and keeps those rows current. The constructor builds one LoopParameters row per
' configured pump loop, plus blank padding rows, into ocLoopParams and exposes them through
' lcvLoopParams grouped by LpType. A 500 ms DispatcherTimer, started on Loaded and stopped on
' Unloaded, copies setpoint, value, mode, output and cascade source from the unit into those rows.
' SingleView chooses between a compact layout, where any press raises ChildEvnt, and a larger
' interactive layout where cell presses open a number pad for the setpoint or an on/off context
' menu. The pressed cell and loop are kept in CellOfContextMenu and LpNumOfContextMenu between the
' press and the menu click, and GaugeEvnt passes the unit and a loop number out to the host.
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class PumpsSummaryControl


    ''' <summary>
    ''' Ticks every 500 ms to refresh the rows; it is created in the constructor, started by the
    ''' Loaded handler and stopped by the Unloaded handler, so it runs only while the control is in
    ''' a visual tree.
    ''' </summary>
    Dim dpTimer As DispatcherTimer

    ''' <summary>
    ''' Raised on every mouse press in the compact (non-single) view, passing the displayed unit.
    ''' </summary>
    Public Event ChildEvnt(ByVal unit As clsBF315Unit)
    ''' <summary>
    ''' Raised with the unit and a loop number, either from a Mode-cell press on loops 13–22 or from
    ''' the row toggle button, and only in single view for a user who is not SUNDRYPERSN while
    ''' OITLocked is empty.
    ''' </summary>
    Public Event GaugeEvnt(ByVal unit As clsBF315Unit, ByVal LpNum As clsBF315Loop.LoopNumber)


    Dim mo315Unit As clsBF315Unit
    ''' <summary>
    ''' Backing store for the grid rows; entries are added only in CreateTable and afterwards
    ''' updated in place by Update_Status, so the row count stays fixed after construction.
    ''' </summary>
    Private ocLoopParams As ObservableCollection(Of LoopParameters)
    ''' <summary>
    ''' View over ocLoopParams that the grid binds to; the constructor adds grouping by LpType once
    ''' the rows exist.
    ''' </summary>
    Public lcvLoopParams As ListCollectionView
    Private mbSingleView As Boolean

    Dim BindingSource1 As Binding

    Private lst As List(Of String)

    ''' <summary>
    ''' Loop number chosen by the last permitted Mode_MouseDown and read by mnuOn_Click and
    ''' mnuOff_Click; -1 means no pending selection and is set back by the menu handlers and
    ''' mnu_closed.
    ''' </summary>
    Dim LpNumOfContextMenu As clsBF315Loop.LoopNumber = -1
    ''' <summary>
    ''' Cell highlighted for the open menu, kept so the menu handlers and mnu_closed can restore its
    ''' white colours later.
    ''' </summary>
    Dim CellOfContextMenu As DataGridCell = Nothing

    ''' <summary>
    ''' Number of timer ticks to skip before the next refresh; Timer_Tick counts it down while it is
    ''' above zero.
    ''' </summary>
    Dim TimerDelay As Integer
    Dim mHasBorder As Boolean
    ''' <summary>
    ''' Has an effect only when SingleView is False; both states keep a thickness of 3 and only swap
    ''' the brush between the mBlue resource and transparent, so toggling the border never changes
    ''' the control's size.
    ''' </summary>
    Public Property HasBorder() As Boolean
        Get
            Return mHasBorder
        End Get
        Set(ByVal value As Boolean)
            mHasBorder = value
            If mHasBorder Then
                If Not SingleView Then
                    Me.BorderBrush = CType(FindResource("mBlue"), Brush)
                    Me.BorderThickness = New Thickness(3, 3, 3, 3)
                End If
            Else
                If Not SingleView Then
                    Me.BorderBrush = System.Windows.Media.Brushes.Transparent
                    Me.BorderThickness = New Thickness(3, 3, 3, 3)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Called after each command sent to the unit; setting the skip count to zero makes the next
    ''' tick run Update_Status.
    ''' </summary>
    Private Sub AddDelay()
        TimerDelay = 0
    End Sub

    ''' <summary>
    ''' CreateTable and Frm_Resize read this only during construction, so changing it later does not
    ''' change row names, padding or column layout, while Update_Status and the mouse handlers read
    ''' it live.
    ''' </summary>
    Public Property SingleView() As Boolean
        Get
            Return mbSingleView
        End Get
        Set(ByVal value As Boolean)
            mbSingleView = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before CreateTable runs, since the methods here read Connected and Loops from
    ''' it.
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
    ''' Runs right after InitializeComponent because the column objects it relabels come from the
    ''' XAML; any exception silently stops the relabelling, leaving the later headers as declared
    ''' there.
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
    ''' Builds the rows once; if Connected is False the collection stays empty and the grid gets no
    ''' ItemsSource.
    ''' </summary>
    Private Sub CreateTable()

        If BF315Unit.Connected Then
            For I As Short = 0 To 31
                ' VB's And evaluates every operand, so Loops(I) is read for all 32 indices,
                ' although only loops 6 to 11 with a type other than LT_NONE become rows; Loops
                ' must therefore hold at least 32 entries.
                If mo315Unit.Loops(I).LoopType <> clsBF315Loop.LpType.LT_NONE And I > 5 And I < 12 Then
                    Dim LpParameters As New LoopParameters
                    LpParameters.LpId = I
                    ' Single view labels rows with AliasName, the compact layout with LpName.
                    If SingleView Then
                        LpParameters.LpName = mo315Unit.Loops(I).AliasName
                    Else
                        LpParameters.LpName = mo315Unit.Loops(I).LpName
                    End If
                    ' The unit text is upper-cased and used as a resource key, so a unit of "rpm"
                    ' is looked up as "RPM".
                    LpParameters.LpUnits = PublicData.LocRM.GetString(mo315Unit.Loops(I).Units.ToUpper)
                    ' Maps loop ranges to group names: 0–1 and 12 basic, 2–5 and 23 sensors, 6–11
                    ' pumps, 13–17 sparge, 18–22 overlay, the rest user-defined; with the filter
                    ' above only the 6–11 branch is reached, so all real rows fall in one group.
                    If I < 2 Then
                        LpParameters.LpType = PublicData.LocRM.GetString("sBasic")
                    ElseIf I > 1 And I < 6 Then
                        LpParameters.LpType = PublicData.LocRM.GetString("sSensors")
                    ElseIf I > 5 And I < 12 Then
                        LpParameters.LpType = PublicData.LocRM.GetString("sPumps")
                    ElseIf I = 12 Then
                        LpParameters.LpType = PublicData.LocRM.GetString("sBasic")
                    ElseIf I > 12 And I < 18 Then
                        LpParameters.LpType = PublicData.LocRM.GetString("sSparge")
                    ElseIf I > 17 And I < 23 Then
                        LpParameters.LpType = PublicData.LocRM.GetString("sOverlay")
                    ElseIf I = 23 Then
                        LpParameters.LpType = PublicData.LocRM.GetString("sSensors")
                    Else
                        LpParameters.LpType = PublicData.LocRM.GetString("sUserDefined")
                    End If
                    ocLoopParams.Add(LpParameters)
                End If
            Next I

            ' Pads with blank rows so the grid holds a fixed count: count + (J + 1) gives 10 rows
            ' in the compact layout and 14 in single view; for example, 4 pump loops in compact
            ' view give J = 5, six blank rows and ten in total.
            Dim J As Integer
            If SingleView Then
                J = 13 - ocLoopParams.Count
            Else
                J = 9 - ocLoopParams.Count
            End If
            For I As Integer = 0 To J
                Dim LpParameters As New LoopParameters
                ' LpId -1 marks a blank row; Update_Status never matches it, and the setpoint and
                ' Mode-cell handlers refuse to act on it.
                LpParameters.LpId = -1
                LpParameters.LpRefMode = clsBF315Loop.ContMode.CM_OFF
                ocLoopParams.Add(LpParameters)
            Next I
            ' Fills in live values before binding, so the first render already shows current data
            ' instead of waiting for the first tick.
            Update_Status()
            dgv1.ItemsSource = lcvLoopParams

        End If
    End Sub

    ''' <summary>
    ''' For each row, scans loop numbers 0–31 for the one equal to LpId and copies that loop's state
    ''' into the row's bound properties; blank rows (LpId -1) match nothing and stay unchanged, and
    ''' nothing happens while the unit is disconnected.
    ''' </summary>
    Private Sub Update_Status()
        If BF315Unit.Connected Then
            For Each LpPa As LoopParameters In ocLoopParams
                For Lp As Integer = 0 To 31
                    If Lp = LpPa.LpId Then
                        ' Values use each loop's own decimal count; for example, DecimalPlaces 2
                        ' gives the format "F2", and 37.5 shows as "37.50".
                        LpPa.LpSPs = mo315Unit.Loops(Lp).SetPoint.ToString("F" & CStr(mo315Unit.Loops(Lp).DecimalPlaces))
                        LpPa.LpPVs = mo315Unit.Loops(Lp).CurrValue.ToString("F" & CStr(mo315Unit.Loops(Lp).DecimalPlaces))
                        ' A supervisory shutdown overrides the control mode in the Mode column.
                        If mo315Unit.Loops(LpPa.LpId).SupvShutDown Then
                            LpPa.LpMode = PublicData.LocRM.GetString("sShDn")
                        Else
                            ' Manual mode is shown with the "CM_ON" text; other modes use their
                            ' enum name as the resource key.
                            If mo315Unit.Loops(Lp).ControlMode = clsBF315Loop.ContMode.CM_MANUAL Then
                                LpPa.LpMode = PublicData.LocRM.GetString("CM_ON")
                            Else
                                LpPa.LpMode = PublicData.LocRM.GetString(mo315Unit.Loops(Lp).ControlMode.ToString)
                            End If
                        End If
                        ' The enum is converted to Boolean, so any non-zero ControlMode sets
                        ' LpRefMode to CM_AUTO and zero sets CM_OFF; an active alarm then
                        ' overrides it with CM_MANUAL.
                        If mo315Unit.Loops(Lp).ControlMode Then
                            LpPa.LpRefMode = clsBF315Loop.ContMode.CM_AUTO
                        Else
                            LpPa.LpRefMode = clsBF315Loop.ContMode.CM_OFF
                        End If
                        If mo315Unit.Loops(Lp).AlarmStatus Then
                            LpPa.LpRefMode = clsBF315Loop.ContMode.CM_MANUAL
                        End If
                        ' Output is always shown with one decimal, e.g. 42 becomes "42.0".
                        LpPa.LpOutput = mo315Unit.Loops(Lp).OutPercent.ToString("F1")
                        ' A positive CascadeFrom is either one of the unit's fixed cascade-source
                        ' constants, shown with its resource text, or otherwise taken as a loop
                        ' index whose alias or name is shown.
                        If mo315Unit.Loops(LpPa.LpId).CascadeFrom > 0 Then
                            If mo315Unit.Loops(LpPa.LpId).CascadeFrom = clsBF315Unit.DOCasc Then
                                LpPa.CscFromLpName = PublicData.LocRM.GetString("DO")
                            ElseIf mo315Unit.Loops(LpPa.LpId).CascadeFrom = clsBF315Unit.PHCasc Then
                                LpPa.CscFromLpName = PublicData.LocRM.GetString("PH")
                            ElseIf mo315Unit.Loops(LpPa.LpId).CascadeFrom = clsBF315Unit.RDCasc Then
                                LpPa.CscFromLpName = PublicData.LocRM.GetString("sRDX")
                            ElseIf mo315Unit.Loops(LpPa.LpId).CascadeFrom = clsBF315Unit.C2Casc Then
                                LpPa.CscFromLpName = PublicData.LocRM.GetString("sCO2")
                            Else
                                If SingleView Then
                                    LpPa.CscFromLpName = mo315Unit.Loops(mo315Unit.Loops(LpPa.LpId).CascadeFrom).AliasName
                                Else
                                    LpPa.CscFromLpName = mo315Unit.Loops(mo315Unit.Loops(LpPa.LpId).CascadeFrom).LpName
                                End If
                            End If
                        Else
                            ' Without a cascade source the text is the literal "None", or the
                            ' "sEFT" resource text when a profile is enabled.
                            If Not mo315Unit.Loops(LpPa.LpId).ProfileEnabled Then
                                LpPa.CscFromLpName = "None"
                            Else
                                LpPa.CscFromLpName = PublicData.LocRM.GetString("sEFT")
                            End If
                        End If
                        ' Stops the scan once the matching loop is found, since each row refers to
                        ' a single loop.
                        Exit For
                    End If
                Next Lp
            Next LpPa
        End If
    End Sub
    ''' <summary>
    ''' Sets row height, column widths and read-only flags for the chosen layout; it indexes columns
    ''' 0–6, so the grid needs at least seven columns, and any exception is logged rather than
    ''' passed on.
    ''' </summary>
    Private Sub Frm_Resize()
        Try
            If BF315Unit.Connected Then
                If SingleView Then
                    dgv1.MinRowHeight = 41.5
                    dgv1.Columns(3).IsReadOnly = False
                    dgv1.Columns(1).IsReadOnly = False
                    ' Seven columns at 145.28 give about 1017 units of width in single view, while
                    ' the compact branch below gives seven at 72.85, about 510.
                    For i = 0 To 6
                        dgv1.Columns(i).Width = 145.28
                    Next i
                Else
                    dgv1.Columns(0).IsReadOnly = True
                    dgv1.Columns(1).IsReadOnly = True
                    dgv1.Columns(2).IsReadOnly = True
                    dgv1.MinRowHeight = 24.7
                    For i = 0 To 6
                        dgv1.Columns(i).Width = 72.85
                    Next i
                End If
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' While TimerDelay is above zero a tick only counts down; for example, a value of 2 skips two
    ''' ticks (one second) before the next refresh, and at zero every tick refreshes.
    ''' </summary>
    Private Sub Timer_Tick()
        If TimerDelay > 0 Then
            TimerDelay = TimerDelay - 1
        Else
            Update_Status()
        End If
    End Sub

    ''' <summary>
    ''' Order matters here: InitializeComponent creates the columns that Localize, CreateTable and
    ''' Frm_Resize use, and the collection and its view must exist before CreateTable fills them and
    ''' assigns the view to the grid.
    ''' </summary>
    Public Sub New(ByVal unit As clsBF315Unit, ByVal SingleViewl As Boolean)

        ' This call is required by the designer.
        InitializeComponent()
        Localize()
        lst = New List(Of String)
        ' Add any initialization after the InitializeComponent() call.
        BF315Unit = unit
        SingleView = SingleViewl
        ocLoopParams = New ObservableCollection(Of LoopParameters)
        lcvLoopParams = New ListCollectionView(ocLoopParams)

        CreateTable()
        Frm_Resize()

        ' Grouping is added after the rows are in place; the timer is created here but started
        ' only by the Loaded handler.
        lcvLoopParams.GroupDescriptions.Add(New PropertyGroupDescription("LpType"))
        dpTimer = New DispatcherTimer
        dpTimer.Interval = TimeSpan.FromMilliseconds(500)
        AddHandler dpTimer.Tick, AddressOf Timer_Tick

    End Sub

    Private Sub UCSummary_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ' Forces a redraw when the control is shown, before periodic refreshing begins.
        Me.InvalidateVisual()

        dpTimer.Start()

    End Sub

    ''' <summary>
    ''' Runs on the tunnelling PreviewMouseDown, so in the compact layout it sees presses before the
    ''' grid does. It raises ChildEvnt for every press, and if the press landed inside a cell or a
    ''' column header it marks the event handled, so the grid's own handling of that press is
    ''' suppressed.
    ''' </summary>
    Private Sub UCSummary_Mouseup(sender As Object, e As MouseButtonEventArgs) Handles MyBase.PreviewMouseDown
        Try
            If Not SingleView Then
                RaiseEvent ChildEvnt(mo315Unit)


                ' Walks up the visual tree from the pressed element until it reaches a cell, a
                ' column header or the top of the tree.
                Dim source As DependencyObject
                source = e.OriginalSource
                Do Until source Is Nothing Or TypeOf source Is DataGridCell Or TypeOf source Is System.Windows.Controls.Primitives.DataGridColumnHeader
                    source = System.Windows.Media.VisualTreeHelper.GetParent(source)
                Loop
                If Not source Is Nothing Then
                    e.Handled = True
                End If
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Attached per cell, with the DataGridCell as sender. It highlights the cell and finds the row
    ''' of the pressed element. In single view, for a real loop, a user who is not SUNDRYPERSN and
    ''' an empty OITLocked, it opens the WinNum number pad and sends a confirmed value with
    ''' ChangeSetpoint; the white colours are restored whether or not a value was entered.
    ''' </summary>
    Private Sub EnterSP(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim Source As DependencyObject = e.OriginalSource
            Do Until Source Is Nothing Or TypeOf Source Is DataGridCell Or TypeOf Source Is System.Windows.Controls.Primitives.DataGridColumnHeader
                Source = System.Windows.Media.VisualTreeHelper.GetParent(Source)
            Loop
            Dim C As DataGridCell = DirectCast(sender, DataGridCell)
            If Not C Is Nothing And Not C.IsEditing Then
                C.Background = CType(FindResource("mBlue"), Brush)
                C.BorderBrush = CType(FindResource("mBlue"), Brush)
                C.Content.Foreground = FindResource("mWhite")

                Dim binding As System.Windows.Data.Binding
                binding = DirectCast(DirectCast(C.Column, System.Windows.Controls.DataGridBoundColumn).Binding, System.Windows.Data.Binding)
                Dim column As String = binding.Path.Path

                Dim Row As DataGridRow

                ' The row is found only when the press came from within a cell; the climb
                ' continues from that cell to its DataGridRow, whose Item is the bound
                ' LoopParameters.
                If TypeOf Source Is DataGridCell Then
                    Dim DataGridCell1 As DataGridCell = CType(Source, DataGridCell)
                    Do Until Source Is Nothing Or TypeOf Source Is DataGridRow
                        Source = System.Windows.Media.VisualTreeHelper.GetParent(Source)
                    Loop
                    Row = CType(Source, DataGridRow)

                End If

                Dim parent As DataGrid = CType(ItemsControl.ItemsControlFromItemContainer(Row), DataGrid)
                Dim Indx = parent.ItemContainerGenerator.IndexFromContainer(Row)
                Dim item As Object = Row.Item

                ' VB's And evaluates every part, so the item is cast to LoopParameters even
                ' outside single view.
                If SingleView And DirectCast(item, LoopParameters).LpId >= 0 And Not PublicData.CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                    Dim WN As New WinNum(sender, False, False)
                    If WN.ShowDialog Then
                        Dim Amount As Single = WN.ReturnValue
                        BF315Unit.ChangeSetpoint(DirectCast(item, LoopParameters).LpId, Amount)
                        ' Resets the tick skip so the next timer tick shows the new setpoint.
                        AddDelay()
                    End If
                End If
                C.Background = CType(FindResource("mWhite"), Brush)
                C.BorderBrush = CType(FindResource("mWhite"), Brush)
                C.Content.Foreground = FindResource("mAnthrazit")
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Only highlights the cell when its context menu is about to open.
    ''' </summary>
    Private Sub ModeContextMenu(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs)

        Dim Menutext As New List(Of String)

        Dim C As DataGridCell = DirectCast(sender, DataGridCell)
        If Not C Is Nothing And Not C.IsEditing Then
            C.Background = CType(FindResource("mBlue"), Brush)
            C.BorderBrush = CType(FindResource("mBlue"), Brush)
        End If

    End Sub

    ''' <summary>
    ''' Opens the on/off menu for a loop's Mode cell. It first restores any cell left highlighted by
    ''' an earlier menu, then records the pressed cell and loop for mnuOn_Click and mnuOff_Click. It
    ''' returns without opening a menu outside single view, on blank rows, for SUNDRYPERSN users and
    ''' while OITLocked has entries.
    ''' </summary>
    Private Sub Mode_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            mnu_closed()

            Dim Source As DependencyObject = e.OriginalSource
            Do Until Source Is Nothing Or TypeOf Source Is DataGridCell Or TypeOf Source Is System.Windows.Controls.Primitives.DataGridColumnHeader
                Source = System.Windows.Media.VisualTreeHelper.GetParent(Source)
            Loop
            Dim C As DataGridCell = DirectCast(sender, DataGridCell)
            CellOfContextMenu = DirectCast(sender, DataGridCell)
            If Not C Is Nothing And Not C.IsEditing Then
                C.Background = CType(FindResource("mBlue"), Brush)
                C.BorderBrush = CType(FindResource("mBlue"), Brush)
                C.Content.Foreground = FindResource("mWhite")

                Dim binding As System.Windows.Data.Binding
                binding = DirectCast(DirectCast(C.Column, System.Windows.Controls.DataGridBoundColumn).Binding, System.Windows.Data.Binding)
                Dim column As String = binding.Path.Path

                Dim Row As DataGridRow

                If TypeOf Source Is DataGridCell Then
                    Dim DataGridCell1 As DataGridCell = CType(Source, DataGridCell)
                    Do Until Source Is Nothing Or TypeOf Source Is DataGridRow
                        Source = System.Windows.Media.VisualTreeHelper.GetParent(Source)
                    Loop
                    Row = CType(Source, DataGridRow)

                End If

                Dim parent As DataGrid = CType(ItemsControl.ItemsControlFromItemContainer(Row), DataGrid)
                Dim Indx = parent.ItemContainerGenerator.IndexFromContainer(Row)
                Dim item As Object = Row.Item

                If SingleView And DirectCast(item, LoopParameters).LpId >= 0 And Not PublicData.CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                    Dim LoopNum As clsBF315Loop.LoopNumber = DirectCast(item, LoopParameters).LpId
                    LpNumOfContextMenu = LoopNum
                    ' A pump loop (6–11) whose calibrated flow rate is zero gets only a message
                    ' and no menu.
                    If LoopNum >= 6 And LoopNum <= 11 And BF315Unit.Loops(LoopNum).PumpCalFlowRate = 0 Then
                        PublicData.MsgBox("Please Calibrate Pump")
                        C.Background = CType(FindResource("mWhite"), Brush)
                        C.BorderBrush = CType(FindResource("mWhite"), Brush)
                        C.Content.Foreground = FindResource("mAnthrazit")
                        e.Handled = True
                        Return
                    End If
                    ' Loops 13–22 raise GaugeEvnt, and both these and LT_NONE loops get their
                    ' colours reset, yet execution still continues to the menu opening below;
                    ' other loops stay highlighted while the menu is open.
                    If (LoopNum >= 13 And LoopNum <= 22) Then
                        e.Handled = True
                        C.Background = CType(FindResource("mWhite"), Brush)
                        C.BorderBrush = CType(FindResource("mWhite"), Brush)
                        C.Content.Foreground = FindResource("mAnthrazit")
                        RaiseEvent GaugeEvnt(BF315Unit, LoopNum)

                    Else
                        If BF315Unit.Loops(LoopNum).LoopType = clsBF315Loop.LpType.LT_NONE Then
                            e.Handled = True
                            C.Background = CType(FindResource("mWhite"), Brush)
                            C.BorderBrush = CType(FindResource("mWhite"), Brush)
                            C.Content.Foreground = FindResource("mAnthrazit")
                        Else
                            C.Background = CType(FindResource("mBlue"), Brush)
                            C.BorderBrush = CType(FindResource("mBlue"), Brush)
                            C.Content.Foreground = FindResource("mWhite")
                        End If
                    End If
                Else
                    C.Background = CType(FindResource("mWhite"), Brush)
                    C.BorderBrush = CType(FindResource("mWhite"), Brush)
                    C.Content.Foreground = FindResource("mAnthrazit")
                    e.Handled = True
                    Return
                End If
            End If
            ' Marks the press handled and opens the first ContextMenu found on the cell or its
            ' descendants, placed at the cell.
            e.Handled = True
            Dim PumpContxt As ContextMenu = FindContextMenu(sender)
            PumpContxt.PlacementTarget = sender
            PumpContxt.IsOpen = True
            CellOfContextMenu = DirectCast(sender, DataGridCell)

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Depth-first search that returns the element's own ContextMenu if one is set, otherwise the
    ''' first one found among its visual children in order, or Nothing if none exists.
    ''' </summary>
    Private Function FindContextMenu(ByVal depObj As DependencyObject) As ContextMenu
        Dim ContMenu As ContextMenu = TryCast(depObj.GetValue(FrameworkElement.ContextMenuProperty), ContextMenu)
        If ContMenu IsNot Nothing Then
            Return ContMenu
        End If
        For I As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
            ContMenu = FindContextMenu(VisualTreeHelper.GetChild(depObj, I))
            If ContMenu IsNot Nothing Then
                Return ContMenu
            End If
        Next I
        Return Nothing
    End Function
    ''' <summary>
    ''' When the menu closes in single view for a permitted, unlocked user, restores the cell's
    ''' white colours and records its loop number.
    ''' </summary>
    Private Sub ModeContextMenu_close(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs)
        Try
            Dim Source As DependencyObject = e.OriginalSource
            Do Until Source Is Nothing Or TypeOf Source Is DataGridCell Or TypeOf Source Is System.Windows.Controls.Primitives.DataGridColumnHeader
                Source = System.Windows.Media.VisualTreeHelper.GetParent(Source)
            Loop
            Dim C As DataGridCell = DirectCast(sender, DataGridCell)
            CellOfContextMenu = DirectCast(sender, DataGridCell)
            If Not C Is Nothing And Not C.IsEditing Then

                C.Background = CType(FindResource("mBlue"), Brush)
                C.BorderBrush = CType(FindResource("mBlue"), Brush)
                C.Content.Foreground = FindResource("mWhite")


                Dim binding As System.Windows.Data.Binding
                binding = DirectCast(DirectCast(C.Column, System.Windows.Controls.DataGridBoundColumn).Binding, System.Windows.Data.Binding)
                Dim column As String = binding.Path.Path

                Dim Row As DataGridRow

                If TypeOf Source Is DataGridCell Then
                    Dim DataGridCell1 As DataGridCell = CType(Source, DataGridCell)
                    Do Until Source Is Nothing Or TypeOf Source Is DataGridRow
                        Source = System.Windows.Media.VisualTreeHelper.GetParent(Source)
                    Loop

                    Row = CType(Source, DataGridRow)

                End If

                Dim parent As DataGrid = CType(ItemsControl.ItemsControlFromItemContainer(Row), DataGrid)
                Dim Indx = parent.ItemContainerGenerator.IndexFromContainer(Row)
                Dim item As Object = Row.Item

                If SingleView And Not PublicData.CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                    Dim LoopNum As clsBF315Loop.LoopNumber = DirectCast(item, LoopParameters).LpId
                    LpNumOfContextMenu = LoopNum
                    e.Handled = True
                    C.Background = CType(FindResource("mWhite"), Brush)
                    C.BorderBrush = CType(FindResource("mWhite"), Brush)
                    C.Content.Foreground = FindResource("mAnthrazit")
                End If
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the toggle button as a push button: IsChecked is cleared on every path, and GaugeEvnt
    ''' is raised with the CommandParameter loop number only in single view, for a permitted
    ''' unlocked user and a number of 0 or more.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            If SingleView And Not PublicData.CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                Dim loop_ As Integer = DirectCast(sender, ToggleButton).CommandParameter
                If loop_ >= 0 Then
                    DirectCast(sender, ToggleButton).IsChecked = False
                    RaiseEvent GaugeEvnt(BF315Unit, loop_)
                Else
                    DirectCast(sender, ToggleButton).IsChecked = False
                End If
            Else
                DirectCast(sender, ToggleButton).IsChecked = False
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Stopping the timer here ends periodic reads of the unit once the control leaves the tree;
    ''' the Loaded handler restarts it if the control is shown again.
    ''' </summary>
    Private Sub UCPumps_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Unloaded
        dpTimer.Stop()

    End Sub
    ''' <summary>
    ''' Acts on the loop and cell stored by Mode_MouseDown. Analog, auxiliary analog and auxiliary
    ''' output loops are switched to CM_ON and all other types to CM_MANUAL, which Update_Status
    ''' shows with the same "CM_ON" text; the stored selection is cleared afterwards.
    ''' </summary>
    Private Sub mnuOn_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim C As DataGridCell = CellOfContextMenu
            If Not C Is Nothing And Not C.IsEditing Then
                C.Background = CType(FindResource("mWhite"), Brush)
                C.BorderBrush = CType(FindResource("mWhite"), Brush)
                C.Content.Foreground = FindResource("mAnthrazit")
                Dim LoopNum As clsBF315Loop.LoopNumber = LpNumOfContextMenu
                Dim SelectedLoop As clsBF315Loop = BF315Unit.Loops(CInt(LoopNum))
                If SelectedLoop.LoopType = clsBF315Loop.LpType.LT_ANALOG Or SelectedLoop.LoopType = clsBF315Loop.LpType.LT_AUXANALOG Or SelectedLoop.LoopType = clsBF315Loop.LpType.LT_AUXOUT Then
                    BF315Unit.Loops(CInt(LoopNum)).ControlMode = clsBF315Loop.ContMode.CM_ON
                Else
                    BF315Unit.Loops(CInt(LoopNum)).ControlMode = clsBF315Loop.ContMode.CM_MANUAL
                End If
                AddDelay()
                LpNumOfContextMenu = -1
                CellOfContextMenu = Nothing
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the stored loop to CM_OFF, restores the cell colours and clears the stored selection.
    ''' </summary>
    Private Sub mnuOff_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim C As DataGridCell = CellOfContextMenu
            If Not C Is Nothing And Not C.IsEditing Then
                C.Background = CType(FindResource("mWhite"), Brush)
                C.BorderBrush = CType(FindResource("mWhite"), Brush)
                C.Content.Foreground = FindResource("mAnthrazit")
                Dim LoopNum As clsBF315Loop.LoopNumber = LpNumOfContextMenu
                BF315Unit.Loops(CInt(LoopNum)).ControlMode = clsBF315Loop.ContMode.CM_OFF
                AddDelay()
                LpNumOfContextMenu = -1
                CellOfContextMenu = Nothing
            End If
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Restores the highlighted cell and clears the stored selection; exceptions are ignored, so a
    ''' failure here does not stop Mode_MouseDown, which calls this first.
    ''' </summary>
    Private Sub mnu_closed()
        Try
            Dim C As DataGridCell = CellOfContextMenu
            If Not C Is Nothing And Not C.IsEditing Then
                C.Background = CType(FindResource("mWhite"), Brush)
                C.BorderBrush = CType(FindResource("mWhite"), Brush)
                C.Content.Foreground = FindResource("mAnthrazit")
                LpNumOfContextMenu = -1
                CellOfContextMenu = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DrawDividers(ByVal N As Integer)

    End Sub

End Class
