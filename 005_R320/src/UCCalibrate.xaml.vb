' A WPF calibration panel for one clsBF315Unit, with loop and localized text data coming from that
' unit and from the CalibRes resources. The constructor resets the panel's state and creates a 0.1
' s DispatcherTimer wired to Tmr_Tick, but leaves it stopped. When the unit's auto-calibration is
' CAL_DONE, the constructor also copies the agitation, temperature and flow setpoints back into
' the unit's auto-cal fields. LocalizeText fills labels and buttons from the resources and hides
' the offset, raw, PV and zero-standard fields. RefreshLoopList rebuilds the loop list from the
' unit's loops, plus three level entries when hardware module 2 is active.
Partial Public Class CalibrationPanel
    Inherits System.Windows.Controls.UserControl
    Private _refreshTimer As Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Holds the delegate to Tmr_Tick that is handed to the timer constructor.
    ''' </summary>
    Private TmrCallback As EventHandler
    Private mbFreeze As Boolean = False
    Private miRefreshDelay As Integer = 0
    Private TickCount As Integer
    Private mbPreSensEdit As Boolean = False        '*** Presens state changes are allowed only when calibaration screen first entered
    ''' <summary>
    ''' VB upper bound 59 gives 60 elements, indices 0 to 59.
    ''' </summary>
    Private mfRawDataArr(59) As Single
    Private mbCalOptN2 As Boolean = False           '*** Option to use N2 instead of CO2 for zeroing in BF and acps
    Private mbOptElec As Boolean = False            '*** Option to allow & disable Electromagnet zeroing in BFVac
    Private mbDoAutoCal As Boolean = False         '*** to let UC update status area
    Private polProbeTypeCalAll As Boolean = False

    Public Sub New(Unit As clsBF315Unit)

        ' This call is required by the designer.
        InitializeComponent()
        ' Unit must not be Nothing, since the code below reads its loops and auto-cal state.
        _unit = Unit
        ' Strings come from the R320.CalibRes resources in the assembly that contains MainWindow.
        _resourceManager = New System.Resources.ResourceManager("R320.CalibRes", GetType(MainWindow).Assembly)

        ' -1 means no loop is selected yet.
        _selectedLoop = -1
        meLpType = clsBF315Loop.LpType.LT_NONE
        '*** Default mode
        TickCount = 0
        mbPreSensEdit = False
        mbFreeze = False
        miRefreshDelay = 0
        TmrCallback = AddressOf Tmr_Tick
        ' Built on this control's Dispatcher, so Tmr_Tick runs on the UI thread.
        _refreshTimer = New System.Windows.Threading.DispatcherTimer(TimeSpan.FromSeconds(0.1),
                                                    System.Windows.Threading.DispatcherPriority.Normal, TmrCallback, Dispatcher)
        ' This DispatcherTimer constructor starts the timer itself, so without this Stop ticks
        ' would begin as soon as the panel is built.
        _refreshTimer.Stop()

        optN2.IsChecked = mbCalOptN2

        ' Setpoints are reseeded only after a finished auto calibration and are stored as strings
        ' formatted with the current culture.
        If _unit.AutoCalState = AutoCalState.CAL_DONE Then
            Dim SPstr As String
            Dim SPnum As Double

            '  Auto CAl Setpoints default
            SPnum = _unit.Loops(0).SetPoint
            SPstr = SPnum.ToString
            _unit.AutoCalAgitSP = SPstr
            '*** Temp
            SPnum = _unit.Loops(1).SetPoint
            SPstr = SPnum.ToString
            _unit.AutoCalTempSP = SPstr
            '*** Flow
            If _unit.NumTMFCs = 1 Then
                ' With a single TMFC the flow setpoint is loop 13's high limit. Otherwise it is
                ' the mix total flow clamped to loop 14's high limit, e.g. total 5.0 with limit
                ' 2.0 stores "2".
                SPnum = _unit.Loops(13).SPHighLimit
            Else
                SPnum = _unit.MixTotalFlow
                If SPnum > (_unit.Loops(14).SPHighLimit) Then
                    SPnum = (_unit.Loops(14).SPHighLimit)
                End If
            End If
            SPstr = SPnum.ToString
            _unit.AutoCalFlowSP = SPstr
        End If
        mbDoAutoCal = False
        '*** select ALL as default
        optCalAll.IsChecked = False
        ' The "all" option is checked only when AutoCalLpNum equals NUM_LOOPS; any other value
        ' leaves it unchecked.
        If _unit.AutoCalLpNum = NUM_LOOPS Then
            optCalAll.IsChecked = True
        End If
    End Sub

    Private Sub LocalizeText()
        Dim State As AutoCalState
        State = _unit.AutoCalState

        lblLoops.Text = _resourceManager.GetString("sLoops")
        CalLabel.Text = _resourceManager.GetString("sCal")

        '***Sensor Calibration labels
        lblOffset.Text = _resourceManager.GetString("sOffset")
        PvLabel.Text = _resourceManager.GetString("sPV")
        lblRaw.Text = _resourceManager.GetString("sRawA")
        lblSlope.Text = _resourceManager.GetString("sSlope")
        ZeroStdLabel.Text = _resourceManager.GetString("sStd")
        ProbeTempLabel.Text = _resourceManager.GetString("sPrbTmp")

        '*** Button labels
        btnZero.Content = _resourceManager.GetString("sZero")
        btnSpan.Content = _resourceManager.GetString("sSpan")
        btnStd.Content = _resourceManager.GetString("sReStd")
        '*** BF Sensor Point 2 pH Cal....2 temperature zero & span cals
        btnC2pHZero.Content = _resourceManager.GetString("spHZero")
        btnC2pHSpan.Content = _resourceManager.GetString("spHSpan")

        '*** Text boxes
        '*** Hide unused items on Z UC
        ZeroStdText.Visibility = Windows.Visibility.Hidden
        ZeroStdLabel.Visibility = Windows.Visibility.Hidden
        rectZS.Visibility = Windows.Visibility.Hidden

        txtRaw.Visibility = Windows.Visibility.Hidden
        lblRaw.Visibility = Windows.Visibility.Hidden
        rectRaw.Visibility = Windows.Visibility.Hidden

        txtOffset.Visibility = Windows.Visibility.Hidden
        rectOff.Visibility = Windows.Visibility.Hidden
        lblOffset.Visibility = Windows.Visibility.Hidden

        PvText.Visibility = Windows.Visibility.Hidden
        rectPV.Visibility = Windows.Visibility.Hidden
        PvLabel.Visibility = Windows.Visibility.Hidden

        btnZero.Visibility = Windows.Visibility.Hidden
        btnStd.Visibility = Windows.Visibility.Hidden

        btnCalP7.Visibility = Windows.Visibility.Hidden
        btnCalP8.Visibility = Windows.Visibility.Hidden

        lblStable.Text = _resourceManager.GetString("sZStable")
        lblSHealth.Text = _resourceManager.GetString("sZSensHealth")

        btnAutoCal.Content = _resourceManager.GetString("sZAutoCal")

        lblCalAll.Text = _resourceManager.GetString("sZCalAll")

        '*** lbls 1 to 4
        MethodLabel.Text = _resourceManager.GetString("sZMethod")
        lblZero.Text = _resourceManager.GetString("sZPoint")
        lblTemp.Text = _resourceManager.GetString("sTemp")
        FlowRateLabel.Text = _resourceManager.GetString("sFloRate")
        PolarLabel.Text = _resourceManager.GetString("sPolar")
        lblAgit.Text = _resourceManager.GetString("sAgit")

        InVesselLabel.Text = _resourceManager.GetString("sInVessel")
        lblOutV.Text = _resourceManager.GetString("sExtrnVessel")
        AtmosphLabel.Text = _resourceManager.GetString("sAtmosph")
        lblElec.Text = _resourceManager.GetString("sElect")

        N2Label.Text = _resourceManager.GetString("sZN2")
        lblStatus.Text = _resourceManager.GetString("sStatus")

        txtErr.Visibility = Windows.Visibility.Hidden

    End Sub
    ''' <summary>
    ''' Clears and refills the list on each call, so repeated calls do not duplicate entries.
    ''' </summary>
    Private Sub RefreshLoopList()
        Dim ocalitem As LpItems
        Dim i As Integer

        lstLoops.Items.Clear()
        For i = 0 To NUM_LOOPS - 1
            '*** FS and VS pumps are not calibrated here
            If _unit.Loops(i).Active And _unit.Loops(i).EnableCalibration And Not _unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_FS_PUMP And Not _unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_VSPUMP And (Not _unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_ANALOG Or PublicData.MaintModeTimer > 0) Then   ''*** Disable analog inputs if not in maintenance mode
                ocalitem = New LpItems
                ocalitem.LpName = _unit.Loops(i).AliasName
                ocalitem.LpNum = i
                lstLoops.Items.Add(ocalitem)
            End If
        Next

        ' The three level entries are numbered NUM_LOOPS, NUM_LOOPS+1 and NUM_LOOPS+2. These are
        ' past the last loop index, so they never share a number with a real loop.
        If _unit.HdwModActive(2) Then
            ocalitem = New LpItems
            ocalitem.LpName = _resourceManager.GetString("sLvl1")
            ocalitem.LpNum = NUM_LOOPS
            lstLoops.Items.Add(ocalitem)
            ocalitem = New LpItems
            ocalitem.LpName = _resourceManager.GetString("sLvl2")
            ocalitem.LpNum = NUM_LOOPS + 1
            lstLoops.Items.Add(ocalitem)
            ocalitem = New LpItems
            ocalitem.LpName = _resourceManager.GetString("sLvl3")
            ocalitem.LpNum = NUM_LOOPS + 2
            lstLoops.Items.Add(ocalitem)
        End If
    End Sub

End Class
