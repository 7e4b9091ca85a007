' Draws a trend chart of up to twelve loops and handles the buttons and time-span menu that change
' what it shows. Every position is worked out in screen coordinates from rectGraph and rectAxis,
' then converted into UCTrend coordinates before drawing. btnZoom.IsChecked chooses the window:
' mfTrendHigh/mfTrendLow, miAxisMins and mdStartdate when unchecked, or mfZoomMax/mfZoomMin,
' miZoomSpan and mdZoomStart when checked. DrawGraphs opens DVTraces and calls DrawTrace for each
' enabled slot, and DrawCursor redraws DVCursor. The summary and single buttons set miAxisMode,
' which SetButtonHighlight reads. The time-span menu items set miAxisMins and then call
' SetTimeAxis, which either redraws or clears the data logs.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class TrendView
    Inherits UserControl

    Private Sub DrawVerticalAxis(ByVal dc As DrawingContext, ByVal Pos As Integer, ByVal GIdx As Integer)
        Try
            Dim pen As New System.Windows.Media.Pen(New SolidColorBrush(mcSelectableColors(mcTrendColorIdx(GIdx))), 1.0)

            ' rectGraph and rectAxis(Pos) are different elements, so screen coordinates serve as
            ' their common frame.
            Dim TopLeft As Point = rectGraph.PointToScreen(New Point(0, 0))
            Dim BottomLeft As Point = rectGraph.PointToScreen(New Point(0, rectGraph.ActualHeight))

            Dim AxisTopLeft As Point = rectAxis(Pos).PointToScreen(New Point(0, 0))

            Dim LeftSideX As Single = AxisTopLeft.X
            ' Five equal intervals span the graph height. For example, 300 px gives 60 px between
            ' ticks, with ticks at 0, 60, …, 300.
            Dim NumSpaces As Single = ((BottomLeft.Y) - TopLeft.Y) / 5

            Dim StartPoint As Point
            Dim EndPoint As Point
            Dim TextPoint As Point

            Dim i As Integer
            Dim tickPos As Single

            StartPoint.X = LeftSideX + VAxisW - 5
            EndPoint.X = LeftSideX + VAxisW - 5
            StartPoint.Y = TopLeft.Y
            EndPoint.Y = BottomLeft.Y

            ' Guidelines at 0.5 snap the 1 px lines to device pixels so they are not blurred
            ' across two pixels. The push is matched by the Pop after the labels.
            Dim offset As Single = 0.5
            Dim set1 As New System.Windows.Media.GuidelineSet()
            set1.GuidelinesX.Add(offset)
            set1.GuidelinesY.Add(offset)
            dc.PushGuidelineSet(set1)

            StartPoint = UCTrend.PointFromScreen(StartPoint)
            EndPoint = UCTrend.PointFromScreen(EndPoint)

            dc.DrawLine(pen, StartPoint, EndPoint)

            ' Decimal places come from the loop but drop for large top-of-scale values. For
            ' example, TickVal 1500 with 3 places becomes 2 at the first test and then 1 at the
            ' second. Any value of 10000 or more shows no decimals.
            Dim DecPlaces As Integer = _plantUnit.Loops(miTrendLoop(GIdx)).DecimalPlaces
            Dim TickVal As Single
            If btnZoom.IsChecked = False Then
                TickVal = mfTrendHigh(GIdx)
            Else
                TickVal = mfZoomMax(GIdx)
            End If
            If TickVal >= 100 And DecPlaces >= 3 Then DecPlaces = 2
            If TickVal >= 1000 And DecPlaces >= 2 Then DecPlaces = 1
            If TickVal >= 10000 Then DecPlaces = 0

            ' i = 0 is the top tick. Each tick is a 5 px stub from VAxisW-10 to VAxisW-5, ending
            ' on the axis line.
            For i = 0 To 5
                StartPoint.X = LeftSideX + VAxisW - 10
                EndPoint.X = LeftSideX + VAxisW - 5
                StartPoint.Y = TopLeft.Y + i * NumSpaces
                EndPoint.Y = StartPoint.Y
                StartPoint = UCTrend.PointFromScreen(StartPoint)
                EndPoint = UCTrend.PointFromScreen(EndPoint)

                If mbSingleView = True Then
                    TextPoint.X = AxisTopLeft.X + 2
                Else
                    TextPoint.X = AxisTopLeft.X
                End If
                ' Labels sit below the label strip (rectLbls height) and are shifted up 5 px
                ' relative to their tick.
                TextPoint.Y = AxisTopLeft.Y - 5 + (i * NumSpaces) + rectLbls.ActualHeight

                dc.DrawLine(pen, StartPoint, EndPoint)
                If btnZoom.IsChecked = False Then
                    ' The tick value is low + (range/5)·(5-i), so the labels run from high down to
                    ' low. For example, low 0 and high 100 give 100, 80, 60, 40, 20, 0.
                    tickPos = mfTrendLow(GIdx) + ((mfTrendHigh(GIdx) - mfTrendLow(GIdx)) / 5) * (5 - i)
                Else
                    tickPos = mfZoomMin(GIdx) + ((mfZoomMax(GIdx) - mfZoomMin(GIdx)) / 5) * (5 - i)
                End If

                ' Fixed-point format with DecPlaces digits, for example "F1" for one decimal.
                Dim TickText As String = tickPos.ToString("F" & DecPlaces)
                Dim ftxt As FormattedText

                ftxt = New FormattedText(TickText, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, New SolidColorBrush(mcSelectableColors(mcTrendColorIdx(GIdx))))
                dc.DrawText(ftxt, UCTrend.PointFromScreen(TextPoint))
            Next

            ' In single view the name goes 6 px above the axis top; otherwise it goes 20 px above.
            ' In both cases the units are drawn 10 px below the name.
            If mbSingleView = True Then
                TextPoint.X = AxisTopLeft.X + 1
                TextPoint.Y = AxisTopLeft.Y - 6
                Dim stxt As String = _plantUnit.Loops(miTrendLoop(GIdx)).LpName
                Dim ftxt As FormattedText = New FormattedText(stxt, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("ArialBold"), VAxisFont, New SolidColorBrush(mcSelectableColors(mcTrendColorIdx(GIdx))))
                dc.DrawText(ftxt, UCTrend.PointFromScreen(TextPoint))
                TextPoint.Y = TextPoint.Y + 10
                ' Units are looked up by their upper-cased text. The raw Units string is used when
                ' the lookup gives an empty result (in VB, Nothing compares equal to "") or when
                ' the loop index is 24 or more. Or evaluates both sides.
                If PublicData.LocRM.GetString(_plantUnit.Loops(miTrendLoop(GIdx)).Units.ToUpper) = "" Or miTrendLoop(GIdx) >= 24 Then
                    stxt = _plantUnit.Loops(miTrendLoop(GIdx)).Units
                Else
                    stxt = PublicData.LocRM.GetString(_plantUnit.Loops(miTrendLoop(GIdx)).Units.ToUpper)
                End If
                ftxt = New FormattedText(stxt, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("ArialBold"), VAxisFont, New SolidColorBrush(mcSelectableColors(mcTrendColorIdx(GIdx))))
                dc.DrawText(ftxt, UCTrend.PointFromScreen(TextPoint))
            Else
                TextPoint.X = AxisTopLeft.X
                TextPoint.Y = AxisTopLeft.Y - 20
                Dim stxt As String = _plantUnit.Loops(miTrendLoop(GIdx)).LpName
                Dim ftxt As FormattedText = New FormattedText(stxt, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, New SolidColorBrush(mcSelectableColors(mcTrendColorIdx(GIdx))))
                dc.DrawText(ftxt, UCTrend.PointFromScreen(TextPoint))
                TextPoint.Y = TextPoint.Y + 10
                If PublicData.LocRM.GetString(_plantUnit.Loops(miTrendLoop(GIdx)).Units.ToUpper) = "" Or miTrendLoop(GIdx) >= 24 Then
                    stxt = _plantUnit.Loops(miTrendLoop(GIdx)).Units
                Else
                    stxt = PublicData.LocRM.GetString(_plantUnit.Loops(miTrendLoop(GIdx)).Units.ToUpper)
                End If
                ftxt = New FormattedText(stxt, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("ArialBold"), VAxisFont, New SolidColorBrush(mcSelectableColors(mcTrendColorIdx(GIdx))))
                dc.DrawText(ftxt, UCTrend.PointFromScreen(TextPoint))
            End If

            dc.Pop()

        Catch ex As Exception
            ' Any failure stops the drawing at that point and is logged at INFO level, unlike the
            ' other methods here.
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Redraws every enabled trace into DVTraces. The drawing is skipped entirely when the control
    ''' is not visible, which leaves the earlier content in place.
    ''' </summary>
    Private Sub DrawGraphs()
        Try
            If Me.Visibility = Windows.Visibility.Visible Then
                If btnZoom.IsChecked = False Then
                    ' Integer division of the window's seconds by the graph width, plus one, so
                    ' the result is at least 1. For example, 3600 s over 800 px gives 4 + 1 = 5. A
                    ' zero width throws, and the exception is caught and logged.
                    miSecsPerPixel = ((miAxisMins * 60) \ rectGraph.ActualWidth) + 1
                Else
                    miSecsPerPixel = (miZoomSpan \ rectGraph.ActualWidth) + 1
                End If

                Dim dvc As DrawingContext
                ' RenderOpen replaces all content of DVTraces. All traces share this one context,
                ' and Close commits them together.
                dvc = DVTraces.RenderOpen
                ' Slots 0 to 11 are drawn only where mbDrawLoop is set. The span is in seconds:
                ' miAxisMins·60 from mdStartdate normally, or miZoomSpan from mdZoomStart when
                ' zoomed.
                For i = 0 To 11
                    If mbDrawLoop(i) Then
                        If btnZoom.IsChecked = False Then
                            DrawTrace(miAxisMins * 60, mdStartdate, i, dvc)
                        Else
                            DrawTrace(miZoomSpan, mdZoomStart, i, dvc)
                        End If
                    End If
                Next
                dvc.Close()
            End If

        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Walks the graph one pixel column at a time, maps each column to a time, fetches the PV or SP
    ''' value at that time and joins it to the previous plotted point. LastP(GIdx) holds that point
    ''' in graph-local pixels, and -1 means there is no point to join from.
    ''' </summary>
    Private Sub DrawTrace(ByVal Span As Long, ByVal Start As Date, ByVal GIdx As Integer, ByVal dc As DrawingContext)
        Try
            Dim TracePen As New Pen(New SolidColorBrush(mcSelectableColors(mcTrendColorIdx(GIdx))), 1.0)

            Dim CurrentP As Point
            Dim Idx As Integer = 0
            Dim TopLeft As Point = rectGraph.PointToScreen(New Point(0, 0))

            Dim GraphHeight As Single = rectGraph.ActualHeight
            Dim GraphWidth As Single = rectGraph.ActualWidth

            Dim graphHigh As Single
            Dim graphLow As Single
            Dim Offset As Integer
            Dim ScaledPoint As Single
            Dim xNow As Date
            Dim LastDate As Date

            Dim DPS As Long = _plantUnit.DLogReadInterval

            If btnZoom.IsChecked = False Then
                graphHigh = mfTrendHigh(GIdx)
                graphLow = mfTrendLow(GIdx)
            Else
                graphHigh = mfZoomMax(GIdx)
                graphLow = mfZoomMin(GIdx)
            End If

            ' Clearing LastP stops the first point from joining onto the end of an earlier trace.
            LastP(GIdx).X = -1
            LastP(GIdx).Y = -1

            ' A fixed past date ensures the first column is read unless Start equals it.
            LastDate = CDate("1/1/2000")
            CurrentP.X = 0
            xNow = Start

            While (CurrentP.X < GraphWidth)
                ' Columns that map to the same time as the previous column are skipped, so no
                ' value is fetched or plotted twice.
                If xNow <> LastDate Then


                    Dim CurrentVal As String
                    If mbTrendPV(GIdx) = True Then
                        CurrentVal = _plantUnit.Loops(miTrendLoop(GIdx)).GetLoggerData(xNow)
                    Else
                        CurrentVal = _plantUnit.Loops(miTrendLoop(GIdx)).GetSPData(xNow)
                    End If


                    ' A non-numeric value is forced to 1.1, which lies outside 0..1, so it is
                    ' handled like an out-of-range reading.
                    If IsNumeric(CurrentVal) Then
                        ' The value is normalised to 0..1 over low..high. For example, low 0, high
                        ' 200 and value 50 give 0.25, so Y = 0.75·height from the top.
                        ScaledPoint = ((CSng(CurrentVal) - graphLow) / (graphHigh - graphLow))
                    Else
                        ScaledPoint = 1.1
                    End If
                    If ScaledPoint >= 0 And ScaledPoint <= 1 Then
                        Offset = 0
                        CurrentP.Y = GraphHeight - (GraphHeight * ScaledPoint)

                        ' A segment is drawn only when there is a previous point. The graph-local
                        ' points are offset by the graph's screen origin before conversion to
                        ' UCTrend.
                        If LastP(GIdx).X >= 0 And LastP(GIdx).Y >= 0 Then
                            Dim StartPoint As Point = UCTrend.PointFromScreen(TopLeft + CType(LastP(GIdx), Vector))
                            Dim EndPoint As Point = UCTrend.PointFromScreen(TopLeft + CType(CurrentP, Vector))
                            dc.DrawLine(TracePen, StartPoint, EndPoint)
                        End If
                        LastP(GIdx).X = CurrentP.X
                        LastP(GIdx).Y = CurrentP.Y
                    Else   'Reading out of range or not available
                        ' Offset counts consecutive unusable readings. Gaps of up to six are
                        ' bridged by one straight segment. On the seventh, LastP is cleared, so
                        ' the next good reading starts a new line.
                        Offset += 1
                        If Offset > 6 Then
                            LastP(GIdx).X = -1
                            LastP(GIdx).Y = -1
                        End If
                    End If
                    Idx += 1
                    LastDate = xNow

                End If
                CurrentP.X += 1
                ' Column X maps to Start + X·Span/Width seconds. For example, Span 3600 and width
                ' 800 put X = 400 at 1800 s after Start.
                xNow = DateAdd(DateInterval.Second, CurrentP.X * Span / GraphWidth, Start)
            End While

        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Redraws DVCursor. When Show is False, the context is opened and closed with nothing drawn,
    ''' which erases the cursor. mfCursorPos is a seconds offset from the window start.
    ''' </summary>
    Private Sub DrawCursor(ByVal Show As Boolean)
        Try

            Dim blkPen As New Pen(Brushes.Black, 1.0)

            Dim curDate As Date
            Dim dvc As DrawingContext
            Dim StartP As Point
            Dim EndP As Point

            dvc = DVCursor.RenderOpen
            If Show Then
                If btnZoom.IsChecked = True Then
                    ' The cursor time is the window start plus mfCursorPos seconds, taken from the
                    ' zoom start or the normal start.
                    curDate = DateAdd(DateInterval.Second, mfCursorPos, mdZoomStart)
                Else
                    curDate = DateAdd(DateInterval.Second, mfCursorPos, mdStartdate)
                End If

                Dim offset As Single = 0.5
                Dim set1 As New System.Windows.Media.GuidelineSet()
                set1.GuidelinesX.Add(offset)
                set1.GuidelinesY.Add(offset)
                dvc.PushGuidelineSet(set1)

                '---- Draw Cursor Line--------
                Dim startPOS As Point   'screen coordinates
                startPOS = rectGraph.PointToScreen(New Point(0, 0))

                StartP.Y = startPOS.Y
                EndP.Y = startPOS.Y + rectGraph.ActualHeight

                If btnZoom.IsChecked = False Then
                    ' The x position is the elapsed fraction of the window times the width. For
                    ' example, 1800 s of 3600 s on 800 px gives 400 px from the graph's left edge.
                    StartP.X = startPOS.X + (mfCursorPos / (miAxisMins * 60) * rectGraph.ActualWidth)
                Else
                    StartP.X = startPOS.X + (mfCursorPos / miZoomSpan * rectGraph.ActualWidth)
                End If
                EndP.X = StartP.X
                dvc.DrawLine(blkPen, UCTrend.PointFromScreen(StartP), UCTrend.PointFromScreen(EndP))

                '----- Draw Cursor Date Text------
                Dim stxt As String = Format(curDate, "d MMM HH:mm")
                Dim ftxt As FormattedText

                ftxt = New FormattedText(stxt, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), 12, New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
                StartP.X = StartP.X + 10
                dvc.DrawText(ftxt, UCTrend.PointFromScreen(StartP))
                ' The Pop happens only inside the Show branch, matching the push made there.
                dvc.Pop()
            End If
            dvc.Close()

        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Cycles miAxisMode through 12 → 13 → 14 → 12. Any other value, such as a single-trace index,
    ''' goes to 12. SetButtonHighlight treats 12 as rows 1–6, 13 as rows 7–12 and 14 as all rows.
    ''' </summary>
    Private Sub btnSummary_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSummary.Click

        btnSingle.IsChecked = False
        btnSummary.IsChecked = True

        If miAxisMode = 12 Then
            miAxisMode = 13
        Else
            If miAxisMode = 13 Then
                miAxisMode = 14
            Else
                miAxisMode = 12
            End If
        End If
        DrawStaticGraph()

    End Sub

    ''' <summary>
    ''' Counts slots whose miTrendLoop lies in 0..31, then steps miAxisMode to the next index,
    ''' wrapping to 0 at count-1. For example, with four loops the modes run 0, 1, 2, 3, 0. Summary
    ''' modes 12–14 and a count of zero both reset to 0.
    ''' </summary>
    Private Sub btnSingle_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSingle.Click

        btnSummary.IsChecked = False
        btnSingle.IsChecked = True
        Dim tmpI As Integer = 0
        For i = 0 To 11
            If miTrendLoop(i) >= 0 And miTrendLoop(i) < 32 Then tmpI += 1
        Next
        If miAxisMode >= tmpI - 1 Then
            miAxisMode = 0
        Else
            miAxisMode += 1
        End If

        DrawStaticGraph()
    End Sub


    ''' <summary>
    ''' Sets each of the twelve rows' toggle button and PV/SP/OU texts to full opacity or dims them
    ''' to 0.4. A row is full when its txtSet shows "+", when the mode is 14, when the row is the
    ''' current single-trace index, or when it is in the half selected by mode 12 or 13.
    ''' </summary>
    Private Sub SetButtonHighlight()
        Try
            Dim tBth As System.Windows.Controls.Primitives.ToggleButton
            Dim tSET As TextBlock
            Dim tPV As TextBlock
            Dim tSP As TextBlock
            Dim tOU As TextBlock
            ' Rows are numbered 1–12 while miAxisMode indices start at 0, hence the comparison
            ' with i - 1.
            For i = 1 To 12
                Select Case i
                    Case 1
                        tBth = btnSet1
                        tSET = txtSet1
                        tPV = txtPV1
                        tSP = txtSP1
                        tOU = txtOU1
                    Case 2
                        tBth = btnSet2
                        tSET = txtSet2
                        tPV = txtPV2
                        tSP = txtSP2
                        tOU = txtOU2
                    Case 3
                        tBth = btnSet3
                        tSET = txtSet3
                        tPV = txtPV3
                        tSP = txtSP3
                        tOU = txtOU3
                    Case 4
                        tBth = btnSet4
                        tSET = txtSet4
                        tPV = txtPV4
                        tSP = txtSP4
                        tOU = txtOU4
                    Case 5
                        tBth = btnSet5
                        tSET = txtSet5
                        tPV = txtPV5
                        tSP = txtSP5
                        tOU = txtOU5
                    Case 6
                        tBth = btnSet6
                        tSET = txtSet6
                        tPV = txtPV6
                        tSP = txtSP6
                        tOU = txtOU6
                    Case 7
                        tBth = btnSet7
                        tSET = txtSet7
                        tPV = ProcessValueText7
                        tSP = txtSP7
                        tOU = txtOU7
                    Case 8
                        tBth = btnSet8
                        tSET = txtSet8
                        tPV = ProcessValueText8
                        tSP = txtSP8
                        tOU = txtOU8
                    Case 9
                        tBth = btnSet9
                        tSET = txtSet9
                        tPV = ProcessValueText9
                        tSP = txtSP9
                        tOU = txtOU9
                    Case 10
                        tBth = btnSet10
                        tSET = txtSet10
                        tPV = ProcessValueText10
                        tSP = txtSP10
                        tOU = txtOU10
                    Case 11
                        tBth = btnSet11
                        tSET = txtSet11
                        tPV = ProcessValueText11
                        tSP = txtSP11
                        tOU = txtOU11
                    Case 12
                        tBth = btnSet12
                        tSET = txtSet12
                        tPV = ProcessValueText12
                        tSP = txtSP12
                        tOU = txtOU12
                End Select

                If tSET.Text = "+" Or miAxisMode = 14 Then
                    tBth.Opacity = 1.0
                    tPV.Opacity = 1.0
                    tSP.Opacity = 1.0
                    tOU.Opacity = 1.0
                Else
                    If i - 1 = miAxisMode Then
                        tBth.Opacity = 1.0
                        tPV.Opacity = 1.0
                        tSP.Opacity = 1.0
                        tOU.Opacity = 1.0
                    Else
                        If miAxisMode = 12 And i < 7 Then
                            tBth.Opacity = 1.0
                            tPV.Opacity = 1.0
                            tSP.Opacity = 1.0
                            tOU.Opacity = 1.0
                        Else
                            If miAxisMode = 13 And i > 6 Then
                                tBth.Opacity = 1.0
                                tPV.Opacity = 1.0
                                tSP.Opacity = 1.0
                                tOU.Opacity = 1.0
                            Else
                                tBth.Opacity = 0.4
                                tPV.Opacity = 0.4
                                tSP.Opacity = 0.4
                                tOU.Opacity = 0.4
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the span menu. Five items are always added, 10 and 30 day are added when SampleRate
    ''' exceeds 5, and 60 day when it exceeds 30. For example, SampleRate 10 gives seven items.
    ''' </summary>
    Private Sub PopulateHoursMenu(SampleRate As Integer)

        mnuHours.Items.Clear()
        mnuHours.Items.Add(mnu1Hour)
        mnuHours.Items.Add(mnu5Hour)
        mnuHours.Items.Add(mnu10Hour)
        mnuHours.Items.Add(mnu1Day)
        mnuHours.Items.Add(mnu5Day)
        If SampleRate > 5 Then
            mnuHours.Items.Add(mnu10Day)
            mnuHours.Items.Add(mnu30Day)
        End If
        If SampleRate > 30 Then
            mnuHours.Items.Add(mnu60Day)
        End If
    End Sub

    Private Sub btnHours_Checked(sender As Object, e As RoutedEventArgs) Handles btnHours.Checked
        ' Checking the button opens the menu, and closing the menu unchecks the button, so the
        ' button can open it again.
        mnuHours.IsOpen = True
    End Sub

    Private Sub mnuHours_Closed(sender As Object, e As RoutedEventArgs) Handles mnuHours.Closed
        btnHours.IsChecked = False
    End Sub

    Private Sub mnu1Hour_Click(sender As Object, e As RoutedEventArgs) Handles mnu1Hour.Click
        ' Each span item sets miAxisMins, shows the item's header, saves the parameters and then
        ' calls SetTimeAxis to apply the span.
        miAxisMins = 60
        txtHours.Text = mnu1Hour.Header
        SaveTrendParamsToXml()
        SetTimeAxis()

    End Sub

    Private Sub mnu5Hour_Click(sender As Object, e As RoutedEventArgs) Handles mnu5Hour.Click
        miAxisMins = 5 * 60
        txtHours.Text = mnu5Hour.Header
        SaveTrendParamsToXml()
        SetTimeAxis()
    End Sub

    Private Sub mnu10Hour_Click(sender As Object, e As RoutedEventArgs) Handles mnu10Hour.Click
        miAxisMins = 10 * 60
        txtHours.Text = mnu10Hour.Header
        SaveTrendParamsToXml()
        SetTimeAxis()
    End Sub

    Private Sub mnu1Day_Click(sender As Object, e As RoutedEventArgs) Handles mnu1Day.Click
        ' This item sets 25·60 = 1500 minutes.
        miAxisMins = 25 * 60
        txtHours.Text = mnu1Day.Header
        SaveTrendParamsToXml()
        SetTimeAxis()
    End Sub

    Private Sub mnu5Day_Click(sender As Object, e As RoutedEventArgs) Handles mnu5Day.Click
        ' 120 hours, that is 7200 minutes.
        miAxisMins = 120 * 60
        txtHours.Text = mnu5Day.Header
        SaveTrendParamsToXml()
        SetTimeAxis()
    End Sub

    Private Sub mnu10Day_Click(sender As Object, e As RoutedEventArgs) Handles mnu10Day.Click
        miAxisMins = 240 * 60
        txtHours.Text = mnu10Day.Header
        SaveTrendParamsToXml()
        SetTimeAxis()
    End Sub

    Private Sub mnu30Day_Click(sender As Object, e As RoutedEventArgs) Handles mnu30Day.Click
        miAxisMins = 720 * 60
        txtHours.Text = mnu30Day.Header
        SaveTrendParamsToXml()
        SetTimeAxis()
    End Sub

    Private Sub mnu60Day_Click(sender As Object, e As RoutedEventArgs) Handles mnu60Day.Click
        miAxisMins = 1440 * 60
        txtHours.Text = mnu60Day.Header
        SaveTrendParamsToXml()
        SetTimeAxis()
    End Sub

    ''' <summary>
    ''' Sets mdEndDate to mdStartdate plus miAxisMins and passes the window and a read interval to
    ''' _plantUnit. If either one changed, the data logs are cleared and miTickCount is set to 199
    ''' with no redraw here. Otherwise the static graph is redrawn at once.
    ''' </summary>
    Private Sub SetTimeAxis()
        Dim NewDLINT As Integer
        Dim NewDLSPAN As Boolean = False

        Try
            mdEndDate = DateAdd(DateInterval.Minute, miAxisMins, mdStartdate)

            If _plantUnit.DLogReadStart <> mdStartdate Or _plantUnit.DLogReadEnd <> mdEndDate Then
                _plantUnit.DLogReadStart = mdStartdate
                _plantUnit.DLogReadEnd = mdEndDate
                NewDLSPAN = True
            End If

            ' Spans of 5 hours or more use one tenth of the span in minutes as the interval, and
            ' shorter spans use 5. For example, 600 minutes gives 60 and 60 minutes gives 5.
            If miAxisMins >= 5 * 60 Then
                NewDLINT = miAxisMins / 10
            Else
                NewDLINT = 5
            End If
            miDLINT = NewDLINT
            If _plantUnit.DLogReadInterval <> NewDLINT Then
                _plantUnit.DLogReadInterval = NewDLINT
                NewDLSPAN = True
            End If

            If NewDLSPAN Then  'Changing sample rate interval or sample hours - need to repost Data Logs
                ' The wait popup appears only in single view. It is created once and reused while
                ' Popup is set.
                If mbSingleView = True Then
                    If Popup Is Nothing Then
                        Popup = New WinPopupMsg(locTR.GetString("sWait"), WinPopupMsg.MessageType.None, "R320", 0, 0)
                        Popup.Show()
                    End If
                    Popup.BringIntoView()
                End If

                _plantUnit.ClearDataLogs()
                miTickCount = 199
            Else
                DrawStaticGraph()
            End If

        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + ex.ToString)
        End Try
    End Sub

End Class
