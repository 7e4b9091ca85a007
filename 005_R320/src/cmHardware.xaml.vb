' The maintenance panel fills loop configuration builders for redox and pCO2 loops, writes
' key/value XML items, and rebuilds the hardware status list. The two Build methods either keep
' the unit's current tuning, alarm and calibration values for a loop or fall back to defaults,
' depending on whether the existing loop still matches the new alias, loop type and device range.
' RefreshHardware clears and refills lstHardware from the unit's module flags and counters. It
' records where active TMFC rows landed in TMFCIndex and collects inactive TMFC names in
' NewTMFCOptions; lstHardware_SelectionChanged reads TMFCIndex so that only those rows stay
' selected. When mbUpdateIP is set, it also splits the unit's IP string into the DHCP mode, IP,
' mask and gateway fields.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports R320.clsBF315Loop
Imports R320.PublicData
Imports R320.clsBF315Unit

Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Names of TMFC modules (TMFC1 to TMFC4, OTMFC) whose hardware was inactive at the last
    ''' RefreshHardware call; that call clears and refills it each time.
    ''' </summary>
    Private NewTMFCOptions As Collection

    ''' <summary>
    ''' Snapshot of _bf315Unit.IPString from the last refresh that ran with mbUpdateIP set.
    ''' </summary>
    Private msIPString As String

#Region "BatchForm Functions"

    ''' <summary>
    ''' Fills moLpCfg for redox loop LpNum. DevAsgn 0 to 3 selects the main IO input (LT_REDOX, pH
    ''' input type) and 4 to 7 selects the daughter board (LT_DGRX, ISM input). For DevAsgn 8 or
    ''' more, neither branch runs, so loop type, input and cascade keys keep whatever the builder
    ''' already held.
    ''' </summary>
    Private Sub BuildRedoxConfig(ByVal moLpCfg As clsLoopCfgBuilder, ByVal LpNum As Integer, ByVal Prefix As String, ByVal DevAsgn As Integer)
        With moLpCfg
            ' The comparison below matches against this alias, so changing Prefix or the resource
            ' text makes an existing loop look different and switches it to defaults.
            .SetItemVal("AliasName", Prefix & LocRM.GetString("sDispRedox"))
            .SetItemVal("LoopName", Prefix & LocRM.GetString("sDispRedoxS"))
            .SetItemVal("Active", "True")
            .SetItemVal("Units", "mV")
            .SetItemVal("DecimalPlaces", "0")
            .SetItemVal("EnableCalibration", "True")

            ' Direct output action is written for every device range.
            .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
            If DevAsgn < 4 Then 'Main IO is redox provision
                .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_REDOX))
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_PH))
                .SetItemVal("InputModule", "1")
                .SetItemVal("InputDevice", CStr(DevAsgn))
                ' Cascade limits of ±1200 mV are used for both input paths.
                .SetItemVal("CascadeHighLimit", "1200")
                .SetItemVal("CascadeLowLimit", "-1200")
            ElseIf DevAsgn < 8 Then 'DaugtherBoard IO is redox provision
                .SetItemVal("LoopType", CStr(LpType.LT_DGRX))
                .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_ISM))
                .SetItemVal("InputModule", "1")
                .SetItemVal("InputDevice", CStr(DevAsgn))
                .SetItemVal("CascadeHighLimit", "1200")
                .SetItemVal("CascadeLowLimit", "-1200")
            End If

            ' Existing settings are kept only when the alias matches, no vessel change is pending,
            ' and the stored loop type fits the device range. For example, with DevAsgn 5 and a
            ' stored LT_DGRX loop of the same alias, tuning carries over; a stored LT_REDOX loop
            ' with DevAsgn 5 gets defaults. VB And/Or do not short-circuit, so Loops(LpNum) is
            ' read in every case.
            If (_bf315Unit.Loops(LpNum).AliasName = .GetItemVal("AliasName")) And Not bVesselChg _
                    And ((_bf315Unit.Loops(LpNum).LoopType = clsBF315Loop.LpType.LT_REDOX And DevAsgn < 4) _
                    Or (_bf315Unit.Loops(LpNum).LoopType = LpType.LT_DGRX And (DevAsgn >= 4 And DevAsgn < 8))) Then
                ' Copies the loop's alarm limits, tuning, filter, calibration, setpoint profile,
                ' notify flag and setpoint limits into the builder as strings.
                .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(LpNum).AlarmShutDnMask))
                .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(LpNum).ABSHighLimit))
                .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(LpNum).ABSLowLimit))
                .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(LpNum).ABSEnable))
                .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(LpNum).ABSAudible))
                .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(LpNum).DEVHighLimit))
                .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(LpNum).DEVLowLimit))
                .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(LpNum).DEVEnable))
                .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(LpNum).DEVAudible))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(LpNum).SetPoint))
                .SetItemVal("PGain", CStr(_bf315Unit.Loops(LpNum).PGain))
                .SetItemVal("IGain", CStr(_bf315Unit.Loops(LpNum).IGain))
                .SetItemVal("DGain", CStr(_bf315Unit.Loops(LpNum).DGain))
                .SetItemVal("NormConst", CStr(_bf315Unit.Loops(LpNum).NormConst))
                .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(LpNum).FilterBand))
                .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(LpNum).FilterGain))
                .SetItemVal("InputOffset", CStr(_bf315Unit.Loops(LpNum).InputOffset))
                .SetItemVal("ZeroStandard", CStr(_bf315Unit.Loops(LpNum).ZeroStandard))
                .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(LpNum).CalSpanGain))
                .SetItemVal("DeadBand", CStr(_bf315Unit.Loops(LpNum).DeadBand))
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(LpNum).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(LpNum).NotifyEnabled))
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(LpNum).SPHighLimit))
                .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(LpNum).SPLowLimit))

            Else
                ' Default branch: alarms are off and unaudible, the absolute band is ±2000 and the
                ' deviation band is 50. DGain, FilterBand, FilterGain, SetpointProfile and
                ' NotifyEnabled are not written here, so they keep the builder's values.
                .SetItemVal("AlarmShutDnMask", "0")
                .SetItemVal("ABSHigh", "2000")
                .SetItemVal("ABSLow", "-2000")
                .SetItemVal("ABSEnable", "False")
                .SetItemVal("ABSAudible", "False")
                .SetItemVal("DEVHigh", "50")
                .SetItemVal("DEVLow", "50")
                .SetItemVal("DEVEnable", "False")
                .SetItemVal("DEVAudible", "False")
                .SetItemVal("Setpoint", "0.0")
                ' Factory tables are looked up with LT_REDOX even when the daughter-board type
                ' LT_DGRX was chosen above.
                .SetItemVal("SetpointHighLimit", _bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_REDOX, LpNum))
                .SetItemVal("SetpointLowLimit", _bf315Unit.FactoryDefSPLowLim(clsBF315Loop.LpType.LT_REDOX, LpNum))
                .SetItemVal("PGain", _bf315Unit.FactoryDefPGain(clsBF315Loop.LpType.LT_REDOX, LpNum))
                .SetItemVal("IGain", _bf315Unit.FactoryDefIGain(clsBF315Loop.LpType.LT_REDOX, LpNum))
                .SetItemVal("NormConst", _bf315Unit.FactoryDefNormConst(clsBF315Loop.LpType.LT_REDOX, LpNum))
                .SetItemVal("DeadBand", "0")
                ' Calibration defaults differ per input: main IO uses offset 32768 with span gain
                ' 0.061, and the daughter board uses offset 0 with gain 1.00. For DevAsgn 8 or
                ' more, none of these three keys is set.
                If DevAsgn < 4 Then 'Main IO is redox provision
                    .SetItemVal("InputOffset", "32768")
                    .SetItemVal("ZeroStandard", "0.0")
                    .SetItemVal("CalSpanGain", "0.061")
                ElseIf DevAsgn < 8 Then 'DaugtherBoard IO is redox provision
                    .SetItemVal("ZeroStandard", "0.0")
                    .SetItemVal("CalSpanGain", "1.00")
                    .SetItemVal("InputOffset", "0.0")
                End If
            End If

        End With
    End Sub

    ''' <summary>
    ''' Fills moLpCfg for pCO2 loop LpNum as an ISM daughter-board loop (LT_DGC2). DevAsgn is
    ''' written as the input device whatever its value, but saved settings are reused only for
    ''' DevAsgn 4 to 7.
    ''' </summary>
    Private Sub BuildpCO2Config(ByVal moLpCfg As clsLoopCfgBuilder, ByVal LpNum As Integer, ByVal Prefix As String, ByVal DevAsgn As Integer)
        'the pCO2 loop is only in the daughter board
        With moLpCfg
            .SetItemVal("AliasName", Prefix & LocRM.GetString("sDispCO2"))
            .SetItemVal("LoopName", Prefix & LocRM.GetString("sDispCO2S"))
            .SetItemVal("Active", "True")
            ' The units text comes from the resource manager under the key "%", not from the
            ' literal.
            .SetItemVal("Units", LocRM.GetString("%"))
            .SetItemVal("DecimalPlaces", "1")
            .SetItemVal("EnableCalibration", "True")

            .SetItemVal("OutputAction", CStr(clsBF315Loop.Action.AC_DIRECT))
            .SetItemVal("LoopType", CStr(clsBF315Loop.LpType.LT_DGC2))
            .SetItemVal("InputType", CStr(clsBF315Loop.InType.IT_ISM))
            .SetItemVal("InputModule", "1")
            .SetItemVal("InputDevice", CStr(DevAsgn))
            ' Cascade limits span 0 to 100, matching the percent units.
            .SetItemVal("CascadeHighLimit", "100")
            .SetItemVal("CascadeLowLimit", "0")

            ' Keeps current settings only when the alias matches, no vessel change is pending, the
            ' stored loop is LT_DGC2 and DevAsgn is 4 to 7. For example, DevAsgn 2 gets defaults
            ' even though the loop above was configured with device 2.
            If (_bf315Unit.Loops(LpNum).AliasName = .GetItemVal("AliasName")) And Not bVesselChg _
                    And (_bf315Unit.Loops(LpNum).LoopType = clsBF315Loop.LpType.LT_DGC2) And (DevAsgn >= 4 And DevAsgn < 8) Then
                ' Carries every stored alarm, tuning, calibration and setpoint value over to the
                ' builder.
                .SetItemVal("AlarmShutDnMask", CStr(_bf315Unit.Loops(LpNum).AlarmShutDnMask))
                .SetItemVal("ABSHigh", CStr(_bf315Unit.Loops(LpNum).ABSHighLimit))
                .SetItemVal("ABSLow", CStr(_bf315Unit.Loops(LpNum).ABSLowLimit))
                .SetItemVal("ABSEnable", CStr(_bf315Unit.Loops(LpNum).ABSEnable))
                .SetItemVal("ABSAudible", CStr(_bf315Unit.Loops(LpNum).ABSAudible))
                .SetItemVal("DEVHigh", CStr(_bf315Unit.Loops(LpNum).DEVHighLimit))
                .SetItemVal("DEVLow", CStr(_bf315Unit.Loops(LpNum).DEVLowLimit))
                .SetItemVal("DEVEnable", CStr(_bf315Unit.Loops(LpNum).DEVEnable))
                .SetItemVal("DEVAudible", CStr(_bf315Unit.Loops(LpNum).DEVAudible))
                .SetItemVal("Setpoint", CStr(_bf315Unit.Loops(LpNum).SetPoint))
                .SetItemVal("PGain", CStr(_bf315Unit.Loops(LpNum).PGain))
                .SetItemVal("IGain", CStr(_bf315Unit.Loops(LpNum).IGain))
                .SetItemVal("DGain", CStr(_bf315Unit.Loops(LpNum).DGain))
                .SetItemVal("NormConst", CStr(_bf315Unit.Loops(LpNum).NormConst))
                .SetItemVal("FilterBand", CStr(_bf315Unit.Loops(LpNum).FilterBand))
                .SetItemVal("FilterGain", CStr(_bf315Unit.Loops(LpNum).FilterGain))
                .SetItemVal("InputOffset", CStr(_bf315Unit.Loops(LpNum).InputOffset))
                .SetItemVal("ZeroStandard", CStr(_bf315Unit.Loops(LpNum).ZeroStandard))
                .SetItemVal("CalSpanGain", CStr(_bf315Unit.Loops(LpNum).CalSpanGain))
                .SetItemVal("DeadBand", CStr(_bf315Unit.Loops(LpNum).DeadBand))
                .SetItemVal("SetpointProfile", _bf315Unit.Loops(LpNum).SetpointProfile)
                .SetItemVal("NotifyEnabled", CStr(_bf315Unit.Loops(LpNum).NotifyEnabled))
                .SetItemVal("SetpointHighLimit", CStr(_bf315Unit.Loops(LpNum).SPHighLimit))
                .SetItemVal("SetpointLowLimit", CStr(_bf315Unit.Loops(LpNum).SPLowLimit))

            Else
                ' Default branch: the absolute band is 0 to 100 and the deviation band is 2, with
                ' alarms off. Limits and gains come from the LT_DGC2 factory tables, and span gain
                ' is 0.145. Filter, DGain, profile and notify keys are left untouched.
                .SetItemVal("AlarmShutDnMask", "0")
                .SetItemVal("ABSHigh", "100")
                .SetItemVal("ABSLow", "0")
                .SetItemVal("ABSEnable", "False")
                .SetItemVal("ABSAudible", "False")
                .SetItemVal("DEVHigh", "2")
                .SetItemVal("DEVLow", "2")
                .SetItemVal("DEVEnable", "False")
                .SetItemVal("DEVAudible", "False")
                .SetItemVal("Setpoint", "0.0")
                .SetItemVal("SetpointHighLimit", _bf315Unit.FactoryDefSPHighLim(clsBF315Loop.LpType.LT_DGC2, LpNum))
                .SetItemVal("SetpointLowLimit", _bf315Unit.FactoryDefSPLowLim(clsBF315Loop.LpType.LT_DGC2, LpNum))
                .SetItemVal("PGain", _bf315Unit.FactoryDefPGain(clsBF315Loop.LpType.LT_DGC2, LpNum))
                .SetItemVal("IGain", _bf315Unit.FactoryDefIGain(clsBF315Loop.LpType.LT_DGC2, LpNum))
                .SetItemVal("NormConst", _bf315Unit.FactoryDefNormConst(clsBF315Loop.LpType.LT_DGC2, LpNum))
                .SetItemVal("DeadBand", "0")
                .SetItemVal("ZeroStandard", "0.0")
                .SetItemVal("InputOffset", "0.0")
                .SetItemVal("CalSpanGain", "0.145")
            End If

        End With
    End Sub

    ''' <summary>
    ''' Writes one self-closing element of the form item key=... value=... at the writer's current
    ''' position. The writer must be where an element may appear.
    ''' </summary>
    Private Sub AddXMLItem(ByVal writer As Xml.XmlTextWriter, ByVal key As String, ByVal value As String)

        writer.WriteStartElement("item")
        writer.WriteAttributeString("key", key)
        writer.WriteAttributeString("value", value)
        writer.WriteEndElement()

    End Sub

#End Region


    ''' <summary>
    ''' Acts as a momentary button: it sets RefSysTmr to 1 and then unchecks itself. The uncheck
    ''' raises Unchecked, not Checked, so this handler does not run again.
    ''' </summary>
    Private Sub btnCanSet_Checked(sender As Object, e As RoutedEventArgs) Handles btnCanSet.Checked
        RefSysTmr = 1
        btnCanSet.IsChecked = False
    End Sub

#Region "Maint Mode Handling"

    ''' <summary>
    ''' Rebuilds lstHardware from scratch on each call. A server row comes first, then one row per
    ''' active module in a fixed order, then ISM probe rows. Good and error counters are appended
    ''' only while MaintModeTimer is positive. TMFC rows also record their list positions for
    ''' selection checks.
    ''' </summary>
    Private Sub RefreshHardware()

        Dim TempText As String  'temporary list item text (being built)
        Dim ListIndex As Integer

        ' The collection is created on first use and cleared so that it lists only modules found
        ' inactive in this pass.
        If NewTMFCOptions Is Nothing Then NewTMFCOptions = New Collection
        NewTMFCOptions.Clear()

        'Delete the current list box items
        lstHardware.Items.Clear()

        'Set Unknown TMFC index array (for checking user selection)
        For ListIndex = 0 To 4
            ' -1 marks a TMFC module with no row. SelectedIndex is also -1 when nothing is
            ' selected, so an empty selection passes the check in lstHardware_SelectionChanged as
            ' long as any entry is still -1.
            TMFCIndex(ListIndex) = -1
        Next ListIndex

        'Texts in maint mode only
        If MaintModeTimer = 0 Then
            ' The good/error column labels show only when MaintModeTimer is nonzero; the counts
            ' themselves are added below only when it is greater than zero.
            lblGood.Visibility = Visibility.Hidden
            lblError.Visibility = Visibility.Hidden
            txtTMFCStat.Visibility = Visibility.Hidden
        Else
            lblGood.Visibility = Visibility.Visible
            lblError.Visibility = Visibility.Visible
            txtTMFCStat.Visibility = Visibility.Visible
        End If

        If _bf315Unit.ServerActive Then
            ' Every row uses a tab plus four spaces between the name and the status so the columns
            ' line up.
            lstHardware.Items.Add("Server" & ControlChars.Tab & "    " & "Active")
        End If

        If _bf315Unit.HdwModActive(0) Then

            'Returns string
            If MaintModeTimer > 0 Then
                ' Builds the counter suffix as tab, good count, tab, an extra tab if the good
                ' count is under 1000000, then the error count. Good 52341 with 7 errors gives tab
                ' 52341 tab tab 7; good 1234567 gives tab 1234567 tab 7, so shorter counts still
                ' reach the error column.
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(0)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(0) < 1000000 Then
                    TempText &= ControlChars.Tab
                End If
                TempText &= CStr(_bf315Unit.HdwModErrCount(0))
            Else
                TempText = ""
            End If

            lstHardware.Items.Add("MainIO" & ControlChars.Tab & "    " & "Active " & TempText)
        End If

        ' Module 1 gets the UAB label and uses the same counter suffix format. Its probe channels
        ' are listed again further down.
        If _bf315Unit.HdwModActive(1) Then
            'Returns string
            If MaintModeTimer > 0 Then
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(1)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(1) < 1000000 Then
                    TempText = TempText & ControlChars.Tab
                End If
                TempText = TempText & CStr(_bf315Unit.HdwModErrCount(1))
            Else
                TempText = ""
            End If

            lstHardware.Items.Add("UAB" & ControlChars.Tab & "    " & "Active " & TempText)
        End If

        ' Module 6 is shown as Volume and module 8 below as Opt pH; the module numbers used here
        ' are not contiguous.
        If _bf315Unit.HdwModActive(6) Then
            'Returns string
            If MaintModeTimer > 0 Then
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(6)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(6) < 1000000 Then
                    TempText = TempText & ControlChars.Tab
                End If
                TempText = TempText & CStr(_bf315Unit.HdwModErrCount(6))
            Else
                TempText = ""
            End If

            lstHardware.Items.Add("Volume" & ControlChars.Tab & "    " & "Active " & TempText)
        End If

        If _bf315Unit.HdwModActive(8) Then
            'Returns string
            If MaintModeTimer > 0 Then
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(8)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(8) < 1000000 Then
                    TempText = TempText & ControlChars.Tab
                End If
                TempText = TempText & CStr(_bf315Unit.HdwModErrCount(8))
            Else
                TempText = ""
            End If

            lstHardware.Items.Add("Opt pH" & ControlChars.Tab & "    " & "Active " & TempText)
        End If

        If _bf315Unit.HdwModActive(9) Then
            'Returns string
            If MaintModeTimer > 0 Then
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(9)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(9) < 1000000 Then
                    TempText = TempText & ControlChars.Tab
                End If
                TempText = TempText & CStr(_bf315Unit.HdwModErrCount(9))
            Else
                TempText = ""
            End If

            ' Module 9 gets one row per channel 0 to 3 whose probe template is OPTO_DO, labelled 1
            ' to 4, and every row carries the same module counters. If no channel has that
            ' template, the module is active but no row appears.
            For ListIndex = 0 To 3
                If _bf315Unit.ProbeTemplateID(9, ListIndex) = clsBF315Unit.PrbTmpl.pTmpl_OPTO_DO Then
                    lstHardware.Items.Add("Opt DO" & CStr(ListIndex + 1) & ControlChars.Tab & "    " & "Active " & TempText)
                End If
            Next ListIndex

        End If

        ' Modules 10 to 14 are the five TMFC units. An active one stores the index returned by
        ' Items.Add in TMFCIndex, and an inactive one adds its name to NewTMFCOptions instead.
        If _bf315Unit.HdwModActive(10) Then
            'Returns string
            If MaintModeTimer > 0 Then
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(10)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(10) < 1000000 Then
                    TempText = TempText & ControlChars.Tab
                End If
                TempText = TempText & CStr(_bf315Unit.HdwModErrCount(10))
            Else
                TempText = ""
            End If

            'Used to track user selections (may be deselected selected if necessary)
            TMFCIndex(0) = lstHardware.Items.Add("TMFC1" & ControlChars.Tab & "    " & "Active " & TempText)
        Else
            'Add TMFC hardware options
            NewTMFCOptions.Add("TMFC1")
        End If

        If _bf315Unit.HdwModActive(11) Then
            'Returns string
            If MaintModeTimer > 0 Then
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(11)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(11) < 1000000 Then
                    TempText = TempText & ControlChars.Tab
                End If
                TempText = TempText & CStr(_bf315Unit.HdwModErrCount(11))
            Else
                TempText = ""
            End If

            ' Items.Add returns the new row's index, which is the value the selection handler
            ' compares against.
            TMFCIndex(1) = lstHardware.Items.Add("TMFC2" & ControlChars.Tab & "    " & "Active " & TempText)
        Else
            'Add TMFC hardware options
            NewTMFCOptions.Add("TMFC2")
        End If

        If _bf315Unit.HdwModActive(12) Then
            'Returns string
            If MaintModeTimer > 0 Then
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(12)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(12) < 1000000 Then
                    TempText = TempText & ControlChars.Tab
                End If
                TempText = TempText & CStr(_bf315Unit.HdwModErrCount(12))
            Else
                TempText = ""
            End If

            TMFCIndex(2) = lstHardware.Items.Add("TMFC3" & ControlChars.Tab & "    " & "Active " & TempText)
        Else
            'Add TMFC hardware options
            NewTMFCOptions.Add("TMFC3")
        End If

        If _bf315Unit.HdwModActive(13) Then
            'Returns string
            If MaintModeTimer > 0 Then
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(13)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(13) < 1000000 Then
                    TempText = TempText & ControlChars.Tab
                End If
                TempText = TempText & CStr(_bf315Unit.HdwModErrCount(13))
            Else
                TempText = ""
            End If

            TMFCIndex(3) = lstHardware.Items.Add("TMFC4" & ControlChars.Tab & "    " & "Active " & TempText)
        Else
            'Add TMFC hardware options
            NewTMFCOptions.Add("TMFC4")
        End If

        If _bf315Unit.HdwModActive(14) Then
            'Returns string
            If MaintModeTimer > 0 Then
                TempText = ControlChars.Tab & CStr(_bf315Unit.HdwModGoodCount(14)) & ControlChars.Tab
                If _bf315Unit.HdwModGoodCount(14) < 1000000 Then
                    TempText = TempText & ControlChars.Tab
                End If
                TempText = TempText & CStr(_bf315Unit.HdwModErrCount(14))
            Else
                TempText = ""
            End If

            TMFCIndex(4) = lstHardware.Items.Add("OTMFC" & ControlChars.Tab & "    " & "Active " & TempText)
        Else
            'Add TMFC hardware option
            NewTMFCOptions.Add("OTMFC")
        End If

        ' A second pass over module 1 channels 4 to 7 adds one row per ISM pH, DO or CO2 probe
        ' template, without counters. Other templates add nothing. These rows come after the TMFC
        ' rows, so the TMFC indexes above stay valid.
        If _bf315Unit.HdwModActive(1) Then

            For ListIndex = 4 To 7

                If _bf315Unit.ProbeTemplateID(1, ListIndex) = clsBF315Unit.PrbTmpl.pTmpl_ISM_pH Then
                    lstHardware.Items.Add("ISM pH " & ControlChars.Tab & "    " & "Active ")
                ElseIf _bf315Unit.ProbeTemplateID(1, ListIndex) = clsBF315Unit.PrbTmpl.pTmpl_ISM_RDO Then
                    lstHardware.Items.Add("ISM DO " & ControlChars.Tab & "    " & "Active ")
                ElseIf _bf315Unit.ProbeTemplateID(1, ListIndex) = clsBF315Unit.PrbTmpl.pTmpl_ISM_pCO2 Then
                    lstHardware.Items.Add("ISM CO2 " & ControlChars.Tab & "    " & "Active ")
                End If

            Next ListIndex

        End If

#Region "IP Address Update Function"

        'needs to be able to clear everything if the user
        '  returns from a power down when there are no power supplys.  as is,
        '  the string would be the same as before, and no updates would occur,
        '  but no values would be displayed either

        If mbUpdateIP Then 'refreshes on monitor entry, and module tab selection

            ' Resets the network controls first: the DHCP toggle is enabled and the IP, gateway
            ' and mask buttons are disabled. The mode parsing below re-enables IP and gateway for
            ' static addressing only; the mask button stays disabled in both modes.
            btnDHCP.IsEnabled = True
            btnIP.IsEnabled = False
            btnDG.IsEnabled = False
            btnMSK.IsEnabled = False

            btnIP.Visibility = Visibility.Visible

            ' All four network labels are drawn in an opaque mid-grey.
            lblNetwork.Foreground = New SolidColorBrush(Color.FromArgb(255, 99, 99, 99))
            lblIP.Foreground = New SolidColorBrush(Color.FromArgb(255, 99, 99, 99))
            lblMSK.Foreground = New SolidColorBrush(Color.FromArgb(255, 99, 99, 99))
            lblDG.Foreground = New SolidColorBrush(Color.FromArgb(255, 99, 99, 99))

            ' The expected format is an optional "DHCP" plus one separator character, then
            ' ip|mask|gateway. For example, "DHCP;a|m|g" loses its first 5 characters and yields
            ' IP a, mask m and gateway g; a static "a|m" yields mask m and an empty gateway.
            msIPString = _bf315Unit.IPString

            Dim IPtmp As String = msIPString
            Dim tmpIP As String = ""
            Dim tmpMSK As String = ""
            Dim tmpDG As String = ""

            txtDHCP.Text = ""
            btnDG.Visibility = Visibility.Visible
            btnMSK.Visibility = Visibility.Visible
            btnDHCP.Visibility = Visibility.Visible

            If Left(IPtmp, 4) = "DHCP" Then
                txtDHCP.Text = "DHCP"
                ' A string of 5 characters or fewer that starts with DHCP carries no address, so
                ' every field ends up blank.
                If Len(IPtmp) > 5 Then
                    IPtmp = Right(IPtmp, Len(IPtmp) - 5)
                    Dim tmpInd As Integer
                    tmpInd = InStr(IPtmp, "|")
                    If tmpInd > 1 Then
                        txtIP.Text = Left(IPtmp, tmpInd - 1)
                    End If
                Else
                    IPtmp = ""
                    txtIP.Text = ""
                End If
                btnIP.IsEnabled = False
                btnDG.IsEnabled = False
            Else
                txtDHCP.Text = "STATIC"
                btnIP.IsEnabled = True
                btnDG.IsEnabled = True
            End If

            ' InStr is 1-based and returns 0 when absent. A value of 1, meaning an empty first
            ' field, is treated like no separator, and the whole remaining string becomes the IP.
            Dim tmpinsert As Integer = InStr(IPtmp, "|")

            If tmpinsert > 1 Then
                tmpIP = Left(IPtmp, tmpinsert - 1)
                IPtmp = Right(IPtmp, Len(IPtmp) - tmpinsert)

                tmpinsert = InStr(IPtmp, "|")
                ' Only the first two separators split fields; anything after the second one,
                ' including further bars, becomes the gateway text.
                If tmpinsert > 1 Then
                    tmpMSK = Left(IPtmp, tmpinsert - 1)
                    tmpDG = Right(IPtmp, Len(IPtmp) - tmpinsert)
                Else
                    tmpMSK = IPtmp
                    tmpDG = ""
                End If
            Else
                tmpIP = IPtmp
                tmpMSK = ""
            End If

            txtIP.Text = tmpIP
            txtMSK.Text = tmpMSK
            txtDG.Text = tmpDG

        End If

#End Region

        'Kick off counters
        If tabHardware.IsChecked Then
            ' Restarts the hardware refresh countdown at 30, but only while the hardware tab is
            ' the one checked.
            _hdwRefreshTimer = 30
        End If

        'Update user ports
        txtUserPorts.Text = _bf315Unit.NumUserSerialPorts

    End Sub

    ''' <summary>
    ''' Keeps only an active TMFC row selected: any other selected row is cleared at once.
    ''' UnselectAll raises this handler again with SelectedIndex -1, which either matches an unused
    ''' -1 entry or finds nothing left to unselect.
    ''' </summary>
    Private Sub lstHardware_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstHardware.SelectionChanged

        Dim Counter As Integer
        Dim bIndexValid As Boolean

        'Only allow selection from valid items
        bIndexValid = False
        ' Stops at the first TMFCIndex entry equal to the current selection.
        For Counter = 0 To 4
            If TMFCIndex(Counter) = lstHardware.SelectedIndex Then
                bIndexValid = True
                Exit For
            End If
        Next Counter

        If Not bIndexValid Then
            lstHardware.UnselectAll()
        End If

    End Sub

#End Region

End Class
