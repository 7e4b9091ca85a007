' Drives a WPF screen that edits cascade profiles on a clsBF315Unit. One source feeds up to five
' target loops; the source is a loop index or one of the DO, pH, Redox or CO2 group identifiers.
' Each target's setpoint follows a table of points keyed by the source's output percent. After
' Loaded asks the unit to reload loop configuration, a 0.1 s timer polls until the request flag
' clears. It then picks the source, fills the five target slots, parses the targets'
' CascadeProfile strings into moCascPts, and rebuilds the DataGrid rows and the graph. Menu clicks
' and WinNum edits write CascadeFrom, CascadeEnable and CascadeProfile back to the loops, and the
' table and curves are then rebuilt from those stored profiles.
Option Strict Off
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports System.Collections.ObjectModel

Partial Public Class UCUltCasc
    Inherits UserControl
    ''' <summary>
    ''' Unit model passed to the constructor and read on every refresh. Its Loops(0..31) entries are
    ''' both the data shown here and where cascade edits are written, and RequestLoopCfg is the
    ''' handshake that Tmr_Tick waits on.
    ''' </summary>
    Private mo315Unit As clsBF315Unit

    ''' <summary>
    ''' Supplies every localized label, header and message text. It is created in the constructor
    ''' from the R320.CascRes resources in MainWindow's assembly, so LocalizeText and every message
    ''' path depend on the constructor having run.
    ''' </summary>
    Dim locCas As System.Resources.ResourceManager

    ''' <summary>
    ''' The five-element arrays (0 to 4) below are per target slot. Slot i maps to the XAML controls
    ''' whose names end in i + 1, so btnCascTo(0) is btnCascTo1 and mnuTo(0) is mnuTo1. They are
    ''' filled by FindName in the Loaded handler and hold Nothing before then.
    ''' </summary>
    Dim btnCascTo(4) As ToggleButton
    Dim btnOn(4) As ToggleButton
    Dim imageOn(4) As Image
    Dim mnuTo(4) As ContextMenu
    ''' <summary>
    ''' Loop index assigned to each target slot, or -1 when the slot shows "+" and is unassigned.
    ''' ToMenu_Click, EnterSP1..5, the On buttons and ValidateRow all use it to reach the target
    ''' loop.
    ''' </summary>
    Dim ToLoopNum(4) As Integer
    ''' <summary>
    ''' Current cascade source: a loop index 0 to 31, one of the clsBF315Unit identifiers DOCasc,
    ''' PHCasc, RDCasc or C2Casc, or -1 when nothing is selected. It is shared by every handler and
    ''' is left out of the target menus.
    ''' </summary>
    Dim FromLpNum As Integer
    ''' <summary>
    ''' Grid row picked for deletion by SelectRow, or -1 in cell-edit mode. It matches an ocParams
    ''' index because the grid shows ocParams in list order.
    ''' </summary>
    Private miSelRow As Integer

    ''' <summary>
    ''' Rows bound to dgvUlt through lcvParams. CreateTable refills it sorted by ascending output
    ''' percent, with up to ten point rows and, when there is room, one blank row for new entries.
    ''' </summary>
    Dim ocParams As ObservableCollection(Of UltCascParameters)
    Private lcvParams As ListCollectionView    'Collection View used for display
    ''' <summary>
    ''' Parsed cascade points. The key is the output percent and the value is a five-element array
    ''' of setpoint strings indexed by slot, holding Nothing where that slot's profile has no point
    ''' at that output. RefreshCascPts caps it at ten keys.
    ''' </summary>
    Private moCascPts As Dictionary(Of Single, String())

    ''' <summary>
    ''' Polls the unit every 0.1 s after Loaded until the requested loop configuration has arrived.
    ''' </summary>
    Private Tmr1 As DispatcherTimer
    Private TmrCallback As EventHandler

    ''' <summary>
    ''' Width in pixels of each vertical axis strip, set to 40 in DrawStaticGraph. It is used both
    ''' to narrow rectGraph and to place axis lines and ticks.
    ''' </summary>
    Private VAxisW As Single
    Private VAxisFont As Single

    ''' <summary>
    ''' Extra visual child that holds the rendered graph. GetVisualChild returns it after the normal
    ''' children, so it renders over them, and DrawStaticGraph replaces its content on each
    ''' RenderOpen.
    ''' </summary>
    Dim DVStatic As DrawingVisual

    ''' <summary>
    ''' Output-percent range of the graph's horizontal axis, set by GetCascadeInfo from the source's
    ''' output action.
    ''' </summary>
    Dim OutStart, OutEnd As Single
    ''' <summary>
    ''' Per-slot copies made by GetCascadeInfo for drawing: profile string, decimal places, loop
    ''' name, units, setpoint limits and cascade-enable state. DrawStaticGraph skips a slot whose
    ''' LpTo is empty.
    ''' </summary>
    Dim ProfStr(4) As String
    Dim NumDec(4) As Integer
    Dim LpTo(4) As String
    Dim Units(4) As String
    Dim SPMin(4), SPMax(4) As Single
    Dim CascEn(4) As Boolean

    ''' <summary>
    ''' Vertical-axis rectangles that DrawStaticGraph inserts into pnlTrend, one for each target
    ''' that is drawn.
    ''' </summary>
    Dim rectAxis(5) As Rectangle
    ''' <summary>
    ''' Trace and axis colors, picked by slot index in DrawVerticalAxis and DrawTrace, so slot 0 is
    ''' blue, slot 1 red and so on.
    ''' </summary>
    Dim mcSelectableColors(5) As Color
    ''' <summary>
    ''' Per-slot index of the last loop listed on the first page of the target menu, or 0 when the
    ''' list was not cut off. A non-zero value both shows the "more" item and marks the loop after
    ''' which the second page starts.
    ''' </summary>
    Dim LastMenuLp(4) As Integer

    ''' <summary>
    ''' Set while a confirmed row deletion rebuilds the table, so the SelectedCellsChanged events
    ''' raised by that rebuild only clear focus instead of asking again.
    ''' </summary>
    Dim DelFlag As Boolean = False

    ''' <summary>
    ''' Builds the state that needs no XAML parts: the point dictionary, the row collection and its
    ''' view, the resource manager and the timer. It then attaches DVStatic as a visual and logical
    ''' child; the named slot controls are not looked up until Loaded.
    ''' </summary>
    Sub New(Unit As clsBF315Unit)

        ' This call is required by the designer.
        InitializeComponent()

        mo315Unit = Unit
        moCascPts = New Dictionary(Of Single, String())
        ocParams = New ObservableCollection(Of UltCascParameters)
        lcvParams = New ListCollectionView(ocParams)
        locCas = New System.Resources.ResourceManager("R320.CascRes", GetType(MainWindow).Assembly)

        miSelRow = -1   'no row selected in DataGrid

        'set up and start Tmr1 that initiates refresh after loop data is loaded (or reloaded)
        TmrCallback = New EventHandler(AddressOf Tmr_Tick)
        ' The DispatcherTimer constructor that takes a callback starts the timer at once, so it is
        ' stopped right away and only started by the Loaded handler after the configuration
        ' request is made.
        Tmr1 = New DispatcherTimer(TimeSpan.FromSeconds(0.1), _
                                   DispatcherPriority.Normal, _
                                   TmrCallback, _
                                   Dispatcher)
        Tmr1.Stop()

        DVStatic = New DrawingVisual
        ' Registering DVStatic as a visual child works together with the VisualChildrenCount and
        ' GetVisualChild overrides below, which expose it to the rendering system.
        AddVisualChild(DVStatic)
        AddLogicalChild(DVStatic)

    End Sub

    ''' <summary>
    ''' Reports one more visual than the base control so WPF asks GetVisualChild for DVStatic.
    ''' </summary>
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            Return MyBase.VisualChildrenCount + 1
        End Get
    End Property

    ''' <summary>
    ''' An index equal to the base count returns DVStatic, the extra last child, and lower indexes
    ''' go to the base control. For example, with one base child, index 0 is the content and index 1
    ''' is the graph visual.
    ''' </summary>
    Protected Overrides Function GetVisualChild(Index As Integer) As Visual
        If Index > MyBase.VisualChildrenCount Then
            Throw New ArgumentException("index")
        End If

        If Index = MyBase.VisualChildrenCount Then
            Return DVStatic
        Else
            Return MyBase.GetVisualChild(Index)
        End If
    End Function

    ''' <summary>
    ''' Resolves the per-slot XAML controls by name and resets the slot assignments and the menu
    ''' paging. It sets the six trace colors and the localized texts, then asks the unit to reload
    ''' loop configuration and starts the polling timer. The screen contents themselves are filled
    ''' later by Tmr_Tick.
    ''' </summary>
    Private Sub UCUltCasc_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        For i = 0 To 4
            ' The control names carry the suffix i + 1, so FindName("btnCascTo1") fills slot 0.
            btnCascTo(i) = DirectCast(Me.FindName("btnCascTo" & CStr(i + 1)), ToggleButton)
            btnOn(i) = DirectCast(Me.FindName("btnOn" & CStr(i + 1)), ToggleButton)
            imageOn(i) = DirectCast(Me.FindName("imgOn" & CStr(i + 1)), Image)
            mnuTo(i) = DirectCast(Me.FindName("mnuTo" & CStr(i + 1)), ContextMenu)
            ToLoopNum(i) = -1
            LastMenuLp(i) = 0
        Next i

        mcSelectableColors(0) = Colors.Blue
        mcSelectableColors(1) = Colors.Red
        mcSelectableColors(2) = Colors.DarkGreen
        mcSelectableColors(3) = Colors.Purple
        mcSelectableColors(4) = Colors.DarkCyan
        mcSelectableColors(5) = Colors.DarkOrange

        LocalizeText()

        ' Setting RequestLoopCfg to True asks the unit for fresh loop data; Tmr_Tick treats the
        ' flag returning to False as the sign that the data has arrived.
        If Not mo315Unit.RequestLoopCfg Then
            mo315Unit.RequestLoopCfg = True  'retrieve loop cfg info
        End If
        Tmr1.Start()


    End Sub

    ''' <summary>
    ''' Runs on the UI thread every 0.1 s while the configuration request is pending. Once the flag
    ''' is clear it stops itself and refreshes in order: choose the source, fill the target slots
    ''' and points, rebuild both menus, then call CreateTable, which also draws the graph.
    ''' </summary>
    Private Sub Tmr_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not mo315Unit.RequestLoopCfg Then
            'current loop config info has been updated
            Tmr1.Stop()

            ' FromLpNum must be set before the target menus are filled, because FillCascToMenu
            ' leaves the source out of them.
            FromLpNum = RefreshCascadeFrom()
            If FromLpNum >= 0 Then
                RefreshCascadeTo(FromLpNum)
                RefreshCascPts(FromLpNum)
            Else
                ' With no source the target buttons are blanked.
                For i = 0 To 4
                    btnCascTo(i).Content = ""
                Next
            End If

            FillCascFromMenu()
            For i = 0 To 4
                FillCascToMenu(i, 0)
            Next i

            ' CreateTable comes last because it reads moCascPts and ToLoopNum and then redraws the
            ' graph.
            CreateTable()

        End If


    End Sub

    ''' <summary>
    ''' Column 0 gets the output-percent header and the five setpoint columns share one header text.
    ''' ValidateRow compares an edited column's header with the sOutPct text to tell the output
    ''' column from the setpoint columns.
    ''' </summary>
    Private Sub LocalizeText()

        lblCascFrom.Text = locCas.GetString("sFrom")
        lblCascTo.Text = locCas.GetString("sTo")

        dgvUlt.Columns(0).Header = locCas.GetString("sOutPct")
        dgvUlt.Columns(1).Header = locCas.GetString("sSPs")
        dgvUlt.Columns(2).Header = locCas.GetString("sSPs")
        dgvUlt.Columns(3).Header = locCas.GetString("sSPs")
        dgvUlt.Columns(4).Header = locCas.GetString("sSPs")
        dgvUlt.Columns(5).Header = locCas.GetString("sSPs")

    End Sub

    ''' <summary>
    ''' Rebuilds the source menu from the active loops. Loops 2 to 5 contribute a group item by loop
    ''' type (pH, DO, Redox or CO2), loop 23 adds the pH group, loop 12 is offered by its own name,
    ''' and loops 24 to 31 are offered by name when their InputType is non-zero. FromMenu_Click
    ''' subtracts one from each item's Tag to get the source value.
    ''' </summary>
    Private Sub FillCascFromMenu()
        Dim CascFromLp As clsBF315Loop.LpType
        Dim mnuFItem As MenuItem
        Dim bFromInList As Boolean

        mnuFrom.Items.Clear()

        For LpNum = 2 To 5
            If mo315Unit.Loops(LpNum).Active Then
                CascFromLp = mo315Unit.Loops(LpNum).LoopType
                mnuFItem = New MenuItem
                'pH loops
                If CascFromLp = clsBF315Loop.LpType.LT_DGPH _
                    Or CascFromLp = clsBF315Loop.LpType.LT_PH Then
                    ' These group tags, minus one, become FromLpNum in FromMenu_Click, so they
                    ' decide which group the choice selects.
                    mnuFItem.Tag = 130
                    mnuFItem.Header = "pH"
                    mnuFItem.Style = DirectCast(Me.FindResource("HollMenuItemStyle"), Style)
                    mnuFItem.Height = 40
                    'DO loops
                ElseIf CascFromLp = clsBF315Loop.LpType.LT_DGDO _
                    Or CascFromLp = clsBF315Loop.LpType.LT_DO _
                    Or CascFromLp = clsBF315Loop.LpType.LT_SSDO Then
                    mnuFItem.Tag = 129
                    mnuFItem.Header = "DO"
                    mnuFItem.Style = DirectCast(Me.FindResource("HollMenuItemStyle"), Style)
                    mnuFItem.Height = 40
                    'Redox loops
                ElseIf CascFromLp = clsBF315Loop.LpType.LT_DGRX _
                    Or CascFromLp = clsBF315Loop.LpType.LT_REDOX Then
                    mnuFItem.Tag = 131
                    mnuFItem.Header = "Redox"
                    mnuFItem.Style = DirectCast(Me.FindResource("HollMenuItemStyle"), Style)
                    mnuFItem.Height = 40
                    'DGC2 loop
                ElseIf CascFromLp = clsBF315Loop.LpType.LT_DGC2 Then
                    mnuFItem.Tag = 132
                    mnuFItem.Header = "CO2"
                    mnuFItem.Style = DirectCast(Me.FindResource("HollMenuItemStyle"), Style)
                    mnuFItem.Height = 40
                End If

                'add if not in list
                bFromInList = False
                For Each itm As MenuItem In mnuFrom.Items
                    If itm.Tag = mnuFItem.Tag Then
                        bFromInList = True
                        Exit For
                    End If
                Next
                If Not bFromInList AndAlso mnuFItem.Tag IsNot Nothing Then
                    mnuFrom.Items.Add(mnuFItem)
                    AddHandler mnuFItem.Click, AddressOf FromMenu_Click
                End If
            End If
        Next

        ' Loop 23 adds the pH group too, unless one of loops 2 to 5 already did.
        If mo315Unit.Loops(23).Active Then
            mnuFItem = New MenuItem
            mnuFItem.Tag = 130
            mnuFItem.Header = "pH"
            mnuFItem.Style = DirectCast(Me.FindResource("HollMenuItemStyle"), Style)
            mnuFItem.Height = 40

            'add if not in list
            bFromInList = False
            For Each itm As MenuItem In mnuFrom.Items
                If itm.Tag = mnuFItem.Tag Then
                    bFromInList = True
                    Exit For
                End If
            Next
            If Not bFromInList Then
                mnuFrom.Items.Add(mnuFItem)
                AddHandler mnuFItem.Click, AddressOf FromMenu_Click
            End If
        End If

        ' Loop 12 is offered by name; its tag 13 becomes FromLpNum 12 after FromMenu_Click
        ' subtracts one.
        If mo315Unit.Loops(12).Active Then
            mnuFItem = New MenuItem
            mnuFItem.Tag = 13
            mnuFItem.Header = mo315Unit.Loops(12).LpName
            mnuFItem.Style = DirectCast(Me.FindResource("HollMenuItemStyle"), Style)
            mnuFItem.Height = 40
            mnuFrom.Items.Add(mnuFItem)
            AddHandler mnuFItem.Click, AddressOf FromMenu_Click
        End If

        ' For these loops the tag is LpNum + 1, so loop 27 gets tag 28 and is selected as
        ' FromLpNum 27.
        For LpNum = 24 To 31
            If mo315Unit.Loops(LpNum).Active And CBool(mo315Unit.Loops(LpNum).InputType) Then
                mnuFItem = New MenuItem
                mnuFItem.Tag = LpNum + 1
                mnuFItem.Header = mo315Unit.Loops(LpNum).LpName
                mnuFItem.Style = DirectCast(Me.FindResource("HollMenuItemStyle"), Style)
                mnuFItem.Height = 40
                mnuFrom.Items.Add(mnuFItem)
                AddHandler mnuFItem.Click, AddressOf FromMenu_Click
            End If
        Next

    End Sub

    ''' <summary>
    ''' Handles a source choice. Changing the source modifies no loop; it only re-reads which loops
    ''' already cascade from the new source, their points and the table. It also refills the target
    ''' menus, because the source itself is left out of them.
    ''' </summary>
    Private Sub FromMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Tag is Object and is read late-bound under Option Strict Off; subtracting one undoes the
        ' offset applied when the menu was built.
        FromLpNum = CInt(sender.Tag - 1)

        If FromLpNum = clsBF315Unit.PHCasc Then
            btnCascFrom.Content = "pH"
        ElseIf FromLpNum = clsBF315Unit.DOCasc Then
            btnCascFrom.Content = "DO"
        ElseIf FromLpNum = clsBF315Unit.RDCasc Then
            btnCascFrom.Content = "Redox"
        ElseIf FromLpNum = clsBF315Unit.C2Casc Then
            btnCascFrom.Content = "CO2"
        Else
            btnCascFrom.Content = mo315Unit.Loops(FromLpNum).LpName
        End If

        ' Unchecking the source button keeps it in step with the menu, which mnuFrom_Closed also
        ' does when the menu closes.
        btnCascFrom.IsChecked = False

        If FromLpNum >= 0 Then
            RefreshCascadeTo(FromLpNum)
        Else
            For i = 0 To 4
                btnCascTo(i).Content = ""
            Next
        End If

        RefreshCascPts(FromLpNum)

        CreateTable()

        For i = 0 To 4
            FillCascToMenu(i, 0)
        Next i

    End Sub


    ''' <summary>
    ''' Rebuilds the target menu of slot Index from loop StartLp. It lists None, then up to 16
    ''' active loops that are not the source and have a non-zero OutputTypeA, then "more" on a
    ''' cut-off first page or "back" on a later page. Each loop item's Tag packs slot and loop as
    ''' Index * 32 + LpNum, so slot 2 and loop 7 give 71.
    ''' </summary>
    Private Sub FillCascToMenu(Index As Integer, StartLp As Integer)
        '16 loops and "more" are in the Casc To menu.
        Dim mnuToday As MenuItem

        Dim mnuTNone As MenuItem = CType(Me.FindName("mnuT" & CStr(Index + 1) & "None"), MenuItem)

        Dim mnuCount As Integer

        ' A start past the last loop wraps to the first page, and any first page clears the paging
        ' marker before the list is rebuilt.
        If StartLp > 31 Then StartLp = 0
        If StartLp = 0 Then LastMenuLp(Index) = 0

        ' Negative tags mark the special items: None is -(Index + 1), more is -(Index + 6) and
        ' back is -(Index + 11), so for slot 0 they are -1, -6 and -11. ToMenu_Click decodes them
        ' by range.
        mnuTNone.Tag = -1 * (Index + 1)
        mnuTNone.Header = locCas.GetString("sNone")
        mnuTNone.Height = 40
        mnuTo(Index).Items.Clear()

        mnuTo(Index).Items.Add(mnuTNone)
        ' None, more and back are reused XAML items rather than new ones, so the handler is
        ' removed before it is added to keep one handler per item across refills.
        RemoveHandler mnuTNone.Click, AddressOf ToMenu_Click
        AddHandler mnuTNone.Click, AddressOf ToMenu_Click

        mnuCount = 0
        For LpNum = StartLp To 31
            If mo315Unit.Loops(LpNum).Active And LpNum <> FromLpNum And CBool(mo315Unit.Loops(LpNum).OutputTypeA) Then
                mnuToday = New MenuItem
                mnuToday.Tag = Index * 32 + LpNum
                mnuToday.Header = mo315Unit.Loops(LpNum).AliasName
                mnuToday.Style = DirectCast(Me.FindResource("HollMenuItemStyle"), Style)
                mnuToday.Height = 40
                mnuTo(Index).Items.Add(mnuToday)
                AddHandler mnuToday.Click, AddressOf ToMenu_Click
                mnuCount += 1
                ' When the sixteenth loop is listed, its index is kept so the second page can
                ' start right after it.
                If mnuCount >= 16 Then
                    LastMenuLp(Index) = LpNum
                    Exit For
                End If
            End If
        Next

        'Add "more" to menu if listing from Lp1 and the list was cut off, else "back" if not listing from Lp1
        If StartLp = 0 And LastMenuLp(Index) <> 0 Then
            Dim mnuTMore As MenuItem = CType(Me.FindName("mnuMore" & CStr(Index + 1)), MenuItem)
            mnuTo(Index).Items.Add(mnuTMore)
            mnuTMore.Header = locCas.GetString("sMore")
            mnuTMore.Tag = -1 * (Index + 6)
            RemoveHandler mnuTMore.Click, AddressOf ToMenu_Click
            AddHandler mnuTMore.Click, AddressOf ToMenu_Click
        ElseIf StartLp <> 0 Then
            Dim mnuTBack As MenuItem = CType(Me.FindName("mnuBack" & CStr(Index + 1)), MenuItem)
            mnuTo(Index).Items.Add(mnuTBack)
            mnuTBack.Header = locCas.GetString("sBack")
            mnuTBack.Tag = -1 * (Index + 11)
            RemoveHandler mnuTBack.Click, AddressOf ToMenu_Click
            AddHandler mnuTBack.Click, AddressOf ToMenu_Click
        End If


    End Sub

    ''' <summary>
    ''' Handles every target-menu item. A negative tag becomes Idx = -Tag - 1: above 9 is back for
    ''' slot Idx - 10, 5 to 9 is more for slot Idx - 5, and 0 to 4 is None for slot Idx, so tag -8
    ''' gives Idx 7, the "more" item of slot 2. A positive tag splits into slot Tag \ 32 and loop
    ''' Tag Mod 32, so 71 is slot 2, loop 7.
    ''' </summary>
    Private Sub ToMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim Idx As Integer
        Dim ToLp As Integer
        Dim ItmTag As Integer = sender.Tag

        If ItmTag < 0 Then
            Idx = -ItmTag - 1
            If Idx > 9 Then
                'back menu selected for casc To
                mnuTo(Idx - 10).IsOpen = False
                FillCascToMenu(Idx - 10, 0)
                mnuTo(Idx - 10).IsOpen = True
                Exit Sub
            End If

            If Idx > 4 Then
                'more menu selected for casc To
                mnuTo(Idx - 5).IsOpen = False
                ' Paging resumes after the loop recorded when the first page reached 16 items.
                FillCascToMenu(Idx - 5, LastMenuLp(Idx - 5) + 1)
                mnuTo(Idx - 5).IsOpen = True
                Exit Sub
            End If

            ' Changes apply only while the slot's toggle is still checked, the state
            ' btnCascToN_Checked sets when it opens this menu.
            If Not btnCascTo(Idx).IsChecked Then Exit Sub

            'None selected for casc To
            btnCascTo(Idx).Content = ""
            btnOn(Idx).IsChecked = False
            imageOn(Idx).Source = imgOff.Source
            ' Only an assigned slot has a loop to release. Its CascadeFrom, enable flag and
            ' profile are cleared, so its stored points are discarded, and LpTo and Units are
            ' emptied for the slot.
            If ToLoopNum(Idx) >= 0 Then
                mo315Unit.Loops(ToLoopNum(Idx)).CascadeFrom = -1
                mo315Unit.Loops(ToLoopNum(Idx)).CascadeEnable = False
                mo315Unit.Loops(ToLoopNum(Idx)).CascadeProfile = ""
                ToLoopNum(Idx) = -1
                LpTo(Idx) = ""
                Units(Idx) = ""
            End If

        Else
            ' Integer division and Mod undo the Index * 32 + LpNum packing from FillCascToMenu.
            Idx = ItmTag \ 32
            If Not btnCascTo(Idx).IsChecked Then Exit Sub

            ToLp = ItmTag Mod 32

            ' Choosing the loop already in the slot changes nothing.
            If ToLoopNum(Idx) <> ToLp Then

                ' A loop that already cascades from any source, including this one in another
                ' slot, is refused, and so is a loop whose profile is enabled. Otherwise the old
                ' target is released and the new one is linked to FromLpNum.
                If mo315Unit.Loops(ToLp).CascadeFrom >= 0 Then
                    Dim PopupMsg = New WinPopupMsg() With {
                        .Header = locCas.GetString("R320"),
                        .Message = locCas.GetString("sCascUsed"),
                        .OKButton = True
                    }
                    Dim pt As Point = btnCascTo(Idx).PointToScreen(New Point(0, 10))

                    PopupMsg.Left = pt.X
                    PopupMsg.Top = pt.Y
                    PopupMsg.ShowDialog()

                ElseIf mo315Unit.Loops(ToLp).ProfileEnabled Then
                    Dim PopupMsg = New WinPopupMsg() With {
                        .Header = locCas.GetString("R320"),
                        .Message = locCas.GetString("sProActive"),
                        .OKButton = True
                    }
                    Dim pt As Point = btnCascTo(Idx).PointToScreen(New Point(0, 10))

                    PopupMsg.Left = pt.X
                    PopupMsg.Top = pt.Y
                    PopupMsg.ShowDialog()

                Else
                    'conditions good for change
                    If ToLoopNum(Idx) >= 0 Then
                        mo315Unit.Loops(ToLoopNum(Idx)).CascadeFrom = -1
                        mo315Unit.Loops(ToLoopNum(Idx)).CascadeEnable = False
                        mo315Unit.Loops(ToLoopNum(Idx)).CascadeProfile = ""
                    End If
                    ToLoopNum(Idx) = ToLp
                    LpTo(Idx) = mo315Unit.Loops(ToLp).LpName
                    Units(Idx) = mo315Unit.Loops(ToLp).Units
                    btnCascTo(Idx).Content = mo315Unit.Loops(ToLp).LpName
                    btnOn(Idx).IsChecked = False
                    imageOn(Idx).Source = imgOff.Source
                    ' The new target starts with cascade off and no points; its points are added
                    ' later through the grid.
                    mo315Unit.Loops(ToLp).CascadeFrom = FromLpNum
                    mo315Unit.Loops(ToLp).CascadeEnable = False
                    mo315Unit.Loops(ToLp).CascadeProfile = ""
                End If

            End If
        End If

        ' The slots are then re-read from the loops, and RefreshCascadeTo repacks them in
        ' ascending loop order. A loop chosen in slot 3 may therefore be shown in slot 0, and the
        ' points and table follow the new slot order.
        btnCascTo(Idx).IsChecked = False

        RefreshCascadeTo(FromLpNum)
        RefreshCascPts(FromLpNum)
        CreateTable()

    End Sub

    ''' <summary>
    ''' Priority is any active loop whose CascadeFrom holds DOCasc, then PHCasc, RDCasc and C2Casc,
    ''' then the lowest loop index that an active loop cascades from. Failing those, it falls back
    ''' to the group of the first active typed loop among 2 to 5, even if nothing cascades from it
    ''' yet. It also sets the source button text and returns -1 when none applies.
    ''' </summary>
    Private Function RefreshCascadeFrom() As Integer
        'Loops in Activity are scanned to see if CascadeFrom has been
        'assigned.  The first one with a Casc From is selected for casc From
        'display.

        For LpNum = 0 To 31
            If mo315Unit.Loops(LpNum).CascadeFrom = clsBF315Unit.DOCasc AndAlso mo315Unit.Loops(LpNum).Active Then
                btnCascFrom.Content = "DO"
                Return clsBF315Unit.DOCasc
            End If
        Next LpNum
        For LpNum = 0 To 31
            If mo315Unit.Loops(LpNum).CascadeFrom = clsBF315Unit.PHCasc AndAlso mo315Unit.Loops(LpNum).Active Then
                btnCascFrom.Content = "pH"
                Return clsBF315Unit.PHCasc
            End If
        Next LpNum
        For LpNum = 0 To 31
            If mo315Unit.Loops(LpNum).CascadeFrom = clsBF315Unit.RDCasc AndAlso mo315Unit.Loops(LpNum).Active Then
                btnCascFrom.Content = "Redox"
                Return clsBF315Unit.RDCasc
            End If
        Next LpNum
        For LpNum = 0 To 31
            If mo315Unit.Loops(LpNum).CascadeFrom = clsBF315Unit.C2Casc AndAlso mo315Unit.Loops(LpNum).Active Then
                btnCascFrom.Content = "CO2"
                Return clsBF315Unit.C2Casc
            End If
        Next LpNum
        ' The outer loop is the candidate source and the inner loop searches for an active loop
        ' using it, so the lowest-numbered source wins. If loop 9 cascades from 14 and loop 3 from
        ' 20, source 14 is chosen.
        For LpNum = 0 To 31
            For Lp = 0 To 31
                If mo315Unit.Loops(Lp).CascadeFrom = LpNum AndAlso mo315Unit.Loops(Lp).Active Then
                    btnCascFrom.Content = mo315Unit.Loops(LpNum).LpName
                    Return LpNum
                End If
            Next Lp
        Next LpNum
        For Lp = 2 To 5

            If mo315Unit.Loops(Lp).Active Then
                Dim ThisLpType As clsBF315Loop.LpType = mo315Unit.Loops(Lp).LoopType

                If ThisLpType = clsBF315Loop.LpType.LT_DGDO _
                    Or ThisLpType = clsBF315Loop.LpType.LT_DO _
                    Or ThisLpType = clsBF315Loop.LpType.LT_SSDO Then
                    btnCascFrom.Content = "DO"
                    Return clsBF315Unit.DOCasc
                End If

                If ThisLpType = clsBF315Loop.LpType.LT_DGPH _
                    Or ThisLpType = clsBF315Loop.LpType.LT_PH Then
                    btnCascFrom.Content = "pH"
                    Return clsBF315Unit.PHCasc
                End If

                If ThisLpType = clsBF315Loop.LpType.LT_DGRX _
                    Or ThisLpType = clsBF315Loop.LpType.LT_REDOX Then
                    btnCascFrom.Content = "Redox"
                    Return clsBF315Unit.RDCasc
                End If

                If ThisLpType = clsBF315Loop.LpType.LT_DGC2 Then
                    btnCascFrom.Content = "CO2"
                    Return clsBF315Unit.C2Casc
                End If
            End If
        Next


        Return -1


    End Function

    ''' <summary>
    ''' Fills the slots with the loops whose CascadeFrom equals FromLp, in ascending loop number and
    ''' at most five. The remaining slots become unassigned "+" buttons with -1 in ToLoopNum. Each
    ''' On toggle and its image follow the loop's CascadeEnable.
    ''' </summary>
    Private Sub RefreshCascadeTo(FromLp As Integer)
        Dim ToAssigned As Integer = 0
        Dim i As Integer

        For CasTo = 0 To 31
            If mo315Unit.Loops(CasTo).CascadeFrom = FromLp Then
                ToLoopNum(ToAssigned) = CasTo
                btnCascTo(ToAssigned).Content = mo315Unit.Loops(CasTo).LpName
                btnCascTo(ToAssigned).Visibility = Windows.Visibility.Visible
                ' Font 18 for a loop name and 24 for the "+" sign are set each time, because a
                ' slot can switch between the two.
                btnCascTo(ToAssigned).FontSize = 18
                btnOn(ToAssigned).Visibility = Windows.Visibility.Visible
                If mo315Unit.Loops(CasTo).CascadeEnable Then
                    btnOn(ToAssigned).IsChecked = True
                    imageOn(ToAssigned).Source = imgOn.Source
                Else
                    btnOn(ToAssigned).IsChecked = False
                    imageOn(ToAssigned).Source = imgOff.Source
                End If

                ToAssigned += 1

            End If
            ' Only five targets fit; further loops from the same source are not shown.
            If ToAssigned >= 5 Then
                Exit For
            End If
        Next
        If ToAssigned < 5 Then

            For i = ToAssigned To 4
                ToLoopNum(i) = -1
                btnCascTo(i).Content = "+"
                btnCascTo(i).Visibility = Windows.Visibility.Visible
                btnCascTo(i).FontSize = 24
                btnOn(i).IsChecked = False
                imageOn(i).Source = imgOff.Source
            Next

        End If

    End Sub

    ''' <summary>
    ''' Each profile is a run of OP|SP; pairs. Equal outputs from different slots share one entry:
    ''' slot 0 "20.0|4;" and slot 2 "20.0|30;" give key 20 with "4" at index 0 and "30" at index 2.
    ''' New outputs beyond ten distinct keys are dropped, but later values for outputs already
    ''' present are still stored.
    ''' </summary>
    Private Sub RefreshCascPts(FromLp As Integer)
        'search all casc-to loops for Lp's SP assigned to the desired SPs
        '(list) in list.   If a loop casc to has the SP in its casc profile,
        'then the loop's SP value is displayed in the Ultimate Casc Table.

        Dim sProStr As String   'string to be manipulated
        Dim sOPstr As String    'OP string (string)
        Dim fOP As Single       'OP float 
        Dim sStr As String       'SP string
        Dim ipa As Integer      'pipe array (delimiter array)
        Dim LoopVals() As String 'loop SP string values

        moCascPts.Clear()

        ' Clearing first and leaving on no source gives an empty dictionary, which makes
        ' CreateTable show only the blank row.
        If FromLp < 0 Then Exit Sub

        For Lp = 0 To 4
            ' The CascadeFrom check skips a slot whose loop is no longer linked to this source.
            If ToLoopNum(Lp) >= 0 AndAlso mo315Unit.Loops(ToLoopNum(Lp)).CascadeFrom = FromLp Then
                sProStr = mo315Unit.Loops(ToLoopNum(Lp)).CascadeProfile
                ipa = InStr(sProStr, "|")
                ' InStr is 1-based, so a result above 1 means non-empty text before the delimiter.
                ' Each pass strips the OP and its "|", then the SP and its ";". Because every pass
                ' shortens the string, the loop ends even when a ";" is missing.
                While ipa > 1
                    sOPstr = Left(sProStr, ipa - 1)
                    sProStr = Right(sProStr, Len(sProStr) - ipa)
                    ipa = InStr(sProStr, ";")
                    If ipa > 1 Then
                        sStr = Left(sProStr, ipa - 1)
                        sProStr = Right(sProStr, Len(sProStr) - ipa)

                        ' The OP is checked with en-US number rules and then converted with the same rules.
                        ' Entries whose OP fails the check are dropped.
                        If IsNumericUS(sOPstr) Then
                            ' Parsing with en-US rules matches ValidateRow, which writes outputs
                            ' with F1 in en-US, such as "12.5".
                            fOP = Single.Parse(sOPstr, NumberStyles.Float, New CultureInfo("en-us"))
                            If moCascPts.ContainsKey(fOP) Then
                                LoopVals = moCascPts.Item(fOP)
                                LoopVals(Lp) = sStr
                                moCascPts.Item(fOP) = LoopVals
                            Else
                                ' Only a new key counts against the ten-point limit, which matches
                                ' the ten data rows the grid can hold.
                                If moCascPts.Count < 10 Then
                                    LoopVals = New String(4) {}
                                    LoopVals(Lp) = sStr
                                    moCascPts.Add(fOP, LoopVals)
                                End If
                            End If
                        End If

                    End If

                    ipa = InStr(sProStr, "|")
                End While
            End If
        Next Lp

    End Sub

    ''' <summary>
    ''' Handles a click on an output-percent cell. It needs a source, then finds the loop whose
    ''' output action sets the allowed range: the primary loop of the source's group among loops 2
    ''' to 5 (loop 23 also counts for pH), or the source loop itself. Direct action allows 0 to 100,
    ''' two-channel direct -100 to 100 and reverse -100 to 0.
    ''' </summary>
    Private Sub EnterOP(sender As Object, e As MouseButtonEventArgs)
        Dim MinVal As Single
        Dim MaxVal As Single
        Dim SelLp As Integer


        If FromLpNum < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            ' sender is the clicked cell, used late-bound under Option Strict Off for IsSelected,
            ' PointToScreen and Content.
            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        ' Switching to cell selection and clearing miSelRow keeps SelectedCellsChanged from
        ' treating this click as a row deletion, and lets CellEditEnding validate the edit.
        dgvUlt.SelectionUnit = DataGridSelectionUnit.Cell
        miSelRow = -1
        sender.IsSelected = True

        MinVal = 0
        MaxVal = 100
        SelLp = -1

        ' A group source has no single loop, so the first primary loop of that type among loops 2
        ' to 5 supplies the action.
        If FromLpNum = clsBF315Unit.DOCasc Then
            For j = 2 To 5
                Dim ThisLpType As clsBF315Loop.LpType = mo315Unit.Loops(j).LoopType
                If (ThisLpType = clsBF315Loop.LpType.LT_DGDO _
                    Or ThisLpType = clsBF315Loop.LpType.LT_DO _
                    Or ThisLpType = clsBF315Loop.LpType.LT_SSDO) _
                    AndAlso mo315Unit.Loops(j).Primary Then
                    SelLp = j
                    Exit For
                End If
            Next
        ElseIf FromLpNum = clsBF315Unit.PHCasc Then
            For j = 2 To 5
                Dim ThisLpType As clsBF315Loop.LpType = mo315Unit.Loops(j).LoopType
                If (ThisLpType = clsBF315Loop.LpType.LT_PH _
                    Or ThisLpType = clsBF315Loop.LpType.LT_DGPH) _
                    AndAlso mo315Unit.Loops(j).Primary Then
                    SelLp = j
                    Exit For
                End If
            Next
            If SelLp = -1 AndAlso mo315Unit.Loops(23).Primary Then
                SelLp = 23
            End If
        ElseIf FromLpNum = clsBF315Unit.RDCasc Then
            For j = 2 To 5
                Dim ThisLpType As clsBF315Loop.LpType = mo315Unit.Loops(j).LoopType
                If (ThisLpType = clsBF315Loop.LpType.LT_REDOX _
                    Or ThisLpType = clsBF315Loop.LpType.LT_DGRX) _
                    AndAlso mo315Unit.Loops(j).Primary Then
                    SelLp = j
                    Exit For
                End If
            Next
        ElseIf FromLpNum = clsBF315Unit.C2Casc Then
            For j = 2 To 5
                Dim ThisLpType As clsBF315Loop.LpType = mo315Unit.Loops(j).LoopType
                If ThisLpType = clsBF315Loop.LpType.LT_DGC2 _
                    AndAlso mo315Unit.Loops(j).Primary Then
                    SelLp = j
                    Exit For
                End If
            Next
        Else
            SelLp = FromLpNum
        End If


        ' When no loop was found, or the index is outside 0 to 31, the edit ends without a message
        ' and nothing changes.
        If SelLp < 0 Or SelLp >= 32 Then
            Keyboard.ClearFocus()
            sender.IsSelected = False
            Exit Sub
        End If

        ' Any other action keeps the default 0 to 100.
        If mo315Unit.Loops(SelLp).OutputAction = clsBF315Loop.Action.AC_2CH_DIRECT Then
            MinVal = -100
        ElseIf mo315Unit.Loops(SelLp).OutputAction = clsBF315Loop.Action.AC_REVERSE Then
            MinVal = -100
            MaxVal = 0
        End If

        Dim Number As New WinNum(sender, False, False)
        Number.SetExistingValue("Output Percent", sender.Content.Text)
        ' WinNum accepts -200 to 200; the real range is enforced after the dialog, whose message
        ' quotes MinVal and MaxVal.
        Number.SetLimits(-200, 200)
        If Number.ShowDialog() Then

            Dim ActionStr As String

            If Number.ReturnValue > MaxVal Or Number.ReturnValue < MinVal Then
                ActionStr = locCas.GetString("sOPLim1")
                ActionStr &= " " & CStr(MinVal) & " " & locCas.GetString("sOPLim2")
                ActionStr &= " " & CStr(MaxVal)
                PublicData.MsgBox(ActionStr, WinPopupMsg.MessageType.OK, "")
                Keyboard.ClearFocus()
                sender.IsSelected = False
                Exit Sub
            End If

            Dim NewOP As Single = Number.ReturnValue
            ' An output already in moCascPts is refused by exact Single comparison, so 50 is
            ' rejected when 50.0 exists but 50.05 is accepted.
            For Each key As Single In moCascPts.Keys
                If key = NewOP Then
                    PublicData.MsgBox(locCas.GetString("sDupOP"), WinPopupMsg.MessageType.OK, "")
                    sender.IsSelected = False
                    Keyboard.ClearFocus()
                    Return
                End If
            Next

            ' CommitEdit raises CellEditEnding, so ValidateRow is what saves the value to the
            ' loops.
            dgvUlt.BeginEdit()
            sender.Content.Text = CStr(Number.ReturnValue)
            dgvUlt.CommitEdit()
        End If
        sender.IsSelected = False
        Keyboard.ClearFocus()

    End Sub

    ''' <summary>
    ''' Handles a click on the slot-0 setpoint cell. It requires a source and an assigned target,
    ''' and refuses while that target's cascade is on, so points of a running cascade cannot be
    ''' changed here.
    ''' </summary>
    Private Sub EnterSP1(sender As Object, e As MouseButtonEventArgs)

        If FromLpNum < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        If ToLoopNum(0) < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelToLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        If mo315Unit.Loops(ToLoopNum(0)).CascadeEnable Then
            PublicData.MsgBox(locCas.GetString("sCascOn"))
            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        dgvUlt.SelectionUnit = DataGridSelectionUnit.Cell
        miSelRow = -1
        sender.IsSelected = True

        Dim Number As New WinNum(sender, False, True)
        Number.SetExistingValue("SP1", sender.Content.Text)
        ' Entry is limited to the target loop's setpoint range and formatted to its decimal
        ' places, so 7.456 with 2 places becomes "7.46".
        Number.SetLimits(mo315Unit.Loops(ToLoopNum(0)).SPLowLimit, _
                         mo315Unit.Loops(ToLoopNum(0)).SPHighLimit)
        If Number.ShowDialog() Then
            dgvUlt.BeginEdit()
            ' An empty return from WinNum clears the cell, which removes this slot's point at that
            ' output when ValidateRow rebuilds the profile.
            If IsNumeric(Number.ReturnValueNullable) Then
                Dim sSP As String = Number.ReturnValueNullable.Value.ToString _
                    ("F" & CStr(mo315Unit.Loops(ToLoopNum(0)).DecimalPlaces))
                sender.Content.text = sSP
            Else
                sender.Content.Text = ""
            End If
            dgvUlt.CommitEdit()
        End If
        sender.IsSelected = False
        Keyboard.ClearFocus()
    End Sub

    ''' <summary>
    ''' Slot-1 version of EnterSP1; only the ToLoopNum index and the dialog label differ.
    ''' </summary>
    Private Sub EnterSP2(sender As Object, e As MouseButtonEventArgs)

        If FromLpNum < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        If ToLoopNum(1) < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelToLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub

        End If

        If mo315Unit.Loops(ToLoopNum(1)).CascadeEnable Then
            PublicData.MsgBox(locCas.GetString("sCascOn"))

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        dgvUlt.SelectionUnit = DataGridSelectionUnit.Cell
        miSelRow = -1
        sender.IsSelected = True

        Dim Number As New WinNum(sender, False, True)
        Number.SetExistingValue("SP2", sender.Content.Text)
        Number.SetLimits(mo315Unit.Loops(ToLoopNum(1)).SPLowLimit, _
                         mo315Unit.Loops(ToLoopNum(1)).SPHighLimit)
        If Number.ShowDialog() Then
            dgvUlt.BeginEdit()
            If IsNumeric(Number.ReturnValueNullable) Then
                Dim sSP As String = Number.ReturnValueNullable.Value.ToString _
                    ("F" & CStr(mo315Unit.Loops(ToLoopNum(1)).DecimalPlaces))
                sender.Content.text = sSP
            Else
                sender.Content.Text = ""
            End If
            dgvUlt.CommitEdit()
        End If
        sender.IsSelected = False
        Keyboard.ClearFocus()
    End Sub

    ''' <summary>
    ''' Slot-2 version of EnterSP1 for the SP3 column.
    ''' </summary>
    Private Sub EnterSP3(sender As Object, e As MouseButtonEventArgs)

        If FromLpNum < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub

        End If

        If ToLoopNum(2) < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelToLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub

        End If

        If mo315Unit.Loops(ToLoopNum(2)).CascadeEnable Then
            PublicData.MsgBox(locCas.GetString("sCascOn"))

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        dgvUlt.SelectionUnit = DataGridSelectionUnit.Cell
        miSelRow = -1
        sender.IsSelected = True

        Dim Number As New WinNum(sender, False, True)
        Number.SetExistingValue("SP3", sender.Content.Text)
        Number.SetLimits(mo315Unit.Loops(ToLoopNum(2)).SPLowLimit, _
                         mo315Unit.Loops(ToLoopNum(2)).SPHighLimit)
        If Number.ShowDialog() Then
            dgvUlt.BeginEdit()
            If IsNumeric(Number.ReturnValueNullable) Then
                Dim sSP As String = Number.ReturnValueNullable.Value.ToString _
                     ("F" & CStr(mo315Unit.Loops(ToLoopNum(2)).DecimalPlaces))
                sender.Content.text = sSP
            Else
                sender.Content.Text = ""
            End If
            dgvUlt.CommitEdit()
        End If
        sender.IsSelected = False
        Keyboard.ClearFocus()
    End Sub

    ''' <summary>
    ''' Slot-3 version of EnterSP1 for the SP4 column.
    ''' </summary>
    Private Sub EnterSP4(sender As Object, e As MouseButtonEventArgs)

        If FromLpNum < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub

        End If

        If ToLoopNum(3) < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelToLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub

        End If

        If mo315Unit.Loops(ToLoopNum(3)).CascadeEnable Then
            PublicData.MsgBox(locCas.GetString("sCascOn"))

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        dgvUlt.SelectionUnit = DataGridSelectionUnit.Cell
        miSelRow = -1
        sender.IsSelected = True

        Dim Number As New WinNum(sender, False, True)
        Number.SetExistingValue("SP4", sender.Content.Text)
        Number.SetLimits(mo315Unit.Loops(ToLoopNum(3)).SPLowLimit, _
                         mo315Unit.Loops(ToLoopNum(3)).SPHighLimit)
        If Number.ShowDialog() Then
            dgvUlt.BeginEdit()
            If IsNumeric(Number.ReturnValueNullable) Then
                Dim sSP As String = Number.ReturnValueNullable.Value.ToString _
                     ("F" & CStr(mo315Unit.Loops(ToLoopNum(3)).DecimalPlaces))
                sender.Content.text = sSP
            Else
                sender.Content.Text = ""
            End If
            dgvUlt.CommitEdit()
        End If
        sender.IsSelected = False
        Keyboard.ClearFocus()
    End Sub

    ''' <summary>
    ''' Slot-4 version of EnterSP1 for the SP5 column.
    ''' </summary>
    Private Sub EnterSP5(sender As Object, e As MouseButtonEventArgs)

        If FromLpNum < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        If ToLoopNum(4) < 0 Then
            Dim PopupMsg = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sSelToLp"),
                .OKButton = True
            }
            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            PopupMsg.Left = pt.X
            PopupMsg.Top = pt.Y
            PopupMsg.ShowDialog()

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub

        End If

        If mo315Unit.Loops(ToLoopNum(4)).CascadeEnable Then
            PublicData.MsgBox(locCas.GetString("sCascOn"))

            sender.IsSelected = False
            Keyboard.ClearFocus()
            Exit Sub
        End If

        dgvUlt.SelectionUnit = DataGridSelectionUnit.Cell
        miSelRow = -1
        sender.IsSelected = True

        Dim Number As New WinNum(sender, False, True)
        Number.SetExistingValue("SP5", sender.Content.Text)
        Number.SetLimits(mo315Unit.Loops(ToLoopNum(4)).SPLowLimit, _
                         mo315Unit.Loops(ToLoopNum(4)).SPHighLimit)
        If Number.ShowDialog() Then
            dgvUlt.BeginEdit()
            If IsNumeric(Number.ReturnValueNullable) Then
                Dim sSP As String = Number.ReturnValueNullable.Value.ToString _
                    ("F" & CStr(mo315Unit.Loops(ToLoopNum(4)).DecimalPlaces))
                sender.Content.text = sSP
            Else
                sender.Content.Text = ""
            End If

            dgvUlt.CommitEdit()
        End If
        sender.IsSelected = False
        Keyboard.ClearFocus()
    End Sub

    ''' <summary>
    ''' The toggle only turns the cascade on when slot 0 has a target; otherwise it is forced back
    ''' off. SetCascadeEnable may still refuse and reset it.
    ''' </summary>
    Private Sub btnOn1_Click(sender As Object, e As RoutedEventArgs) Handles btnOn1.Click

        If btnOn1.IsChecked And ToLoopNum(0) <> -1 Then
            SetCascadeEnable(0, True)
        Else
            btnOn1.IsChecked = False
            SetCascadeEnable(0, False)
        End If

    End Sub

    ''' <summary>
    ''' Same as btnOn1_Click for slot 1.
    ''' </summary>
    Private Sub btnOn2_Click(sender As Object, e As RoutedEventArgs) Handles btnOn2.Click

        If btnOn2.IsChecked And ToLoopNum(1) <> -1 Then
            SetCascadeEnable(1, True)
        Else
            btnOn2.IsChecked = False
            SetCascadeEnable(1, False)
        End If

    End Sub

    ''' <summary>
    ''' Same as btnOn1_Click for slot 2.
    ''' </summary>
    Private Sub btnOn3_Click(sender As Object, e As RoutedEventArgs) Handles btnOn3.Click

        If btnOn3.IsChecked And ToLoopNum(2) <> -1 Then
            SetCascadeEnable(2, True)
        Else
            btnOn3.IsChecked = False
            SetCascadeEnable(2, False)
        End If

    End Sub

    ''' <summary>
    ''' Same as btnOn1_Click for slot 3.
    ''' </summary>
    Private Sub btnOn4_Click(sender As Object, e As RoutedEventArgs) Handles btnOn4.Click

        If btnOn4.IsChecked And ToLoopNum(3) <> -1 Then
            SetCascadeEnable(3, True)
        Else
            btnOn4.IsChecked = False
            SetCascadeEnable(3, False)
        End If

    End Sub

    ''' <summary>
    ''' Same as btnOn1_Click for slot 4.
    ''' </summary>
    Private Sub btnOn5_Click(sender As Object, e As RoutedEventArgs) Handles btnOn5.Click

        If btnOn5.IsChecked And ToLoopNum(4) <> -1 Then
            SetCascadeEnable(4, True)
        Else
            btnOn5.IsChecked = False
            SetCascadeEnable(4, False)
        End If

    End Sub

    ''' <summary>
    ''' Applies a cascade on/off request for a slot. For loops 15 and 16 on a unit with three TMFCs,
    ''' turning on is refused in three cases: the other loop of the pair is fed by a different
    ''' source, it is not cascaded but has a non-zero setpoint, or both share the source and their
    ''' profiles overlap. The result goes to the loop, to CascEn and to the slot's toggle and image,
    ''' and the graph is redrawn so the trace switches between solid and dashed.
    ''' </summary>
    Private Sub SetCascadeEnable(Idx As Integer, CascOn As Boolean)
        Dim LpNum As Integer = ToLoopNum(Idx)
        Dim Lp15From As Integer = -1

        ' An unassigned slot (-1) skips every check and leaves all loops untouched.
        If LpNum >= 0 And LpNum < 32 Then

            'test for overlap of o2n2 cascade
            If (CascOn And LpNum = 15) And mo315Unit.NumTMFCs = 3 Then

                'Note:  Casc2 and Casc3 have already been configured with their final values
                Dim Lp15Fr As Integer = mo315Unit.Loops(15).CascadeFrom
                Lp15From = mo315Unit.Loops(16).CascadeFrom

                ' Loop 15 from source 3 with loop 16 from source 7 is refused, as is loop 16 with
                ' no source but setpoint 20. Both from source 3 goes on to the overlap test.
                If Lp15Fr <> Lp15From Then
                    'cascade from lp not checked yet
                    If Lp15From >= 0 Then
                        'lp15 is cascaded to by lp16
                        PublicData.MsgBox(locCas.GetString("sO2N2Casc"))
                        CascOn = False
                    Else
                        'Lp 15 is not being cascaded.  
                        If mo315Unit.Loops(16).SetPoint <> 0 Then
                            'If Lp16 has an SP other than 0, display error
                            PublicData.MsgBox(locCas.GetString("sO2N2OvLp"))
                            CascOn = False
                        End If
                    End If
                Else
                    'CasFrom have already been checked as TMFC
                    If TestO2N2CascOverlap() Then
                        PublicData.MsgBox(locCas.GetString("sO2N2OvLp"))
                        CascOn = False
                    End If
                End If


            ElseIf CascOn And LpNum = 16 And mo315Unit.NumTMFCs = 3 Then
                'first test that casc from has been set
                Dim Lp16Fr As Integer = mo315Unit.Loops(16).CascadeFrom
                Lp15From = mo315Unit.Loops(15).CascadeFrom

                'Note: Lp15 and Lp16 are not (temporarily) allowed to be cascaded from the same source.  
                If Lp16Fr <> Lp15From Then
                    'cascade from has not been checked yet
                    If Lp15From >= 0 Then
                        'lp16 cascaded to by lp15
                        PublicData.MsgBox(locCas.GetString("sO2N2Casc"))
                        CascOn = False
                    Else
                        'if lp15 is not being cascaded,
                        'verify that lp15 using sp
                        If mo315Unit.Loops(15).SetPoint <> 0 Then
                            PublicData.MsgBox(locCas.GetString("sO2N2OvLp"))
                            CascOn = False
                        End If
                    End If
                Else
                    'Lp16Fr = Lp15From   Lp15 is cascaded to Lp16
                    If TestO2N2CascOverlap() Then
                        PublicData.MsgBox(locCas.GetString("sO2N2OvLp"))
                        CascOn = False
                    End If
                End If
            End If

            If mo315Unit.Loops(LpNum).CascadeEnable <> CascOn Then
                mo315Unit.Loops(LpNum).CascadeEnable = CascOn
            End If

            ' CascEn feeds DrawTrace's line style. The Select Case updates the same controls that
            ' btnOn(Idx) and imageOn(Idx) refer to.
            CascEn(Idx) = CascOn
            Select Case Idx
                Case 0
                    If CascOn Then
                        btnOn1.IsChecked = True
                        imgOn1.Source = imgOn.Source
                    Else
                        btnOn1.IsChecked = False
                        imgOn1.Source = imgOff.Source
                    End If
                Case 1
                    If CascOn Then
                        btnOn2.IsChecked = True
                        imgOn2.Source = imgOn.Source
                    Else
                        btnOn2.IsChecked = False
                        imgOn2.Source = imgOff.Source
                    End If
                Case 2
                    If CascOn Then
                        btnOn3.IsChecked = True
                        imgOn3.Source = imgOn.Source
                    Else
                        btnOn3.IsChecked = False
                        imgOn3.Source = imgOff.Source
                    End If
                Case 3
                    If CascOn Then
                        btnOn4.IsChecked = True
                        imgOn4.Source = imgOn.Source
                    Else
                        btnOn4.IsChecked = False
                        imgOn4.Source = imgOff.Source
                    End If
                Case 4
                    If CascOn Then
                        btnOn5.IsChecked = True
                        imgOn5.Source = imgOn.Source
                    Else
                        btnOn5.IsChecked = False
                        imgOn5.Source = imgOff.Source
                    End If
            End Select

        End If

        DrawStaticGraph()

    End Sub

    ''' <summary>
    ''' Loop 15's and loop 16's setpoints come from PublicData.CalcCascadeSP on their own profiles,
    ''' with the setpoint limits of loops 20 and 21 passed respectively, at each of the 201
    ''' whole-percent outputs. For example, if one profile is positive from 0 to 10 and the other
    ''' from 5 upward, the test returns True at 5.
    ''' </summary>
    Private Function TestO2N2CascOverlap() As Boolean
        'Cycle through discrete output values from -100 to 100, and at each value,
        'test whether both cascaded loops would have a setpoint above 0.

        Dim SPL1 As Single = mo315Unit.Loops(20).SPLowLimit
        Dim SPH1 As Single = mo315Unit.Loops(20).SPHighLimit
        Dim SPL2 As Single = mo315Unit.Loops(21).SPLowLimit
        Dim SPH2 As Single = mo315Unit.Loops(21).SPHighLimit

        Dim Lp1SP1 As Single
        Dim Lp2SP2 As Single

        For IPtCtr As Integer = -100 To 100
            Lp1SP1 = PublicData.CalcCascadeSP(mo315Unit.Loops(15).CascadeProfile, CSng(IPtCtr), SPL1, SPH1)
            Lp2SP2 = PublicData.CalcCascadeSP(mo315Unit.Loops(16).CascadeProfile, CSng(IPtCtr), SPL2, SPH2)
            If Lp1SP1 > 0 And Lp2SP2 > 0 Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Checking the source button opens its menu, and mnuFrom_Closed unchecks the button, so the
    ''' two stay paired.
    ''' </summary>
    Private Sub btnCascFrom_Checked(sender As Object, e As RoutedEventArgs) Handles btnCascFrom.Checked
        mnuFrom.IsOpen = True
    End Sub

    Private Sub mnuFrom_Closed(sender As Object, e As RoutedEventArgs) Handles mnuFrom.Closed
        btnCascFrom.IsChecked = False
    End Sub

    ''' <summary>
    ''' Unchecking on close keeps each slot toggle checked only while its menu is open, which
    ''' ToMenu_Click relies on.
    ''' </summary>
    Private Sub mnuTo1_Closed(sender As Object, e As RoutedEventArgs) Handles mnuTo1.Closed
        btnCascTo1.IsChecked = False
    End Sub
    Private Sub mnuTo2_Closed(sender As Object, e As RoutedEventArgs) Handles mnuTo2.Closed
        btnCascTo2.IsChecked = False
    End Sub
    Private Sub mnuTo3_Closed(sender As Object, e As RoutedEventArgs) Handles mnuTo3.Closed
        btnCascTo3.IsChecked = False
    End Sub
    Private Sub mnuTo4_Closed(sender As Object, e As RoutedEventArgs) Handles mnuTo4.Closed
        btnCascTo4.IsChecked = False
    End Sub
    Private Sub mnuTo5_Closed(sender As Object, e As RoutedEventArgs) Handles mnuTo5.Closed
        btnCascTo5.IsChecked = False
    End Sub

    ''' <summary>
    ''' Opening a slot menu always starts at its first page, anchored to the slot's button.
    ''' </summary>
    Private Sub btnCascTo1_Checked(sender As Object, e As RoutedEventArgs) Handles btnCascTo1.Checked
        FillCascToMenu(0, 0)
        mnuTo1.PlacementTarget = btnCascTo1
        mnuTo1.IsOpen = True
    End Sub
    Private Sub btnCascTo2_Checked(sender As Object, e As RoutedEventArgs) Handles btnCascTo2.Checked
        FillCascToMenu(1, 0)
        mnuTo2.PlacementTarget = btnCascTo2
        mnuTo2.IsOpen = True
    End Sub
    Private Sub btnCascTo3_Checked(sender As Object, e As RoutedEventArgs) Handles btnCascTo3.Checked
        FillCascToMenu(2, 0)
        mnuTo3.PlacementTarget = btnCascTo3
        mnuTo3.IsOpen = True
    End Sub
    Private Sub btnCascTo4_Checked(sender As Object, e As RoutedEventArgs) Handles btnCascTo4.Checked
        FillCascToMenu(3, 0)
        mnuTo4.PlacementTarget = btnCascTo4
        mnuTo4.IsOpen = True
    End Sub
    Private Sub btnCascTo5_Checked(sender As Object, e As RoutedEventArgs) Handles btnCascTo5.Checked
        FillCascToMenu(4, 0)
        mnuTo5.PlacementTarget = btnCascTo5
        mnuTo5.IsOpen = True
    End Sub

    ''' <summary>
    ''' Tests with en-US number rules whether text parses as a Single, so a dot is the decimal
    ''' separator. The Boolean is returned as Object and used late-bound by the callers in If and
    ''' And tests; empty text gives False.
    ''' </summary>
    Private Function IsNumericUS(InpStr As String) As Object
        Dim ciUS As New CultureInfo("en-us")
        Dim outsingle As Single

        Return Single.TryParse(InpStr, Globalization.NumberStyles.Float, ciUS, outsingle)

    End Function

    ''' <summary>
    ''' Rebuilds the grid rows from moCascPts. Each key becomes a row with its output to one decimal
    ''' and the five slot setpoints, inserted so rows ascend by output whatever order the dictionary
    ''' yields. It then re-reads the slot details and redraws, so a call that changes points ends
    ''' with the table and graph matching.
    ''' </summary>
    Private Sub CreateTable()
        Dim iCtr As Integer = 0
        Dim ciUS As New CultureInfo("en-us")

        ocParams.Clear()

        ' Rows are built only when there is a source and at least one point; otherwise only the
        ' blank row is shown.
        If Not (FromLpNum < 0 Or moCascPts.Count < 1) Then

            For Each keyy As Single In moCascPts.Keys
                Dim OutPct As Single = keyy
                Dim NewRow As New UltCascParameters
                Dim VarArray As String() = moCascPts.Item(OutPct)

                ' The displayed text uses the current culture and is read back with CSng, which
                ' uses the same culture.
                NewRow.Operation = OutPct.ToString("F1")
                NewRow.StepParameter1 = VarArray(0)
                NewRow.StepParameter2 = VarArray(1)
                NewRow.StepParameter3 = VarArray(2)
                NewRow.StepParameter4 = VarArray(3)
                NewRow.StepParameter5 = VarArray(4)
                NewRow.StepText = "X"

                ' Insertion example: keys 50, 10 and 80 give [50], then 10 goes before 50, then 80
                ' is appended after 50, giving 10, 50, 80.
                If ocParams.Count = 0 Then
                    ocParams.Add(NewRow)
                Else
                    If CSng(ocParams(ocParams.Count - 1).Operation) < OutPct Then
                        ocParams.Add(NewRow)
                    Else
                        For i As Integer = 0 To ocParams.Count - 1
                            If CSng(ocParams(i).Operation) > OutPct Then
                                ocParams.Insert(i, NewRow)
                                Exit For
                            End If
                        Next i
                    End If
                End If
            Next

            dgvUlt.IsEnabled = True
        End If

        'Add empty row
        If ocParams.Count < 10 Then
            Dim EmptyRow As New UltCascParameters
            EmptyRow.StepID = iCtr + 1

            EmptyRow.Operation = ""
            EmptyRow.StepParameter1 = ""
            EmptyRow.StepParameter2 = ""
            EmptyRow.StepParameter3 = ""
            EmptyRow.StepParameter4 = ""
            EmptyRow.StepParameter5 = ""

            EmptyRow.StepText = ""

            ocParams.Add(EmptyRow)
        End If

        dgvUlt.ItemsSource = lcvParams
        dgvUlt.CanUserAddRows = False

        ' GetCascadeInfo must run before DrawStaticGraph so the per-slot drawing arrays match the
        ' current slot assignment.
        GetCascadeInfo()
        DrawStaticGraph()

    End Sub

    Private Sub dgvUlt_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgvUlt.CellEditEnding
        'This Sub is fired when the dgvUlt Cell is committed.
        'Two other procedures, EnterOP and EnterSP1..5 control how the users edits cells in
        'dgvUlt.  Both involve the use of WinNum.  After WinNum.ShowDialog these procedures issue
        'a dgvUlt.CommitEdit, which causes the dgvCell value to be sent, and 
        'this procedure (dgvUlt_CellEditEnding) to be fired.  Therefore the data in 
        'the cell gets validated.

        If dgvUlt.SelectionUnit = DataGridSelectionUnit.Cell Then
            ' Only cell-mode edits are validated; in full-row mode a selection means deletion,
            ' handled by SelectedCellsChanged. The column header text tells ValidateRow which
            ' column was edited.
            ValidateRow(e.Row, e.Column.Header) 'look for invalid data
        End If

    End Sub

    ''' <summary>
    ''' Folds an edited row back into the loops. The row is merged with the row of the same output
    ''' or inserted in order. Every numeric row is then turned into one profile string per slot,
    ''' each string is written to its assigned target with CascadeFrom set to the source, and the
    ''' table is rebuilt from the loops.
    ''' </summary>
    Private Sub ValidateRow(Row As DataGridRow, Col As String)
        Dim ciUS As New CultureInfo("en-us")
        Dim NewRow As UltCascParameters
        Dim NewOP As Single
        Dim ItemAdded As Boolean = True

        Dim NewCascProf(4) As String

        'add row to table if complete
        NewRow = CType(Row.Item, UltCascParameters)
        ' A row counts once its output parses and it holds a setpoint, or the edit was to a
        ' setpoint column. Typing 30 into the blank row's output column alone saves nothing, since
        ' every setpoint is blank and the output column was edited; filling SP1 afterwards saves
        ' the point.
        If IsNumericUS(NewRow.Operation) And (NewRow.StepParameter1 <> "" Or NewRow.StepParameter2 <> "" Or NewRow.StepParameter3 <> "" _
                                       Or NewRow.StepParameter4 <> "" Or NewRow.StepParameter5 <> "" Or Col <> locCas.GetString("sOutPct")) Then
            'remove last empty row
            'since entry has been added
            If ocParams(ocParams.Count - 1) Is NewRow OrElse Not IsNumericUS(ocParams(ocParams.Count - 1).Operation) Then
                ocParams.RemoveAt(ocParams.Count - 1)
            End If

            'set new item, if current OP =
            NewOP = CSng(NewRow.Operation)
            ' A row with the same output takes over the edited setpoints, blanks included. Editing
            ' a row already in the list finds that row itself here and leaves it in place.
            For i As Integer = 0 To ocParams.Count - 1
                If IsNumeric(ocParams(i).Operation) Then
                    If NewOP = CSng(ocParams(i).Operation) Then
                        ItemAdded = False
                        ocParams(i).StepParameter1 = NewRow.StepParameter1
                        ocParams(i).StepParameter2 = NewRow.StepParameter2
                        ocParams(i).StepParameter3 = NewRow.StepParameter3
                        ocParams(i).StepParameter4 = NewRow.StepParameter4
                        ocParams(i).StepParameter5 = NewRow.StepParameter5
                        Exit For

                    End If
                End If
            Next i
            ' Otherwise the row is inserted before the first row with a larger output. It is
            ' appended instead when a non-numeric row comes first or no larger output exists.
            If ItemAdded Then
                ItemAdded = False
                If ocParams.Count = 0 Then
                    ocParams.Add(NewRow)
                    ItemAdded = True
                Else
                    For i As Integer = 0 To ocParams.Count - 1
                        If Not IsNumericUS(ocParams(i).Operation) Then
                            ocParams.Add(NewRow)
                            ItemAdded = True
                            Exit For
                        ElseIf CSng(ocParams(i).Operation) > NewOP Then
                            ocParams.Insert(i, NewRow)
                            ItemAdded = True
                            Exit For
                        End If

                    Next i
                End If

                If ItemAdded = False Then
                    ocParams.Add(NewRow)
                End If
            End If


            'Verify that Source is SP?  Should be, since only SP? columns are enterable.
            For i As Integer = 0 To 4
                NewCascProf(i) = ""
            Next i

            ' Rows 10 with SP1 "4" and 50 with SP1 "6" and SP2 "30" give slot 0 "10.0|4;50.0|6;"
            ' and slot 1 "50.0|30;". A row with every setpoint blank adds nothing, so it
            ' disappears when the table is rebuilt from the profiles.
            For Each Idx As UltCascParameters In ocParams
                If IsNumericUS(Idx.Operation) Then
                    'Profile strings use the SP to ID the loop cascaded to, and the OP = output percent
                    Dim sOutput As String = CSng(Idx.Operation).ToString("F1", ciUS)
                    If Idx.StepParameter1 <> "" Then
                        NewCascProf(0) &= sOutput & "|" & Idx.StepParameter1 & ";"
                    End If
                    If Idx.StepParameter2 <> "" Then
                        NewCascProf(1) &= sOutput & "|" & Idx.StepParameter2 & ";"
                    End If
                    If Idx.StepParameter3 <> "" Then
                        NewCascProf(2) &= sOutput & "|" & Idx.StepParameter3 & ";"
                    End If
                    If Idx.StepParameter4 <> "" Then
                        NewCascProf(3) &= sOutput & "|" & Idx.StepParameter4 & ";"
                    End If
                    If Idx.StepParameter5 <> "" Then
                        NewCascProf(4) &= sOutput & "|" & Idx.StepParameter5 & ";"
                    End If

                End If
            Next

            ' Each assigned slot gets its string, even an empty one, which clears that loop's
            ' profile.
            If FromLpNum >= 0 And FromLpNum <= 131 Then
                For Idx As Integer = 0 To 4
                    If ToLoopNum(Idx) >= 0 And ToLoopNum(Idx) < 32 Then
                        mo315Unit.Loops(ToLoopNum(Idx)).CascadeProfile = NewCascProf(Idx)
                        mo315Unit.Loops(ToLoopNum(Idx)).CascadeFrom = FromLpNum
                    End If
                Next Idx
            End If

            ' Re-parsing the stored profiles instead of keeping the edited rows makes the grid
            ' show what the loops now hold.
            RefreshCascPts(FromLpNum)
            CreateTable()

        End If

    End Sub

    ''' <summary>
    ''' The row index is the pointer's height below the header divided by the row height, floored.
    ''' With a 30-pixel header and 40-pixel rows, y 115 gives 2 and y 10 gives -1. A hit on rows 0
    ''' to 9 switches to full-row selection so SelectedCellsChanged offers deletion; anything else
    ''' returns to cell mode.
    ''' </summary>
    Private Sub SelectRow(sender As Object, e As MouseButtonEventArgs)
        'Capture "preview" rather than normal click so row is selected before dgv.selectedcellschanged procedure is
        'fired.
        '5/5/21:  Note that this procedure should be activated when only a row is selected.

        Dim pt As Point = e.GetPosition(dgvUlt)
        Dim iSelRow As Integer = CInt(Int((pt.Y - dgvUlt.ColumnHeaderHeight) / dgvUlt.RowHeight))

        If iSelRow >= 0 And iSelRow < 10 Then
            miSelRow = iSelRow
            dgvUlt.SelectionUnit = DataGridSelectionUnit.FullRow
        Else
            miSelRow = -1
            dgvUlt.SelectionUnit = DataGridSelectionUnit.Cell
            DelFlag = False
        End If

    End Sub


    ''' <summary>
    ''' Gives the output action that fixes the graph's horizontal range. It is direct with no
    ''' source, the primary DO loop's action for the DO group, two-channel direct for pH and Redox,
    ''' direct for CO2, and otherwise the source loop's own action. If no primary DO loop is found
    ''' the function returns the enum's default value.
    ''' </summary>
    Private Function GetFromLpAction() As clsBF315Loop.Action

        If FromLpNum < 0 Then
            GetFromLpAction = clsBF315Loop.Action.AC_DIRECT

        ElseIf FromLpNum = clsBF315Unit.DOCasc Then
            For Lp = 2 To 5
                Dim LpTyp As clsBF315Loop.LpType = mo315Unit.Loops(Lp).LoopType
                If (LpTyp = clsBF315Loop.LpType.LT_DGDO _
                    Or LpTyp = clsBF315Loop.LpType.LT_DO _
                    Or LpTyp = clsBF315Loop.LpType.LT_SSDO) _
                    And mo315Unit.Loops(Lp).Primary Then
                    GetFromLpAction = mo315Unit.Loops(Lp).OutputAction
                    Exit For
                End If
            Next
        ElseIf FromLpNum = clsBF315Unit.PHCasc Or _
            FromLpNum = clsBF315Unit.RDCasc Then
            GetFromLpAction = clsBF315Loop.Action.AC_2CH_DIRECT

        ElseIf FromLpNum = clsBF315Unit.C2Casc Then
            GetFromLpAction = clsBF315Loop.Action.AC_DIRECT

        Else
            GetFromLpAction = mo315Unit.Loops(FromLpNum).OutputAction
        End If

    End Function

    ''' <summary>
    ''' Sets OutStart and OutEnd from that action: direct gives 0 to 100, reverse -100 to 0,
    ''' anything else -100 to 100. It copies up to five targets' drawing data in ascending loop
    ''' order, the order RefreshCascadeTo uses, so graph slot i matches target button i. Only LpTo
    ''' is cleared first; the other arrays keep old values for unused slots, which DrawStaticGraph
    ''' skips.
    ''' </summary>
    Private Sub GetCascadeInfo()

        'Get From Loop
        Dim FromAct As clsBF315Loop.Action = GetFromLpAction()
        If FromAct = clsBF315Loop.Action.AC_DIRECT Or _
            FromAct = clsBF315Loop.Action.AC_DIRECT_W_EN Then
            OutStart = 0
            OutEnd = 100
        ElseIf FromAct = clsBF315Loop.Action.AC_REVERSE Then
            OutStart = -100
            OutEnd = 0
        Else
            OutStart = -100
            OutEnd = 100
        End If
        '
        'Get AssignedTo Loops
        Dim ToAssigned As Integer = 0
        Dim iCtr As Integer

        For iCtr = 0 To 4
            LpTo(iCtr) = ""
        Next iCtr

        iCtr = 0
        ' Do...Loop While tests at the end, so loop 0 is always checked. With no source nothing is
        ' copied and the graph has no axes or traces.
        Do
            If FromLpNum >= 0 AndAlso mo315Unit.Loops(iCtr).CascadeFrom = FromLpNum Then
                LpTo(ToAssigned) = mo315Unit.Loops(iCtr).LpName
                Units(ToAssigned) = mo315Unit.Loops(iCtr).Units
                SPMin(ToAssigned) = mo315Unit.Loops(iCtr).SPLowLimit
                SPMax(ToAssigned) = mo315Unit.Loops(iCtr).SPHighLimit
                ProfStr(ToAssigned) = mo315Unit.Loops(iCtr).CascadeProfile
                NumDec(ToAssigned) = mo315Unit.Loops(iCtr).DecimalPlaces
                CascEn(ToAssigned) = mo315Unit.Loops(iCtr).CascadeEnable
                ToAssigned = ToAssigned + 1
            End If
            iCtr += 1
        Loop While iCtr < 32 And ToAssigned < 5

    End Sub

    ''' <summary>
    ''' Draws only while the control is visible. It rebuilds pnlTrend with one 40-pixel axis strip
    ''' per target ahead of pnlGraph, narrows rectGraph to match and forces a layout pass. It then
    ''' renders grid lines, vertical axes, output labels and traces into DVStatic, replacing the
    ''' previous drawing.
    ''' </summary>
    Private Sub DrawStaticGraph()

        Dim CascNum As Integer = 0
        Dim GIdx As Integer
        Dim DrawHeight As Single
        Dim dc As DrawingContext
        'Generate static graph
        If Visibility = Windows.Visibility.Visible Then

            For Idx As Integer = 0 To 4
                If LpTo(Idx) <> "" Then CascNum += 1
            Next Idx

            pnlTrend.BeginInit()

            rectTAxis.Height = 20
            VAxisW = 40
            VAxisFont = 12

            'Add rectangles to pnlTrend for the vertical axes
            DrawHeight = CSng(pnlTrend.ActualWidth)
            ' Clearing removes the previous axis strips; pnlGraph is added back first, so the
            ' strips inserted from index 0 upward come before it.
            pnlTrend.Children.Clear()

            'Insert rectAxis at beginning of Trend panel.  pnlGraph is already (previously) inserted.

            pnlTrend.Children.Add(pnlGraph)
            ' A 600-pixel-wide panel with three targets leaves 600 - 3 * 40 = 480 pixels for
            ' rectGraph.
            rectGraph.Width = CDbl(DrawHeight - CascNum * VAxisW)
            rectGraph.Height = pnlTrend.ActualHeight - rectTAxis.ActualHeight - rectHeader.ActualHeight
            GIdx = 0
            For Idx As Integer = 0 To CascNum - 1
                rectAxis(Idx) = New Rectangle
                rectAxis(Idx).Width = CDbl(VAxisW)
                rectAxis(Idx).Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 255, 255, 255))
                pnlTrend.Children.Insert(GIdx, rectAxis(Idx))
                GIdx += 1
            Next Idx

            pnlTrend.EndInit()
            pnlTrend.InvalidateArrange()
            ' UpdateLayout must run before drawing, because every Draw method reads the on-screen
            ' positions of rectGraph and rectAxis through PointToScreen.
            pnlTrend.UpdateLayout()

            ' RenderOpen discards DVStatic's previous content, and the new drawing only takes
            ' effect once the context is closed.
            dc = DVStatic.RenderOpen()

            DrawGridLines(dc)

            ' GetCascadeInfo packs targets into slots 0 to CascNum - 1, so the slot index passed
            ' here also indexes the rectAxis strips created above.
            GIdx = 0
            For Idx As Integer = 0 To 4
                If LpTo(Idx) <> "" Then
                    DrawVerticalAxis(dc, GIdx, Idx)
                    GIdx += 1
                End If
            Next Idx

            DrawOutputAxis(dc)

            For Idx As Integer = 0 To 4
                If LpTo(Idx) <> "" Then
                    DrawTrace(dc, Idx)
                End If
            Next Idx

            dc.Close()
        End If

    End Sub

    ''' <summary>
    ''' Draws a 5 by 5 dashed grid over rectGraph: six horizontal and six vertical lines, borders
    ''' included. Positions are taken in screen coordinates and converted to this control's
    ''' coordinates, the space DVStatic is drawn in.
    ''' </summary>
    Private Sub DrawGridLines(dc As DrawingContext)

        Dim gridPen As Pen = New Pen(Brushes.LightGray, 1)
        gridPen.DashStyle = DashStyles.Dash
        Dim StartPt As Point
        Dim EndPt As Point
        Dim UpLeft As Point = rectGraph.PointToScreen(New Point(0, 0))
        Dim LowRight As Point = rectGraph.PointToScreen(New Point(rectGraph.ActualWidth, rectGraph.ActualHeight))

        Dim HDiv As Single = CSng((LowRight.Y - UpLeft.Y) / 5)
        Dim VDiv As Single = CSng((LowRight.X - UpLeft.X) / 5)
        ' A half-pixel guideline snaps the one-pixel lines to device pixels so they do not blur
        ' across two pixels.
        Dim LinOfst As Single = 0.5
        Dim Guidelines As GuidelineSet = New GuidelineSet
        Guidelines.GuidelinesX.Add(LinOfst)
        Guidelines.GuidelinesY.Add(LinOfst)
        dc.PushGuidelineSet(Guidelines)

        ' With a 250-pixel-high graph HDiv is 50, so the lines fall 0, 50, 100, 150, 200 and 250
        ' pixels down.
        For i As Integer = 0 To 5
            StartPt.X = UpLeft.X
            StartPt.Y = UpLeft.Y + HDiv * i
            EndPt.X = LowRight.X
            EndPt.Y = StartPt.Y

            'convert TrendGraph.screen coordinate values to graph.drawing coordinate values
            StartPt = Me.PointFromScreen(StartPt)
            EndPt = Me.PointFromScreen(EndPt)

            'draw the line
            dc.DrawLine(gridPen, StartPt, EndPt)

        Next

        For i As Integer = 0 To 5
            StartPt.Y = UpLeft.Y
            StartPt.X = UpLeft.X + VDiv * i
            EndPt.Y = LowRight.Y
            EndPt.X = StartPt.X

            'convert TrendGraph screen coordinate values to drawing coordinate values
            StartPt = Me.PointFromScreen(StartPt)
            EndPt = Me.PointFromScreen(EndPt)

            'draw the lines
            dc.DrawLine(gridPen, StartPt, EndPt)

        Next

        dc.Pop()

    End Sub

    Private Sub DrawVerticalAxis(dc As DrawingContext, Pos As Integer, GIdx As Integer)

        Dim VAxisPen As Pen = New Pen(New SolidColorBrush(mcSelectableColors(GIdx)), 1)
        Dim StartPt As Point
        Dim EndPt As Point
        Dim TextStartPt As Point

        Dim UpLeft As Point = rectGraph.PointToScreen(New Point(0, 0))
        Dim LowRight As Point = rectGraph.PointToScreen(New Point(0, rectGraph.ActualHeight))
        Dim rectOrigin As Point = rectAxis(GIdx).PointToScreen(New Point(0, 0))

        Dim VAxisLft As Single = CSng(rectOrigin.X)
        Dim HBot As Single = CSng((LowRight.Y - UpLeft.Y) / 5)

        'draw vertical axis line
        StartPt.X = CDbl(VAxisLft + VAxisW - 5)
        EndPt.X = CDbl(VAxisLft + VAxisW - 5)
        StartPt.Y = UpLeft.Y
        EndPt.Y = LowRight.Y

        Dim strVal As String
        Dim FmtText As FormattedText

        Dim LinOfst As Single = 0.5
        Dim Guidelines As GuidelineSet = New GuidelineSet
        Guidelines.GuidelinesX.Add(LinOfst)
        Guidelines.GuidelinesY.Add(LinOfst)
        dc.PushGuidelineSet(Guidelines)

        StartPt = Me.PointFromScreen(StartPt)
        EndPt = Me.PointFromScreen(EndPt)

        'draw vertical axis
        dc.DrawLine(VAxisPen, StartPt, EndPt)

        'Display tick marks and values for vertical axes
        For i As Integer = 0 To 5

            'specify start and end points
            StartPt.X = CDbl(VAxisLft + VAxisW - 10)
            EndPt.X = CDbl(VAxisLft + VAxisW - 5)
            StartPt.Y = UpLeft.Y + i * HBot
            EndPt.Y = StartPt.Y
            TextStartPt.X = rectOrigin.X + 2
            TextStartPt.Y = StartPt.Y - 6

            'Convert points from screen to drawing coordinate points
            StartPt = Me.PointFromScreen(StartPt)
            EndPt = Me.PointFromScreen(EndPt)

            'draw marker tick
            dc.DrawLine(VAxisPen, StartPt, EndPt)

            ' Ticks are labeled from the top down as SPMin + (SPMax - SPMin) / 5 * (5 - i). With
            ' limits 0 and 50 and one decimal, i = 0 gives "50.0", i = 2 gives "30.0" and i = 5
            ' gives "0.0".
            strVal = (SPMin(GIdx) + (SPMax(GIdx) - SPMin(GIdx)) / 5 * (5 - i)).ToString _
                                ("F" & CStr(NumDec(GIdx)))
            FmtText = New FormattedText _
                (strVal, _
                 CultureInfo.CurrentUICulture, _
                 FlowDirection.LeftToRight, _
                 New Typeface("Arial"), _
                 VAxisFont, _
                  New SolidColorBrush(mcSelectableColors(GIdx)))

            dc.DrawText(FmtText, Me.PointFromScreen(TextStartPt))

        Next

        'Now add vertical axis labels above the axis
        TextStartPt.Y = UpLeft.Y - 34
        strVal = LpTo(GIdx)

        FmtText = New FormattedText _
            (strVal, _
             CultureInfo.CurrentUICulture, _
             FlowDirection.LeftToRight, _
             New Typeface("Arial"), _
             VAxisFont, _
             New SolidColorBrush(mcSelectableColors(GIdx)))

        dc.DrawText(FmtText, Me.PointFromScreen(TextStartPt))

        'Now add unit label
        TextStartPt.Y = UpLeft.Y - 22
        strVal = Units(GIdx)

        FmtText = New FormattedText _
            (strVal, _
             CultureInfo.CurrentUICulture, _
             FlowDirection.LeftToRight, _
             New Typeface("Arial"), _
             VAxisFont, _
             New SolidColorBrush(mcSelectableColors(GIdx)))

        dc.DrawText(FmtText, Me.PointFromScreen(TextStartPt))

        dc.Pop()

    End Sub

    ''' <summary>
    ''' Writes the horizontal-axis title and six values under rectGraph: OutStart, OutEnd and the
    ''' four fifths between. With -100 and 100 the labels read -100.0, -60.0, -20.0, 20.0, 60.0 and
    ''' 100.0. The end label is shifted 32 pixels left so it stays under the graph.
    ''' </summary>
    Private Sub DrawOutputAxis(dc As DrawingContext)

        'Labels along the bottom of the graph for the output percent axis

        Dim LowRight As Point = rectGraph.PointToScreen(New Point(0, rectGraph.ActualHeight))
        Dim LowMid As Point = rectGraph.PointToScreen(New Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
        Dim TextPt As Point
        Dim VStep As Single = CSng((LowMid.X - LowRight.X) / 5)
        Dim DgtToUsed As Single = 12
        Dim FmtText As FormattedText = New FormattedText(locCas.GetString("sOutPct"), _
                                                         CultureInfo.CurrentUICulture, _
                                                         FlowDirection.LeftToRight, _
                                                         New Typeface("Arial"), _
                                                         DgtToUsed, _
                                                         New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        TextPt.X = LowRight.X + rectGraph.ActualWidth / 2 - 10
        TextPt.Y = LowRight.Y + 15
        dc.DrawText(FmtText, Me.PointFromScreen(TextPt))

        ' The ##0.0 format gives one decimal and at least one integer digit, so 0 becomes "0.0".
        Dim strVal As String = Format(OutStart, "##0.0")

        FmtText = New FormattedText(strVal, _
                                    CultureInfo.CurrentUICulture, _
                                    FlowDirection.LeftToRight, _
                                    New Typeface("Arial"), _
                                    DgtToUsed, _
                                    New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        TextPt.X = LowRight.X - 10
        TextPt.Y = LowRight.Y + 5
        dc.DrawText(FmtText, Me.PointFromScreen(TextPt))

        strVal = Format(OutEnd, "##0.0")
        FmtText = New FormattedText(strVal, _
                                    CultureInfo.CurrentUICulture, _
                                    FlowDirection.LeftToRight, _
                                    New Typeface("Arial"), _
                                    DgtToUsed, _
                                    New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        TextPt.X = LowMid.X - 32
        TextPt.Y = LowMid.Y + 5
        dc.DrawText(FmtText, Me.PointFromScreen(TextPt))


        strVal = Format(OutStart + (OutEnd - OutStart) / 5, "##0.0")
        FmtText = New FormattedText(strVal, _
                                    CultureInfo.CurrentUICulture, _
                                    FlowDirection.LeftToRight, _
                                    New Typeface("Arial"), _
                                    DgtToUsed, _
                                    New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        TextPt.X = LowRight.X + VStep * 1 - 10
        TextPt.Y = LowRight.Y + 5
        dc.DrawText(FmtText, Me.PointFromScreen(TextPt))

        strVal = Format(OutStart + (OutEnd - OutStart) * 2 / 5, "##0.0")
        FmtText = New FormattedText(strVal, _
                                    CultureInfo.CurrentUICulture, _
                                    FlowDirection.LeftToRight, _
                                    New Typeface("Arial"), _
                                    DgtToUsed, _
                                    New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        TextPt.X = LowRight.X + VStep * 2 - 10
        TextPt.Y = LowRight.Y + 5
        dc.DrawText(FmtText, Me.PointFromScreen(TextPt))

        strVal = Format(OutStart + (OutEnd - OutStart) * 3 / 5, "##0.0")
        FmtText = New FormattedText(strVal, _
                                    CultureInfo.CurrentUICulture, _
                                    FlowDirection.LeftToRight, _
                                    New Typeface("Arial"), _
                                    DgtToUsed, _
                                    New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        TextPt.X = LowRight.X + VStep * 3 - 10
        TextPt.Y = LowRight.Y + 5
        dc.DrawText(FmtText, Me.PointFromScreen(TextPt))

        strVal = Format(OutStart + (OutEnd - OutStart) * 4 / 5, "##0.0")
        FmtText = New FormattedText(strVal, _
                                    CultureInfo.CurrentUICulture, _
                                    FlowDirection.LeftToRight, _
                                    New Typeface("Arial"), _
                                    DgtToUsed, _
                                    New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        TextPt.X = LowRight.X + VStep * 4 - 10
        TextPt.Y = LowRight.Y + 5
        dc.DrawText(FmtText, Me.PointFromScreen(TextPt))

    End Sub

    ''' <summary>
    ''' Plots one target's setpoint curve across rectGraph as 100 straight segments. Each step
    ''' samples the output at OutStart + (OutEnd - OutStart) * i / 100, gets the setpoint from
    ''' PublicData.CalcCascadeSP, scales it between the slot's setpoint limits and flips it so
    ''' higher values sit higher. The line is solid when that target's cascade is enabled and dashed
    ''' otherwise.
    ''' </summary>
    Private Sub DrawTrace(dc As DrawingContext, GIdx As Integer)

        Dim VAxisPen As Pen = New Pen(New SolidColorBrush(mcSelectableColors(GIdx)), 1)
        Dim StartPoint As Point
        Dim EndPoint As Point
        Dim DrawStart As Point
        Dim DrawEnd As Point
        Dim RectUpLeft As Point
        Dim Width As Single
        Dim Height As Single
        Dim mMax As Single
        Dim mMin As Single
        Dim OutputPct As Single
        Dim SPVal As Single

        'Set pen for trace line
        If CascEn(GIdx) Then
            VAxisPen.DashStyle = DashStyles.Solid
        Else
            VAxisPen.DashStyle = DashStyles.Dash
        End If


        'Get drawing area coordinates
        RectUpLeft = rectGraph.PointToScreen(New Point(0, 0))
        Width = CSng(rectGraph.ActualWidth)
        Height = CSng(rectGraph.ActualHeight)

        mMax = SPMax(GIdx)  'max val on vaxis
        mMin = SPMin(GIdx)  'min val on vaxis

        'Starting point of trace
        StartPoint.X = CDbl(0)
        StartPoint.Y = CDbl(Height - (Height * ((PublicData.CalcCascadeSP(ProfStr(GIdx), OutStart, mMin, mMax) - mMin) / _
                                               (mMax - mMin))))

        For i As Integer = 1 To 100
            OutputPct = OutStart + ((OutEnd - OutStart) * CSng(i) / 100)
            EndPoint.X = CDbl(Width * CSng(i) / 100)
            SPVal = PublicData.CalcCascadeSP(ProfStr(GIdx), OutputPct, mMin, mMax)
            ' With limits 0 and 50, setpoint 25 and a 200-pixel-high graph, the scaled value is
            ' 0.5 and y is 200 - 100 = 100.
            SPVal = (SPVal - mMin) / (mMax - mMin)
            EndPoint.Y = CDbl(Height - (Height * SPVal))

            'Get Screen coordinates of graph lines
            DrawStart = Me.PointFromScreen(RectUpLeft + StartPoint)
            DrawEnd = Me.PointFromScreen(RectUpLeft + EndPoint)

            'draw line
            dc.DrawLine(VAxisPen, DrawStart, DrawEnd)

            ' Each segment starts where the previous one ended, so the curve is continuous.
            StartPoint.X = EndPoint.X
            StartPoint.Y = EndPoint.Y

        Next


    End Sub

    ''' <summary>
    ''' In full-row mode a selection change means SelectRow picked a row. After confirmation, each
    ''' slot's profile is rebuilt from every numeric row except miSelRow and written to the assigned
    ''' targets, then points and table are rebuilt. CascadeFrom is left unchanged, so a target keeps
    ''' its link even if its profile becomes empty; whatever the answer, the grid returns to cell
    ''' mode.
    ''' </summary>
    Private Sub dgvUlt_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles dgvUlt.SelectedCellsChanged

        If DelFlag Then
            Keyboard.ClearFocus()
            Exit Sub
        End If

        'Apply changes:  CommitEdit
        If dgvUlt.SelectionUnit = DataGridSelectionUnit.FullRow Then

            Dim ciUS As New CultureInfo("en-us")
            Dim EmptyArray(4) As String
            Dim MB = New WinPopupMsg() With {
                .Header = locCas.GetString("R320"),
                .Message = locCas.GetString("sCfmDel"),
                .OKButton = True,
                .CanButton = True
            }

            Dim pt As Point = (sender.PointToScreen(New Point(0, 10)))

            MB.Left = pt.X
            MB.Top = pt.Y
            MB.ShowDialog()

            If MB.Result = MessageBoxResult.OK Then
                ' DelFlag is raised before CreateTable clears and refills ocParams, because that
                ' rebuild changes the selection and re-enters this handler.
                DelFlag = True


                If miSelRow >= 0 And miSelRow < 10 Then

                    'Row must be removed and table rebuilt
                    For Lp = 0 To 4
                        EmptyArray(Lp) = ""
                    Next

                    ' Row index i equals the grid row number because the grid shows ocParams in
                    ' order, which is what makes miSelRow usable here.
                    For i As Integer = 0 To ocParams.Count - 1
                        If IsNumericUS(ocParams(i).Operation) AndAlso miSelRow <> i Then
                            'Profile strings use the SP to ID the loop cascaded to, and the OP = output percent
                            Dim sOutput As String = CSng(ocParams(i).Operation).ToString("F1", ciUS)
                            If ocParams(i).StepParameter1 <> "" Then
                                EmptyArray(0) &= sOutput & "|" & ocParams(i).StepParameter1 & ";"
                            End If
                            If ocParams(i).StepParameter2 <> "" Then
                                EmptyArray(1) &= sOutput & "|" & ocParams(i).StepParameter2 & ";"
                            End If
                            If ocParams(i).StepParameter3 <> "" Then
                                EmptyArray(2) &= sOutput & "|" & ocParams(i).StepParameter3 & ";"
                            End If
                            If ocParams(i).StepParameter4 <> "" Then
                                EmptyArray(3) &= sOutput & "|" & ocParams(i).StepParameter4 & ";"
                            End If
                            If ocParams(i).StepParameter5 <> "" Then
                                EmptyArray(4) &= sOutput & "|" & ocParams(i).StepParameter5 & ";"
                            End If

                        End If
                    Next

                    ' Profiles are written only for a source that is a loop index 0 to 31 or a
                    ' value from 128 to 131.
                    If FromLpNum >= 0 And FromLpNum < 32 Or _
                        FromLpNum >= 128 And FromLpNum <= 131 Then
                        For i As Integer = 0 To 4
                            If ToLoopNum(i) >= 0 And ToLoopNum(i) < 32 Then
                                mo315Unit.Loops(ToLoopNum(i)).CascadeProfile = EmptyArray(i)
                            End If

                        Next i
                    End If

                    RefreshCascPts(FromLpNum)
                    CreateTable()

                End If

            End If

            'check to see if entry has been made to current row
            dgvUlt.SelectionUnit = DataGridSelectionUnit.Cell
            ' Returning to cell mode and clearing DelFlag ends the deletion guard and readies the
            ' grid for normal edits.
            Keyboard.ClearFocus()
            miSelRow = -1
            DelFlag = False

        End If

    End Sub

    ''' <summary>
    ''' Clicking the graph opens WinPreview for the current source, placed near the control's
    ''' top-left corner.
    ''' </summary>
    Private Sub rectGraph_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles rectGraph.MouseDown

        If FromLpNum >= 0 Then
            Dim LpNum = New WinPreview(mo315Unit, FromLpNum, False)
            Dim pt As Point = Me.PointToScreen(New Point(32, 10))
            LpNum.Left = pt.X
            LpNum.Top = pt.Y
            LpNum.ShowDialog()
        End If

    End Sub
    ''' <summary>
    ''' Stopping the timer means a refresh only runs while the control is loaded; the next Loaded
    ''' requests the data again and restarts it.
    ''' </summary>
    Private Sub UCUltCasc_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Tmr1.Stop()
    End Sub


End Class
