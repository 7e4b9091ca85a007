' A WPF user control that plots up to twelve trend channels of one plant unit. Each slot maps to a
' loop index and has PV, SP and output text fields. The constructor binds named XAML elements into
' twelve-slot arrays, builds a colour palette, attaches three DrawingVisuals that the visual-child
' overrides expose, and creates a stopped 100 ms dispatcher timer. On Loaded the control reads its
' saved parameters, compacts the setup panel, derives the time window in SetupTimeSpan and starts
' the timer. Tmr_Tick then runs a 200-step cycle that requests a data-log read, waits for it,
' draws the graph, scrolls the window and refreshes values, all through flags and dates shared
' with the plant unit.
#Region " Imports "

Imports System.Resources
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports Microsoft.VisualBasic
Imports System.Windows.Media
Imports System.Windows.Media.Color

#End Region

Partial Public Class TrendView
    Inherits System.Windows.Controls.UserControl

#Region " Properties & Variables "

#Region " Class Level Declarations "

    ''' <summary>
    ''' Shared with the data-log and status readers: this control writes DLogReadStart/End/Interval
    ''' and the Request* flags, and reads loop values, set points and logged data back.
    ''' </summary>
    Public WithEvents _plantUnit As clsBF315Unit

    ''' <summary>
    ''' Created stopped in the constructor and started only at the end of UCTrend_Loaded.
    ''' </summary>
    Public WithEvents Tmr1 As Threading.DispatcherTimer
    Private TmrCallback As EventHandler
    ''' <summary>
    ''' Re-entrancy guard for Tmr_Tick. It is set on entry and cleared on every exit path, so a tick
    ''' that arrives while one is still running returns at once.
    ''' </summary>
    Private mbTimerFlag As Boolean = False
    ''' <summary>
    ''' Closed and cleared on tick 1 once the data-log read flag has dropped.
    ''' </summary>
    Private WithEvents Popup As WinPopupMsg

    Public Event ChildEvnt As ChildEvntEventHandler
    Public Event GaugeEvnt As GaugeEvntEventHandler
    ' Alarm handling variables
    Private btnSetup(11) As Primitives.ToggleButton
    ''' <summary>
    ''' Like the other (11) arrays here, it holds one entry per slot 0..11, filled by FindName in
    ''' the constructor.
    ''' </summary>
    Private txtSetup(11) As TextBlock
    Private canSetup(11) As Canvas
    Private lblTPV(11) As TextBlock
    Private lblTSP(11) As TextBlock
    Private lblTOU(11) As TextBlock
    Private txtTPV(11) As TextBlock
    Private txtTSP(11) As TextBlock
    Private txtTOU(11) As TextBlock
    Private imgRect(11) As Image

    ''' <summary>
    ''' Position in the timer's 200-tick cycle. Ticks 0 and 1 are special phases, and the counter
    ''' wraps back to 0 at 200.
    ''' </summary>
    Private miTickCount As Integer
    ''' <summary>
    ''' Loop index shown in each slot, where -1 marks an empty slot. Values are used to index Loops
    ''' only when they fall in 0..31.
    ''' </summary>
    Private miTrendLoop(11) As Integer

    Private mdStartdate As Date
    Private mdEndDate As Date
    Private miAxisMode As Integer = 0
    ''' <summary>
    ''' Time-axis width in minutes. SetupTimeSpan snaps it to 60, 300, 600, 1500, 7200, 14400, 43200
    ''' or 86400.
    ''' </summary>
    Private miAxisMins As Integer
    ''' <summary>
    ''' Axis span in seconds (60 * miAxisMins), refreshed only while zoom is off.
    ''' </summary>
    Private miZoomSpan As Integer
    ''' <summary>
    ''' Read interval pushed to the plant unit: miAxisMins / 10 for spans of 300 minutes or more,
    ''' otherwise 5.
    ''' </summary>
    Private miDLINT As Integer
    Private mfTrendHigh(11) As Single
    Private mfTrendLow(11) As Single
    Private mbTrendPV(11) As Boolean
    ''' <summary>
    ''' Per-slot index into mcSelectableColors, used for the slot button's background.
    ''' </summary>
    Private mcTrendColorIdx(11) As Integer
    Private mcSelectableColors(11) As Color

#Region " Variables used to draw trend grid "

    Private mQuadWidth As Integer
    Private mQuadHeight As Integer
    Private mGraphWidth As Integer
    Private mGraphHeight As Integer
    Private mnuTLoc As Integer
    Private mnuDLoc As Integer
    Private mnuWLoc As Integer

    ''' <summary>
    ''' The three visuals come after the base visual children, in this order, as returned by
    ''' GetVisualChild.
    ''' </summary>
    Private DVStatic As DrawingVisual
    Private DVTraces As DrawingVisual
    Private DVCursor As DrawingVisual

    Private rectAxis(11) As System.Windows.Shapes.Rectangle
#End Region

#Region " Variables for getting Trend entered params from User "

    Private locTR As ResourceManager
    ''' <summary>
    ''' When False, the constructor shrinks the header row and hides row 2, SetBottomButtons
    ''' compacts the buttons, and RefreshSetupPanel shows no slots.
    ''' </summary>
    Private mbSingleView As Boolean
    Private mHasBorder As Boolean

#End Region

#Region " Variables used for drawing a live trace "

    Private mbDrawLoop(11) As Boolean
    Private miDrawLoop As Integer

#End Region

#Region " Variables used for zooming a trace "

    Private mbTimeHasToggled As Boolean
    Private mbTimeReversalWarningIssued As Boolean
    Private miTimeToggleIndex As Integer
    Private mbZoomToggle As Boolean = False
    Private mfZoomMax(11) As Single
    Private mfZoomMin(11) As Single
    ''' <summary>
    ''' Start of the zoom window. With zoom on, cursor timestamps are measured from here instead of
    ''' mdStartdate.
    ''' </summary>
    Private mdZoomStart As Date
    Private mdZoomEnd As Date

#End Region

    Private LastP(11) As Point
    Private mfCursorX As Double
    Private mfCursorY As Double
    ''' <summary>
    ''' Cursor offset in seconds from the window start, used by the read-mode branch of Tmr_Tick.
    ''' </summary>
    Private mfCursorPos As Single
    ''' <summary>
    ''' While True, the timer moves the time window forward as the current time nears or passes
    ''' mdEndDate.
    ''' </summary>
    Private mbAutoScroll As Boolean = True
#End Region

#End Region

    ''' <summary>
    ''' Slot names change scheme part way: canvases 0..6 are "can1".."can7" and 7..11 are
    ''' "ChannelCanvas8".."ChannelCanvas12". The PV/SP/OU labels switch at slot 6, so idx = 6 looks
    ''' up "ProcessValueLabel7". A name that is not found leaves a Nothing entry.
    ''' </summary>
    Public Sub New(ByVal unit As clsBF315Unit, Optional ByVal SingleView As Boolean = True)
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _plantUnit = unit
        mbSingleView = SingleView

        If Not mbSingleView Then
            MainGrid.RowDefinitions(0).Height = New GridLength(20)
            MainGrid.RowDefinitions(2).Height = New GridLength(0)
        Else
            rectBorder.Visibility = Visibility.Hidden
        End If

        ' Source of every localized caption used by LocalizeText and SetupTimeSpan.
        locTR = New ResourceManager("R320.UCTrend", GetType(R320.MainWindow).Assembly)

        For idx As Integer = 0 To 11
            'Note "can1" indexed idx=0
            canSetup(idx) = Me.FindName(If(idx < 7, "can", "ChannelCanvas") & CStr(idx + 1))
            btnSetup(idx) = Me.FindName("btnSet" & CStr(idx + 1))
            txtSetup(idx) = Me.FindName("txtSet" & CStr(idx + 1))
            imgRect(idx) = Me.FindName("rect" & CStr(idx + 1))

            lblTPV(idx) = Me.FindName(If(idx < 6, "lblPV", "ProcessValueLabel") & CStr(idx + 1))
            txtTPV(idx) = Me.FindName(If(idx < 6, "txtPV", "ProcessValueText") & CStr(idx + 1))
            lblTSP(idx) = Me.FindName(If(idx < 6, "lblSP", "SetpointLabel") & CStr(idx + 1))
            txtTSP(idx) = Me.FindName("txtSP" & CStr(idx + 1))
            lblTOU(idx) = Me.FindName(If(idx < 6, "lblOU", "OutputLabel") & CStr(idx + 1))
            txtTOU(idx) = Me.FindName("txtOU" & CStr(idx + 1))
        Next

        ' A fixed twelve-colour palette, each opaque (alpha 255), selected per slot through
        ' mcTrendColorIdx.
        mcSelectableColors(0) = Color.FromArgb(CByte(255), CByte(45), CByte(167), CByte(239))
        mcSelectableColors(1) = Color.FromArgb(CByte(255), CByte(233), CByte(98), CByte(44))
        mcSelectableColors(2) = Color.FromArgb(CByte(255), CByte(0), CByte(160), CByte(69))
        mcSelectableColors(3) = Color.FromArgb(CByte(255), CByte(200), CByte(50), CByte(10))
        mcSelectableColors(4) = Color.FromArgb(CByte(255), CByte(0), CByte(52), CByte(172))
        mcSelectableColors(5) = Color.FromArgb(CByte(255), CByte(186), CByte(49), CByte(135))
        mcSelectableColors(6) = Color.FromArgb(CByte(255), CByte(233), CByte(100), CByte(123))
        mcSelectableColors(7) = Color.FromArgb(CByte(255), CByte(93), CByte(170), CByte(158))
        mcSelectableColors(8) = Color.FromArgb(CByte(255), CByte(156), CByte(193), CByte(41))
        mcSelectableColors(9) = Color.FromArgb(CByte(255), CByte(87), CByte(46), CByte(133))
        mcSelectableColors(10) = Color.FromArgb(CByte(255), CByte(98), CByte(127), CByte(155))
        mcSelectableColors(11) = Color.FromArgb(CByte(255), CByte(159), CByte(130), CByte(131))

        ' Each visual is registered as both a visual and a logical child. The VisualChildrenCount
        ' and GetVisualChild overrides are what make WPF enumerate and render them.
        DVStatic = New DrawingVisual
        AddVisualChild(DVStatic)
        AddLogicalChild(DVStatic)

        DVTraces = New DrawingVisual
        AddVisualChild(DVTraces)
        AddLogicalChild(DVTraces)

        DVCursor = New DrawingVisual
        AddVisualChild(DVCursor)
        AddLogicalChild(DVCursor)

        TmrCallback = AddressOf Me.Tmr_Tick
        ' This DispatcherTimer constructor starts the timer, so the following Stop keeps ticks
        ' from running before Loaded has set up the window and loops.
        Tmr1 = New Threading.DispatcherTimer(TimeSpan.FromSeconds(0.1), Threading.DispatcherPriority.Normal, TmrCallback, Me.Dispatcher)
        Tmr1.Stop()

    End Sub

#Region " Overridden Methods "

    ''' <summary>
    ''' Adds the three drawing visuals on top of the base class's children.
    ''' </summary>
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            Dim meVisualChildrenCount As Integer = MyBase.VisualChildrenCount + 3

            Return (meVisualChildrenCount)
        End Get
    End Property

    ''' <summary>
    ''' Indexes below the base count go to the base class, and the next three map to DVStatic,
    ''' DVTraces and DVCursor. With one base child, index 1 returns DVStatic, 3 returns DVCursor and
    ''' 4 throws.
    ''' </summary>
    Protected Overrides Function GetVisualChild(ByVal Index As Integer) As Media.Visual

        If Index > MyBase.VisualChildrenCount + 2 Then
            Throw New ArgumentException("index")
        ElseIf Index = MyBase.VisualChildrenCount Then
            Return DVStatic
        ElseIf Index = MyBase.VisualChildrenCount + 1 Then
            Return DVTraces
        ElseIf Index = MyBase.VisualChildrenCount + 2 Then
            Return DVCursor
        Else
            Return MyBase.GetVisualChild(Index)
        End If

    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' The setter only stores the flag. Layout choices made from it in the constructor are not
    ''' reapplied.
    ''' </summary>
    Public Property SingleView() As Boolean
        Get
            Return (mbSingleView)
        End Get
        Set(ByVal value As Boolean)
            mbSingleView = value

        End Set
    End Property

    ''' <summary>
    ''' Has an effect only in multi-view. It toggles between the "mBlue" resource brush and a
    ''' transparent brush at the same 3-pixel thickness, so the content does not shift when
    ''' selection changes.
    ''' </summary>
    Public Property HasBorder() As Boolean
        Get
            Return mHasBorder
        End Get
        Set(ByVal value As Boolean)
            mHasBorder = value
            If mHasBorder Then
                If Not (SingleView) Then
                    Me.BorderBrush = Me.FindResource("mBlue")
                    Me.BorderThickness = New Thickness(3, 3, 3, 3)
                End If
            Else
                If Not (SingleView) Then
                    Me.BorderBrush = System.Windows.Media.Brushes.Transparent
                    Me.BorderThickness = New Thickness(3, 3, 3, 3)
                End If
            End If
        End Set
    End Property

#End Region

#Region " Form & Control Events "

    ''' <summary>
    ''' Cycle: tick 0 pushes the read window and raises RequestDLogUpdate, and tick 1 repeats until
    ''' that flag drops and then draws the static graph. From tick 2 on, each tenth tick scrolls the
    ''' window and either requests status or refreshes slot values.
    ''' </summary>
    Private Sub Tmr_Tick()
        If mbTimerFlag Then
            Exit Sub
        Else
            mbTimerFlag = True
        End If

        ' While a unit configuration request is pending, the tick does nothing and miTickCount
        ' stays put.
        If _plantUnit.RequestUnitCfg Then
            mbTimerFlag = False
            Exit Sub
        End If

        Dim mlp As Integer
        Dim msValue As String
        Dim msSP As String
        Dim miDeciPnts As Integer
        Dim mfValue As Single
        Dim mdTimeStamp As Date

        ' Tmr tick 0
        Try
            ' Exceptions in ticks 0 and 1 are swallowed and fall through to the cyclic block below
            ' with the counter unchanged.
            If miTickCount = 0 Then
                If Not btnZoom.IsChecked Then    ' Not Zooming

                    ' The read window is rewritten only when start, end or interval differs from
                    ' what this control last computed.
                    If DateTime.Compare(_plantUnit.DLogReadStart, mdStartdate) <> 0 Or
                    DateTime.Compare(_plantUnit.DLogReadEnd, mdEndDate) <> 0 Or
                    _plantUnit.DLogReadInterval <> miDLINT Then
                        _plantUnit.DLogReadStart = mdStartdate
                        _plantUnit.DLogReadEnd = mdEndDate
                        _plantUnit.DLogReadInterval = miDLINT
                    End If

                    ' Always Read Historical DLOG
                    _plantUnit.DataLogItems = BuildTrendParamArray()
                    _plantUnit.RequestDLogUpdate = True
                End If

                ' Runs once per 200-tick cycle, because tick 0 recurs after every wrap.
                SetBottomButtons()
                miTickCount = 1
                mbTimerFlag = False
                Exit Sub
            ElseIf miTickCount = 1 Then
                ' Tmr tick 1. During this tick we accept the entire updated from the Log-Reader
                ' buffer into MainUnit.

                If _plantUnit.RequestDLogUpdate Then
                    ' Wait for Data-Log-Read thread to complete it's read.
                Else
                    ' Read Data complete. Close pop-up
                    If Popup IsNot Nothing Then
                        Popup.Close()
                        Popup = Nothing
                    End If
                    ' The counter moves to 2 only after the read flag is clear, so tick 1 repeats
                    ' every 100 ms while the read is pending.
                    DrawStaticGraph()
                    miTickCount = 2
                End If
                mbTimerFlag = False
                Exit Sub
            End If


        Catch ex As Exception
        End Try

        ' Tmr tick 2,3,4...199
        Try
            ' Runs on every tenth tick, which is about once a second at the 0.1 s interval.
            If miTickCount Mod 10 = 0 Then
                If Not btnZoom.IsChecked Then    ' Not zooming. Each 2 secs. Change time scale if required and re-draw.
                    ' Inside the last 20 seconds before the end, the start moves forward by
                    ' miAxisMins * 12 seconds, one fifth of the axis. On a 60-minute axis that is
                    ' 720 s, or 12 minutes. Only mdStartdate changes here.
                    If DateTime.Now < mdEndDate And DateDiff(DateInterval.Second, Now(), mdEndDate) < 20 And mbAutoScroll Then
                        ' Time to display the next 2 minutes.
                        ' Do nothing until we reach two minutes before end-time
                        mdStartdate = DateAdd(DateInterval.Second, miAxisMins * 12, mdStartdate)

                        ' Update the time axis, and re-draw traces
                        SetTimeAxis()
                        SaveTrendParamsToXml()

                    ElseIf DateTime.Now > mdEndDate And mbAutoScroll Then
                        ' Each 60 seconds after the end-time has passed and auto-scroll is on
                        ' We change the scale.
                        ' Calculate number of minute that have been collected data passed since Year 2000

                        Dim dt As Date = DateAndTime.Now()
                        ' Snaps the end time up to the next multiple of one fifth of the axis,
                        ' counted from 1/1/2000. For a 60-minute axis the step is 12 minutes, so
                        ' at 10:05 (605 min into a day) 605 \ 12 = 50 and (50+1)*12 = 612 gives an
                        ' end of 10:12 and a start of 09:12.
                        Dim ltemp As Long = DateDiff(DateInterval.Minute, CDate("1/1/2000 00:00"), dt) \ (miAxisMins \ 5)
                        ltemp = (ltemp + 1) * (miAxisMins \ 5)
                        mdEndDate = DateAdd(DateInterval.Minute, ltemp, CDate("1/1/2000 00:00"))
                        mdStartdate = DateAdd(DateInterval.Minute, -miAxisMins, mdEndDate)

                        ' Update the time axis, and re-draw traces
                        SetTimeAxis()
                        SaveTrendParamsToXml()
                    End If
                End If

                ' Every twentieth tick requests status instead of refreshing text, so values
                ' update on ticks 10, 30, 50 and so on.
                If miTickCount Mod 20 = 0 Then
                    _plantUnit.RequestStatus = True

                ElseIf Not btnRead.IsChecked Then
                    ' Live Trace active. Update PV and SP
                    For idx As Integer = 0 To 11
                        mlp = miTrendLoop(idx)

                        ' Empty slots (-1) are skipped, so their text is left as it was.
                        If mlp >= 0 And mlp < 32 Then
                            miDeciPnts = _plantUnit.Loops(mlp).DecimalPlaces
                            txtTPV(idx).Text = _plantUnit.Loops(mlp).CurrValue.ToString("F" & CStr(miDeciPnts))
                            txtTSP(idx).Text = _plantUnit.Loops(mlp).SetPoint.ToString("F" & CStr(miDeciPnts))
                            ' Output is always shown with one decimal, whatever the loop's
                            ' DecimalPlaces.
                            txtTOU(idx).Text = _plantUnit.Loops(mlp).OutPercent.ToString("F1")
                        End If
                    Next

                Else
                    ' Trace update ds to cursor movement
                    For idx As Integer = 0 To 11

                        ' World upside down, x,y, co-ords from top left.
                        mlp = miTrendLoop(idx)
                        If mlp >= 0 And mlp < 32 Then

                            ' The cursor time base is the zoom start when zooming and the window
                            ' start otherwise.
                            If btnZoom.IsChecked Then
                                mdTimeStamp = DateAdd(DateInterval.Second, mfCursorPos, mdZoomStart)
                                msValue = _plantUnit.Loops(mlp).GetLoggerData(mdTimeStamp)   ' PV
                                msSP = _plantUnit.Loops(mlp).GetSPData(mdTimeStamp)          ' SP
                            Else
                                mdTimeStamp = DateAdd(DateInterval.Second, mfCursorPos, mdStartdate)
                                msValue = _plantUnit.Loops(mlp).GetLoggerData(mdTimeStamp)   ' PV
                                msSP = _plantUnit.Loops(mlp).GetSPData(mdTimeStamp)          ' SP
                            End If

                            miDeciPnts = _plantUnit.Loops(mlp).DecimalPlaces

                            ' The loggers return "No Data" when nothing is logged for the
                            ' timestamp, which shows as blank. Any other string is converted with
                            ' CSng, which uses the current culture.
                            If msValue = "No Data" Then
                                txtTPV(idx).Text = ""
                            Else
                                mfValue = CSng(msValue)
                                txtTPV(idx).Text = mfValue.ToString("F" & CStr(miDeciPnts))
                            End If

                            If msSP = "No Data" Then
                                txtTSP(idx).Text = ""
                            Else
                                mfValue = CSng(msSP)
                                txtTSP(idx).Text = mfValue.ToString("F" & CStr(miDeciPnts))
                            End If

                            ' Output is blanked in read mode because only PV and SP are looked up
                            ' historically.
                            txtTOU(idx).Text = ""
                        End If
                    Next
                End If


            End If

            miTickCount += 1
            ' Wrapping at 200 re-runs tick 0, so the data-log read is requested again about every
            ' 20 seconds.
            If miTickCount >= 200 Then
                miTickCount = 0
            End If

        Catch ex As Exception
            ' Errors in the cyclic part are shown to the user and also written to the event log
            ' when a logger exists.
            PublicData.MsgBox("Error Trend timer tick. " & ex.ToString, WinPopupMsg.MessageType.OK, Nothing)

            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
            End If
        End Try

        ' Single exit point for the cyclic ticks; the earlier Exit Sub paths clear the guard
        ' themselves.
        mbTimerFlag = False
    End Sub

    ''' <summary>
    ''' Order matters here. Slots are reset before ReadTrendParams fills them, RefreshSetupPanel
    ''' then compacts them, the read start and end are set before SetupTimeSpan reads them back, and
    ''' the timer starts last.
    ''' </summary>
    Private Sub UCTrend_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            LocalizeText()

            miTickCount = 0
            miAxisMode = 12

            btnSummary.IsChecked = True

            For idx As Integer = 0 To 11
                ' Any slot that ReadTrendParams does not assign stays empty.
                miTrendLoop(idx) = -1
            Next

            ReadTrendParams()
            RefreshSetupPanel()

            'In order to avoid 2 consecutive size requests of data coming from the
            'instruments (the first one coming from the Trend control and the second
            'one from the instrument unit Timer), but starting this last one a minute
            'later than this Timer tick, I forced the RequestUnitCfg because in any
            'case this had to be done in 60 secs.
            If Not _plantUnit.RequestUnitCfg Then _plantUnit.RequestUnitCfg = True


            _plantUnit.DLogReadStart = mdStartdate
            ' Uses whatever miAxisMins holds at this point. SetupTimeSpan then snaps the span and
            ' recomputes both ends.
            _plantUnit.DLogReadEnd = DateAdd(DateInterval.Minute, miAxisMins, _plantUnit.DLogReadStart)

            SetupTimeSpan()

            SetTimeAxis()

            Tmr1.Start()

        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the per-slot PV/SP/OU labels and the button, zoom and time-span captions from locTR.
    ''' Menu headers join a number to a localized unit word.
    ''' </summary>
    Private Sub LocalizeText()
        Try
            For idx As Integer = 0 To 11
                lblTPV(idx).Text = locTR.GetString("sPV")
                lblTSP(idx).Text = locTR.GetString("sSP")
                lblTOU(idx).Text = locTR.GetString("sOU")

                btnSummary.Content = locTR.GetString("sSummary")
                btnSingle.Content = locTR.GetString("sSingle")
                btnExport.Content = locTR.GetString("sExport")

                txtZoom.Text = locTR.GetString("sZoom")
                lblZA.Text = ""
                lblZB.Text = ""

                btnRead.Content = locTR.GetString("sRead")
                btnClear.Content = locTR.GetString("sClear")

                ' These spans match the values SetupTimeSpan snaps miAxisMins to, from 60 minutes
                ' to 60 days.
                mnu1Hour.Header = "60 " & locTR.GetString("sMins")
                mnu5Hour.Header = "5 " & locTR.GetString("sHours")
                mnu10Hour.Header = "10 " & locTR.GetString("sHours")
                mnu1Day.Header = "1 " & locTR.GetString("sDay")
                mnu5Day.Header = "5 " & locTR.GetString("sDays")
                mnu10Day.Header = "10 " & locTR.GetString("sDays")
                mnu30Day.Header = "30 " & locTR.GetString("sDays")
                mnu60Day.Header = "60 " & locTR.GetString("sDays")

                mnu5Sec.Header = "5 " & locTR.GetString("sSeconds")
                mnu30Sec.Header = "30 " & locTR.GetString("sSeconds")
                mnu60Sec.Header = "60 " & locTR.GetString("sSeconds")
            Next

        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only in multi-view: five buttons shrink to 96x30 at font size 12, and the read, scroll,
    ''' zoom and sample controls collapse. Single view keeps the XAML layout.
    ''' </summary>
    Private Sub SetBottomButtons()
        Try
            Select Case mbSingleView
                Case False
                    btnSummary.Height = 30
                    btnSingle.Height = 30
                    btnExport.Height = 30
                    btnHours.Height = 30
                    btnClear.Height = 30

                    btnSummary.Width = 96
                    btnSingle.Width = 96
                    btnExport.Width = 96
                    btnHours.Width = 96
                    btnClear.Width = 96

                    btnSummary.FontSize = 12
                    btnSingle.FontSize = 12
                    btnExport.FontSize = 12
                    txtHours.FontSize = 12
                    btnClear.FontSize = 12

                    btnRead.Visibility = Windows.Visibility.Collapsed
                    btnLeft.Visibility = Windows.Visibility.Collapsed
                    btnRight.Visibility = Windows.Visibility.Collapsed
                    btnZoom.Visibility = Windows.Visibility.Collapsed
                    btnSmpl.Visibility = Windows.Visibility.Collapsed
                    lblHours.Visibility = Windows.Visibility.Hidden

            End Select
        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' In single view, assigned slots are packed to the front with their loop, limits, PV flag and
    ''' colour, a "+" tile follows, and the rest are hidden. For example, slots 2 and 5 move to 0
    ''' and 1, the tile sits at 2, and canvases 3..11 hide. In multi-view idx stays 0, so all twelve
    ''' canvases are hidden.
    ''' </summary>
    Private Sub RefreshSetupPanel()
        Try
            Dim idx As Integer = 0
            If mbSingleView Then
                For jdx As Integer = 0 To 11
                    If miTrendLoop(jdx) >= 0 Then
                        canSetup(idx).Visibility = Windows.Visibility.Visible
                        btnSetup(idx).Visibility = Windows.Visibility.Visible
                        txtSetup(idx).Text = _plantUnit.Loops(miTrendLoop(jdx)).LpName
                        btnSetup(idx).Background = New SolidColorBrush(mcSelectableColors(mcTrendColorIdx(jdx)))
                        txtSetup(idx).Foreground = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
                        imgRect(idx).Visibility = Windows.Visibility.Visible

                        lblTPV(idx).Visibility = Windows.Visibility.Visible
                        txtTPV(idx).Visibility = Windows.Visibility.Visible
                        lblTSP(idx).Visibility = Windows.Visibility.Visible
                        txtTSP(idx).Visibility = Windows.Visibility.Visible
                        lblTOU(idx).Visibility = Windows.Visibility.Visible
                        txtTOU(idx).Visibility = Windows.Visibility.Visible

                        If idx <> jdx Then
                            ' parameter assigned to jdx'th position shifted to first position.
                            miTrendLoop(idx) = miTrendLoop(jdx)
                            mfTrendHigh(idx) = mfTrendHigh(jdx)
                            mfTrendLow(idx) = mfTrendLow(jdx)
                            mbTrendPV(idx) = mbTrendPV(jdx)
                            mcTrendColorIdx(idx) = mcTrendColorIdx(jdx)

                            ' Clears only the loop index at the old position, so the loop appears
                            ' once in miTrendLoop. The other per-slot arrays keep their old values
                            ' there.
                            miTrendLoop(jdx) = -1
                        End If

                        idx += 1
                    End If
                Next

                ' If there is vacancy for another parameter, show the "Add" button
                If idx < 12 Then
                    canSetup(idx).Visibility = Windows.Visibility.Visible
                    btnSetup(idx).Visibility = Windows.Visibility.Visible
                    txtSetup(idx).Text = "+"
                    btnSetup(idx).Background = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
                    txtSetup(idx).Foreground = New SolidColorBrush(Color.FromArgb(255, 0, 0, 0))
                    imgRect(idx).Visibility = Windows.Visibility.Hidden

                    lblTPV(idx).Visibility = Windows.Visibility.Hidden
                    txtTPV(idx).Visibility = Windows.Visibility.Hidden
                    lblTSP(idx).Visibility = Windows.Visibility.Hidden
                    txtTSP(idx).Visibility = Windows.Visibility.Hidden
                    lblTOU(idx).Visibility = Windows.Visibility.Hidden
                    txtTOU(idx).Visibility = Windows.Visibility.Hidden

                    idx += 1
                End If
            End If

            ' Need to hide unneeded alarm SetupPanels
            If idx < 12 Then
                For jdx As Integer = idx To 11
                    canSetup(jdx).Visibility = Windows.Visibility.Hidden
                Next
            End If

        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Derives the axis span, read interval and minute-aligned window from the unit's current read
    ''' settings, then writes them back, clearing logged data if anything changed.
    ''' </summary>
    Private Sub SetupTimeSpan()
        Try
            txtSecs.Text = CStr(_plantUnit.DLogSampleRate) & " " & locTR.GetString("sSeconds")
            PopulateHoursMenu(_plantUnit.DLogSampleRate)

            mdStartdate = _plantUnit.DLogReadStart
            mdEndDate = _plantUnit.DLogReadEnd

            ' Whole minutes in the window are rounded up to the next listed span. For example, a
            ' 120-minute window becomes 300 and is labelled "5 hours", and anything over 43200
            ' becomes 86400.
            miAxisMins = DateDiff(DateInterval.Second, mdStartdate, mdEndDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) \ 60
            If miAxisMins <= 60 Then
                miAxisMins = 60
                txtHours.Text = "60 " & locTR.GetString("sMins")
            ElseIf miAxisMins <= 300 Then
                miAxisMins = 300
                txtHours.Text = "5 " & locTR.GetString("sHours")
            ElseIf miAxisMins <= 600 Then
                miAxisMins = 600
                txtHours.Text = "10 " & locTR.GetString("sHours")
            ElseIf miAxisMins <= 1500 Then
                miAxisMins = 1500
                txtHours.Text = "1 " & locTR.GetString("sDay")
            ElseIf miAxisMins <= 7200 Then
                miAxisMins = 7200
                txtHours.Text = "5 " & locTR.GetString("sDays")
            ElseIf miAxisMins <= 14400 Then
                miAxisMins = 14400
                txtHours.Text = "10 " & locTR.GetString("sDays")
            ElseIf miAxisMins <= 43200 Then
                miAxisMins = 43200
                txtHours.Text = "30 " & locTR.GetString("sDays")
            Else
                miAxisMins = 86400
                txtHours.Text = "60 " & locTR.GetString("sDays")
            End If

            Dim idli As Integer
            If miAxisMins >= 300 Then
                ' Every span of 300 or more is a multiple of 10, so the division is exact: 300
                ' gives 30 and 86400 gives 8640.
                idli = miAxisMins / 10
            Else
                idli = 5
            End If

            miDLINT = idli
            If Not btnZoom.IsChecked Then    ' Not Zooming
                miZoomSpan = 60 * miAxisMins
            End If

            ' Counting whole minutes from 1/1/2000 and adding them back drops the seconds, so
            ' 10:05:42 becomes 10:05:00, and a 60-minute axis then ends at 11:05.
            Dim dtmp As Date = CDate("1/1/2000")
            Dim ldiff As Long = DateDiff(DateInterval.Minute, dtmp, mdStartdate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

            mdStartdate = DateAdd(DateInterval.Minute, ldiff, dtmp)
            mdEndDate = DateAdd(DateInterval.Minute, miAxisMins, mdStartdate)

            Dim bmod As Boolean = False
            If DateTime.Compare(_plantUnit.DLogReadStart, mdStartdate) <> 0 Then
                _plantUnit.DLogReadStart = mdStartdate
                bmod = True
            End If

            If DateTime.Compare(_plantUnit.DLogReadEnd, mdEndDate) <> 0 Then
                _plantUnit.DLogReadEnd = mdEndDate
                bmod = True
            End If

            If _plantUnit.DLogReadInterval <> idli Then
                _plantUnit.DLogReadInterval = idli
                bmod = True
            End If

            ' ClearDataLogs is called only when start, end or interval actually changed, so data
            ' read for another window or interval is not kept.
            If bmod Then
                _plantUnit.ClearDataLogs()
            End If

        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

#End Region

End Class
