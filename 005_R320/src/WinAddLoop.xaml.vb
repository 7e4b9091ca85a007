' A WPF dialog that adds, edits or deletes one loop of a clsBF315Unit; it can load several loop
' types but saves only serial RS232 loops or auxiliary analog loops, and it puts a new loop in the
' first empty slot from 24 to 31. The constructor records the unit and an optional loop number.
' Loaded then either fills the controls from that loop through Update_AddLoop or sets defaults for
' a new one. The communication buttons run CommunicationType and the loop-type buttons run
' SelectLpType; both call ChkPosition to disable positions held by other loops and SelectPosition
' to show the one kept in PosSelected, so ChkPosition has to come first. Save validates the
' choices, writes them into the loop object and closes, while Delete shifts each later loop down
' one slot and empties slot 31. m_EditFlag and m_NewLoop decide whether Save wipes the loop's
' hardware fields and writes default calibration, or keeps what is stored.
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class WinAddLoop
    Dim m_Unit As Integer
    Dim m_Loop As Integer
    ''' <summary>
    ''' Set by each click on a communication, loop-type, position or config button. Together with
    ''' m_NewLoop it makes Save check the loop type, reset the hardware fields and write default
    ''' calibration.
    ''' </summary>
    Dim m_EditFlag As Boolean = False
    ''' <summary>
    ''' Set by Loaded when no loop number above zero was given. Save then treats the form the same
    ''' as an edited one.
    ''' </summary>
    Dim m_NewLoop As Boolean = False
    Dim m_WasPump As Boolean = False
    Dim ListItems() As String
    Dim ParamNums() As Integer
    Dim m_ObjLoop As clsBF315Loop
    Private mo315Unit As clsBF315Unit
    ''' <summary>
    ''' Slot index of the loop being edited. It stays -1 for a new loop until Save picks the first
    ''' empty slot in 24–31. ChkPosition uses it to skip the loop's own slot, and CommunicationType
    ''' reselects a stored port only when it is positive.
    ''' </summary>
    Private LpNum As Int16 = -1
    ''' <summary>
    ''' Chosen position, 1 to 8, or 0 for none. Serial loops store it unchanged as InputDevice,
    ''' while aux loops store it minus one as a zero-based device number.
    ''' </summary>
    Dim PosSelected As Int16 = 0
    Public Event ChildEvnt(unit As clsBF315Unit)
    Public Property BF315Unit As clsBF315Unit
        Get
            Return mo315Unit
        End Get
        Set(ByVal value As clsBF315Unit)
            mo315Unit = value
        End Set
    End Property

    ''' <summary>
    ''' Copies localized text onto labels and buttons. Any exception ends the method silently, so
    ''' the labels after the failing line keep their markup text.
    ''' </summary>
    Private Sub LocalizeForm()
        'Localizes Form
        Try
            txtNewLoop.Text = LocRM.GetString("sAddLoop")
            txtNewLoopName.Text = LocRM.GetString("sName")
            txtComm.Text = LocRM.GetString("sCommunication")
            txtType.Text = LocRM.GetString("sType")
            btnOto5.Content = LocRM.GetString("s0to5V")
            btnOto10.Content = LocRM.GetString("s0to10V")
            btn4to20.Content = LocRM.GetString("s4to20mV")
            btnRS232.Content = LocRM.GetString("sRS232")

            btnAuxInput.Content = LocRM.GetString("sAuxInput")
            btnAuxOutput.Content = LocRM.GetString("sAuxOutput")
            btnAuxIO.Content = LocRM.GetString("sAuxInputOuput")

            txtlimits.Text = LocRM.GetString("sSPLimits")
            txtTunning.Text = LocRM.GetString("sTunning")
            lblLoLim.Text = LocRM.GetString("LL")
            lblHiLim.Text = LocRM.GetString("HL")
            lblProp.Text = LocRM.GetString("PRO")
            lblIntegral.Text = LocRM.GetString("INT")
            lblUnits.Text = LocRM.GetString("sUN")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs after the constructor has set LpNum. A positive LpNum means an existing loop whose
    ''' values are loaded into the controls; otherwise the form starts blank with the delete button
    ''' hidden.
    ''' </summary>
    Private Sub UCAddLoop_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If LpNum > 0 Then
                m_NewLoop = False
                Update_AddLoop(BF315Unit.Loops(LpNum))
            Else
                m_NewLoop = True
                btnDel.Visibility = Visibility.Hidden
                ' Defaults for a new loop are setpoint limits 0 to 100 and zero gains. VB's
                ' implicit conversion turns the integers into text.
                txtLoLim.Text = 0
                txtHiLim.Text = 100
                txtIntegral.Text = 0
                txtProp.Text = 0
            End If
        Catch ex As Exception
            ' Each handler with this pattern shows the full exception only when debugMsg_Popup is
            ' set and always writes it to the event log file, leaving the form open.
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub btnLpName_Click(sender As Object, e As RoutedEventArgs) Handles btnLpName.Click
        Try

            ' Opens the on-screen keyboard for the loop name. The toggle is unchecked on both the
            ' cancel and accept paths so it can be pressed again.
            Dim wKbd As New WinKbd(LocRM.GetString("LPNM"), "", WinKbd.KeyboardMode.VALUE)
            If Not wKbd.ShowDialog() Then
                btnLpName.IsChecked = False
                Return
            End If

            btnLpName.Content = wKbd.ReturnValue
            btnLpName.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Only a LoopNumber above zero is kept, so 0 or the default leaves LpNum at -1 and Loaded
    ''' treats the form as a new loop. The window is then placed at the left edge, 30 units from the
    ''' top.
    ''' </summary>
    Public Sub New(unit As clsBF315Unit, Optional LoopNumber As Int16 = 0)
        InitializeComponent()
        LocalizeForm()
        Me.BF315Unit = unit
        If LoopNumber > 0 Then
            LpNum = LoopNumber
        End If
        Me.Top = 30
        Me.Left = 0
    End Sub
    ''' <summary>
    ''' Maps a stored loop back onto the controls. Limits, gains and units are read from
    ''' Loops(LpNum) rather than mLoop, which is the same entry when called from Loaded. Aux and VS
    ''' pump devices are stored zero-based, so one is added to get the position, whereas serial
    ''' InputDevice is already 1-based.
    ''' </summary>
    Private Sub Update_AddLoop(mLoop As clsBF315Loop)
        Try
            btnLpName.Content = mLoop.LpName
            txtLoLim.Text = BF315Unit.Loops(LpNum).SPLowLimit
            txtHiLim.Text = BF315Unit.Loops(LpNum).SPHighLimit
            txtProp.Text = BF315Unit.Loops(LpNum).PGain
            txtIntegral.Text = BF315Unit.Loops(LpNum).IGain

            ' This branch calls no ChkPosition, so every box keeps its current enablement.
            If (mLoop.LoopType = clsBF315Loop.LpType.LT_VSPUMP) And (mLoop.OutputModuleA = 5) Then
                SelectPosition(mLoop.OutputADevice + 1)

            ElseIf (mLoop.LoopType = clsBF315Loop.LpType.LT_SERIAL) Then
                ChkPosition(5)
                SelectPosition(mLoop.InputDevice)
                ' CommunicationType(232) checks the RS232 button and shows the port panels for
                ' NumUserSerialPorts. Because LpNum is positive, it also repeats the serial scan
                ' and reselects InputDevice.
                CommunicationType(232)
                btnAuxInput.Visibility = Visibility.Hidden
                btnAuxIO.Visibility = Visibility.Hidden
                btnAuxOutput.Visibility = Visibility.Hidden
                txtType.Visibility = Visibility.Hidden

            ElseIf (mLoop.LoopType = clsBF315Loop.LpType.LT_AUXANALOG) And (mLoop.InputModule = 5) And (mLoop.OutputModuleA <> 5) Then
                ' ChkPosition must run before SelectPosition. It disables every position used by
                ' the other loops in slots 24–31, and SelectPosition then checks this loop's box.
                ChkPosition(2)
                SelectPosition(mLoop.InputDevice + 1)
                btnAuxInput.IsChecked = True

            ElseIf (mLoop.LoopType = clsBF315Loop.LpType.LT_AUXANALOG) And (mLoop.OutputModuleA = 5) And (mLoop.InputModule <> 5) Then
                ' Aux output loops have no input device, so they are placed by OutputADevice.
                ChkPosition(3)
                SelectPosition(mLoop.OutputADevice + 1)
                btnAuxOutput.IsChecked = True

            ElseIf (mLoop.LoopType = clsBF315Loop.LpType.LT_AUXANALOG) And (mLoop.OutputModuleA = 5) And (mLoop.InputModule = 5) Then
                ' Aux IO loops saved by this form carry the same device for input and output, so
                ' InputDevice alone gives the position.
                ChkPosition(4)
                btnAuxIO.IsChecked = True
                SelectPosition(mLoop.InputDevice + 1)

            ElseIf (mLoop.LoopType = clsBF315Loop.LpType.LT_ANALOG) And (mLoop.OutputModuleA = 5) Then
                ' Type 1 matches no case in ChkPosition, so the call only re-enables all eight
                ' boxes.
                ChkPosition(1)
                SelectPosition(mLoop.InputDevice + 1)
            End If
            'Select output type
            If mLoop.OutputModuleA = 5 Then
                ' The stored output range picks the radio button. CommunicationType keeps a
                ' PosSelected of 1 to 3, so the position chosen above survives this call; a larger
                ' value would be cleared.
                If mLoop.OutputTypeA = clsBF315Loop.OutType.OT_ANALOG_V5v Then
                    btnOto5.IsChecked = True
                    CommunicationType(5)
                ElseIf mLoop.OutputTypeA = clsBF315Loop.OutType.OT_ANALOG_V10v Then
                    btnOto10.IsChecked = True
                    CommunicationType(10)
                ElseIf mLoop.OutputTypeA = clsBF315Loop.OutType.OT_ANALOG_I Then
                    btn4to20.IsChecked = True
                    CommunicationType(20)
                End If

            End If

            ' Input-only aux loops have no output type, so the range is inferred from the
            ' calibration pair that Save wrote. Aux IO loops pass through both blocks, and this
            ' one runs last and can override the choice above.
            If mLoop.LoopType <> clsBF315Loop.LpType.LT_SERIAL And mLoop.InputModule = 5 Then
                ' Save's defaults fall into separate branches. For 0–5 V, offset 32768 is below
                ' 34000 and gain 0.0071093 is above 0.005. For 0–10 V, gain 0.0035388 is below
                ' 0.005. For 4–20 mA, offset 35582 is above 34000 and gain 0.00888793 is above
                ' 0.006. An offset of exactly 34000 or a gain of exactly 0.005 matches no branch.
                If mLoop.InputOffset < 34000 And mLoop.CalSpanGain < 0.005 Then
                    btnOto10.IsChecked = True
                    CommunicationType(10)
                ElseIf mLoop.InputOffset < 34000 And mLoop.CalSpanGain > 0.005 Then
                    btnOto5.IsChecked = True
                    CommunicationType(5)
                ElseIf mLoop.InputOffset > 34000 And mLoop.CalSpanGain > 0.006 Then
                    btn4to20.IsChecked = True
                    CommunicationType(20)
                End If

            End If
            ' Runs after CommunicationType, so the stored units replace the default unit text it
            ' set. Slots 24 and up always show the raw Units string; lower slots show localized
            ' text when the uppercased Units is a key with non-empty text.
            If LocRM.GetString(BF315Unit.Loops(LpNum).Units.ToUpper) = "" Or LpNum >= 24 Then
                txtUnits.Text = BF315Unit.Loops(LpNum).Units
            Else
                txtUnits.Text = LocRM.GetString(BF315Unit.Loops(LpNum).Units.ToUpper)
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Records Pos only when it is 1 to 8, then checks and enables that box without unchecking the
    ''' others. Any other value changes nothing. Because it enables the box, the loop's own position
    ''' stays usable even when another loop records the same device.
    ''' </summary>
    Private Sub SelectPosition(Pos As Int16)
        Try
            If (Pos > 0) And (Pos < 9) Then
                PosSelected = Pos
            End If
            Select Case Pos
                Case 1
                    ChkPos1.IsChecked = True
                    ChkPos1.IsEnabled = True
                Case 2
                    ChkPos2.IsChecked = True
                    ChkPos2.IsEnabled = True
                Case 3
                    ChkPos3.IsChecked = True
                    ChkPos3.IsEnabled = True
                Case 4
                    ChkPos4.IsChecked = True
                    ChkPos4.IsEnabled = True
                Case 5
                    ChkPos5.IsChecked = True
                    ChkPos5.IsEnabled = True
                Case 6
                    ChkPos6.IsChecked = True
                    ChkPos6.IsEnabled = True
                Case 7
                    ChkPos7.IsChecked = True
                    ChkPos7.IsEnabled = True
                Case 8
                    ChkPos8.IsChecked = True
                    ChkPos8.IsEnabled = True
            End Select
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Validates the position, then the name, then the communication type, then the loop type. At
    ''' the first failure it shows a message, restores the toggle's off image and leaves the dialog
    ''' open.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            ' Shows the checked image while the save runs; each early exit below switches it back.
            btnSave.IsChecked = True
            btnSave.Content = FindResource("btnCheckOn")
            If PosSelected = 0 Then
                MsgBox(LocRM.GetString("sSelPos"))
                btnSave.IsChecked = False
                btnSave.Content = FindResource("btnCheckOff")
                Exit Sub
            End If
            If btnLpName.Content = "" Then
                MsgBox(LocRM.GetString("sSelLpName"))
                btnSave.IsChecked = False
                btnSave.Content = FindResource("btnCheckOff")
                Exit Sub
            End If
            If (Not btnRS232.IsChecked) And (Not btnOto5.IsChecked) And (Not btnOto10.IsChecked) And (Not btn4to20.IsChecked) Then
                MsgBox(LocRM.GetString("sSelComm"))
                btnSave.IsChecked = False
                btnSave.Content = FindResource("btnCheckOff")
                Exit Sub
            End If
            ' The loop-type check applies only to non-serial loops that are new or have been
            ' edited. An untouched existing loop passes even with no aux button checked, for
            ' example an analog or VS pump loop.
            If (Not btnRS232.IsChecked) And (m_EditFlag Or m_NewLoop) Then
                If (Not btnAuxInput.IsChecked) And (Not btnAuxOutput.IsChecked) And (Not btnAuxIO.IsChecked) Then
                    MsgBox(LocRM.GetString("sSelLpType"))
                    btnSave.IsChecked = False
                    btnSave.Content = FindResource("btnCheckOff")
                    Exit Sub
                End If
            End If
            'Select loop number
            If LpNum = -1 Then
                ' A new loop takes the first slot from 24 to 31 whose type is LT_NONE. With 24 and
                ' 25 in use and 26 empty, LpNum becomes 26.
                For i = 0 To 7
                    If BF315Unit.Loops(i + 24).LoopType = clsBF315Loop.LpType.LT_NONE Then
                        LpNum = i + 24
                        Exit For
                    End If
                Next
            End If
            ' If all eight slots are occupied, LpNum stays -1 and the save stops here.
            If LpNum = -1 Then
                MsgBox("No free loop slots available")
                btnSave.IsChecked = False
                btnSave.Content = FindResource("btnCheckOff")
                Exit Sub
            End If

            ' Fields are written directly onto the unit's loop entry. Name and alias both take the
            ' button text, and the loop is marked active.
            Dim Loop1 As clsBF315Loop = BF315Unit.Loops(LpNum)
            Loop1.AliasName = btnLpName.Content
            Loop1.LpName = btnLpName.Content
            Loop1.Active = True
            ' A new or edited loop first has its type, devices, modules, calibration, limits,
            ' gains and units reset, so nothing of its previous setup remains. An untouched
            ' existing loop skips this reset, so any field the branches below do not write keeps
            ' its stored value.
            If m_EditFlag Or m_NewLoop Then
                Loop1.LoopType = clsBF315Loop.LpType.LT_NONE
                Loop1.InputDevice = -1
                Loop1.InputType = clsBF315Loop.InType.IT_NONE
                Loop1.InputModule = -1
                Loop1.OutputModuleA = -1
                Loop1.OutputModuleB = -1
                Loop1.OutputADevice = -1
                Loop1.OutputBDevice = -1
                Loop1.OutputTypeA = clsBF315Loop.OutType.OT_NONE
                Loop1.OutputTypeB = clsBF315Loop.OutType.OT_NONE
                Loop1.InputOffset = 0
                Loop1.CalSpanGain = 1
                Loop1.ZeroStandard = 0
                Loop1.EnableCalibration = False
                Loop1.SPLowLimit = 0
                Loop1.SPHighLimit = 0
                Loop1.PGain = 0
                Loop1.IGain = 0
                Loop1.Units = ""
            End If
            If btnRS232.IsChecked Then
                'RS232 LOOP
                Loop1.LoopType = clsBF315Loop.LpType.LT_SERIAL
                ' Serial loops store the 1-based port number as InputDevice, and ChkPosition case
                ' 5 and Update_AddLoop read it back without adjustment.
                Loop1.InputDevice = PosSelected
                Loop1.InputModule = -1
                Loop1.OutputTypeA = clsBF315Loop.OutType.OT_SERIAL
                Loop1.InputType = clsBF315Loop.InType.IT_SERIAL
                Loop1.Units = "sGms"
            Else
                If btnAuxInput.IsChecked Then
                    'AUX IN
                    Loop1.LoopType = clsBF315Loop.LpType.LT_AUXANALOG
                    Loop1.InputModule = 5
                    ' Aux devices are zero-based: position 3 is stored as device 2, and
                    ' Update_AddLoop adds one to show position 3 again.
                    Loop1.InputDevice = PosSelected - 1
                    Loop1.InputType = clsBF315Loop.InType.IT_ANALOG
                ElseIf btnAuxOutput.IsChecked Then
                    'AUX OUT
                    Loop1.LoopType = clsBF315Loop.LpType.LT_AUXANALOG
                    Loop1.InputModule = -1
                    ' InputModule -1 stops the calibration block below from running for an
                    ' output-only loop.
                    Loop1.OutputModuleA = 5
                    Loop1.OutputADevice = PosSelected - 1
                    Loop1.InputType = clsBF315Loop.InType.IT_NONE
                ElseIf btnAuxIO.IsChecked Then
                    'AUX IO
                    Loop1.LoopType = clsBF315Loop.LpType.LT_AUXANALOG
                    ' Input and output share one position, so both devices get the same zero-based
                    ' number.
                    Loop1.OutputModuleA = 5
                    Loop1.InputModule = 5
                    Loop1.InputDevice = PosSelected - 1
                    Loop1.InputType = clsBF315Loop.InType.IT_NONE
                    Loop1.OutputADevice = PosSelected - 1
                End If
            End If

            ' For any loop whose output module is 5, the range button sets the output type and a
            ' unit code.
            If Loop1.OutputModuleA = 5 Then
                If btnOto5.IsChecked Then
                    Loop1.OutputTypeA = clsBF315Loop.OutType.OT_ANALOG_V5v
                    Loop1.Units = "sV"
                ElseIf btnOto10.IsChecked Then
                    Loop1.OutputTypeA = clsBF315Loop.OutType.OT_ANALOG_V10v
                    Loop1.Units = "sV"
                ElseIf btn4to20.IsChecked Then
                    Loop1.OutputTypeA = clsBF315Loop.OutType.OT_ANALOG_I
                    Loop1.Units = "smA"
                End If
            End If

            ' Loops reading from module 5 get calibration enabled. The default offset and span for
            ' the chosen range are written only for a new or edited loop, so an untouched loop
            ' keeps its calibrated values. Update_AddLoop reads the range back from these pairs.
            If Loop1.InputModule = 5 Then
                Loop1.EnableCalibration = True
                If m_EditFlag Or m_NewLoop Then
                    Loop1.ZeroStandard = 0
                    If btnOto5.IsChecked Then
                        Loop1.InputOffset = 32768
                        Loop1.CalSpanGain = 0.0071093
                    ElseIf btnOto10.IsChecked Then
                        Loop1.InputOffset = 32768
                        Loop1.CalSpanGain = 0.0035388
                    ElseIf btn4to20.IsChecked Then
                        Loop1.InputOffset = 35582
                        Loop1.CalSpanGain = 0.00888793
                    End If
                End If
            End If

            ' Limits and gains come from the text boxes, which the WinNum dialogs fill.
            Loop1.SPLowLimit = txtLoLim.Text
            Loop1.SPHighLimit = txtHiLim.Text
            Loop1.PGain = txtProp.Text
            Loop1.IGain = txtIntegral.Text
            ' The units text box has the last word and replaces any unit code set earlier in this
            ' method. CommunicationType and Update_AddLoop fill that box beforehand, and the units
            ' keyboard can change it.
            Loop1.Units = txtUnits.Text
            btnSave.IsChecked = False
            btnSave.Content = FindResource("btnCheckOff")
            ' Sets DialogResult True and closes. Cancel sets the same value, while Delete sets
            ' False.
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Each communication button marks the form edited and passes its CommandParameter, converted
    ''' to Int16, to CommunicationType, whose cases are 5, 10, 20 and 232.
    ''' </summary>
    Private Sub btnOto5_Click(sender As Object, e As RoutedEventArgs) Handles btnOto5.Click
        m_EditFlag = True
        CommunicationType(btnOto5.CommandParameter)
    End Sub

    Private Sub btnOto10_Click(sender As Object, e As RoutedEventArgs) Handles btnOto10.Click
        m_EditFlag = True
        CommunicationType(btnOto10.CommandParameter)
    End Sub

    Private Sub btn4to20_Click(sender As Object, e As RoutedEventArgs) Handles btn4to20.Click
        m_EditFlag = True
        CommunicationType(btn4to20.CommandParameter)
    End Sub

    Private Sub btnRS232_Click(sender As Object, e As RoutedEventArgs) Handles btnRS232.Click
        m_EditFlag = True
        CommunicationType(btnRS232.CommandParameter)
    End Sub
    ''' <summary>
    ''' Clears the communication radios, hides the position panels, then shows the controls for one
    ''' range. Analog ranges show only positions 1 to 3 (the 1–4 panel with box 4 hidden), and
    ''' serial shows box 4 and one or both panels by port count. Box enablement is not reset here,
    ''' so it stays as the last ChkPosition call left it.
    ''' </summary>
    Private Sub CommunicationType(type As Int16)
        Try
            btnOto5.IsChecked = False
            btnOto10.IsChecked = False
            btn4to20.IsChecked = False
            btnRS232.IsChecked = False
            btnAuxInput.Visibility = Visibility.Visible
            btnAuxIO.Visibility = Visibility.Visible
            btnAuxOutput.Visibility = Visibility.Visible
            txtType.Visibility = Visibility.Visible
            txtPosition.Visibility = Visibility.Visible
            txtPosition.Text = ""
            StkPanel1to4.Visibility = Visibility.Hidden
            StkPanel5to8.Visibility = Visibility.Hidden
            ChkPos4.Visibility = Visibility.Hidden
            txtPos4.Visibility = Visibility.Hidden
            btnCnfg.Visibility = Visibility.Collapsed
            ' A position above 3 cannot be shown for an analog range, so it is dropped. Switching
            ' a loop on serial port 6 to 0–5 V sets PosSelected to 0 and unchecks every box.
            If type <> 232 And PosSelected > 3 Then
                PosSelected = 0
                SelectPosition()
            End If
            Select Case type
                Case 5
                    btnOto5.IsChecked = True
                    txtPosition.Visibility = Visibility.Visible
                    txtPosition.Text = LocRM.GetString("sPosition")
                    StkPanel1to4.Visibility = Visibility.Visible
                    ' Each range sets a default unit label. When an existing loop loads,
                    ' Update_AddLoop then replaces it with the stored units, and Save stores
                    ' whatever this box shows.
                    txtUnits.Text = LocRM.GetString("SV")
                Case 10
                    btnOto10.IsChecked = True
                    txtPosition.Visibility = Visibility.Visible
                    txtPosition.Text = LocRM.GetString("sPosition")
                    StkPanel1to4.Visibility = Visibility.Visible
                    txtUnits.Text = LocRM.GetString("SV")
                Case 20
                    btn4to20.IsChecked = True
                    txtPosition.Visibility = Visibility.Visible
                    txtPosition.Text = LocRM.GetString("sPosition")
                    StkPanel1to4.Visibility = Visibility.Visible
                    txtUnits.Text = LocRM.GetString("SMA")
                Case 232
                    btnRS232.IsChecked = True
                    btnAuxInput.Visibility = Visibility.Hidden
                    btnAuxIO.Visibility = Visibility.Hidden
                    btnAuxOutput.Visibility = Visibility.Hidden
                    txtType.Visibility = Visibility.Hidden
                    txtPosition.Text = LocRM.GetString("sPosition")
                    ChkPos4.Visibility = Visibility.Visible
                    txtPos4.Visibility = Visibility.Visible
                    ' A count of 4 shows positions 1 to 4 and 8 shows 1 to 8. Any other count
                    ' hides the positions and shows a message and the config button instead.
                    If BF315Unit.NumUserSerialPorts = 4 Then
                        StkPanel1to4.Visibility = Visibility.Visible
                        StkPanel5to8.Visibility = Visibility.Hidden
                    ElseIf BF315Unit.NumUserSerialPorts = 8 Then
                        StkPanel1to4.Visibility = Visibility.Visible
                        StkPanel5to8.Visibility = Visibility.Visible
                    Else
                        txtPosition.Text = "No serial ports available"
                        btnCnfg.Visibility = Visibility.Visible
                        StkPanel1to4.Visibility = Visibility.Hidden
                        StkPanel5to8.Visibility = Visibility.Hidden
                    End If

                    ChkPosition(5)
                    ' ChkPosition(5) disables ports taken by the other serial loops, and
                    ' SelectPosition then checks this loop's own port.
                    If LpNum > 0 Then SelectPosition(BF315Unit.Loops(LpNum).InputDevice)
                    txtUnits.Text = LocRM.GetString("SGMS")
            End Select

        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Enables all eight boxes, then disables each position already used by another non-empty loop
    ''' of the matching kind in slots 24–31. The analog kinds only ever block positions 1–3. Serial
    ''' compares the 1-based InputDevice against all eight.
    ''' </summary>
    Private Sub ChkPosition(type As Int16)
        ' 2 = Aux Input
        ' 3 = Aux Output
        ' 4 = Aux input/output
        ' 5 = Serial RS232
        Try
            ' Starts with all eight enabled, so positions freed since the last call become usable
            ' again.
            ChkPos1.IsEnabled = True
            ChkPos2.IsEnabled = True
            ChkPos3.IsEnabled = True
            ChkPos4.IsEnabled = True
            ChkPos5.IsEnabled = True
            ChkPos6.IsEnabled = True
            ChkPos7.IsEnabled = True
            ChkPos8.IsEnabled = True
            ' Only slots 24 to 31 are scanned, and the loop's own slot is skipped. For a new loop
            ' LpNum is -1, so every occupied slot counts.
            For i = 24 To 31
                If i <> LpNum And BF315Unit.Loops(i).LoopType <> clsBF315Loop.LpType.LT_NONE Then
                    Select Case type
                        ' Together the two checks disable a position for any aux analog loop whose
                        ' InputDevice plus one is 1, 2 or 3, whatever its input type. Output-only
                        ' loops saved here have InputDevice -1, which blocks nothing.
                        Case 2
                            'AUX Input
                            If (BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_AUXANALOG) And (BF315Unit.Loops(i).InputType = clsBF315Loop.InType.IT_ANALOG) Then
                                If BF315Unit.Loops(i).InputDevice + 1 = 1 Then
                                    ChkPos1.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice + 1 = 2 Then
                                    ChkPos2.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice + 1 = 3 Then
                                    ChkPos3.IsEnabled = False
                                End If
                            End If
                            If BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_AUXANALOG Then
                                If BF315Unit.Loops(i).InputDevice + 1 = 1 Then
                                    ChkPos1.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice + 1 = 2 Then
                                    ChkPos2.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice + 1 = 3 Then
                                    ChkPos3.IsEnabled = False
                                End If

                            End If
                        ' Same rule for outputs: any aux analog loop blocks the position given by
                        ' its OutputADevice plus one. Aux input loops saved here have
                        ' OutputADevice -1, which blocks nothing.
                        Case 3
                            'AUX Ouput
                            If (BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_AUXANALOG) And (BF315Unit.Loops(i).InputType = clsBF315Loop.InType.IT_NONE) Then
                                If BF315Unit.Loops(i).OutputADevice + 1 = 1 Then
                                    ChkPos1.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).OutputADevice + 1 = 2 Then
                                    ChkPos2.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).OutputADevice + 1 = 3 Then
                                    ChkPos3.IsEnabled = False
                                End If
                            End If

                            If BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_AUXANALOG Then
                                If BF315Unit.Loops(i).OutputADevice + 1 = 1 Then
                                    ChkPos1.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).OutputADevice + 1 = 2 Then
                                    ChkPos2.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).OutputADevice + 1 = 3 Then
                                    ChkPos3.IsEnabled = False
                                End If

                            End If

                        ' The ElseIf chain lets each loop block one position. Loops saved here
                        ' either have equal devices (Aux IO) or -1 on the unused side, so that one
                        ' position is the one in use. For example, an aux input on device 1
                        ' disables box 2.
                        Case 4
                            If BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_AUXANALOG Then
                                If (BF315Unit.Loops(i).InputDevice + 1 = 1 Or BF315Unit.Loops(i).OutputADevice + 1 = 1) Then
                                    ChkPos1.IsEnabled = False
                                ElseIf (BF315Unit.Loops(i).InputDevice + 1 = 2 Or BF315Unit.Loops(i).OutputADevice + 1 = 2) Then
                                    ChkPos2.IsEnabled = False
                                ElseIf (BF315Unit.Loops(i).InputDevice + 1 = 3 Or BF315Unit.Loops(i).OutputADevice + 1 = 3) Then
                                    ChkPos3.IsEnabled = False
                                End If
                            End If
                        ' Serial InputDevice is already 1-based, so it is compared directly
                        ' against all eight ports. Aux loops never block serial ports.
                        Case 5
                            'Serial
                            If BF315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_SERIAL Then
                                If BF315Unit.Loops(i).InputDevice = 1 Then
                                    ChkPos1.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice = 2 Then
                                    ChkPos2.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice = 3 Then
                                    ChkPos3.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice = 4 Then
                                    ChkPos4.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice = 5 Then
                                    ChkPos5.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice = 6 Then
                                    ChkPos6.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice = 7 Then
                                    ChkPos7.IsEnabled = False
                                ElseIf BF315Unit.Loops(i).InputDevice = 8 Then
                                    ChkPos8.IsEnabled = False
                                End If
                            End If
                    End Select
                End If
            Next
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Redraws the boxes from PosSelected: it unchecks all of them, then checks the chosen one, and
    ''' 0 leaves none checked. Unlike the overload, it does not change enablement.
    ''' </summary>
    Private Sub SelectPosition()
        ChkPos1.IsChecked = False
        ChkPos2.IsChecked = False
        ChkPos3.IsChecked = False
        ChkPos4.IsChecked = False
        ChkPos5.IsChecked = False
        ChkPos6.IsChecked = False
        ChkPos7.IsChecked = False
        ChkPos8.IsChecked = False
        Select Case PosSelected
            Case 1
                ChkPos1.IsChecked = True
            Case 2
                ChkPos2.IsChecked = True
            Case 3
                ChkPos3.IsChecked = True
            Case 4
                ChkPos4.IsChecked = True
            Case 5
                ChkPos5.IsChecked = True
            Case 6
                ChkPos6.IsChecked = True
            Case 7
                ChkPos7.IsChecked = True
            Case 8
                ChkPos8.IsChecked = True
        End Select

    End Sub

    ''' <summary>
    ''' Each loop-type button marks the form edited and hands its CommandParameter to SelectLpType,
    ''' which also picks the ChkPosition rule.
    ''' </summary>
    Private Sub btnAuxInput_Click(sender As Object, e As RoutedEventArgs) Handles btnAuxInput.Click
        m_EditFlag = True
        SelectLpType(btnAuxInput.CommandParameter)

    End Sub
    ''' <summary>
    ''' Checks the button that matches Param (2 input, 3 output, 4 both), rescans taken positions
    ''' for that type and drops the current position if its box is now disabled. For example, with
    ''' PosSelected 2 and another aux input loop on device 1, box 2 is disabled and the selection is
    ''' cleared. Exceptions are discarded without logging.
    ''' </summary>
    Private Sub SelectLpType(Param As Int16)
        Try
            btnAuxInput.IsChecked = False
            btnAuxOutput.IsChecked = False
            btnAuxIO.IsChecked = False
            If Param = 2 Then
                btnAuxInput.IsChecked = True
            ElseIf Param = 3 Then
                btnAuxOutput.IsChecked = True
            ElseIf Param = 4 Then
                btnAuxIO.IsChecked = True
            End If
            ChkPosition(Param)
            ' The boxes are listed in position order, so index PosSelected - 1 is the current box.
            ' The PosSelected > 0 test keeps the index from reaching -1.
            Dim boxes() As UIElement = {ChkPos1, ChkPos2, ChkPos3, ChkPos4, ChkPos5, ChkPos6, ChkPos7, ChkPos8}
            If PosSelected > 0 AndAlso Not boxes(PosSelected - 1).IsEnabled Then
                PosSelected = 0
                SelectPosition()
            End If

        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' A CheckBox click has already toggled the box, so redrawing through SelectPosition keeps a
    ''' clicked box checked even on a second click. The eight handlers differ only in the position
    ''' number.
    ''' </summary>
    Private Sub mnuP1_Click(sender As Object, e As RoutedEventArgs) Handles ChkPos1.Click
        PosSelected = 1
        m_EditFlag = True
        SelectPosition()
    End Sub
    Private Sub mnuP2_Click(sender As Object, e As RoutedEventArgs) Handles ChkPos2.Click
        PosSelected = 2
        m_EditFlag = True
        SelectPosition()
    End Sub
    Private Sub mnuP3_Click(sender As Object, e As RoutedEventArgs) Handles ChkPos3.Click
        PosSelected = 3
        m_EditFlag = True
        SelectPosition()
    End Sub
    Private Sub mnuP4_Click(sender As Object, e As RoutedEventArgs) Handles ChkPos4.Click
        PosSelected = 4
        m_EditFlag = True
        SelectPosition()
    End Sub
    Private Sub mnuP5_Click(sender As Object, e As RoutedEventArgs) Handles ChkPos5.Click
        PosSelected = 5
        m_EditFlag = True
        SelectPosition()
    End Sub
    Private Sub mnuP6_Click(sender As Object, e As RoutedEventArgs) Handles ChkPos6.Click
        PosSelected = 6
        m_EditFlag = True
        SelectPosition()
    End Sub
    Private Sub mnuP7_Click(sender As Object, e As RoutedEventArgs) Handles ChkPos7.Click
        PosSelected = 7
        m_EditFlag = True
        SelectPosition()
    End Sub
    Private Sub mnuP8_Click(sender As Object, e As RoutedEventArgs) Handles ChkPos8.Click
        PosSelected = 8
        m_EditFlag = True
        SelectPosition()
    End Sub
    Private Sub btnLoLim_Click(sender As Object, e As RoutedEventArgs) Handles btnLoLim.Click
        Try
            ' Opens a numeric keypad filled with the current value. Only an accepted dialog
            ' changes the text, and the toggle is released either way.
            Dim WinPrgNum As New WinNum(sender, False, False)
            WinPrgNum.SetExistingValue("Setpoint", txtLoLim.Text)
            If WinPrgNum.ShowDialog() Then
                txtLoLim.Text = WinPrgNum.ReturnValue
            End If
            btnLoLim.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub btnHiLim_Click(sender As Object, e As RoutedEventArgs) Handles btnHiLim.Click
        Try
            Dim WinPrgNum As New WinNum(sender, False, False)
            WinPrgNum.SetExistingValue("Setpoint", txtHiLim.Text)
            If WinPrgNum.ShowDialog() Then
                txtHiLim.Text = WinPrgNum.ReturnValue
            End If
            btnHiLim.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub btnProp_Click(sender As Object, e As RoutedEventArgs) Handles btnProp.Click
        Try
            Dim WinPrgNum As New WinNum(sender, False, False)
            WinPrgNum.SetExistingValue("Setpoint", txtProp.Text)
            ' The proportional and integral gains get limits 0 and 999, while the setpoint limit
            ' handlers set none. Errors here go straight to a message box, not to the log.
            WinPrgNum.SetLimits(0, 999)
            If WinPrgNum.ShowDialog() Then
                txtProp.Text = WinPrgNum.ReturnValue
            End If
            btnProp.IsChecked = False
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    Private Sub btnIntegral_Click(sender As Object, e As RoutedEventArgs) Handles btnIntegral.Click
        Try
            Dim WinPrgNum As New WinNum(sender, False, False)
            WinPrgNum.SetExistingValue("Setpoint", txtIntegral.Text)
            WinPrgNum.SetLimits(0, 999)
            If WinPrgNum.ShowDialog() Then
                txtIntegral.Text = WinPrgNum.ReturnValue
            End If
            btnIntegral.IsChecked = False
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Try
            ' Closes without writing anything to the loop. DialogResult is True, the same as after
            ' a successful save.
            Me.DialogResult = True
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, every loop after LpNum moves down one slot and slot 31 is then emptied.
    ''' </summary>
    Private Sub btnDel_Click(sender As Object, e As RoutedEventArgs) Handles btnDel.Click
        Try
            If MsgBox("Are you sure you want to delete this loop? ", WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
                Dim i As Int16
                ' For example, deleting slot 26 copies 27 into 26, 28 into 27, and so on up to 31
                ' into 30. After Next, i is 31, one past the end value, which is the slot
                ' Clear_Loop empties.
                For i = LpNum To 30
                    Swap_Loops(i)
                Next
                Clear_Loop(i)
                ' Returns False, unlike Save and Cancel.
                Me.DialogResult = False
                Me.Close()
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each listed field of slot LpNumber + 1 onto slot LpNumber and leaves the source
    ''' unchanged, so this is a one-way copy, not an exchange. Slot LpNumber + 1 must exist, and the
    ''' delete loop keeps it at 31 or below.
    ''' </summary>
    Private Sub Swap_Loops(LpNumber As Int16)
        Try
            Dim LoopOne As clsBF315Loop = BF315Unit.Loops(LpNumber)
            Dim LoopTwo As clsBF315Loop = BF315Unit.Loops(LpNumber + 1)
            LoopOne.LpName = LoopTwo.LpName
            LoopOne.AliasName = LoopTwo.AliasName
            LoopOne.LoopType = LoopTwo.LoopType
            LoopOne.Active = LoopTwo.Active
            LoopOne.InputDevice = LoopTwo.InputDevice
            LoopOne.InputType = LoopTwo.InputType
            LoopOne.InputModule = LoopTwo.InputModule
            LoopOne.OutputModuleA = LoopTwo.OutputModuleA
            LoopOne.OutputModuleB = LoopTwo.OutputModuleB
            LoopOne.OutputADevice = LoopTwo.OutputADevice
            LoopOne.OutputBDevice = LoopTwo.OutputBDevice
            LoopOne.OutputTypeA = LoopTwo.OutputTypeA
            LoopOne.OutputTypeB = LoopTwo.OutputTypeB
            LoopOne.InputModule = LoopTwo.InputModule
            LoopOne.EnableCalibration = LoopTwo.EnableCalibration
            LoopOne.SPLowLimit = LoopTwo.SPLowLimit
            LoopOne.SPHighLimit = LoopTwo.SPHighLimit
            LoopOne.PGain = LoopTwo.PGain
            LoopOne.IGain = LoopTwo.IGain
            ' NormConst, SetPoint and ControlMode are carried over here, but Clear_Loop does not
            ' reset them.
            LoopOne.NormConst = LoopTwo.NormConst
            LoopOne.SetPoint = LoopTwo.SetPoint
            LoopOne.ControlMode = LoopTwo.ControlMode
            LoopOne.Units = LoopTwo.Units
            LoopOne.InputOffset = LoopTwo.InputOffset
            LoopOne.CalSpanGain = LoopTwo.CalSpanGain
            LoopOne.ZeroStandard = LoopTwo.ZeroStandard
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Marks the slot LT_NONE and inactive, which is what Save's free-slot search looks for.
    ''' Devices and modules are reset to 0 here, whereas Save's reset uses -1.
    ''' </summary>
    Private Sub Clear_Loop(LpNumber As Int16)
        Try
            Dim LoopOne As clsBF315Loop = BF315Unit.Loops(LpNumber)
            LoopOne.LoopType = clsBF315Loop.LpType.LT_NONE
            LoopOne.InputType = clsBF315Loop.InType.IT_NONE
            LoopOne.Active = False
            LoopOne.AliasName = ""
            LoopOne.LpName = ""
            LoopOne.InputDevice = 0
            LoopOne.InputModule = 0
            LoopOne.OutputModuleA = 0
            LoopOne.OutputModuleB = 0
            LoopOne.OutputADevice = 0
            LoopOne.OutputBDevice = 0
            LoopOne.OutputTypeA = clsBF315Loop.OutType.OT_NONE
            LoopOne.OutputTypeB = clsBF315Loop.OutType.OT_NONE
            LoopOne.InputOffset = 0
            LoopOne.CalSpanGain = 0
            LoopOne.ZeroStandard = 0
            LoopOne.EnableCalibration = False
            LoopOne.SPLowLimit = 0
            LoopOne.SPHighLimit = 0
            LoopOne.PGain = 0
            LoopOne.IGain = 0
            LoopOne.Units = ""
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Works like btnAuxInput_Click for the output-only type.
    ''' </summary>
    Private Sub btnAuxOutput_Click(sender As Object, e As RoutedEventArgs) Handles btnAuxOutput.Click
        m_EditFlag = True
        SelectLpType(btnAuxOutput.CommandParameter)
    End Sub

    Private Sub btnAuxIO_Click(sender As Object, e As RoutedEventArgs) Handles btnAuxIO.Click
        m_EditFlag = True
        SelectLpType(btnAuxIO.CommandParameter)
    End Sub

    ''' <summary>
    ''' Confirmation sets the unit's RebootUnit flag. The form is marked edited whether or not the
    ''' user confirms.
    ''' </summary>
    Private Sub btnCnfg_Click(sender As Object, e As RoutedEventArgs) Handles btnCnfg.Click
        Try
            If MsgBox("Unit will be rebooted to configure serial port, are you sure you want to reboot unit?", WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
                BF315Unit.RebootUnit = True
            End If
            m_EditFlag = True
            btnCnfg.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the Checked event rather than Click. Unchecking the toggle on both paths lets the
    ''' next press raise Checked again, and the entered text becomes the units that Save stores.
    ''' </summary>
    Private Sub btnUnits_Checked(sender As Object, e As RoutedEventArgs) Handles btnUnits.Checked
        Try

            Dim wKbd As New WinKbd(LocRM.GetString("sUN"), "", WinKbd.KeyboardMode.VALUE)
            If Not wKbd.ShowDialog() Then
                btnUnits.IsChecked = False
                Return
            End If

            txtUnits.Text = wKbd.ReturnValue
            btnUnits.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
End Class
