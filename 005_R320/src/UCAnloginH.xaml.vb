' Shows live analog I/O readings for one unit and keeps its service override toggles in step with
' the hardware. The constructor stores the unit and sets up a two-second DispatcherTimer on this
' control's dispatcher. On each tick, unless a countdown in miTimerDelay is pending, only the page
' whose tab toggle is checked is refreshed. RefreshAnOutOvr, the analog page, reads output
' overrides and percentages, raw analog inputs, four sensor slots and the CircT value, and keeps
' running minimum and maximum readings in two eleven-slot arrays. ReleaseServiceOverrides lets a
' caller drop all six override groups with one call.
Imports System.Windows.Media

Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' True until RefreshAnOutOvr first runs. That pass seeds both min and max arrays from the
    ''' current readings instead of comparing them, then clears this flag.
    ''' </summary>
    Dim mbFirstRead As Boolean = True
    ''' <summary>
    ''' Running minimum for each displayed input: slots 0 to 5 follow btnAIn0 to btnAIn5, slots 6 to
    ''' 9 the four sensor buttons, and slot 10 the CircT raw value. The (10) bound gives eleven
    ''' slots, 0 to 10.
    ''' </summary>
    Dim miAnInMin(10) As Integer
    ''' <summary>
    ''' Running maximum, using the same slot layout as miAnInMin, so a slot index must mean the same
    ''' input in both arrays.
    ''' </summary>
    Dim miAnInMax(10) As Integer


    ''' <summary>
    ''' Binds the panel to one unit and starts polling. Unit must not be Nothing, because UnitNum is
    ''' read from it at once. The DispatcherTimer overload that takes a callback starts the timer
    ''' immediately, and it ticks on the UI thread every two seconds.
    ''' </summary>
    Public Sub New(ByVal Unit As clsBF315Unit)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        _moduleUnit = Unit
        miUnitNum = _moduleUnit.UnitNum
        ' Zero lets the first tick refresh straight away rather than wait out a countdown.
        miTimerDelay = 0

        ' initialize the timer callback just once!
        TmrCallback = New System.EventHandler(AddressOf Tmr_Tick)
        'create the timer
        _refreshTimer = New System.Windows.Threading.DispatcherTimer(TimeSpan.FromSeconds(2), System.Windows.Threading.DispatcherPriority.Normal, _
                                                                TmrCallback, Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so it can touch controls directly. While miTimerDelay is positive,
    ''' each tick only counts it down: a value of 3 skips three ticks, about six seconds, and the
    ''' fourth tick refreshes. Tabs are tested in order and only the first checked one is refreshed;
    ''' if none is checked, nothing happens.
    ''' </summary>
    Private Sub Tmr_Tick(sender As Object, e As EventArgs)

        ' delay until user stops updating the overrides
        If miTimerDelay > 0 Then
            miTimerDelay -= 1
            Return
        End If

        If tabPumps.IsChecked Then
            RefreshPumpOverrides()
        ElseIf tabDigOut.IsChecked Then
            RefreshDOutOverrides()
        ElseIf tabGas.IsChecked Then
            RefreshGasOvr()
        ElseIf tabAnOut.IsChecked Then
            RefreshAnOutOvr()
        End If
    End Sub

    ''' <summary>
    ''' Calls each Release method in turn, pumps first and analog outputs last, so one call drops
    ''' all six override groups.
    ''' </summary>
    Public Sub ReleaseServiceOverrides()
        ReleasePumpOverrides()
        ReleaseDOutOverrides()
        ReleaseSpargeOverride()
        ReleaseOvlyOverride()
        ReleaseTMFCOverrides()
        ReleaseAnOutOverrides()
    End Sub


    ''' <summary>
    ''' Refreshes the analog page in this order: output overrides, raw inputs and sensor slots,
    ''' min/max tracking, then the level input colors. The min/max step reads back the sensor button
    ''' Content written just before it, so the sensor Select blocks must stay ahead of it.
    ''' </summary>
    Private Sub RefreshAnOutOvr()

        ' Analog outputs
        If _moduleUnit.HdwModOutOverride(5, 0) >= 4294967296L Then
            If Not btnRAnOut0.IsChecked Then
                btnRAnOut0.IsChecked = True
                ' re-run the releases
                ReleaseAnOut0()
            End If
        End If
        ' The percentage is shown with one decimal, for example 12.34 becomes "12.3". This is
        ' updated on every tick whether or not an override was handled.
        btnAnOut0.Content = _moduleUnit.HdwModOutPct(5, 0).ToString("F1")

        ' Channels 1 to 3 repeat the channel 0 pattern, each with its own toggle and release
        ' method.
        If _moduleUnit.HdwModOutOverride(5, 1) >= 4294967296L Then
            If Not btnRAnOut1.IsChecked Then
                btnRAnOut1.IsChecked = True
                ' re-run the releases
                ReleaseAnOut1()
            End If
        End If
        btnAnOut1.Content = _moduleUnit.HdwModOutPct(5, 1).ToString("F1")

        If _moduleUnit.HdwModOutOverride(5, 2) >= 4294967296L Then
            If Not btnRAnOut2.IsChecked Then
                btnRAnOut2.IsChecked = True
                ' re-run the releases
                ReleaseAnOut2()
            End If
        End If
        btnAnOut2.Content = _moduleUnit.HdwModOutPct(5, 2).ToString("F1")

        If _moduleUnit.HdwModOutOverride(5, 3) >= 4294967296L Then
            If Not btnRAnOut3.IsChecked Then
                btnRAnOut3.IsChecked = True
                ' re-run the releases
                ReleaseAnOut3()
            End If
        End If
        btnAnOut3.Content = _moduleUnit.HdwModOutPct(5, 3).ToString("F1")

        ' Level outputs
        If _moduleUnit.HdwModOutOverride(2, 0) >= 4294967296L Then
            ' Level outputs use module 2, channels 0 to 2, shown on toggles and buttons numbered 1
            ' to 3. The pattern is the same as for the analog outputs above.
            If Not LevelOutputRangeButton1.IsChecked Then
                LevelOutputRangeButton1.IsChecked = True
                ' re-run the releases
                ReleaseLvlOut1()
            End If
        End If
        btnlvlOut1.Content = _moduleUnit.HdwModOutPct(2, 0).ToString("F1")

        If _moduleUnit.HdwModOutOverride(2, 1) >= 4294967296L Then
            If Not LevelOutputRangeButton2.IsChecked Then
                LevelOutputRangeButton2.IsChecked = True
                ' re-run the releases
                ReleaseLvlOut2()
            End If
        End If
        btnlvlOut2.Content = _moduleUnit.HdwModOutPct(2, 1).ToString("F1")

        If _moduleUnit.HdwModOutOverride(2, 2) >= 4294967296L Then
            If Not LevelOutputRangeButton3.IsChecked Then
                LevelOutputRangeButton3.IsChecked = True
                ' re-run the releases
                ReleaseLvlOut3()
            End If
        End If
        btnlvlOut3.Content = _moduleUnit.HdwModOutPct(2, 2).ToString("F1")

        ' btnAIn3 shows channel 6, not channel 3, while btnAIn4 and btnAIn5 show channels 4 and 5.
        ' The min/max code below uses the same mapping, so change both together.
        btnAIn0.Content = CStr(_moduleUnit.HdwModRawInput(5, 0))
        btnAIn1.Content = CStr(_moduleUnit.HdwModRawInput(5, 1))
        btnAIn2.Content = CStr(_moduleUnit.HdwModRawInput(5, 2))
        btnAIn3.Content = CStr(_moduleUnit.HdwModRawInput(5, 6))
        btnAIn4.Content = CStr(_moduleUnit.HdwModRawInput(5, 4))
        btnAIn5.Content = CStr(_moduleUnit.HdwModRawInput(5, 5))

        ' Sensor 1
        Select Case _moduleUnit.Loops(2).LoopType
            ' Loops 2 to 5 feed sensors 1 to 4. Analog loop types read the raw hardware channel on
            ' module 1, where the channel is the sensor number minus one. The other listed types
            ' read the loop's own RawInput. Any other type shows NA, which later also makes that
            ' sensor's min and max show NA.
            Case clsBF315Loop.LpType.LT_PH, clsBF315Loop.LpType.LT_REDOX
                lblAnpH1.Text = "Analog pH1"
                btnAnpH1.Content = CStr(_moduleUnit.HdwModRawInput(1, 0))
            Case clsBF315Loop.LpType.LT_DGPH, clsBF315Loop.LpType.LT_DGRX
                lblAnpH1.Text = "ISM pH1"
                btnAnpH1.Content = CStr(_moduleUnit.Loops(2).RawInput)
            Case clsBF315Loop.LpType.LT_DGC2
                lblAnpH1.Text = "ISM CO21"
                btnAnpH1.Content = CStr(_moduleUnit.Loops(2).RawInput)
            Case clsBF315Loop.LpType.LT_DGDO
                lblAnpH1.Text = "ISM DO1"
                btnAnpH1.Content = CStr(_moduleUnit.Loops(2).RawInput)
            Case clsBF315Loop.LpType.LT_SSDO
                lblAnpH1.Text = "Opto DO1"
                btnAnpH1.Content = CStr(_moduleUnit.Loops(2).RawInput)
            Case Else
                lblAnpH1.Text = "Sensor 1"
                btnAnpH1.Content = "NA"
        End Select

        ' Sensor 2
        Select Case _moduleUnit.Loops(3).LoopType
            ' Sensors 2 and 4 accept LT_DO as their analog type, where sensors 1 and 3 accept
            ' LT_PH or LT_REDOX. The other cases are the same for all four sensors.
            Case clsBF315Loop.LpType.LT_DO
                lblAnDO1.Text = "Analog DO2"
                btnAnDO1.Content = CStr(_moduleUnit.HdwModRawInput(1, 1))
            Case clsBF315Loop.LpType.LT_DGPH, clsBF315Loop.LpType.LT_DGRX
                lblAnDO1.Text = "ISM pH2"
                btnAnDO1.Content = CStr(_moduleUnit.Loops(3).RawInput)
            Case clsBF315Loop.LpType.LT_DGC2
                lblAnDO1.Text = "ISM CO22"
                btnAnDO1.Content = CStr(_moduleUnit.Loops(3).RawInput)
            Case clsBF315Loop.LpType.LT_DGDO
                lblAnDO1.Text = "ISM DO2"
                btnAnDO1.Content = CStr(_moduleUnit.Loops(3).RawInput)
            Case clsBF315Loop.LpType.LT_SSDO
                lblAnDO1.Text = "Opto DO2"
                btnAnDO1.Content = CStr(_moduleUnit.Loops(3).RawInput)
            Case Else
                lblAnDO1.Text = "Sensor 2"
                btnAnDO1.Content = "NA"
        End Select

        ' Sensor 3
        Select Case _moduleUnit.Loops(4).LoopType
            Case clsBF315Loop.LpType.LT_PH, clsBF315Loop.LpType.LT_REDOX
                lblAnpH2.Text = "Analog pH3"
                btnAnpH2.Content = CStr(_moduleUnit.HdwModRawInput(1, 2))
            Case clsBF315Loop.LpType.LT_DGPH, clsBF315Loop.LpType.LT_DGRX
                lblAnpH2.Text = "ISM pH3"
                btnAnpH2.Content = CStr(_moduleUnit.Loops(4).RawInput)
            Case clsBF315Loop.LpType.LT_DGC2
                lblAnpH2.Text = "ISM CO23"
                btnAnpH2.Content = CStr(_moduleUnit.Loops(4).RawInput)
            Case clsBF315Loop.LpType.LT_DGDO
                lblAnpH2.Text = "ISM DO3"
                btnAnpH2.Content = CStr(_moduleUnit.Loops(4).RawInput)
            Case clsBF315Loop.LpType.LT_SSDO
                lblAnpH2.Text = "Opto DO3"
                btnAnpH2.Content = CStr(_moduleUnit.Loops(4).RawInput)
            Case Else
                lblAnpH2.Text = "Sensor 3"
                btnAnpH2.Content = "NA"
        End Select

        ' Sensor 4
        Select Case _moduleUnit.Loops(5).LoopType
            Case clsBF315Loop.LpType.LT_DO
                lblAnDO2.Text = "Analog DO4"
                btnAnDO2.Content = CStr(_moduleUnit.HdwModRawInput(1, 3))
            Case clsBF315Loop.LpType.LT_DGPH, clsBF315Loop.LpType.LT_DGRX
                lblAnDO2.Text = "ISM pH4"
                btnAnDO2.Content = CStr(_moduleUnit.Loops(5).RawInput)
            Case clsBF315Loop.LpType.LT_DGC2
                lblAnDO2.Text = "ISM CO24"
                btnAnDO2.Content = CStr(_moduleUnit.Loops(5).RawInput)
            Case clsBF315Loop.LpType.LT_DGDO
                lblAnDO2.Text = "ISM DO4"
                btnAnDO2.Content = CStr(_moduleUnit.Loops(5).RawInput)
            Case clsBF315Loop.LpType.LT_SSDO
                lblAnDO2.Text = "Opto DO4"
                btnAnDO2.Content = CStr(_moduleUnit.Loops(5).RawInput)
            Case Else
                lblAnDO2.Text = "Sensor 4"
                btnAnDO2.Content = "NA"
        End Select

        'CircT
        btnCircT.Content = (CType(_moduleUnit.HdwModRawInput(0, 3), Single) / 10).ToString("F1")

        'Now set the maxes and minimums
        If mbFirstRead Then
            ' The flag is cleared so that later ticks compare against these baselines instead of
            ' reseeding them.
            mbFirstRead = False

            ' Slot 3 is seeded from channel 6 so that it matches btnAIn3.
            miAnInMin(0) = CType(_moduleUnit.HdwModRawInput(5, 0), Integer)
            miAnInMax(0) = CType(_moduleUnit.HdwModRawInput(5, 0), Integer)

            miAnInMin(1) = CType(_moduleUnit.HdwModRawInput(5, 1), Integer)
            miAnInMax(1) = CType(_moduleUnit.HdwModRawInput(5, 1), Integer)

            miAnInMin(2) = CType(_moduleUnit.HdwModRawInput(5, 2), Integer)
            miAnInMax(2) = CType(_moduleUnit.HdwModRawInput(5, 2), Integer)

            miAnInMin(3) = CType(_moduleUnit.HdwModRawInput(5, 6), Integer)
            miAnInMax(3) = CType(_moduleUnit.HdwModRawInput(5, 6), Integer)

            miAnInMin(4) = CType(_moduleUnit.HdwModRawInput(5, 4), Integer)
            miAnInMax(4) = CType(_moduleUnit.HdwModRawInput(5, 4), Integer)

            miAnInMin(5) = CType(_moduleUnit.HdwModRawInput(5, 5), Integer)
            miAnInMax(5) = CType(_moduleUnit.HdwModRawInput(5, 5), Integer)

            ' Sensor slots read the Content just written above rather than the hardware, so they
            ' follow whichever source the loop type chose. A sensor that shows NA on this pass is
            ' seeded with 0. If it then reads 50, its min stays 0 and its max becomes 50.
            If IsNumeric(btnAnpH1.Content) Then
                miAnInMax(6) = btnAnpH1.Content
                miAnInMin(6) = btnAnpH1.Content
            Else
                miAnInMax(6) = 0
                miAnInMin(6) = 0
            End If

            If IsNumeric(btnAnDO1.Content) Then
                miAnInMax(7) = btnAnDO1.Content
                miAnInMin(7) = btnAnDO1.Content
            Else
                miAnInMax(7) = 0
                miAnInMin(7) = 0
            End If

            If IsNumeric(btnAnpH2.Content) Then
                miAnInMax(8) = btnAnpH2.Content
                miAnInMin(8) = btnAnpH2.Content
            Else
                miAnInMax(8) = 0
                miAnInMin(8) = 0
            End If

            If IsNumeric(btnAnDO2.Content) Then
                miAnInMax(9) = btnAnDO2.Content
                miAnInMin(9) = btnAnDO2.Content
            Else
                miAnInMax(9) = 0
                miAnInMin(9) = 0
            End If

            ' CircT is tracked in raw tenths and is divided by ten only for display.
            miAnInMin(10) = CType(_moduleUnit.HdwModRawInput(0, 3), Integer)
            miAnInMax(10) = CType(_moduleUnit.HdwModRawInput(0, 3), Integer)

        Else
            'Check for current values < mins
            If CType(_moduleUnit.HdwModRawInput(5, 0), Integer) < miAnInMin(0) Then
                miAnInMin(0) = CType(_moduleUnit.HdwModRawInput(5, 0), Integer)
            End If
            'Check for current values > maxs
            If CType(_moduleUnit.HdwModRawInput(5, 0), Integer) > miAnInMax(0) Then
                miAnInMax(0) = CType(_moduleUnit.HdwModRawInput(5, 0), Integer)
            End If

            If CType(_moduleUnit.HdwModRawInput(5, 1), Integer) < miAnInMin(1) Then
                miAnInMin(1) = CType(_moduleUnit.HdwModRawInput(5, 1), Integer)
            End If
            If CType(_moduleUnit.HdwModRawInput(5, 1), Integer) > miAnInMax(1) Then
                miAnInMax(1) = CType(_moduleUnit.HdwModRawInput(5, 1), Integer)
            End If

            If CType(_moduleUnit.HdwModRawInput(5, 2), Integer) < miAnInMin(2) Then
                miAnInMin(2) = CType(_moduleUnit.HdwModRawInput(5, 2), Integer)
            End If
            If CType(_moduleUnit.HdwModRawInput(5, 2), Integer) > miAnInMax(2) Then
                miAnInMax(2) = CType(_moduleUnit.HdwModRawInput(5, 2), Integer)
            End If

            If CType(_moduleUnit.HdwModRawInput(5, 6), Integer) < miAnInMin(3) Then
                miAnInMin(3) = CType(_moduleUnit.HdwModRawInput(5, 6), Integer)
            End If
            If CType(_moduleUnit.HdwModRawInput(5, 6), Integer) > miAnInMax(3) Then
                miAnInMax(3) = CType(_moduleUnit.HdwModRawInput(5, 6), Integer)
            End If

            If CType(_moduleUnit.HdwModRawInput(5, 4), Integer) < miAnInMin(4) Then
                miAnInMin(4) = CType(_moduleUnit.HdwModRawInput(5, 4), Integer)
            End If
            If CType(_moduleUnit.HdwModRawInput(5, 4), Integer) > miAnInMax(4) Then
                miAnInMax(4) = CType(_moduleUnit.HdwModRawInput(5, 4), Integer)
            End If

            If CType(_moduleUnit.HdwModRawInput(5, 5), Integer) < miAnInMin(5) Then
                miAnInMin(5) = CType(_moduleUnit.HdwModRawInput(5, 5), Integer)
            End If
            If CType(_moduleUnit.HdwModRawInput(5, 5), Integer) > miAnInMax(5) Then
                miAnInMax(5) = CType(_moduleUnit.HdwModRawInput(5, 5), Integer)
            End If

            ' Content that is not numeric, such as NA, leaves the stored sensor values untouched,
            ' so a sensor that drops to NA keeps its earlier range.
            If IsNumeric(btnAnpH1.Content) Then
                If CType(btnAnpH1.Content, Integer) < miAnInMin(6) Then
                    miAnInMin(6) = CType(btnAnpH1.Content, Integer)
                End If
                If CType(btnAnpH1.Content, Integer) > miAnInMax(6) Then
                    miAnInMax(6) = CType(btnAnpH1.Content, Integer)
                End If
            End If

            If IsNumeric(btnAnDO1.Content) Then
                If CType(btnAnDO1.Content, Integer) < miAnInMin(7) Then
                    miAnInMin(7) = CType(btnAnDO1.Content, Integer)
                End If
                If CType(btnAnDO1.Content, Integer) > miAnInMax(7) Then
                    miAnInMax(7) = CType(btnAnDO1.Content, Integer)
                End If
            End If

            If IsNumeric(btnAnpH2.Content) Then
                If CType(btnAnpH2.Content, Integer) < miAnInMin(8) Then
                    miAnInMin(8) = CType(btnAnpH2.Content, Integer)
                End If
                If CType(btnAnpH2.Content, Integer) > miAnInMax(8) Then
                    miAnInMax(8) = CType(btnAnpH2.Content, Integer)
                End If
            End If

            If IsNumeric(btnAnDO2.Content) Then
                If CType(btnAnDO2.Content, Integer) < miAnInMin(9) Then
                    miAnInMin(9) = CType(btnAnDO2.Content, Integer)
                End If
                If CType(btnAnDO2.Content, Integer) > miAnInMax(9) Then
                    miAnInMax(9) = CType(btnAnDO2.Content, Integer)
                End If
            End If

            'CircT
            If CType(_moduleUnit.HdwModRawInput(0, 3), Integer) < miAnInMin(10) Then
                miAnInMin(10) = CType(_moduleUnit.HdwModRawInput(0, 3), Integer)
            End If
            'Check for current values > maxs
            If CType(_moduleUnit.HdwModRawInput(0, 3), Integer) > miAnInMax(10) Then
                miAnInMax(10) = CType(_moduleUnit.HdwModRawInput(0, 3), Integer)
            End If
        End If

        ' Analog Inputs
        btnAIn0Min.Content = CStr(miAnInMin(0))
        btnAIn0Max.Content = CStr(miAnInMax(0))

        btnAIn1Min.Content = CStr(miAnInMin(1))
        btnAIn1Max.Content = CStr(miAnInMax(1))

        btnAIn2Min.Content = CStr(miAnInMin(2))
        btnAIn2Max.Content = CStr(miAnInMax(2))

        btnAIn3Min.Content = CStr(miAnInMin(3))
        btnAIn3Max.Content = CStr(miAnInMax(3))

        btnAIn4Min.Content = CStr(miAnInMin(4))
        btnAIn4Max.Content = CStr(miAnInMax(4))

        btnAIn5Min.Content = CStr(miAnInMin(5))
        btnAIn5Max.Content = CStr(miAnInMax(5))

        ' Sensor min and max show NA whenever the current reading is NA, even though the stored
        ' values are kept.
        If IsNumeric(btnAnpH1.Content) Then
            btnAnpH1Min.Content = CStr(miAnInMin(6))
            btnAnpH1Max.Content = CStr(miAnInMax(6))
        Else
            btnAnpH1Min.Content = "NA"
            btnAnpH1Max.Content = "NA"
        End If

        If IsNumeric(btnAnDO1.Content) Then
            btnAnDO1Min.Content = CStr(miAnInMin(7))
            btnAnDO1Max.Content = CStr(miAnInMax(7))
        Else
            btnAnDO1Min.Content = "NA"
            btnAnDO1Max.Content = "NA"
        End If

        If IsNumeric(btnAnpH2.Content) Then
            btnAnpH2Min.Content = CStr(miAnInMin(8))
            btnAnpH2Max.Content = CStr(miAnInMax(8))
        Else
            btnAnpH2Min.Content = "NA"
            btnAnpH2Max.Content = "NA"
        End If

        If IsNumeric(btnAnDO2.Content) Then
            btnAnDO2Min.Content = CStr(miAnInMin(9))
            btnAnDO2Max.Content = CStr(miAnInMax(9))
        Else
            btnAnDO2Min.Content = "NA"
            btnAnDO2Max.Content = "NA"
        End If

        ' Raw values are in tenths, so a stored 372 is shown as 37.2.
        btnCircTMin.Content = (CType(miAnInMin(10), Single) / 10).ToString("F1")
        btnCircTMax.Content = (CType(miAnInMax(10), Single) / 10).ToString("F1")

        'Color the pump-in arrows 
        If _moduleUnit.HdwModRawInput(2, 0) <> 0 Then
            ' A nonzero level input shows its label in light grey and zero shows it in blue (ARGB
            ' 255, 46, 168, 239). A new brush is created on every refresh.
            LevelInputLabel1.Foreground = New SolidColorBrush(Color.FromArgb(255, 208, 209, 209))
        Else
            LevelInputLabel1.Foreground = New SolidColorBrush(Color.FromArgb(255, 46, 168, 239))
        End If

        If _moduleUnit.HdwModRawInput(2, 1) <> 0 Then
            LevelInputLabel2.Foreground = New SolidColorBrush(Color.FromArgb(255, 208, 209, 209))
        Else
            LevelInputLabel2.Foreground = New SolidColorBrush(Color.FromArgb(255, 46, 168, 239))
        End If

        If _moduleUnit.HdwModRawInput(2, 2) <> 0 Then
            LevelInputLabel3.Foreground = New SolidColorBrush(Color.FromArgb(255, 208, 209, 209))
        Else
            LevelInputLabel3.Foreground = New SolidColorBrush(Color.FromArgb(255, 46, 168, 239))
        End If
    End Sub


End Class
