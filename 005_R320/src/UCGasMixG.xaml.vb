' Drives a WPF panel with five gas rows (Gas, Air, O2, N2, CO2) for one analyzer unit, mapping
' them to loops 13–17 normally or 18–22 in overlay mode. On Loaded it sets captions, sizes the
' grid rows, draws divider lines into an extra DrawingVisual, asks the unit for unit and loop
' configuration, and starts a dispatcher timer. The timer first ticks every 0.1 s and, on the
' first ticks only, waits while either configuration request flag is still set. Once a tick gets
' through, it rebuilds the row layout, refreshes the values, slows to 1 s and keeps RequestStatus
' raised. Row widgets are shown or hidden by name, so XAML element names must follow the
' prefix/row/suffix pattern used in SetRowVisibility.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Resources
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class GasMixPanel
    Inherits UserControl

    ''' <summary>
    ''' Unit whose Loops, NumTMFCs and request flags feed every method here; it is set once in the
    ''' constructor.
    ''' </summary>
    Private _analyzerUnit As clsBF315Unit
    Private _resourceStrings As ResourceManager
    ''' <summary>
    ''' Overlay mode: rows use loops 18–22, grid row heights stay as defined in XAML, and the
    ''' dividers use the five-row spacing.
    ''' </summary>
    Private mbOvly As Boolean
    ''' <summary>
    ''' Runs on the control's dispatcher, so the tick handler can touch UI elements directly; its
    ''' interval starts at 0.1 s and becomes 1 s after the first tick that runs.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer
    Private TmrCallback As EventHandler
    ''' <summary>
    ''' True from Loaded until the first tick that gets past the configuration check; while true,
    ''' ticks return early if RequestLoopCfg or RequestUnitCfg is still set.
    ''' </summary>
    Private mbTmrStart As Boolean = False
    ''' <summary>
    ''' Extra visual holding the divider lines; it is reported to WPF through the
    ''' VisualChildrenCount and GetVisualChild overrides below.
    ''' </summary>
    Private DVDividers As DrawingVisual

    Public Sub New(unit As clsBF315Unit, Optional Ovly As Boolean = False)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _analyzerUnit = unit
        mbOvly = Ovly
        ' Captions come from the "R320.GMRes" resources in MainWindow's assembly; GetString picks
        ' the entry for the current UI culture.
        _resourceStrings = New ResourceManager("R320.GMRes", GetType(MainWindow).Assembly)
        DVDividers = New DrawingVisual
        ' AddVisualChild links the visual into the tree, but WPF only renders it because the
        ' overrides below count and return it; AddLogicalChild also gives it a logical parent.
        AddVisualChild(DVDividers)
        AddLogicalChild(DVDividers)
        TmrCallback = New EventHandler(AddressOf Tmr_Tick)
        ' This DispatcherTimer constructor starts the timer immediately.
        _refreshTimer = New DispatcherTimer(TimeSpan.FromSeconds(0.1), _
                                   DispatcherPriority.Normal, _
                                   TmrCallback, _
                                   Me.Dispatcher)
        ' Stops the timer so no tick runs before Loaded has raised the configuration requests and
        ' set mbTmrStart.
        _refreshTimer.Stop()
    End Sub
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            ' One more than the base count, to include the divider visual as the last child.
            Return MyBase.VisualChildrenCount + 1
        End Get
    End Property

    Protected Overrides Function GetVisualChild(Index As Integer) As Visual
        ' Any index past the divider slot is rejected.
        If Index > MyBase.VisualChildrenCount Then
            Throw New ArgumentException("index")
        End If
        ' The divider visual takes the slot just after the base children, so it is drawn after,
        ' and therefore above, the control's content. With one base child, index 0 is the content,
        ' index 1 the dividers and index 2 throws.
        If Index = MyBase.VisualChildrenCount Then
            Return DVDividers
        Else
            Return MyBase.GetVisualChild(Index)
        End If
    End Function
    ''' <summary>
    ''' Redraws all divider lines for N flow controllers: N &gt; 1 gives four horizontal lines,
    ''' otherwise five, plus two fixed vertical lines. RenderOpen replaces the visual's previous
    ''' drawing, so repeated calls never stack lines.
    ''' </summary>
    Private Sub DrawDividers(N As Integer)
        Dim dc As DrawingContext = DVDividers.RenderOpen()
        Dim pen As New Pen(Brushes.Black, 1)
        Dim penw As New Pen(Brushes.DarkGray, 2)
        ' Add a line to the drawing specifying the colors and points to draw.
        pen.DashStyle = DashStyles.Solid
        Dim p1 As System.Windows.Point, p2 As System.Windows.Point
        ' A pixel offset of 0.5 ensures that we draw onto the pixel and not
        ' between pixels (e.g. to avoid blurring).
        Dim o As Single = 0.5F
        ' The guideline at 0.5 makes WPF snap the 1-pixel lines to whole device pixels instead of
        ' spreading them across two.
        Dim myGuidelineSet As New GuidelineSet()
        myGuidelineSet.GuidelinesX.Add(o)
        myGuidelineSet.GuidelinesY.Add(o)
        dc.PushGuidelineSet(myGuidelineSet)
        ' Four lines spaced 101 apart (y = 101, 202, 303, 404), matching LocalizeText's layout
        ' where the first grid row is collapsed and the other four are 102 high.
        If N > 1 Then
            For i As Integer = 1 To 4
                p1.X = 20
                p1.Y = 101 * i
                p2.X = 1004
                p2.Y = 101 * i
                dc.DrawLine(pen, p1, p2)
            Next
        Else
            ' Five lines spaced 82 apart (y = 82, 164, 246, 328, 410), matching five grid rows of
            ' height 82.
            For i As Integer = 1 To 5
                p1.X = 20
                p1.Y = 82 * i
                p2.X = 1004
                p2.Y = 82 * i
                dc.DrawLine(pen, p1, p2)
            Next
        End If
        ' Two wider dark-gray vertical lines at x = 480 and x = 760, both spanning y = 420 to 610,
        ' below the horizontal dividers.
        p1.X = 480
        p2.X = 480
        p1.Y = 420
        p2.Y = 610
        dc.DrawLine(penw, p1, p2)
        p1.X = 760
        p2.X = 760
        p1.Y = 420
        p2.Y = 610
        dc.DrawLine(penw, p1, p2)
        ' Pop removes the guideline set pushed above; Close then commits the drawing to
        ' DVDividers, and nothing shows until it runs.
        dc.Pop()
        dc.Close()
    End Sub
    Private Sub Tmr_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Right after Loaded, the tick waits for both configuration requests to clear so the
        ' layout is built from fresh loop data. Once mbTmrStart is false, this check no longer
        ' blocks later ticks.
        If (_analyzerUnit.RequestLoopCfg Or _analyzerUnit.RequestUnitCfg) And mbTmrStart Then
            Return
        End If
        ' Clearing the flag makes every later tick rebuild and refresh, even if a configuration
        ' request is raised again.
        mbTmrStart = False
        ' Setup runs before refresh, so row visibility and names match the current loop
        ' configuration before values are shown.
        SetupGasMixScreen()
        RefreshGasMixScreen()
        ' After the first tick that runs, polling drops from 0.1 s to 1 s. Setting the same value
        ' on later ticks changes nothing.
        _refreshTimer.Interval = TimeSpan.FromSeconds(1)
        ' Raises a status request on each tick that runs, unless one is already pending.
        If Not _analyzerUnit.RequestStatus Then
            _analyzerUnit.RequestStatus = True
        End If
    End Sub
    ''' <summary>
    ''' Fills every caption from the resource strings, with the same key reused across all five
    ''' rows, then sizes the grid rows and draws the dividers to match.
    ''' </summary>
    Private Sub LocalizeText()
        btnGasOff.Content = _resourceStrings.GetString("sGM_Off")
        btnAirOff.Content = _resourceStrings.GetString("sGM_Off")
        btnO2Off.Content = _resourceStrings.GetString("sGM_Off")
        btnN2Off.Content = _resourceStrings.GetString("sGM_Off")
        btnCO2Off.Content = _resourceStrings.GetString("sGM_Off")
        btnGasOn.Content = _resourceStrings.GetString("sGM_On")
        btnAirOn.Content = _resourceStrings.GetString("sGM_On")
        btnO2On.Content = _resourceStrings.GetString("sGM_On")
        btnN2On.Content = _resourceStrings.GetString("sGM_On")
        btnCO2On.Content = _resourceStrings.GetString("sGM_On")
        txtGasCasc.Text = _resourceStrings.GetString("sGM_Casc")
        txtAirCasc.Text = _resourceStrings.GetString("sGM_Casc")
        txtO2Casc.Text = _resourceStrings.GetString("sGM_Casc")
        txtN2Casc.Text = _resourceStrings.GetString("sGM_Casc")
        txtCO2Casc.Text = _resourceStrings.GetString("sGM_Casc")
        btnGasMix.Content = _resourceStrings.GetString("sGM_Mix")
        btnAirMix.Content = _resourceStrings.GetString("sGM_Mix")
        btnO2Mix.Content = _resourceStrings.GetString("sGM_Mix")
        btnN2Mix.Content = _resourceStrings.GetString("sGM_Mix")
        btnCO2Mix.Content = _resourceStrings.GetString("sGM_Mix")
        lblMix.Text = _resourceStrings.GetString("sGM_Mix")
        lblCombFlow.Text = _resourceStrings.GetString("sGM_Cmb")
        lblCombFlow2.Text = _resourceStrings.GetString("sGM_Cmb")
        Totalizer.Text = _resourceStrings.GetString("sGM_Tot")
        Decimal_Places.Text = _resourceStrings.GetString("sGM_DecPl")
        lblGasLimits.Text = _resourceStrings.GetString("sGM_LIM")
        lblAirLimits.Text = _resourceStrings.GetString("sGM_LIM")
        lblO2Limits.Text = _resourceStrings.GetString("sGM_LIM")
        lblN2Limits.Text = _resourceStrings.GetString("sGM_LIM")
        lblCO2Limits.Text = _resourceStrings.GetString("sGM_LIM")
        lblGasHiLim.Text = _resourceStrings.GetString("sGM_HI")
        lblAirHiLim.Text = _resourceStrings.GetString("sGM_HI")
        lblO2HiLim.Text = _resourceStrings.GetString("sGM_HI")
        lblN2HiLim.Text = _resourceStrings.GetString("sGM_HI")
        lblCO2HiLim.Text = _resourceStrings.GetString("sGM_HI")
        lblGasLoLim.Text = _resourceStrings.GetString("sGM_LO")
        lblAirLoLim.Text = _resourceStrings.GetString("sGM_LO")
        lblO2LoLim.Text = _resourceStrings.GetString("sGM_LO")
        lblN2LoLim.Text = _resourceStrings.GetString("sGM_LO")
        lblCO2LoLim.Text = _resourceStrings.GetString("sGM_LO")
        lblGasM100.Text = _resourceStrings.GetString("sGM_OUTPUT")
        lblAirM100.Text = _resourceStrings.GetString("sGM_OUTPUT")
        lblO2M100.Text = _resourceStrings.GetString("sGM_OUTPUT")
        lblN2M100.Text = _resourceStrings.GetString("sGM_OUTPUT")
        lblCO2M100.Text = _resourceStrings.GetString("sGM_OUTPUT")
        lblGasPV.Text = _resourceStrings.GetString("sGM_PV")
        lblAirPV.Text = _resourceStrings.GetString("sGM_PV")
        lblO2PV.Text = _resourceStrings.GetString("sGM_PV")
        lblN2PV.Text = _resourceStrings.GetString("sGM_PV")
        lblCO2PV.Text = _resourceStrings.GetString("sGM_PV")
        lblGasOut.Text = _resourceStrings.GetString("sGM_OUT")
        lblAirOut.Text = _resourceStrings.GetString("sGM_OUT")
        lblO2Out.Text = _resourceStrings.GetString("sGM_OUT")
        lblN2Out.Text = _resourceStrings.GetString("sGM_OUT")
        lblCO2Out.Text = _resourceStrings.GetString("sGM_OUT")
        lblGasSP.Text = _resourceStrings.GetString("sGM_SP")
        lblAirSP.Text = _resourceStrings.GetString("sGM_SP")
        lblO2SP.Text = _resourceStrings.GetString("sGM_SP")
        lblN2SP.Text = _resourceStrings.GetString("sGM_SP")
        lblCO2SP.Text = _resourceStrings.GetString("sGM_SP")
        btn4Gas.Content = _resourceStrings.GetString("sGM_4gas")
        btn3Gas.Content = _resourceStrings.GetString("sGM_3gas")
        ' In normal mode the layout depends on the unit's flow-controller count. Overlay mode
        ' keeps the XAML row heights and always draws the five-line pattern.
        If Not (mbOvly) Then
            Dim N As Integer = _analyzerUnit.NumTMFCs
            If N > 1 Then
                ' With more than one controller, the first grid row is collapsed to height 0 and
                ' the other four grow to 102; for example, NumTMFCs = 2 gives dividers at 101,
                ' 202, 303 and 404.
                MainGrid.RowDefinitions.Item(0).Height = New GridLength(0)
                MainGrid.RowDefinitions.Item(1).Height = New GridLength(102)
                MainGrid.RowDefinitions.Item(2).Height = New GridLength(102)
                MainGrid.RowDefinitions.Item(3).Height = New GridLength(102)
                MainGrid.RowDefinitions.Item(4).Height = New GridLength(102)
            Else
                ' With one controller or fewer (including 0), all five rows are 82 high.
                MainGrid.RowDefinitions.Item(0).Height = New GridLength(82)
                MainGrid.RowDefinitions.Item(1).Height = New GridLength(82)
                MainGrid.RowDefinitions.Item(2).Height = New GridLength(82)
                MainGrid.RowDefinitions.Item(3).Height = New GridLength(82)
                MainGrid.RowDefinitions.Item(4).Height = New GridLength(82)
            End If
            DrawDividers(N)
        Else
            DrawDividers(1)
        End If
    End Sub
    ''' <summary>
    ''' Order matters: the request flags and mbTmrStart are set before the timer starts, so the
    ''' first tick at 0.1 s sees the pending requests and waits for them to clear.
    ''' </summary>
    Private Sub UCGasMixG_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        LocalizeText()
        If Not _analyzerUnit.RequestUnitCfg Then
            _analyzerUnit.RequestUnitCfg = True
        End If
        If Not _analyzerUnit.RequestLoopCfg Then
            _analyzerUnit.RequestLoopCfg = True
        End If
        mbTmrStart = True
        _refreshTimer.Start()
        ' Builds and fills the screen at once from whatever configuration the unit already holds,
        ' so the panel isn't blank until the first tick.
        SetupGasMixScreen()
        RefreshGasMixScreen()
    End Sub
    ''' <summary>
    ''' Shows or hides each gas row from its loop's Active flag and copies loop names into the row
    ''' and totalizer labels. Rows map to loops 13–17 normally and 18–22 in overlay mode. Hidden
    ''' keeps each element's layout space, so the grid doesn't shift.
    ''' </summary>
    Private Sub SetupGasMixScreen()
        ' The combined-total button is disabled on every setup, in both modes.
        btnCmbTot.IsEnabled = False
        If Not mbOvly Then
            ' Loop 13 drives the Gas row. When it is active, the combined-total button and
            ' combined-flow label are hidden; when it is inactive, they are left as they were.
            If Not _analyzerUnit.Loops(13).Active Then
                SetRowVisibility("Gas", Windows.Visibility.Hidden)
            Else
                SetRowVisibility("Gas", Windows.Visibility.Visible)
                lblGas.Text = _analyzerUnit.Loops(13).AliasName
                btnCmbTot.Visibility = Windows.Visibility.Hidden
                lblCombFlow.Visibility = Windows.Visibility.Hidden
                btnGasMix.Visibility = Windows.Visibility.Visible
            End If
            ' For Air, O2, N2 and CO2, the totalizer label, value and reset button follow the
            ' row's visibility, and the totalizer label shows the loop's LpName rather than its
            ' AliasName.
            If Not _analyzerUnit.Loops(14).Active Then
                SetRowVisibility("Air", Windows.Visibility.Hidden)
                lblTotAir.Visibility = Windows.Visibility.Hidden
                txtTotAir.Visibility = Windows.Visibility.Hidden
                btnRstAir.Visibility = Windows.Visibility.Hidden
            Else
                SetRowVisibility("Air", Windows.Visibility.Visible)
                lblAir.Text = _analyzerUnit.Loops(14).AliasName
                lblTotAir.Visibility = Windows.Visibility.Visible
                txtTotAir.Visibility = Windows.Visibility.Visible
                btnRstAir.Visibility = Windows.Visibility.Visible
                lblTotAir.Text = _analyzerUnit.Loops(14).LpName
            End If
            If Not _analyzerUnit.Loops(15).Active Then
                SetRowVisibility("O2", Windows.Visibility.Hidden)
                lblTotO2.Visibility = Windows.Visibility.Hidden
                txtTotO2.Visibility = Windows.Visibility.Hidden
                btnRstO2.Visibility = Windows.Visibility.Hidden
            Else
                SetRowVisibility("O2", Windows.Visibility.Visible)
                lblO2.Text = _analyzerUnit.Loops(15).AliasName
                lblTotO2.Visibility = Windows.Visibility.Visible
                txtTotO2.Visibility = Windows.Visibility.Visible
                btnRstO2.Visibility = Windows.Visibility.Visible
                lblTotO2.Text = _analyzerUnit.Loops(15).LpName
            End If
            If Not _analyzerUnit.Loops(16).Active Then
                SetRowVisibility("N2", Windows.Visibility.Hidden)
                lblTotN2.Visibility = Windows.Visibility.Hidden
                txtTotN2.Visibility = Windows.Visibility.Hidden
                btnRstN2.Visibility = Windows.Visibility.Hidden
            Else
                SetRowVisibility("N2", Windows.Visibility.Visible)
                lblN2.Text = _analyzerUnit.Loops(16).AliasName
                lblTotN2.Visibility = Windows.Visibility.Visible
                txtTotN2.Visibility = Windows.Visibility.Visible
                btnRstN2.Visibility = Windows.Visibility.Visible
                lblTotN2.Text = _analyzerUnit.Loops(16).LpName
            End If
            If Not _analyzerUnit.Loops(17).Active Then
                SetRowVisibility("CO2", Windows.Visibility.Hidden)
                lblTotCO2.Visibility = Windows.Visibility.Hidden
                txtTotCO2.Visibility = Windows.Visibility.Hidden
                btnRstCO2.Visibility = Windows.Visibility.Hidden
            Else
                SetRowVisibility("CO2", Windows.Visibility.Visible)
                lblCO2.Text = _analyzerUnit.Loops(17).AliasName
                lblTotCO2.Visibility = Windows.Visibility.Visible
                txtTotCO2.Visibility = Windows.Visibility.Visible
                btnRstCO2.Visibility = Windows.Visibility.Visible
                lblTotCO2.Text = _analyzerUnit.Loops(17).LpName
            End If
        Else
            ' In overlay mode the Gas row is shown even when loop 18 is inactive, and its
            ' totalizer widgets are not touched.
            SetRowVisibility("Gas", Windows.Visibility.Visible)
            lblGas.Text = _analyzerUnit.Loops(18).AliasName
            btnGasMix.Visibility = Windows.Visibility.Visible
            If Not _analyzerUnit.Loops(19).Active Then
                SetRowVisibility("Air", Windows.Visibility.Hidden)
                lblTotAir.Visibility = Windows.Visibility.Hidden
                txtTotAir.Visibility = Windows.Visibility.Hidden
                btnRstAir.Visibility = Windows.Visibility.Hidden
            Else
                SetRowVisibility("Air", Windows.Visibility.Visible)
                lblAir.Text = _analyzerUnit.Loops(19).AliasName
                lblTotAir.Visibility = Windows.Visibility.Visible
                txtTotAir.Visibility = Windows.Visibility.Visible
                btnRstAir.Visibility = Windows.Visibility.Visible
                lblTotAir.Text = _analyzerUnit.Loops(19).LpName
            End If
            If Not _analyzerUnit.Loops(20).Active Then
                SetRowVisibility("O2", Windows.Visibility.Hidden)
                lblTotO2.Visibility = Windows.Visibility.Hidden
                txtTotO2.Visibility = Windows.Visibility.Hidden
                btnRstO2.Visibility = Windows.Visibility.Hidden
            Else
                SetRowVisibility("O2", Windows.Visibility.Visible)
                lblO2.Text = _analyzerUnit.Loops(20).AliasName
                lblTotO2.Visibility = Windows.Visibility.Visible
                txtTotO2.Visibility = Windows.Visibility.Visible
                btnRstO2.Visibility = Windows.Visibility.Visible
                lblTotO2.Text = _analyzerUnit.Loops(20).LpName
            End If
            If Not _analyzerUnit.Loops(21).Active Then
                SetRowVisibility("N2", Windows.Visibility.Hidden)
                lblTotN2.Visibility = Windows.Visibility.Hidden
                txtTotN2.Visibility = Windows.Visibility.Hidden
                btnRstN2.Visibility = Windows.Visibility.Hidden
            Else
                SetRowVisibility("N2", Windows.Visibility.Visible)
                lblN2.Text = _analyzerUnit.Loops(21).AliasName
                lblTotN2.Visibility = Windows.Visibility.Visible
                txtTotN2.Visibility = Windows.Visibility.Visible
                btnRstN2.Visibility = Windows.Visibility.Visible
                lblTotN2.Text = _analyzerUnit.Loops(21).LpName
            End If
            If Not _analyzerUnit.Loops(22).Active Then
                SetRowVisibility("CO2", Windows.Visibility.Hidden)
                lblTotCO2.Visibility = Windows.Visibility.Hidden
                txtTotCO2.Visibility = Windows.Visibility.Hidden
                btnRstCO2.Visibility = Windows.Visibility.Hidden
            Else
                SetRowVisibility("CO2", Windows.Visibility.Visible)
                lblCO2.Text = _analyzerUnit.Loops(22).AliasName
                lblTotCO2.Visibility = Windows.Visibility.Visible
                txtTotCO2.Visibility = Windows.Visibility.Visible
                btnRstCO2.Visibility = Windows.Visibility.Visible
                lblTotCO2.Text = _analyzerUnit.Loops(22).LpName
            End If
            ' Overlay mode always shows the combined min, max and total buttons and the
            ' combined-flow label.
            btnCmbMin.Visibility = Windows.Visibility.Visible
            btnCmbMax.Visibility = Windows.Visibility.Visible
            btnCmbTot.Visibility = Windows.Visibility.Visible
            lblCombFlow.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Sets the Visibility of 21 named elements for one row. Each name is a fixed prefix, the row
    ''' name and a fixed suffix; for example, RowName "O2" gives lblO2, btnO2Off, btnO2On through
    ''' txtO2UN, looked up in UCGasMixG's name scope.
    ''' </summary>
    Private Sub SetRowVisibility(ByVal RowName As String, ByVal Visibility As Visibility)
        Try
            ' If a name is missing, FindName returns Nothing and setting Visibility throws. The
            ' catch then ends the method, so elements after the failing name keep their old
            ' visibility.
            CType(UCGasMixG.FindName("lbl" + RowName), UIElement).Visibility = Visibility '( Any Object )
            CType(UCGasMixG.FindName("btn" + RowName + "Off"), UIElement).Visibility = Visibility ' toggle button
            CType(UCGasMixG.FindName("btn" + RowName + "On"), UIElement).Visibility = Visibility ' toggle button
            CType(UCGasMixG.FindName("img" + RowName + "Casc"), UIElement).Visibility = Visibility ' (Canvas Object)
            CType(UCGasMixG.FindName("txt" + RowName + "Casc"), UIElement).Visibility = Visibility ' ( Any Object )
            CType(UCGasMixG.FindName("btn" + RowName + "Mix"), UIElement).Visibility = Visibility ' toggle button
            CType(UCGasMixG.FindName("btn" + RowName + "SP"), UIElement).Visibility = Visibility ' ( Any Object )
            CType(UCGasMixG.FindName("lbl" + RowName + "Limits"), UIElement).Visibility = Visibility ' (Canvas Object)
            CType(UCGasMixG.FindName("lbl" + RowName + "M100"), UIElement).Visibility = Visibility ' (Canvas Object)
            CType(UCGasMixG.FindName("lbl" + RowName + "P100"), UIElement).Visibility = Visibility ' ( Any Object )
            CType(UCGasMixG.FindName("img" + RowName + "Bar"), UIElement).Visibility = Visibility ' (Canvas Object)  image or rect
            CType(UCGasMixG.FindName("rect" + RowName + "Bar"), UIElement).Visibility = Visibility ' (Canvas Object)  image or rect
            CType(UCGasMixG.FindName("lbl" + RowName + "PV"), UIElement).Visibility = Visibility ' ( Any Object )
            CType(UCGasMixG.FindName("txt" + RowName + "PV"), UIElement).Visibility = Visibility ' ( Any Object )
            CType(UCGasMixG.FindName("img" + RowName + "PV"), UIElement).Visibility = Visibility ' (Canvas Object)
            CType(UCGasMixG.FindName("lbl" + RowName + "Out"), UIElement).Visibility = Visibility ' (Canvas Object)
            CType(UCGasMixG.FindName("txt" + RowName + "Out"), UIElement).Visibility = Visibility ' ( Any Object )
            CType(UCGasMixG.FindName("img" + RowName + "Out"), UIElement).Visibility = Visibility ' (Canvas Object)
            CType(UCGasMixG.FindName("btn" + RowName + "LoLim"), UIElement).Visibility = Visibility ' ( Any Object )
            CType(UCGasMixG.FindName("btn" + RowName + "HiLim"), UIElement).Visibility = Visibility ' ( Any Object )
            CType(UCGasMixG.FindName("txt" + RowName + "UN"), UIElement).Visibility = Visibility ' ( Any Object )
        Catch ex As Exception
            ' Failures are logged to file as errors; when debugMsg_Popup is set, the full
            ' exception text is also shown in a message box.
            If debugMsg_Popup Then
                MsgBox(ex.ToString)
            End If
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub
End Class
