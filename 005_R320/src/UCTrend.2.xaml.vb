' Part of the trend view control. It exports logged trend samples to a comma-separated text file,
' reads values under a cursor, zooms by two clicks on the graph, scrolls the time axis, changes
' the sample rate, and raises events when a trace's legend rectangle is clicked. These handlers
' share the class's trend state: miTrendLoop and mbTrendPV choose which loop and whether PV or SP
' each of the 12 slots shows, and the zoom fields and mfCursorPos feed DrawStaticGraph and
' DrawCursor. btnZoom_Checked must seed the zoom window before rectGraph_MouseUp can zoom. Export
' changes the unit's DLogRead start, end and interval for its reads and restores them at the end.
Imports System.Windows

Partial Public Class TrendView
    Inherits System.Windows.Controls.UserControl

#Region "Properties"

#End Region

#Region "Methods"


    ''' <summary>
    ''' Writes the last 86400 samples, at the unit's sample rate, to a local text file and then
    ''' copies it to ExportPath. It reads 32 blocks of 2700 samples from the unit one after another,
    ''' waiting on each request. Each written row is one timestamp with one column per assigned
    ''' trend slot.
    ''' </summary>
    Private Sub ExportTrendData(ExportPath As String)

        Dim strPath As String, rd As IO.StreamWriter, sFirstLine As String, sNextLine As String = ""
        Dim strFileName As String = "", strTempUSBStorage As String = "", strNextDir As Integer
        Dim miExportLoop As Integer, miChannel As Integer
        Dim mlRowCnt As Long
        Dim mdDLogDate As Date
        ' These copies are taken at declaration, so the restore at the end also works when the
        ' path is rejected and nothing is read.
        Dim mintInterval As Integer = _plantUnit.DLogReadInterval
        Dim mdStartCopy As Date = _plantUnit.DLogReadStart, mdEndCopy As Date = _plantUnit.DLogReadEnd
        Dim mdDateCopy As Date
        Dim mbEndDateReached As Boolean
        Dim mdDLogTime As DateTime
        Dim Msg1 As New WinPopupMsg()
        Msg1.Header = "R320"

        Dim ChanVal As String
        Msg1.Message = locTR.GetString("sWaitExp")
        Dim pos As Point = btnExport.PointToScreen(New Point(30, -100))
        Msg1.Left = pos.X
        Msg1.Top = pos.Y
        Msg1.Show()

        strFileName = ExportPath
        ' Splits the path at each backslash into a directory and a file name. For
        ' "E:\Data\trend.csv", InStr gives 3, so the directory becomes "E:\" and the rest
        ' "Data\trend.csv"; it then gives 5, leaving "E:\Data\" and "trend.csv". A backslash in
        ' position 1 stops the loop early.
        strNextDir = InStr(strFileName, "\")
        Do While strNextDir > 1
            strTempUSBStorage = strTempUSBStorage & Left(strFileName, strNextDir)
            strFileName = Right(strFileName, Len(strFileName) - strNextDir)
            strNextDir = InStr(strFileName, "\")
        Loop
        ' With no directory part or no file name, nothing is read or written; the button is still
        ' reset below.
        If strTempUSBStorage <> "" And strFileName <> "" Then
            ' The file is built on the local write drive first and copied to the chosen
            ' destination only once it is complete.
            strPath = PublicData.WRITEDRIVE & "Active\" & "TrendData0" & _plantUnit.UnitNum & ".txt"
            If IO.File.Exists(strPath) Then
                IO.File.Delete(strPath)
            End If
            rd = IO.File.CreateText(strPath)
            Dim startDate As Date = Date.Now
            rd.WriteLine(_plantUnit.UnitName & " Trend Data Export")
            rd.WriteLine("Data Exported " & startDate)

            sFirstLine = "Time" & ","

            ' Header columns follow slot order 0 to 11 and skip unassigned slots (negative index),
            ' matching the row loop below. A PV trace uses the loop name and an SP trace appends
            ' ".SP".
            For i As Integer = 0 To 11
                If miTrendLoop(i) >= 0 Then
                    miChannel = miTrendLoop(i)
                    If mbTrendPV(i) = True Then
                        sFirstLine = sFirstLine & _plantUnit.Loops(miChannel).LpName & ","
                    Else
                        sFirstLine = sFirstLine & _plantUnit.Loops(miChannel).LpName & ".SP" & ","
                    End If
                End If
            Next

            rd.WriteLine(sFirstLine)

            mintInterval = _plantUnit.DLogReadInterval
            mdStartCopy = _plantUnit.DLogReadStart       'Save start date
            mdEndCopy = _plantUnit.DLogReadEnd           'Save end date
            mdDateCopy = Date.Now
            ' The window starts 86400 sample periods before now. At a 5 s rate that is 432000 s,
            ' or 5 days, back; 32 blocks of 2700 samples cover exactly 86400 samples up to the
            ' present.
            mdDLogTime = DateAdd(DateInterval.Second, -86400 * _plantUnit.DLogSampleRate, mdDateCopy)
            ' Setting the read interval to the sample rate asks the unit for every logged sample
            ' rather than a thinned set.
            _plantUnit.DLogReadInterval = _plantUnit.DLogSampleRate

            For x As Integer = 0 To 31
                miTickCount = 0
                ' Block x starts 2700 × x samples after the window start. The end adds 2699
                ' periods, so start and end together span 2700 samples; at 5 s each block covers
                ' 13495 s.
                _plantUnit.DLogReadStart = DateAdd(DateInterval.Second, 2700 * x * _plantUnit.DLogSampleRate, mdDLogTime)      'Set start date
                _plantUnit.DLogReadEnd = DateAdd(DateInterval.Second, 2699 * _plantUnit.DLogSampleRate, _plantUnit.DLogReadStart)   'Set end date

                Msg1.Message = locTR.GetString("sWaitExp") & CStr(x + 1)
                ' The list of items to log is rebuilt before each request so the unit returns data
                ' for the current trend selection.
                _plantUnit.DataLogItems = BuildTrendParamArray()

                ' This waits on the current thread until RequestDLogUpdate is set back to False
                ' outside this method, or until the unit drops its connection; nothing else in
                ' this handler runs meanwhile. A block left unread ends the export with the
                ' blocks written so far.
                If _plantUnit.RequestDLogUpdate = False Then
                    _plantUnit.RequestDLogUpdate = True
                End If
                Do While _plantUnit.RequestDLogUpdate = True And _plantUnit.Connected
                Loop
                ' A flag still set here means the wait ended through loss of connection, so no
                ' further blocks are read.
                If _plantUnit.RequestDLogUpdate Then Exit For

                mbEndDateReached = False
                ' Each row's time is the block start plus the row number times the sample rate.
                ' Cells come from the loop's logger (PV) or SP history at that time.
                For mlRowCnt = 0 To 2700 - 1
                    Dim writeRow As Boolean = False
                    sNextLine = ""
                    mdDLogDate = DateAdd(DateInterval.Second, mlRowCnt * _plantUnit.DLogSampleRate, _plantUnit.DLogReadStart)      'Add an offset to the start date
                    sNextLine = mdDLogDate & ","
                    ' A row later than now marks the end of this block. That row is still built
                    ' and written if it has data, then the block stops.
                    If mdDLogDate > Date.Now Then mbEndDateReached = True
                    For miExportLoop = 0 To 11
                        If miTrendLoop(miExportLoop) >= 0 Then
                            miChannel = miTrendLoop(miExportLoop)
                            ChanVal = "No Data"
                            If mbTrendPV(miExportLoop) = True Then
                                ChanVal = _plantUnit.Loops(miChannel).GetLoggerData(mdDLogDate)
                            Else
                                ChanVal = _plantUnit.Loops(miChannel).GetSPData(mdDLogDate)
                            End If
                            ' "No Data" becomes a blank cell so columns stay aligned. A row is
                            ' written only when at least one column had a value, so times with no
                            ' data at all leave no line.
                            If ChanVal = "No Data" Then
                                sNextLine = sNextLine & "   ,"
                            Else
                                writeRow = True
                                sNextLine = sNextLine & ChanVal & ","
                            End If
                        End If
                    Next
                    If writeRow = True Then
                        rd.WriteLine(sNextLine)
                    End If
                    If mbEndDateReached = True Then Exit For
                Next
                ' Flushing after each block keeps the blocks already read on disk if a later one
                ' stalls.
                rd.Flush()
            Next

            rd.Close()

            ' Any failure while creating the directory or copying is reported as a missing USB
            ' drive, whatever its cause.
            Try
                If Not System.IO.Directory.Exists(strTempUSBStorage) Then
                    System.IO.Directory.CreateDirectory(strTempUSBStorage)
                End If
                FileCopy(strPath, strTempUSBStorage & strFileName)
            Catch ex As Exception
                Dim Msg As New WinPopupMsg()
                Msg.Header = "R320"
                Msg.Message = "USB Drive not found."
                Msg.OKButton = True
                Msg.ShowDialog()
            End Try
        End If

        ' Resets the toggle and restores the unit's read window and interval saved at the start,
        ' on every path through this method.
        btnExport.IsChecked = False                         'Toggle export button back Off

        _plantUnit.DLogReadStart = mdStartCopy               'Restore start date
        _plantUnit.DLogReadEnd = mdEndCopy                   'Restore end date
        _plantUnit.DLogReadInterval = mintInterval
        Msg1.Close()
        miTickCount = 0
    End Sub

    ''' <summary>
    ''' Returns the root of the first logical drive that GetDriveType reports as removable, skipping
    ''' A:, C: and D:. It returns "" when no drive matches or when listing the drives throws. A
    ''' drive whose Dir call throws is skipped, and the Dir result itself is not used.
    ''' </summary>
    Private Function GetUSBDrive() As String
        'There are 3 types of drives: Floppy drive (a), HDD (c), and any other drive, which a USB will be 
        Dim sDrive As String

        Try
            For Each sDrive In IO.Directory.GetLogicalDrives
                Select Case PublicData.GetDriveType(sDrive)
                    Case DRIVE_REMOVABLE
                        If sDrive <> "C:\" And sDrive <> "D:\" And sDrive <> "A:\" Then
                            Try
                                'Wanted to read the directory contents of the drive, but Dir() 
                                'consistently returns Nothing
                                UCase(Dir(sDrive, FileAttribute.Normal))
                                Return sDrive
                            Catch ex As Exception
                            End Try
                        End If
                End Select
            Next

            Return ""

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Handles a click on the graph. In read mode it moves the cursor. In zoom mode the first click
    ''' fixes one corner and the second click sets the new time range and value range, then redraws.
    ''' </summary>
    Private Sub rectGraph_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles rectGraph.MouseUp

        Dim pos As Point
        Dim fMinutesOffset As Single
        Dim fVPct As Single
        Dim sngNewA As Single, sngNewB As Single
        Dim sngMin As Single, sngMax As Single
        Dim NewDate As Date
        Dim mbErr As Boolean = False

        Try
            pos = e.GetPosition(rectGraph)
        Catch ex As Exception
            mbErr = True
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "rectGraph_MouseUp - " & ex.ToString)
        End Try
        ' Without a position there is nothing to act on, so the handler stops after logging.
        If mbErr = True Then Exit Sub

        If btnRead.IsChecked = True Then
            If btnZoom.IsChecked = True Then
                fMinutesOffset = CSng(miZoomSpan)
            Else
                fMinutesOffset = miAxisMins * 60.0F
            End If
            ' The cursor is kept in seconds from the left edge. The span is miZoomSpan seconds
            ' when zoomed, otherwise the axis minutes × 60. Width 600, 60 minute axis (3600 s),
            ' click at X=150: 150 × 3600 \ 600 = 900 s. The integer division gives a whole number.
            mfCursorPos = (pos.X * fMinutesOffset) \ rectGraph.ActualWidth
            DrawCursor(True)
            Exit Sub

        End If

        If btnZoom.IsChecked = True Then
            If mbZoomToggle = False Then
                ' The first click's X is taken as a fraction of the current zoom span past
                ' mdZoomStart. Width 600, span 3600 s, X=300 gives mdZoomStart + 1800 s. Y is
                ' stored as a fraction from the bottom (0) to the top (1).
                mdZoomDate = DateAdd(DateInterval.Second, CDbl(pos.X) * CDbl(miZoomSpan) / rectGraph.ActualWidth, mdZoomStart)
                mfVZoomLow = CSng(1.0F - (pos.Y / rectGraph.ActualHeight))
                mbZoomToggle = True
                lblZA.Text = ""
                lblZB.Text = "X"
            Else
                mbZoomToggle = False
                lblZA.Text = "X"
                lblZB.Text = ""
                ' The second click is measured against the same current zoom window, so a repeated
                ' zoom narrows inside the present one.
                NewDate = DateAdd(DateInterval.Second, CDbl(pos.X) * CDbl(miZoomSpan) / rectGraph.ActualWidth, mdZoomStart)      'Set new date
                mdZoomStart = mdZoomDate
                ' The two click times are put in order so the start is earlier. Spans under 120 s
                ' are widened to 120 s from the start.
                If NewDate > mdZoomStart Then
                    mdZoomEnd = NewDate
                    If DateDiff(DateInterval.Second, mdZoomStart, mdZoomEnd) < 120 Then     'Min zoom span = 2 mins
                        mdZoomEnd = DateAdd(DateInterval.Second, 120, mdZoomStart)
                    End If
                Else
                    mdZoomEnd = mdZoomStart
                    mdZoomStart = NewDate
                    If DateDiff(DateInterval.Second, mdZoomStart, mdZoomEnd) < 120 Then     'Min zoom span = 2 mins
                        mdZoomEnd = DateAdd(DateInterval.Second, 120, mdZoomStart)
                    End If
                End If
                ' The span in seconds drives both the cursor scale and the next zoom's position
                ' mapping.
                miZoomSpan = CInt((DateDiff(DateInterval.Second, mdZoomStart, mdZoomEnd)))

                fVPct = CSng(1.0F - (pos.Y / rectGraph.ActualHeight))
                ' The two vertical fractions are put in low and high order. If they are equal,
                ' 0.01 is added so the value range is never zero.
                If fVPct < mfVZoomLow Then
                    mfVZoomHigh = mfVZoomLow
                    mfVZoomLow = fVPct
                Else
                    mfVZoomHigh = fVPct
                End If
                If mfVZoomHigh = mfVZoomLow Then
                    mfVZoomHigh = mfVZoomLow + 0.01
                End If

                ' Each assigned trace's value range is cut to the clicked band of its current
                ' range. Min 0, max 200, low 0.25, high 0.75 gives a new min of 50 and max of 150.
                For X As Integer = 0 To 11
                    If miTrendLoop(X) <> -1 Then
                        sngMax = mfZoomMax(X)
                        sngMin = mfZoomMin(X)
                        sngNewB = sngMin + ((sngMax - sngMin) * mfVZoomLow)
                        sngNewA = sngMin + ((sngMax - sngMin) * mfVZoomHigh)
                        mfZoomMin(X) = sngNewB
                        mfZoomMax(X) = sngNewA
                    End If
                Next

                ' The label picks its unit by span: under 600 s in seconds, under 3600 s in whole
                ' minutes, otherwise hours to one decimal. For example, 5400 s shows "1.5".
                If miZoomSpan < 600 Then
                    txtHours.Text = CStr(miZoomSpan) & " " & locTR.GetString("sSeconds")
                Else
                    If miZoomSpan < 3600 Then
                        txtHours.Text = CStr(miZoomSpan \ 60) & " " & locTR.GetString("sMins")
                    Else
                        txtHours.Text = Format(miZoomSpan / 3600, "###.0") & " " & locTR.GetString("sHours")
                    End If
                End If
                DrawStaticGraph()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entering read mode enables cursor stepping and locks zoom so the span cannot change under
    ''' the cursor. The cursor starts at the middle of the visible span in seconds.
    ''' </summary>
    Private Sub btnRead_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRead.Checked
        Dim maxval As Single

        btnLeft.IsEnabled = True
        btnRight.IsEnabled = True
        btnZoom.IsEnabled = False

        If btnZoom.IsChecked = True Then
            maxval = miZoomSpan
        Else
            maxval = miAxisMins * 60.0F
        End If
        mfCursorPos = maxval * 0.5            'Set the cursor position to value on graph at center of screen
        DrawCursor(True)                                            'Draw the cursor
    End Sub

    ''' <summary>
    ''' Leaving read mode re-allows zoom and hides the cursor.
    ''' </summary>
    Private Sub btnRead_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRead.Unchecked

        btnZoom.IsEnabled = True
        DrawCursor(False)

    End Sub

    ''' <summary>
    ''' Acts as a push button and unchecks itself at the end, even when a popup is open and nothing
    ''' else happens. Outside read mode it pages the time axis back; in read mode it steps the
    ''' cursor left.
    ''' </summary>
    Private Sub btnLeft_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLeft.Checked
        Dim minutes As Single
        If Popup Is Nothing Then

            If Not btnRead.IsChecked Then
                ' Unary minus binds first, so a 60 minute axis gives (-120) \ 5 = -24 minutes. The
                ' axis shifts back two fifths of its width and the end stays one axis width after
                ' the new start.
                mdStartdate = DateAdd(DateInterval.Minute, -miAxisMins * 2 \ 5, mdStartdate)   'Set the new start date
                mdEndDate = DateAdd(DateInterval.Minute, miAxisMins, mdStartdate)
                ' Auto scroll resumes only when the shifted window reaches past the present.
                If mdEndDate > Date.Now Then
                    mbAutoScroll = True
                Else
                    mbAutoScroll = False
                End If

                SetTimeAxis()                                                                       'Set the new X axis
                SaveTrendParamsToXml()
            End If

            If btnRead.IsChecked = True Then                    'If the Read Button is pressed
                'move the cursor
                If btnZoom.IsChecked = True Then
                    minutes = CSng(miZoomSpan)
                Else
                    minutes = CSng(miAxisMins * 60)
                End If
                ' The step is 0.5 % of the span in seconds: 3600 s gives 18 s. The cursor is
                ' clamped at the left edge.
                mfCursorPos -= minutes * 0.005       'Adjust the cursor position
                If mfCursorPos < 0 Then                                             'If the cursor is less than 0
                    mfCursorPos = 0                                                 'Set cursor position to 0
                End If

                DrawCursor(True)                                                    'Draw the cursor (updates data time)
            End If
        End If

        btnLeft.IsChecked = False

    End Sub

    ''' <summary>
    ''' Mirror of btnLeft_Checked. It pages forward by two fifths of the axis, or steps the cursor
    ''' right by 0.5 % of the span, clamped at the span's end.
    ''' </summary>
    Private Sub btnRight_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRight.Checked
        Dim minutes As Single
        If Popup Is Nothing Then

            If Not btnRead.IsChecked Then
                mdStartdate = DateAdd(DateInterval.Minute, miAxisMins * 2 \ 5, mdStartdate)     'Set the new start date
                mdEndDate = DateAdd(DateInterval.Minute, miAxisMins, mdStartdate)
                If mdEndDate > Date.Now Then
                    mbAutoScroll = True
                Else
                    mbAutoScroll = False
                End If

                SetTimeAxis()                                                                       'Set the new X axis
                SaveTrendParamsToXml()
            End If

            If btnRead.IsChecked = True Then
                If btnZoom.IsChecked = True Then
                    minutes = CSng(miZoomSpan)
                Else
                    minutes = CSng(miAxisMins * 60)
                End If
                mfCursorPos += minutes * 0.005
                If mfCursorPos > minutes Then
                    mfCursorPos = minutes
                End If

                DrawCursor(True)
            End If
        End If
        btnRight.IsChecked = False
    End Sub

    ''' <summary>
    ''' Starts zoom mode. The zoom window and per-trace value ranges are seeded from the current
    ''' axis and trend limits, and the next graph click is treated as the first corner. The hours
    ''' button is disabled while zoomed.
    ''' </summary>
    Private Sub btnZoom_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnZoom.Checked

        mbZoomToggle = False

        lblZA.Text = "X"
        lblZB.Text = ""

        btnHours.IsEnabled = False

        miZoomSpan = miAxisMins * 60
        mdZoomStart = mdStartdate
        mdZoomEnd = mdEndDate

        For X As Integer = 0 To 11
            mfZoomMax(X) = mfTrendHigh(X)
            mfZoomMin(X) = mfTrendLow(X)
        Next

    End Sub

    ''' <summary>
    ''' Leaving zoom drops the zoomed ranges. It requests the unit configuration again, resets the
    ''' tick count and rebuilds the time span from the normal axis before redrawing.
    ''' </summary>
    Private Sub btnZoom_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnZoom.Unchecked

        lblZA.Text = ""
        lblZB.Text = ""
        btnHours.IsEnabled = True
        _plantUnit.RequestUnitCfg = True
        miTickCount = 0
        mbZoomToggle = False
        SetupTimeSpan()
        DrawStaticGraph()

    End Sub

    ''' <summary>
    ''' Only in the multi-unit layout does a press anywhere in the control report its unit to the
    ''' parent. Any failure is logged, and shown too when debug popups are on.
    ''' </summary>
    Private Sub UCTrend_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) _
    Handles Me.PreviewMouseDown
        'This sub pushes the BF315 pointer up to mainwindow, which then passes it to singleUnit
        'The pointer makes the UC knows which BF315 to monitor
        Try
            If SingleView = False Then
                RaiseEvent ChildEvnt(_plantUnit)
            End If
        Catch ex As Exception
            If debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR,
                                         clsQUAVOVEXEventLogger.LogTargets.FILE,
                                         "Method- " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer and closes any open popup so neither outlives the control.
    ''' </summary>
    Private Sub UCTrend_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        Tmr1.Stop()
        If Popup IsNot Nothing Then
            Popup.Close()
            Popup = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Asks for the destination path first. A cancel resets the toggle here; otherwise
    ''' ExportTrendData resets it when done.
    ''' </summary>
    Private Sub btnExport_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExport.Checked
        Dim filepath As String
        Dim FileDialog As New WinFileDialog()

        FileDialog.ShowDialog()
        If FileDialog.Cancel Then 'Exit if cancel
            btnExport.IsChecked = False
            Exit Sub
        End If

        filepath = FileDialog.FilePath
        ExportTrendData(filepath)
    End Sub

    ''' <summary>
    ''' Runs only after OK in the confirmation. It writes 0 to the unit's DLogReadInterval setting,
    ''' restarts the axis at the current time, saves the trend parameters and redraws.
    ''' </summary>
    Private Sub btnClear_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClear.Checked
        'This sub clears the trend data back to the beginning of the log
        Dim Msg1 As New WinPopupMsg()
        Msg1.Header = locTR.GetString("sClear")
        Msg1.Message = locTR.GetString("sCfmClear")
        Msg1.OKButton = True
        Msg1.CanButton = True
        Dim pos As Point = btnClear.PointToScreen(New Point(-300, -100))
        Msg1.Left = pos.X
        Msg1.Top = pos.Y
        Msg1.ShowDialog()

        'Call the 315 unit sub to clear the data file
        If Msg1.Result = MessageBoxResult.OK Then
            _plantUnit.WriteUnitCfgItem("DLogReadInterval", 0)
            mdStartdate = Date.Now
            _plantUnit.DLogReadStart = mdStartdate
            _plantUnit.DLogReadEnd = DateAdd(DateInterval.Minute, miAxisMins, _plantUnit.DLogReadStart)
            SaveTrendParamsToXml()
            SetupTimeSpan()
            DrawStaticGraph()
        End If

        btnClear.IsChecked = False                                                  'Toggle button back Off

    End Sub

    Private Sub btnSmpl_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSmpl.Checked
        'This sub toggles the sample rate change menu
        mnuSample.IsOpen = True

    End Sub

    ''' <summary>
    ''' Sets a 5 s sample rate, assigned only when it differs, and rebuilds the span menu for that
    ''' rate. A longer axis is cut to 7200 minutes (120 hours), labelled with the mnu5Day header.
    ''' </summary>
    Private Sub mnu5Sec_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnu5Sec.Click
        txtSecs.Text = CStr(mnu5Sec.Header)
        If _plantUnit.DLogSampleRate <> 5 Then _plantUnit.DLogSampleRate = 5
        PopulateHoursMenu(5)
        If miAxisMins > 7200 Then                   '2 day max span at 5 sec samp rate
            miAxisMins = 7200
            txtHours.Text = CStr(mnu5Day.Header)
            SetTimeAxis()
        End If
    End Sub

    ''' <summary>
    ''' Sets a 30 s sample rate. The axis is capped at 43200 minutes, labelled with the mnu30Day
    ''' header.
    ''' </summary>
    Private Sub mnu30Sec_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnu30Sec.Click
        txtSecs.Text = CStr(mnu30Sec.Header)
        If _plantUnit.DLogSampleRate <> 30 Then _plantUnit.DLogSampleRate = 30
        PopulateHoursMenu(30)
        If miAxisMins > 43200 Then                  '30 day max zoom at 30 sec samp rate
            miAxisMins = 43200
            txtHours.Text = CStr(mnu30Day.Header)
            SetTimeAxis()
        End If
    End Sub

    ''' <summary>
    ''' Sets a 60 s sample rate; unlike the faster rates, the current axis length is not capped
    ''' here.
    ''' </summary>
    Private Sub mnu60Sec_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnu60Sec.Click
        txtSecs.Text = CStr(mnu60Sec.Header)
        If _plantUnit.DLogSampleRate <> 60 Then _plantUnit.DLogSampleRate = 60
        PopulateHoursMenu(60)
    End Sub

    ''' <summary>
    ''' Unchecking the sample button when its menu closes lets the next press open the menu again.
    ''' </summary>
    Private Sub mnuSample_Closed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSample.Closed
        btnSmpl.IsChecked = False
    End Sub

#End Region

#Region "User Event Handlers"
    ''' <summary>
    ''' Legend rectangle 1 maps to trend slot 0, and rectangles 2 to 12 repeat this for slots 1 to
    ''' 11. A gauge event is raised only in single view, for a user above SUNDRYPERSN, with no OIT
    ''' locks, and when the slot holds a loop index from 0 to 31.
    ''' </summary>
    Private Sub rect1_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect1.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(0) >= 0 And miTrendLoop(0) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(0))
            End If
        End If
    End Sub
    Private Sub rect2_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect2.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(1) >= 0 And miTrendLoop(1) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(1))
            End If
        End If
    End Sub
    Private Sub rect3_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect3.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(2) >= 0 And miTrendLoop(2) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(2))
            End If
        End If
    End Sub
    Private Sub rect4_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect4.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(3) >= 0 And miTrendLoop(3) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(3))
            End If
        End If
    End Sub
    Private Sub rect5_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect5.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(4) >= 0 And miTrendLoop(4) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(4))
            End If
        End If
    End Sub
    Private Sub rect6_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect6.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(5) >= 0 And miTrendLoop(5) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(5))
            End If
        End If
    End Sub
    Private Sub rect7_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect7.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(6) >= 0 And miTrendLoop(6) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(6))
            End If
        End If
    End Sub
    Private Sub rect8_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect8.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(7) >= 0 And miTrendLoop(7) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(7))
            End If
        End If
    End Sub
    Private Sub rect9_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect9.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(8) >= 0 And miTrendLoop(8) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(8))
            End If
        End If
    End Sub
    Private Sub rect10_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect10.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(9) >= 0 And miTrendLoop(9) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(9))
            End If
        End If
    End Sub
    Private Sub rect11_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect11.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(10) >= 0 And miTrendLoop(10) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(10))
            End If
        End If
    End Sub
    Private Sub rect12_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rect12.MouseLeftButtonUp
        If mbSingleView = True And Not CurrentPrivilegeLevel = USERLEVELS.SUNDRYPERSN And OITLocked.Count = 0 Then
            If miTrendLoop(11) >= 0 And miTrendLoop(11) < 32 Then
                RaiseEvent GaugeEvnt(_plantUnit, miTrendLoop(11))
            End If
        End If
    End Sub
#End Region

End Class
