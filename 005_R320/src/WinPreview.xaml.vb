' Shows a preview graph for one control source, drawn into a DrawingVisual that the window adds as
' an extra visual child. In cascade mode, GetCascadeInfo fills per-target arrays for up to five
' loops that cascade from the source, and DrawStaticGraph plots each target's setpoint against the
' source output range. In profile mode, GetProfileInfo parses the source loop's setpoint profile
' into parallel time, setpoint and action arrays, and DrawProfileGraph plots setpoint against
' elapsed time. Both modes first size the axis rectangles and the graph rectangle and force a
' layout pass. Only after that do they read screen positions and draw the grid, axes and traces.
' All drawing maps points to screen coordinates with PointToScreen and back into window
' coordinates with PointFromScreen.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Globalization

Partial Public Class WinPreview

    ''' <summary>
    ''' Unit whose Loops collection supplies names, units, limits, cascade links and profiles. It is
    ''' indexed 0 to 31 in this code.
    ''' </summary>
    Private mo315Unit As clsBF315Unit
    ''' <summary>
    ''' Source being previewed: either one of the clsBF315Unit cascade constants or a loop index
    ''' from 0 to 31.
    ''' </summary>
    Private miFromLp As Integer
    ''' <summary>
    ''' Width in pixels of each vertical axis strip. It is also used to offset the axis line and
    ''' ticks inside that strip.
    ''' </summary>
    Private VAxisW As Single
    Private VAxisFont As Single
    Private locCas As System.Resources.ResourceManager
    ''' <summary>
    ''' Holds everything drawn by this window. It is exposed through VisualChildrenCount and
    ''' GetVisualChild.
    ''' </summary>
    Private DVStatic As DrawingVisual
    ''' <summary>
    ''' Output range of the cascade source, in percent, such as 0 to 100, -100 to 0 or -100 to 100.
    ''' It sets the horizontal span of the cascade graph.
    ''' </summary>
    Private OutStart As Single
    Private OutEnd As Single
    ''' <summary>
    ''' Per-target slots 0 to 4, filled in loop-index order by GetCascadeInfo. In profile mode only
    ''' slot 0 of SPMin and SPMax is used.
    ''' </summary>
    Private ProStr(0 To 4) As String
    Private NumDec(0 To 4) As Integer
    ''' <summary>
    ''' An empty string in a slot marks it as unused. The draw routines skip such slots.
    ''' </summary>
    Private LpTo(0 To 4) As String
    Private Units(0 To 4) As String
    Private SPMin(0 To 4) As Single
    Private SPMax(0 To 4) As Single
    Private CascEn(0 To 4) As Boolean
    ''' <summary>
    ''' Axis strips created per drawn axis. Slot 0 is the only one used in profile mode.
    ''' </summary>
    Private rectAxis(0 To 5) As Rectangle
    ''' <summary>
    ''' Colour per data slot (GIdx). The same colour is used for a target's axis, labels and trace.
    ''' </summary>
    Private mcSelectableColors(0 To 5) As System.Windows.Media.Color
    ''' <summary>
    ''' True selects the time-profile preview, and False selects the cascade preview. It is fixed at
    ''' construction.
    ''' </summary>
    Private mbTimePro As Boolean
    ''' <summary>
    ''' Parallel arrays with one entry per parsed profile record: elapsed time in decimal hours,
    ''' setpoint, and action text. They stay Nothing until at least one record parses.
    ''' </summary>
    Private DecEFT() As Single
    Private ProSP() As Single
    Private Action() As String
    ''' <summary>
    ''' Time range of the profile graph in decimal hours, set by SetTimeScale.
    ''' </summary>
    Private mfStartEFT As Single
    Private mfEndEFT As Single

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Only stores the inputs and prepares the visual. Data gathering and drawing wait for Loaded,
    ''' because they need the laid-out controls.
    ''' </summary>
    Public Sub New(ByVal unit As clsBF315Unit, ByVal FromLp As Integer, Optional ByVal TimePro As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mo315Unit = unit
        miFromLp = FromLp
        mbTimePro = TimePro
        ' Localised strings such as sPre, sPrePro and sOutPct come from this resource set, loaded
        ' from the assembly that holds MainWindow.
        locCas = New System.Resources.ResourceManager("R320.CascRes", GetType(MainWindow).Assembly)

        DVStatic = New DrawingVisual
        ' Registering the visual as both a visual and a logical child goes with the
        ' VisualChildrenCount and GetVisualChild overrides. Without these overrides, WPF would not
        ' render it.
        Me.AddVisualChild(DVStatic)
        Me.AddLogicalChild(DVStatic)

    End Sub
    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            ' Adds one to the base count, for DVStatic.
            Return MyBase.VisualChildrenCount + 1
        End Get
    End Property
    Protected Overrides Function GetVisualChild(ByVal Index As Integer) As System.Windows.Media.Visual
        ' The base children keep their indices. DVStatic takes the next index, which makes it the
        ' last child and puts it on top of the window content. Any index past that throws.
        If Index > MyBase.VisualChildrenCount Then
            Throw New ArgumentException("index")

        ElseIf Index = MyBase.VisualChildrenCount Then
            Return DVStatic

        Else
            Return MyBase.GetVisualChild(Index)

        End If

    End Function
    ''' <summary>
    ''' Asks WPF to centre the window on its owner. Any exception is logged to file, and is also
    ''' shown as a message when the debug popup flag is set.
    ''' </summary>
    Private Sub PlaceWindow()
        Try
            Me.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the fixed colour palette, builds the title from the source name, then gathers data and
    ''' draws in whichever mode was chosen at construction.
    ''' </summary>
    Private Sub WinPreview_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        PlaceWindow()
        mcSelectableColors(0) = System.Windows.Media.Colors.Blue
        mcSelectableColors(1) = System.Windows.Media.Colors.Red
        mcSelectableColors(2) = System.Windows.Media.Colors.DarkGreen
        mcSelectableColors(3) = System.Windows.Media.Colors.Purple
        mcSelectableColors(4) = System.Windows.Media.Colors.DarkCyan
        mcSelectableColors(5) = System.Windows.Media.Colors.DarkOrange

        Dim FromLpName As String = ""
        ' The four cascade constants have fixed display names. Any other value from 0 to 31 uses
        ' the loop's alias, and values outside that leave the name empty.
        If miFromLp = clsBF315Unit.PHCasc Then
            FromLpName = "pH"
        ElseIf miFromLp = clsBF315Unit.DOCasc Then
            FromLpName = "DO"
        ElseIf miFromLp = clsBF315Unit.RDCasc Then
            FromLpName = "Redox"
        ElseIf miFromLp = clsBF315Unit.C2Casc Then
            FromLpName = "CO2"
        ElseIf miFromLp >= 0 And miFromLp < 32 Then
            FromLpName = mo315Unit.Loops(miFromLp).AliasName
        End If
        If mbTimePro Then
            lblPre.Text = locCas.GetString("sPrePro") & " " & FromLpName
            GetProfileInfo()
            DrawProfileGraph()
        Else
            lblPre.Text = locCas.GetString("sPre") & " " & FromLpName
            GetCascadeInfo()
            DrawStaticGraph()
        End If
    End Sub
    ''' <summary>
    ''' Sets OutStart and OutEnd from the source's output action, then collects the loops that
    ''' cascade from the source into slots 0 to 4.
    ''' </summary>
    Private Sub GetCascadeInfo()
        ' For a loop, a direct action (with or without enable) gives 0 to 100, a reverse action
        ' gives -100 to 0, and any other action gives the full -100 to 100.
        If miFromLp = clsBF315Unit.PHCasc Then
            OutStart = -100
            OutEnd = 100
        ElseIf miFromLp = clsBF315Unit.DOCasc Then
            Dim i As Integer
            Dim LpType As clsBF315Loop.LpType
            ' For DO, loops 2 to 5 are searched for a primary loop of a DO type. The first match
            ' decides the range and ends the search. If none matches, OutStart and OutEnd keep
            ' their current values.
            For i = 2 To 5
                LpType = mo315Unit.Loops(i).LoopType
                If (LpType = clsBF315Loop.LpType.LT_DO Or LpType = clsBF315Loop.LpType.LT_DGDO Or LpType = clsBF315Loop.LpType.LT_SSDO) And mo315Unit.Loops(i).Primary Then
                    If mo315Unit.Loops(i).OutputAction = clsBF315Loop.Action.AC_DIRECT Or mo315Unit.Loops(i).OutputAction = clsBF315Loop.Action.AC_DIRECT_W_EN Then
                        OutStart = 0.0
                        OutEnd = 100
                        Exit For
                    ElseIf mo315Unit.Loops(i).OutputAction = clsBF315Loop.Action.AC_REVERSE Then
                        OutStart = -100
                        OutEnd = 0.0
                        Exit For
                    Else
                        OutStart = -100
                        OutEnd = 100
                        Exit For
                    End If
                End If
            Next i
        ElseIf miFromLp = clsBF315Unit.RDCasc Then
            OutStart = -100
            OutEnd = 100
        ElseIf miFromLp = clsBF315Unit.C2Casc Then
            OutStart = 0.0
            OutEnd = 100
        ElseIf miFromLp >= 0 And miFromLp < 32 Then
            If mo315Unit.Loops(miFromLp).OutputAction = clsBF315Loop.Action.AC_DIRECT Or mo315Unit.Loops(miFromLp).OutputAction = clsBF315Loop.Action.AC_DIRECT_W_EN Then
                OutStart = 0.0
                OutEnd = 100
            ElseIf mo315Unit.Loops(miFromLp).OutputAction = clsBF315Loop.Action.AC_REVERSE Then
                OutStart = -100
                OutEnd = 0.0
            Else
                OutStart = -100
                OutEnd = 100
            End If
        End If

        ' Only LpTo and Units are cleared here. The other arrays keep old values, but they are
        ' only read for slots whose LpTo is non-empty.
        Dim qty As Integer = 0
        Dim i2 As Integer
        Dim j As Integer
        For i2 = 0 To 4
            LpTo(i2) = ""
            Units(i2) = ""
        Next i2
        ' Collects targets in loop-index order. For example, if loops 3 and 9 cascade from the
        ' source, they fill slots 0 and 1. Collection stops at five targets, so any later ones are
        ' not shown.
        For j = 0 To 31
            If mo315Unit.Loops(j).CascadeFrom = miFromLp Then
                LpTo(qty) = mo315Unit.Loops(j).LpName
                Units(qty) = mo315Unit.Loops(j).Units
                SPMin(qty) = mo315Unit.Loops(j).SPLowLimit
                SPMax(qty) = mo315Unit.Loops(j).SPHighLimit
                ProStr(qty) = mo315Unit.Loops(j).CascadeProfile
                NumDec(qty) = mo315Unit.Loops(j).DecimalPlaces
                CascEn(qty) = mo315Unit.Loops(j).CascadeEnable
                qty += 1
            End If
            If qty >= 5 Then Exit For
        Next
    End Sub
    ''' <summary>
    ''' Does nothing while the window is not visible. Layout must be complete before any
    ''' PointToScreen call, so the panel is rebuilt and laid out first and only then drawn.
    ''' </summary>
    Private Sub DrawStaticGraph()
        If Me.Visibility = Windows.Visibility.Visible Then
            Dim qty As Integer = 0
            Dim i As Integer
            For i = 0 To 4
                If LpTo(i) <> "" Then qty += 1
            Next i
            Dim ScreenWidth As Single
            pnlTrend.BeginInit()
            rectTAxis.Height = 24
            VAxisW = 40
            VAxisFont = 12
            ScreenWidth = pnlTrend.ActualWidth
            ' The panel is emptied and refilled, so repeated calls do not pile up old axis strips.
            pnlTrend.Children.Clear()
            pnlTrend.Children.Add(pnlGraph)
            ' The graph takes the panel width left over after one axis strip per target. For
            ' example, with an 800 wide panel and 3 targets, it is 800 - 120 = 680.
            rectGraph.Width = ScreenWidth - qty * VAxisW
            rectGraph.Height = pnlTrend.ActualHeight - rectTAxis.ActualHeight - rectHeader.ActualHeight
            Dim idx As Integer = 0
            For i = 0 To qty - 1
                rectAxis(i) = New Rectangle
                rectAxis(i).Width = VAxisW
                rectAxis(i).Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &HFF, &HFF, &HFF))
                ' Inserting at the front places the axis strips before pnlGraph in the panel's
                ' child order.
                pnlTrend.Children.Insert(idx, rectAxis(i))
                idx += 1
            Next i
            pnlTrend.EndInit()
            pnlTrend.InvalidateArrange()
            ' Forces a synchronous layout so that ActualWidth, ActualHeight and screen positions
            ' reflect the new sizes before drawing starts.
            pnlTrend.UpdateLayout()
            Dim dc As DrawingContext
            ' RenderOpen discards whatever DVStatic held before. The new content takes effect when
            ' dc.Close is called.
            dc = DVStatic.RenderOpen()
            DrawGridLines(dc)
            idx = 0
            For i = 0 To 4
                If LpTo(i) <> "" Then
                    ' idx counts axis strips actually drawn, while i is the data slot. Skipped
                    ' slots therefore leave no gaps between axes.
                    DrawVerticalAxis(dc, idx, i)
                    idx += 1
                End If
            Next i
            DrawOutputAxis(dc)
            For i = 0 To 4
                If LpTo(i) <> "" Then DrawTrace(dc, i)
            Next i
            dc.Close()
        End If
    End Sub
    ''' <summary>
    ''' Uses the en-us culture so a "." decimal separator is accepted whatever the user's locale.
    ''' Only success is reported, and the parsed value is discarded.
    ''' </summary>
    Private Function IsNumericUS(ByVal InpStr As String) As Boolean
        Dim usCulture As New System.Globalization.CultureInfo("en-us")
        Dim dblTemp As Single
        Return Single.TryParse(InpStr, Globalization.NumberStyles.Float, usCulture, dblTemp)
    End Function
    ''' <summary>
    ''' Parses records of the form delay|setpoint|action; one after another. For example,
    ''' "0.5|20|RAMP;1.0|30|STEP;" gives DecEFT 0.5 and 1.0, ProSP 20 and 30, and Action RAMP and
    ''' STEP.
    ''' </summary>
    Private Sub GetProfileInfo()
        Dim ProfileString As String
        Dim Delay As String
        Dim SP As String
        Dim Act As String
        Dim i As Integer = 0
        Dim usCulture As New System.Globalization.CultureInfo("en-us")

        ' A negative source (a cascade constant) is not parsed, so the arrays stay Nothing and
        ' SetVerticalScale later returns False.
        If miFromLp >= 0 Then
            ProfileString = mo315Unit.Loops(miFromLp).SetpointProfile
            Dim TabPos As Integer = InStr(ProfileString, "|")
            ' InStr is 1-based. A separator at position 1, meaning an empty field, or no separator
            ' at all ends parsing.
            Do While TabPos > 1
                Delay = Microsoft.VisualBasic.Left(ProfileString, TabPos - 1)
                ProfileString = Right(ProfileString, Len(ProfileString) - TabPos)
                TabPos = InStr(ProfileString, "|")
                If TabPos > 1 Then
                    SP = Microsoft.VisualBasic.Left(ProfileString, TabPos - 1)
                    ProfileString = Right(ProfileString, Len(ProfileString) - TabPos)
                    TabPos = InStr(ProfileString, ";")
                    If TabPos > 1 Then
                        Act = Microsoft.VisualBasic.Left(ProfileString, TabPos - 1)
                        ProfileString = Right(ProfileString, Len(ProfileString) - TabPos)
                        ' A record whose delay or setpoint is not a number is dropped, but parsing
                        ' carries on with the next record. Because of this, i counts only kept
                        ' records.
                        If IsNumericUS(Delay) And IsNumericUS(SP) Then
                            If i = 0 Then
                                ' The first kept record replaces any existing arrays. Later
                                ' records grow all three arrays together, so their indices always
                                ' match.
                                ReDim DecEFT(0 To 0)
                                ReDim ProSP(0 To 0)
                                ReDim Action(0 To 0)
                            Else
                                ReDim Preserve DecEFT(0 To i)
                                ReDim Preserve ProSP(0 To i)
                                ReDim Preserve Action(0 To i)
                            End If
                            ' Converts with the same en-us culture that IsNumericUS validated
                            ' with.
                            DecEFT(i) = Convert.ToSingle(Delay, usCulture)
                            ProSP(i) = Convert.ToSingle(SP, usCulture)
                            Action(i) = Act
                            i += 1
                        End If
                    End If
                End If
                TabPos = InStr(ProfileString, "|")
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Rounds a positive value up to the next step of the 1-2-5 series that starts at 0.1. For
    ''' example, 37 passes 10 and 20 and returns 50, and 0.15 returns 0.2. Zero or negative values
    ''' return 0.1.
    ''' </summary>
    Private Function PickMaxScale(ByVal num As Single) As Single
        Dim retScale As Single
        Dim baseScale As Single
        baseScale = 0.1
        Do While baseScale < 10000
            If num <= baseScale Then
                retScale = baseScale
                Exit Do
            ElseIf num <= (2 * baseScale) Then
                retScale = 2 * baseScale
                Exit Do
            ElseIf num <= (5 * baseScale) Then
                retScale = 5 * baseScale
                Exit Do
            End If
            baseScale *= 10
        Loop
        ' Values above 5000 run the loop out at 10000, so the result is capped there.
        If baseScale >= 10000 Then retScale = 10000
        Return retScale
    End Function
    ''' <summary>
    ''' Negative values are rounded away from zero on the same series, so -3 gives -5. Zero and
    ''' positive values give 0, which keeps zero on the axis.
    ''' </summary>
    Private Function PickMinScale(ByVal num As Single) As Single
        If num < 0 Then
            num = -num
            num = PickMaxScale(num)
            Return -num
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Fills SPMax(0) and SPMin(0) for the profile axis. It returns False when no profile record
    ''' was parsed, and the caller then skips drawing.
    ''' </summary>
    Private Function SetVerticalScale() As Boolean
        Dim MxSPVal As Single = 0
        Dim MnSPVal As Single = 0
        If Not ProSP Is Nothing Then
            ' With two or more records, the range is the widest rounded extent. For example,
            ' setpoints 20, 37 and -3 give 0 to 50 from the maxima and -5 from the minima, so the
            ' range is -5 to 50. Because both bounds start at 0, zero always stays inside the
            ' range.
            If UBound(ProSP) > 0 Then
                Dim NewScale As Single
                Dim i As Integer
                For i = 0 To UBound(ProSP)
                    If IsNumeric(ProSP(i)) Then
                        NewScale = ProSP(i)
                    Else
                        NewScale = 0
                    End If
                    If PickMaxScale(NewScale) > MxSPVal Then MxSPVal = PickMaxScale(NewScale)
                    If PickMinScale(NewScale) < MnSPVal Then MnSPVal = PickMinScale(NewScale)
                Next i
                SPMax(0) = MxSPVal
                SPMin(0) = MnSPVal
            Else
                ' A single record gets a default 0 to 100 range.
                SPMax(0) = 100
                SPMin(0) = 0
            End If
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sets the time range from the first and last entries of DecEFT, so the entries are expected
    ''' in ascending order. A single record gets 0 to 2 hours.
    ''' </summary>
    Private Sub SetTimeScale()
        If Not DecEFT Is Nothing Then
            If UBound(DecEFT) > 0 Then
                Dim tVal As Single
                tVal = DecEFT(0)
                ' Start is truncated down to a whole hour, and end is rounded up to the next
                ' whole hour. For example, 0.4..2.5 becomes 0..3.
                mfStartEFT = System.Math.Truncate(tVal)
                tVal = DecEFT(UBound(DecEFT))
                mfEndEFT = System.Math.Ceiling(tVal)
                ' Keeps the range at least one hour wide so that the divisions in DrawTrace are
                ' never by zero.
                If mfStartEFT = mfEndEFT Then mfEndEFT = mfStartEFT + 1
            Else
                mfStartEFT = 0
                mfEndEFT = 2
            End If
        End If
    End Sub
    ''' <summary>
    ''' Profile counterpart of DrawStaticGraph, with one axis in slot 0. The scales must be set
    ''' before drawing, because the axis labels and the trace read SPMin, SPMax, mfStartEFT and
    ''' mfEndEFT.
    ''' </summary>
    Private Sub DrawProfileGraph()
        If Not SetVerticalScale() Then Exit Sub
        SetTimeScale()
        Dim qty As Integer = 1
        Dim ScreenWidth As Single
        pnlTrend.BeginInit()
        rectTAxis.Height = 24
        VAxisW = 40
        VAxisFont = 12
        ScreenWidth = pnlTrend.ActualWidth
        pnlTrend.Children.Clear()
        pnlTrend.Children.Add(pnlGraph)
        rectGraph.Width = ScreenWidth - qty * VAxisW
        rectGraph.Height = pnlTrend.ActualHeight - rectTAxis.ActualHeight - rectHeader.ActualHeight
        rectAxis(0) = New Rectangle
        rectAxis(0).Width = VAxisW
        rectAxis(0).Fill = New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &HFF, &HFF, &HFF))

        pnlTrend.Children.Insert(0, rectAxis(0))
        pnlTrend.EndInit()
        pnlTrend.InvalidateArrange()
        pnlTrend.UpdateLayout()

        Dim dc As DrawingContext
        dc = DVStatic.RenderOpen()

        DrawGridLines(dc)
        DrawVerticalAxis(dc, 0, 0)
        DrawTimeAxis(dc)
        DrawTrace(dc, 0)

        dc.Close()
    End Sub
    ''' <summary>
    ''' Draws six horizontal dashed lines (five bands) and vertical lines. Cascade mode has five
    ''' columns to match its output labels at fifths, and profile mode has four to match its time
    ''' labels at quarters.
    ''' </summary>
    Private Sub DrawGridLines(ByVal dc As DrawingContext)
        Dim GridlinePen As New Pen(System.Windows.Media.Brushes.LightGray, 1)

        GridlinePen.DashStyle = DashStyles.Dash
        Dim toPosition As Point
        Dim fmPosition As Point
        Dim graphTopLeft As Point
        Dim graphBottomRight As Point
        graphTopLeft = rectGraph.PointToScreen(New Point(0, 0))
        graphBottomRight = rectGraph.PointToScreen(New Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
        Dim interval As Single
        interval = (graphBottomRight.Y - graphTopLeft.Y) / 5
        Dim xInterval As Single
        Dim xIntervals As Integer
        If Not mbTimePro Then
            xInterval = (graphBottomRight.X - graphTopLeft.X) / 5
            xIntervals = 5
        Else
            xInterval = (graphBottomRight.X - graphTopLeft.X) / 4
            xIntervals = 4
        End If
        ' A 0.5 guideline makes one-pixel lines snap to device pixels instead of blurring across
        ' two. The set applies to every line drawn until dc.Pop.
        Dim Offset As Single = 0.5
        Dim guideset As New System.Windows.Media.GuidelineSet()
        guideset.GuidelinesX.Add(Offset)
        guideset.GuidelinesY.Add(Offset)
        dc.PushGuidelineSet(guideset)
        Dim i As Integer
        For i = 0 To 5
            fmPosition.X = graphTopLeft.X
            fmPosition.Y = graphTopLeft.Y + (interval * i)
            toPosition.X = graphBottomRight.X
            toPosition.Y = fmPosition.Y
            ' Points are computed in screen space and converted into the window's space, which is
            ' where DVStatic draws.
            fmPosition = Me.PointFromScreen(fmPosition)
            toPosition = Me.PointFromScreen(toPosition)
            dc.DrawLine(GridlinePen, fmPosition, toPosition)
        Next i
        For i = 0 To xIntervals
            fmPosition.Y = graphTopLeft.Y
            fmPosition.X = graphTopLeft.X + (xInterval * i)
            toPosition.Y = graphBottomRight.Y
            toPosition.X = fmPosition.X
            fmPosition = Me.PointFromScreen(fmPosition)
            toPosition = Me.PointFromScreen(toPosition)

            dc.DrawLine(GridlinePen, fmPosition, toPosition)
        Next i
        dc.Pop()

    End Sub
    ''' <summary>
    ''' Pos picks the axis strip to draw in, and GIdx picks the data slot and colour. The axis line
    ''' sits 5 pixels inside the strip's right edge, with 5-pixel ticks to its left.
    ''' </summary>
    Private Sub DrawVerticalAxis(ByVal dc As DrawingContext, ByVal Pos As Integer, ByVal GIdx As Integer)
        Dim VBlackPen As New Pen(New SolidColorBrush(mcSelectableColors(GIdx)), 1)
        Dim ptFrom As Point
        Dim ptTo As Point
        Dim ptText As Point
        Dim graphTopLeft As Point
        Dim graphBottomLeft As Point
        Dim axisTopLeft As Point
        graphTopLeft = rectGraph.PointToScreen(New Point(0, 0))
        graphBottomLeft = rectGraph.PointToScreen(New Point(0, rectGraph.ActualHeight))
        axisTopLeft = rectAxis(Pos).PointToScreen(New Point(0, 0))
        Dim x As Single
        x = CType(axisTopLeft.X, Single)
        Dim interval As Single
        interval = (graphBottomLeft.Y - graphTopLeft.Y) / 5

        ptFrom.X = x + VAxisW - 5
        ptTo.X = x + VAxisW - 5
        ptFrom.Y = graphTopLeft.Y
        ptTo.Y = graphBottomLeft.Y
        Dim Offset As Single = 0.5
        Dim guideset As New System.Windows.Media.GuidelineSet()
        guideset.GuidelinesX.Add(Offset)
        guideset.GuidelinesY.Add(Offset)
        dc.PushGuidelineSet(guideset)
        ptFrom = Me.PointFromScreen(ptFrom)
        ptTo = Me.PointFromScreen(ptTo)
        dc.DrawLine(VBlackPen, ptFrom, ptTo)

        Dim i As Integer
        For i = 0 To 5
            ptFrom.X = x + VAxisW - 10
            ptTo.X = x + VAxisW - 5
            ptFrom.Y = graphTopLeft.Y + i * interval
            ptTo.Y = ptFrom.Y
            ptText.X = axisTopLeft.X + 2
            ptText.Y = ptFrom.Y - 6
            ptFrom = Me.PointFromScreen(ptFrom)
            ptTo = Me.PointFromScreen(ptTo)
            dc.DrawLine(VBlackPen, ptFrom, ptTo)
            Dim NumStr As String
            Dim Num As Single
            ' Labels run from SPMax at the top (i = 0) down to SPMin at the bottom. For example, 0
            ' to 50 gives 50, 40, 30, 20, 10 and 0.
            Num = SPMin(GIdx) + (SPMax(GIdx) - SPMin(GIdx)) / 5 * (5 - i)
            If Not mbTimePro Then
                ' Cascade labels use the target loop's own decimal places, while profile labels
                ' always use one decimal place.
                NumStr = Num.ToString("F" & NumDec(GIdx))
            Else
                NumStr = Num.ToString("F1")
            End If
            Dim formText As FormattedText
            formText = New FormattedText(NumStr, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), VAxisFont, New SolidColorBrush(mcSelectableColors(GIdx)))
            dc.DrawText(formText, Me.PointFromScreen(ptText))
        Next i
        ' The name is drawn 34 pixels above the graph and the units 22 pixels above, both inside
        ' the header area.
        ptText.Y = graphTopLeft.Y - 34
        Dim LbStr As String
        If Not mbTimePro Then
            LbStr = LpTo(GIdx)
        Else
            LbStr = mo315Unit.Loops(miFromLp).LpName
        End If

        Dim formText3 As FormattedText
        formText3 = New FormattedText(LbStr, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), VAxisFont, New SolidColorBrush(mcSelectableColors(GIdx)))
        dc.DrawText(formText3, Me.PointFromScreen(ptText))
        ptText.Y = graphTopLeft.Y - 22
        Dim UnStr As String
        If Not mbTimePro Then
            UnStr = Units(GIdx)
        Else
            UnStr = mo315Unit.Loops(miFromLp).Units
        End If

        Dim formText2 As FormattedText
        formText2 = New FormattedText(UnStr, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), VAxisFont, New SolidColorBrush(mcSelectableColors(GIdx)))
        dc.DrawText(formText2, Me.PointFromScreen(ptText))
        dc.Pop()

    End Sub
    ''' <summary>
    ''' Labels the horizontal cascade axis at fifths of the output range. For example, -100 to 0
    ''' gives -100, -80, -60, -40, -20 and 0.
    ''' </summary>
    Private Sub DrawOutputAxis(ByVal dc As DrawingContext)
        Dim ptText As Point
        Dim graphBottomLeft As Point
        Dim graphBottomRight As Point
        Dim formText As FormattedText = Nothing

        graphBottomLeft = rectGraph.PointToScreen(New Point(0, rectGraph.ActualHeight))
        graphBottomRight = rectGraph.PointToScreen(New Point(rectGraph.ActualWidth, rectGraph.ActualHeight))

        Dim xInterval As Single
        xInterval = (graphBottomRight.X - graphBottomLeft.X) / 5
        Dim FontSize As Single
        FontSize = 12
        If Not mbTimePro Then
            ' The axis title is created only in cascade mode, which is the only mode that calls
            ' this method.
            formText = New FormattedText(locCas.GetString("sOutPct"), CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        End If
        ptText.X = graphBottomLeft.X + rectGraph.ActualWidth / 2 - 10
        ptText.Y = graphBottomLeft.Y + 25
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        Dim str As String

        str = Format(OutStart, "##0.0")
        formText = New FormattedText(str, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X
        ptText.Y = graphBottomLeft.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        str = Format(OutEnd, "##0.0")
        formText = New FormattedText(str, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ' The end label is pulled 32 pixels left of the right edge so it stays inside the graph
        ' width.
        ptText.X = graphBottomRight.X - 32
        ptText.Y = graphBottomRight.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))

        str = Format(OutStart + (OutEnd - OutStart) / 5, "##0.0")
        formText = New FormattedText(str, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X + xInterval * 1 - 10
        ptText.Y = graphBottomLeft.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        str = Format(OutStart + (OutEnd - OutStart) * 2 / 5, "##0.0")
        formText = New FormattedText(str, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X + xInterval * 2 - 10
        ptText.Y = graphBottomLeft.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        str = Format(OutStart + (OutEnd - OutStart) * 3 / 5, "##0.0")
        formText = New FormattedText(str, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X + xInterval * 3 - 10
        ptText.Y = graphBottomLeft.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        str = Format(OutStart + (OutEnd - OutStart) * 4 / 5, "##0.0")
        formText = New FormattedText(str, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X + xInterval * 4 - 10
        ptText.Y = graphBottomLeft.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))

    End Sub
    ''' <summary>
    ''' Converts decimal hours to h:mm. For example, 2.75 becomes 165 minutes, which gives "2:45".
    ''' CInt rounds to whole minutes, so 1.999 becomes "2:00".
    ''' </summary>
    Private Function DecEFTToHrMn(ByVal DecEFT As Single) As String
        Dim EFT As Integer = CInt(DecEFT * 60)
        Dim Hr As Integer = EFT \ 60
        EFT = EFT Mod 60
        Return Hr & ":" & Format(EFT, "00")
    End Function
    ''' <summary>
    ''' Labels the profile time axis at quarters of the range. For example, 0 to 3 hours gives 0:00,
    ''' 0:45, 1:30, 2:15 and 3:00, matching the four grid columns.
    ''' </summary>
    Private Sub DrawTimeAxis(ByVal dc As DrawingContext)
        Dim ptText As Point
        Dim graphBottomLeft As Point
        Dim graphBottomRight As Point
        Dim formText As FormattedText
        Dim T As String
        graphBottomLeft = rectGraph.PointToScreen(New Point(0, rectGraph.ActualHeight))
        graphBottomRight = rectGraph.PointToScreen(New Point(rectGraph.ActualWidth, rectGraph.ActualHeight))

        Dim xInterval As Single
        xInterval = (graphBottomRight.X - graphBottomLeft.X) / 4
        Dim FontSize As Single
        FontSize = 12
        formText = New FormattedText("EFT", CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X + 0
        ptText.Y = graphBottomLeft.Y + 25
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        T = DecEFTToHrMn(mfStartEFT)
        formText = New FormattedText(T, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X - 10
        ptText.Y = graphBottomLeft.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        T = DecEFTToHrMn(mfEndEFT)
        formText = New FormattedText(T, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomRight.X - 32
        ptText.Y = graphBottomRight.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        T = DecEFTToHrMn((mfStartEFT + mfEndEFT) / 2)
        formText = New FormattedText(T, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X + xInterval * 2 - 10
        ptText.Y = graphBottomLeft.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        T = DecEFTToHrMn(3 * mfStartEFT / 4 + mfEndEFT / 4)
        formText = New FormattedText(T, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X + xInterval * 1 - 10
        ptText.Y = graphBottomLeft.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))
        T = DecEFTToHrMn(mfStartEFT / 4 + 3 * mfEndEFT / 4)
        formText = New FormattedText(T, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface("Arial"), FontSize, New SolidColorBrush(System.Windows.Media.Color.FromArgb(&HFF, &H3D, &H3D, &H3F)))
        ptText.X = graphBottomLeft.X + xInterval * 3 - 10
        ptText.Y = graphBottomLeft.Y + 5
        dc.DrawText(formText, Me.PointFromScreen(ptText))

    End Sub
    ''' <summary>
    ''' Plots one trace as connected segments, in coordinates relative to the graph's top-left
    ''' corner. Y is inverted, so a setpoint equal to SPMin lies on the bottom edge and SPMax on the
    ''' top edge.
    ''' </summary>
    Private Sub DrawTrace(ByVal dc As DrawingContext, ByVal GIdx As Integer)
        Dim Pen As New Pen(New SolidColorBrush(mcSelectableColors(GIdx)), 1)
        Dim ptFrom As Point
        Dim ptTo As Point
        Dim ptToScreen As Point
        Dim graphTopLeft As Point
        Dim Width As Single
        Dim Height As Single
        graphTopLeft = rectGraph.PointToScreen(New Point(0, 0))
        Width = CType(rectGraph.ActualWidth, Single)
        Height = CType(rectGraph.ActualHeight, Single)
        Dim SPMax As Single
        Dim SPMin As Single

        ' These locals shadow the field arrays, so the fields are reached through Me.
        SPMax = Me.SPMax(GIdx)
        SPMin = Me.SPMin(GIdx)
        Dim SP As Single
        Dim prev_pt As Point
        If Not mbTimePro Then
            ' The trace is solid when the target's cascade is enabled and dashed when it is
            ' disabled. The profile branch below does the same with the source loop's
            ' ProfileEnabled.
            If CascEn(GIdx) Then
                Pen.DashStyle = DashStyles.Solid
            Else
                Pen.DashStyle = DashStyles.Dash
            End If
            prev_pt.X = 0
            prev_pt.Y = Height - Height * ((PublicData.CalcCascadeSP(ProStr(GIdx), OutStart, SPMin, SPMax) - SPMin) / (SPMax - SPMin))
            Dim i As Integer
            Dim Out As Single
            ' Samples 101 evenly spaced outputs from OutStart to OutEnd. For example, with 0 to
            ' 100, output i maps to x = Width * i / 100.
            For i = 1 To 100
                Out = OutStart + (OutEnd - OutStart) * i / 100
                ptTo.X = Width * i / 100
                SP = PublicData.CalcCascadeSP(ProStr(GIdx), Out, SPMin, SPMax)
                SP = (SP - SPMin) / (SPMax - SPMin)
                ptTo.Y = Height - Height * SP
                ptFrom = Me.PointFromScreen(graphTopLeft + CType(prev_pt, Vector))
                ptToScreen = Me.PointFromScreen(graphTopLeft + CType(ptTo, Vector))
                dc.DrawLine(Pen, ptFrom, ptToScreen)
                prev_pt.X = ptTo.X
                prev_pt.Y = ptTo.Y
            Next i
        Else
            If mo315Unit.Loops(miFromLp).ProfileEnabled Then
                Pen.DashStyle = DashStyles.Solid
            Else
                Pen.DashStyle = DashStyles.Dash
            End If
            ' Profile points are placed by elapsed time within mfStartEFT to mfEndEFT. For
            ' example, with a range of 0 to 3 hours, 1.5 hours sits at half the width.
            prev_pt.X = (DecEFT(0) - mfStartEFT) * Width / (mfEndEFT - mfStartEFT)
            prev_pt.Y = Height - Height * (ProSP(0) - SPMin) / (SPMax - SPMin)
            Dim i As Integer
            For i = 1 To UBound(DecEFT)
                ' The action of the record being reached decides the shape. STEP holds the
                ' previous setpoint flat up to this time and then jumps vertically. Any other
                ' action draws a straight ramp from the previous point.
                If UCase(Action(i)) = "STEP" Then
                    ptTo.X = (DecEFT(i) - mfStartEFT) * Width / (mfEndEFT - mfStartEFT)
                    ptTo.Y = Height - Height * (ProSP(i - 1) - SPMin) / (SPMax - SPMin)
                    ptFrom = Me.PointFromScreen(graphTopLeft + CType(prev_pt, Vector))
                    ptToScreen = Me.PointFromScreen(graphTopLeft + CType(ptTo, Vector))
                    dc.DrawLine(Pen, ptFrom, ptToScreen)
                    prev_pt.X = ptTo.X
                    prev_pt.Y = ptTo.Y
                    ptTo.X = (DecEFT(i) - mfStartEFT) * Width / (mfEndEFT - mfStartEFT)
                    ptTo.Y = Height - Height * (ProSP(i) - SPMin) / (SPMax - SPMin)
                    ptFrom = Me.PointFromScreen(graphTopLeft + CType(prev_pt, Vector))
                    ptToScreen = Me.PointFromScreen(graphTopLeft + CType(ptTo, Vector))
                    dc.DrawLine(Pen, ptFrom, ptToScreen)
                    prev_pt.X = ptTo.X
                    prev_pt.Y = ptTo.Y
                Else
                    ptTo.X = (DecEFT(i) - mfStartEFT) * Width / (mfEndEFT - mfStartEFT)
                    ptTo.Y = Height - Height * (ProSP(i) - SPMin) / (SPMax - SPMin)
                    ptFrom = Me.PointFromScreen(graphTopLeft + CType(prev_pt, Vector))
                    ptToScreen = Me.PointFromScreen(graphTopLeft + CType(ptTo, Vector))
                    dc.DrawLine(Pen, ptFrom, ptToScreen)
                    prev_pt.X = ptTo.X
                    prev_pt.Y = ptTo.Y
                End If
            Next i
        End If
    End Sub
End Class
