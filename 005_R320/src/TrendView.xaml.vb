' Draws a trend chart with twelve configurable slots and stores that chart's setup. Each slot has
' a loop number, a display high and low, a PV-or-SP flag and a colour index, held in parallel
' arrays indexed 0 to 11. A setup button opens a modal dialog for its slot. After the dialog
' closes, the arrays are written as XML into _plantUnit.TrendConfig, and ReadTrendParams parses
' that format back into the arrays. DrawStaticGraph chooses which slots get a vertical axis from
' miAxisMode, sizes the panels and forces a layout pass. It then renders the grid, the axes and
' the time labels and hands off to DrawGraphs. Every drawing step measures rectGraph in screen
' coordinates and maps points back into UCTrend's space, so it relies on layout being current.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Xml

Partial Public Class TrendView
    Inherits System.Windows.Controls.UserControl

#Region "**********************************  Definitions  **********************************"


    ' Modes:
    ' <12: One axis
    ' 12: Left half
    ' 13: Right half
    ' 14: All

#End Region

#Region "*******************************  Display Procedures  **********************************"

    ''' <summary>
    ''' Writes six time labels under the graph: one at the left edge, one under each of the four
    ''' inner vertical grid lines and one at the right edge. The positions come from fWidth, one
    ''' fifth of the graph's on-screen width. When a fifth is wider than 100 pixels, the longer
    ''' day-month-time format is used and the labels shift further left so the wider text roughly
    ''' centres on its line.
    ''' </summary>
    Private Sub DrawTimeAxis(ByVal dc As Windows.Media.DrawingContext)
        Dim sFormat As String
        Dim screenP1 As Point
        Dim screenP2 As Point
        ' Bottom-left and bottom-right corners of the graph in screen pixels; labels sit 5 pixels
        ' below this edge and are converted back into UCTrend coordinates before drawing.
        screenP1 = rectGraph.PointToScreen(New Point(0, rectGraph.ActualHeight))
        screenP2 = rectGraph.PointToScreen(New Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
        Dim fWidth As Single = (screenP2.X - screenP1.X) / 5       ' Width of each bar

        Dim fSize As Single
        ' Single view uses a 12-point font, otherwise 10 point to fit the smaller layout.
        If mbSingleView Then
            fSize = 12
        Else
            fSize = 10
        End If
        If fWidth > 100 Then
            sFormat = "d MMM HH:mm"
        Else
            sFormat = "HH:mm"
        End If

        ' In zoom mode the axis spans mdZoomStart to mdZoomEnd, and the inner labels are
        ' miZoomSpan seconds split into fifths. For example, a span of 600 gives labels at +120,
        ' +240, +360 and +480 seconds from the zoom start.
        If btnZoom.IsChecked Then
            Dim sValueTime As String = Format(mdZoomStart, sFormat)
            Dim ft As New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            Dim screenT As Point
            ' The first label starts 10 pixels left of the graph's left edge so it straddles the
            ' corner.
            screenT.X = screenP1.X - 10
            screenT.Y = screenP1.Y + 5
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))

            sValueTime = Format(mdZoomEnd, sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            ' The end label is pulled back 32 or 68 pixels so its text finishes near the right
            ' edge instead of overflowing past it.
            If fWidth < 100 Then
                screenT.X = screenP2.X - 32
                screenT.Y = screenP2.Y + 5
            Else
                screenT.X = screenP2.X - 68
                screenT.Y = screenP2.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))

            sValueTime = Format(DateAdd(DateInterval.Second, miZoomSpan / 5, mdZoomStart), sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            If fWidth < 100 Then
                ' Inner labels are centred on their grid line by moving left about half the text
                ' width: 16 pixels for the short format, 36 for the long one.
                screenT.X = screenP1.X + fWidth - 16
                screenT.Y = screenP1.Y + 5
            Else
                screenT.X = screenP1.X + fWidth - 36
                screenT.Y = screenP1.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))
            sValueTime = Format(DateAdd(DateInterval.Second, miZoomSpan * 2 / 5, mdZoomStart), sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            If fWidth < 100 Then
                screenT.X = screenP1.X + fWidth * 2 - 16
                screenT.Y = screenP1.Y + 5
            Else
                screenT.X = screenP1.X + fWidth * 2 - 36
                screenT.Y = screenP1.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))

            sValueTime = Format(DateAdd(DateInterval.Second, miZoomSpan * 3 / 5, mdZoomStart), sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            If fWidth < 100 Then
                screenT.X = screenP1.X + fWidth * 3 - 16
                screenT.Y = screenP1.Y + 5
            Else
                screenT.X = screenP1.X + fWidth * 3 - 36
                screenT.Y = screenP1.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))

            sValueTime = Format(DateAdd(DateInterval.Second, miZoomSpan * 4 / 5, mdZoomStart), sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            If fWidth < 100 Then
                screenT.X = screenP1.X + fWidth * 4 - 16
                screenT.Y = screenP1.Y + 5
            Else
                screenT.X = screenP1.X + fWidth * 4 - 36
                screenT.Y = screenP1.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))
        Else
            ' Without zoom, the axis runs from mdStartdate to mdEndDate. The inner labels step by
            ' miAxisMins times 12 seconds, which is one fifth of miAxisMins minutes. For example,
            ' miAxisMins = 30 gives 360-second steps, so labels fall at +6, +12, +18 and +24
            ' minutes.
            Dim sValueTime As String = Format(mdStartdate, sFormat)
            Dim ft As New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            Dim screenT As Point
            screenT.X = screenP1.X - 10
            screenT.Y = screenP1.Y + 5
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))

            ' The right-hand label shows mdEndDate directly rather than a time computed from the
            ' start and span.
            sValueTime = Format(mdEndDate, sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            If fWidth < 100 Then
                screenT.X = screenP2.X - 32
                screenT.Y = screenP2.Y + 5
            Else
                screenT.X = screenP2.X - 68
                screenT.Y = screenP2.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))

            sValueTime = Format(DateAdd(DateInterval.Second, miAxisMins * 12.0, mdStartdate), sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            If fWidth < 100 Then
                screenT.X = screenP1.X + fWidth - 16
                screenT.Y = screenP1.Y + 5
            Else
                screenT.X = screenP1.X + fWidth - 36
                screenT.Y = screenP1.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))

            sValueTime = Format(DateAdd(DateInterval.Second, miAxisMins * 24.0, mdStartdate), sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            If fWidth < 100 Then
                screenT.X = screenP1.X + fWidth * 2 - 16
                screenT.Y = screenP1.Y + 5
            Else
                screenT.X = screenP1.X + fWidth * 2 - 36
                screenT.Y = screenP1.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))

            sValueTime = Format(DateAdd(DateInterval.Second, miAxisMins * 36.0, mdStartdate), sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            If fWidth < 100 Then
                screenT.X = screenP1.X + fWidth * 3 - 16
                screenT.Y = screenP1.Y + 5
            Else
                screenT.X = screenP1.X + fWidth * 3 - 36
                screenT.Y = screenP1.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))

            sValueTime = Format(DateAdd(DateInterval.Second, miAxisMins * 48.0, mdStartdate), sFormat)
            ft = New Windows.Media.FormattedText(sValueTime, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Windows.Media.Typeface("Arial"), fSize, New Windows.Media.SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
            If fWidth < 100 Then
                screenT.X = screenP1.X + fWidth * 4 - 16
                screenT.Y = screenP1.Y + 5
            Else
                screenT.X = screenP1.X + fWidth * 4 - 36
                screenT.Y = screenP1.Y + 5
            End If
            dc.DrawText(ft, UCTrend.PointFromScreen(screenT))
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Lists the data-log file name for each configured slot, in slot order, packed with no gaps
    ''' for empty slots. The file number is the loop number plus one; for example, loop 3 showing PV
    ''' yields "Loop4.PVDataLog" and showing SP yields "Loop4.SPDataLog". If no slot is configured,
    ''' the array is never dimensioned and Nothing is returned.
    ''' </summary>
    Private Function BuildTrendParamArray() As String()
        Dim asFiles() As String = Nothing
        Dim p As Integer = 0
        For n = 0 To 11
            ' Only the loops AGITATION to USERDEFINED8 count as a configured slot; -1 marks
            ' an empty one.
            If miTrendLoop(n) >= clsBF315Loop.LoopNumber.AGITATION And miTrendLoop(n) <= clsBF315Loop.LoopNumber.USERDEFINED8 Then
                ' The array grows by one element per configured slot, so p ends equal to the
                ' number of file names.
                ReDim Preserve asFiles(p)
                If mbTrendPV(n) Then
                    asFiles(p) = "Loop" & miTrendLoop(n) + 1 & ".PVDataLog"
                Else
                    asFiles(p) = "Loop" & miTrendLoop(n) + 1 & ".SPDataLog"
                End If
                p = p + 1
            End If
        Next
        Return asFiles
    End Function

    ''' <summary>
    ''' Each of the twelve setup toggle buttons forwards to ShowTrendSetup with its zero-based slot
    ''' index, btnSet1 to slot 0 through btnSet12 to slot 11.
    ''' </summary>
    Private Sub btnSet1_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet1.Checked
        ShowTrendSetup(0, sender)
    End Sub

    ''' <summary>
    ''' Edits one slot through a modal WinTrendSetup dialog and then persists and redraws. The
    ''' button is unchecked at once, so the next click raises Checked again and it behaves like a
    ''' push button. A configured slot seeds the dialog with its stored values. An empty slot seeds
    ''' defaults instead: no loop, range 0 to 100, PV. Choosing a loop outside the valid range
    ''' empties the slot, but its old high, low, PV and colour values stay in the arrays.
    ''' </summary>
    Private Sub ShowTrendSetup(ByVal Pos As Integer, ByVal control As FrameworkElement)
        Dim winTrend As New WinTrendSetup(_plantUnit, control)
        btnSetup(Pos).IsChecked = False
        If miTrendLoop(Pos) >= clsBF315Loop.LoopNumber.AGITATION And miTrendLoop(Pos) <= clsBF315Loop.LoopNumber.USERDEFINED8 Then
            winTrend.LoopNum = miTrendLoop(Pos)
            winTrend.DispHigh = mfTrendHigh(Pos)
            winTrend.DispLow = mfTrendLow(Pos)
            winTrend.DispPV = mbTrendPV(Pos)
            winTrend.SampleRate = _plantUnit.DLogSampleRate
            winTrend.ColorIndex = mcTrendColorIdx(Pos)
        Else
            winTrend.LoopNum = -1
            winTrend.DispHigh = 100
            winTrend.DispLow = 0
            winTrend.DispPV = True
            ' An empty slot's button turns blue with white text while its dialog is open.
            btnSetup(Pos).Background = New SolidColorBrush(Color.FromArgb(255, 46, 168, 239))
            txtSetup(Pos).Foreground = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
        End If

        winTrend.ShowDialog()

        ' Results are copied back only when the dialog was not cancelled; a cancel leaves all five
        ' arrays untouched for this slot.
        If winTrend.Cancel = False Then
            If winTrend.LoopNum >= clsBF315Loop.LoopNumber.AGITATION And winTrend.LoopNum <= clsBF315Loop.LoopNumber.USERDEFINED8 Then
                miTrendLoop(Pos) = winTrend.LoopNum
                mfTrendHigh(Pos) = winTrend.DispHigh
                mfTrendLow(Pos) = winTrend.DispLow
                mbTrendPV(Pos) = winTrend.DispPV
                mcTrendColorIdx(Pos) = winTrend.ColorIndex
            Else
                miTrendLoop(Pos) = -1
            End If
        End If
        ' RefreshSetupPanel runs whether or not the dialog was cancelled, so the setup buttons are
        ' redrawn after every dialog.
        RefreshSetupPanel()

        ' Saving and redrawing happen only for accepted changes. Clearing miTickCount makes the
        ' periodic update treat the next tick as the first one.
        If winTrend.Cancel = False Then
            SaveTrendParamsToXml()
            DrawStaticGraph()
            miTickCount = 0 ' This should get a new axis scale
        End If
    End Sub

    Private Sub btnSet2_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet2.Checked
        ShowTrendSetup(1, sender)
    End Sub

    Private Sub btnSet3_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet3.Checked
        ShowTrendSetup(2, sender)
    End Sub

    Private Sub btnSet4_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet4.Checked
        ShowTrendSetup(3, sender)
    End Sub

    Private Sub btnSet5_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet5.Checked
        ShowTrendSetup(4, sender)
    End Sub

    Private Sub btnSet6_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet6.Checked
        ShowTrendSetup(5, sender)
    End Sub

    Private Sub btnSet7_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet7.Checked
        ShowTrendSetup(6, sender)
    End Sub

    Private Sub btnSet8_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet8.Checked
        ShowTrendSetup(7, sender)
    End Sub

    Private Sub btnSet9_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet9.Checked
        ShowTrendSetup(8, sender)
    End Sub

    Private Sub btnSet10_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet10.Checked
        ShowTrendSetup(9, sender)
    End Sub

    Private Sub btnSet11_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet11.Checked
        ShowTrendSetup(10, sender)
    End Sub

    Private Sub btnSet12_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSet12.Checked
        ShowTrendSetup(11, sender)
    End Sub


    ''' <summary>
    ''' Serialises all twelve slots plus the time settings into indented UTF-8 XML under
    ''' R320_TREND_PARAMS. Each slot becomes a TREND_PARAMS_1 to TREND_PARAMS_12 element holding
    ''' five key/value items, and a TREND_PARAMS_TIME element carries the span and start date. The
    ''' text is stored in _plantUnit.TrendConfig, which ReadTrendParams parses back. Values pass
    ''' through AddXMLItem's String parameter, so numbers, Booleans and the date are converted with
    ''' current-culture formatting. Reading them back with IsDate, CDate and CSng therefore depends
    ''' on the same culture.
    ''' </summary>
    Private Sub SaveTrendParamsToXml()
        Dim memstream As New IO.MemoryStream
        Dim writer As New XmlTextWriter(memstream, System.Text.Encoding.UTF8)

        writer.Formatting = Formatting.Indented
        writer.WriteStartDocument()
        writer.WriteStartElement("R320_TREND_PARAMS")
        For i = 0 To 11
            writer.WriteStartElement("TREND_PARAMS_" & i + 1)

            ' Element names are numbered from 1 while the arrays start at 0; the reader subtracts
            ' one to map them back.
            AddXMLItem(writer, "LoopNumber", miTrendLoop(i))
            AddXMLItem(writer, "TrendHigh", mfTrendHigh(i))
            AddXMLItem(writer, "TrendLow", mfTrendLow(i))
            AddXMLItem(writer, "TrendPV", mbTrendPV(i))
            AddXMLItem(writer, "ColorIndex", mcTrendColorIdx(i))

            writer.WriteEndElement()
        Next
        writer.WriteStartElement("TREND_PARAMS_TIME")
        AddXMLItem(writer, "TrendTimeSpan", miAxisMins)
        AddXMLItem(writer, "TrendStartDate", mdStartdate)
        writer.WriteEndElement()

        writer.WriteEndElement()
        writer.WriteEndDocument()
        ' Flush pushes buffered output into the memory stream before it is rewound and read back
        ' as a string.
        writer.Flush()
        memstream.Position = 0
        Dim sr As New IO.StreamReader(memstream)
        _plantUnit.TrendConfig = sr.ReadToEnd()
        sr.Close()
        writer.Close()
    End Sub

    ''' <summary>
    ''' Writes one self-closing item element with key and value attributes. The reader only picks up
    ''' items that are empty elements, so this element must stay childless for ReadTrendParams to
    ''' see it.
    ''' </summary>
    Private Sub AddXMLItem(ByVal writer As XmlTextWriter, ByVal key As String, ByVal value As String)
        writer.WriteStartElement("item")
        writer.WriteAttributeString("key", key)
        writer.WriteAttributeString("value", value)
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Loads the slot arrays and time settings from _plantUnit.TrendConfig. An empty string resets
    ''' all twelve slots to defaults and leaves miAxisMins and mdStartdate as they are. Otherwise it
    ''' scans the XML, keeping the name of the last non-empty start element in ssElement. Each
    ''' self-closing item is assigned to the slot encoded in that name. Any exception is logged and
    ''' parsing stops, so values read before the failure are kept.
    ''' </summary>
    Private Sub ReadTrendParams()
        Try
            If _plantUnit.TrendConfig = "" Then
                For i = 0 To 11
                    miTrendLoop(i) = -1
                    mfTrendHigh(i) = 100
                    mfTrendLow(i) = 0
                    mbTrendPV(i) = True
                    mcTrendColorIdx(i) = 0
                Next
            Else
                Dim memstream As New IO.MemoryStream
                Dim abConfig() As Byte = System.Text.Encoding.UTF8.GetBytes(_plantUnit.TrendConfig)
                memstream.Write(abConfig, 0, abConfig.Length)
                memstream.Position = 0
                Dim reader As New XmlTextReader(memstream)
                ' The reader is set to refuse DTDs and has no resolver, so it will not fetch any
                ' external resource while parsing.
                reader.DtdProcessing = DtdProcessing.Prohibit
                reader.XmlResolver = Nothing
                Dim ssTextParamName As String
                Dim ssTextParamValue As String
                Dim ssElement As String = ""
                Dim iLoop As Integer
                While reader.Read
                    If reader.IsStartElement Then
                        ' Container elements such as TREND_PARAMS_3 are not empty, so they only
                        ' update ssElement. The item elements are empty, so they take the other
                        ' branch.
                        If Not reader.IsEmptyElement Then
                            ssElement = reader.Name
                        Else
                            If reader.Name = "item" Then
                                ssTextParamName = reader.GetAttribute("key")
                                ssTextParamValue = reader.GetAttribute("value")
                                ' Items are used only inside an element whose name starts with
                                ' TREND_PARAMS_ and only when the key is non-empty; an item before
                                ' any such element sees ssElement = "" and is ignored.
                                If Left(ssElement, 13) = "TREND_PARAMS_" And ssTextParamName <> "" Then
                                    ' The suffix after the 13-character prefix selects the slot.
                                    ' For example, TREND_PARAMS_7 gives index 6, while
                                    ' TREND_PARAMS_TIME is not numeric and falls back to index 0,
                                    ' which the two time keys ignore. A numeric suffix outside 1
                                    ' to 12 produces an index the arrays reject; the resulting
                                    ' exception is caught below.
                                    If IsNumeric(Right(ssElement, Len(ssElement) - 13)) Then
                                        iLoop = CInt(Right(ssElement, Len(ssElement) - 13)) - 1
                                    Else
                                        iLoop = 0
                                    End If
                                    ' Unknown keys and non-numeric values are skipped silently,
                                    ' leaving the previous or default value in place.
                                    If ssTextParamName = "LoopNumber" And IsNumeric(ssTextParamValue) Then
                                        miTrendLoop(iLoop) = CInt(ssTextParamValue)
                                    ElseIf ssTextParamName = "TrendHigh" And IsNumeric(ssTextParamValue) Then
                                        mfTrendHigh(iLoop) = CSng(ssTextParamValue)
                                    ElseIf ssTextParamName = "TrendLow" And IsNumeric(ssTextParamValue) Then
                                        mfTrendLow(iLoop) = CSng(ssTextParamValue)
                                    ElseIf ssTextParamName = "TrendPV" Then
                                        ' TrendPV has no validity check; CBool accepts "True" or
                                        ' "False" as written by the saver, and other text throws
                                        ' and ends the parse.
                                        mbTrendPV(iLoop) = CBool(ssTextParamValue)
                                    ElseIf ssTextParamName = "ColorIndex" And IsNumeric(ssTextParamValue) Then
                                        mcTrendColorIdx(iLoop) = CInt(ssTextParamValue)
                                    ElseIf ssTextParamName = "TrendTimeSpan" And IsNumeric(ssTextParamValue) Then
                                        miAxisMins = CInt(ssTextParamValue)
                                    ElseIf ssTextParamName = "TrendStartDate" And IsDate(ssTextParamValue) Then
                                        mdStartdate = CDate(ssTextParamValue)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End While
                reader.Close()
            End If
        Catch ex As Exception
            ' Errors are written to the file log with the method name and full exception text
            ' instead of being rethrown.
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole static part of the chart: axis layout, grid, vertical axes and time
    ''' labels. It then clears the trace and cursor layers and calls DrawGraphs. Nothing happens
    ''' while the control is hidden, because layout sizes are not meaningful then.
    ''' </summary>
    Private Sub DrawStaticGraph()
        Try
            If Me.Visibility <> Windows.Visibility.Visible Then Exit Sub
            SetButtonHighlight()
            Dim iLoopCount As Integer = 0
            For n = 0 To 11
                ' iLoopCount counts valid slots. Every slot's draw flag is cleared, and its LastP
                ' entry is reset to (-1, -1) before the modes below mark which slots get an axis.
                If miTrendLoop(n) >= clsBF315Loop.LoopNumber.AGITATION And miTrendLoop(n) <= clsBF315Loop.LoopNumber.USERDEFINED8 Then iLoopCount += 1
                mbDrawLoop(n) = False
                LastP(n).X = -1
                LastP(n).Y = -1
            Next
            Dim iAxisCount As Integer
            ' The modes set draw flags by position 0 to iLoopCount-1, not by which slots hold a
            ' loop. In single-axis mode, the stored index wraps to 0 once it passes the last
            ' counted slot. With no configured slots, nothing is flagged but one axis width is
            ' still reserved.
            If miAxisMode < 12 Then
                If miAxisMode > iLoopCount - 1 Then miAxisMode = 0
                If iLoopCount > 0 Then
                    mbDrawLoop(miAxisMode) = True
                End If
                iAxisCount = 1
            ElseIf miAxisMode = 14 Or iLoopCount <= 6 Then
                iAxisCount = iLoopCount
                miAxisMode = 14
                For n = 0 To iLoopCount - 1
                    mbDrawLoop(n) = True
                Next
            ElseIf miAxisMode = 12 Then
                iAxisCount = 6
                If iLoopCount < 6 Then
                    iAxisCount = iLoopCount
                End If
                For n = 0 To iAxisCount - 1
                    mbDrawLoop(n) = True
                Next
            ElseIf miAxisMode = 13 Then
                iAxisCount = iLoopCount - 6
                If iAxisCount <= 0 Then iAxisCount = 1
                For n = 6 To iLoopCount - 1
                    mbDrawLoop(n) = True
                Next
            End If
            ' At least one axis width is always reserved, including mode 14 with no configured
            ' slots.
            If iAxisCount < 1 Then iAxisCount = 1

            pnlTrend.BeginInit()
            If mbSingleView Then
                rectTAxis.Height = 24
                VAxisW = 40
                VAxisFont = 10
            Else
                rectTAxis.Height = 16
                VAxisW = 30
                VAxisFont = 8
            End If
            Dim fWidth As Single
            fWidth = pnlTrend.ActualWidth

            pnlTrend.Children.Clear()
            pnlTrend.Children.Add(pnlGraph)
            ' The graph gets whatever width the axes leave. For example, an 800-pixel panel with
            ' six 30-pixel axes leaves 620. Math.Max keeps the width from going negative, which
            ' WPF would reject.
            rectGraph.Width = Math.Max(0, fWidth - iAxisCount * VAxisW)
            rectGraph.Height = pnlTrend.ActualHeight - rectTAxis.Height - rectLbls.ActualHeight

            For n = 0 To iAxisCount - 1
                rectAxis(n) = New Rectangle
                rectAxis(n).Width = VAxisW
                rectAxis(n).Fill = New SolidColorBrush(Color.FromArgb(255, 229, 229, 229))
                ' The axis rectangles are inserted at the front of the panel's children, ahead of
                ' pnlGraph, one per axis.
                pnlTrend.Children.Insert(n, rectAxis(n))
            Next
            pnlTrend.EndInit()
            pnlTrend.InvalidateArrange()
            ' Forcing a layout pass here makes ActualWidth, ActualHeight and PointToScreen reflect
            ' the new sizes. The grid and label positions computed next depend on them.
            pnlTrend.UpdateLayout()

            Dim dc As Windows.Media.DrawingContext
            dc = DVStatic.RenderOpen
            DrawGridLines(dc)
            Dim iAxis As Integer
            iAxis = 0
            ' iAxis numbers the drawn axes consecutively, so axis position and slot index differ.
            ' In mode 13, for example, slot 6 is drawn as axis 0.
            For n = 0 To 11
                If mbDrawLoop(n) = True Then
                    DrawVerticalAxis(dc, iAxis, n)
                    iAxis = iAxis + 1
                End If
            Next
            DrawTimeAxis(dc)
            dc.Close()

            ' Opening and closing DVTraces and DVCursor with nothing drawn empties them, so stale
            ' traces and cursor do not outlive the new layout.
            dc = DVTraces.RenderOpen
            dc.Close()

            dc = DVCursor.RenderOpen
            dc.Close()

            DrawGraphs()

            ' The read cursor is redrawn only while its toggle is on, because the cursor layer was
            ' just cleared.
            If btnRead.IsChecked Then DrawCursor(True)

        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a dashed light-grey 5 by 5 grid over the graph area: four horizontal lines at each
    ''' fifth of the height and four vertical lines at each fifth of the width. The vertical lines
    ''' match the inner time-label positions used by DrawTimeAxis.
    ''' </summary>
    Private Sub DrawGridLines(ByVal dc As Windows.Media.DrawingContext)
        Try

            Dim objDotted As Windows.Media.Pen = New Windows.Media.Pen(System.Windows.Media.Brushes.LightGray, 1)
            objDotted.DashStyle = Windows.Media.DashStyles.Dash

            Dim screenP1 As Point
            Dim screenP2 As Point
            screenP1 = rectGraph.PointToScreen(New Point(0, 0))
            screenP2 = rectGraph.PointToScreen(New Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
            Dim fVHeight As Single = (screenP2.Y - screenP1.Y) / 5     ' Graph cell height
            Dim fVWidth As Single = (screenP2.X - screenP1.X) / 5       ' Width of each bar

            ' A guideline at 0.5 snaps the one-pixel dashed lines to device pixels, so they render
            ' sharp instead of blurred across two pixel rows. The matching Pop at the end removes
            ' it.
            Dim fOffset As Single = 0.5
            Dim gs As Windows.Media.GuidelineSet = New Windows.Media.GuidelineSet()
            gs.GuidelinesX.Add(fOffset)
            gs.GuidelinesY.Add(fOffset)
            dc.PushGuidelineSet(gs)

            Dim pt1, pt2 As Point

            For n = 1 To 4
                pt1.X = screenP1.X
                pt1.Y = screenP1.Y + fVHeight * n
                pt2.X = screenP2.X
                pt2.Y = pt1.Y
                ' Points are built in screen space from rectGraph and then mapped into UCTrend's
                ' coordinate space, the same space in which the time labels are drawn.
                pt1 = UCTrend.PointFromScreen(pt1)
                pt2 = UCTrend.PointFromScreen(pt2)
                dc.DrawLine(objDotted, pt1, pt2)
            Next

            For n = 1 To 4
                pt1.Y = screenP1.Y
                pt1.X = screenP1.X + fVWidth * n
                pt2.Y = screenP2.Y
                pt2.X = pt1.X
                pt1 = UCTrend.PointFromScreen(pt1)
                pt2 = UCTrend.PointFromScreen(pt2)
                dc.DrawLine(objDotted, pt1, pt2)
            Next
            dc.Pop()
        Catch ex As Exception
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod().Name + " - " + ex.ToString)
        End Try
    End Sub


End Class
