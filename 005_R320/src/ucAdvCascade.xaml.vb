' A WPF panel that edits cascade links between the loops of a clsBF315Unit: one source loop, held
' in FromLpNum, feeds up to five target loops shown on five control lines. On load,
' RefreshCascadeFrom finds or picks the source, RefreshCascadeTo fills the lines from loops whose
' CascadeFrom equals it, and context menus listing the active loops are built for the source and
' for each line. Menu clicks and number-entry dialogs write straight into the loop objects'
' cascade fields, while ToLoopNum ties each line to its loop. The button arrays and ToLoopNum
' share the index 0 to 4, and the line menus are rebuilt after a source or target pick.
Imports System
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Controls


Public Class AdvCascadeControl
    ''' <summary>
    ''' Unit whose Loops(0 to 31) array is read and written directly; cascade settings shown here
    ''' are always read back from it.
    ''' </summary>
    Private mo315Unit As clsBF315Unit
    ''' <summary>
    ''' Source of localized strings, looked up by keys such as sCascFrom, sNone and sCascUsed.
    ''' </summary>
    Private locCas As System.Resources.ResourceManager
    Private btnCascTo(4) As Primitives.ToggleButton
    Private btnOn(4) As Primitives.ToggleButton
    Private btnOff(4) As Primitives.ToggleButton
    Private btnStSP(4) As Primitives.ToggleButton
    Private btnEndSP(4) As Primitives.ToggleButton
    Private btnStOU(4) As Primitives.ToggleButton
    Private btnEndOU(4) As Primitives.ToggleButton
    Private mnuTo(4) As ContextMenu
    ''' <summary>
    ''' Loop index shown on each line, or -1 when the line is empty. RefreshCascadeTo and
    ''' ToMenu_Click keep it in step with the buttons, and DoNumberEntry and SetCascadeEnable use it
    ''' to find the loop to write.
    ''' </summary>
    Private ToLoopNum(4) As Integer
    ''' <summary>
    ''' It is -1 when no loop is active. It is the value written into CascadeFrom of each new
    ''' target, and its OutputAction sets the OUT% entry limits.
    ''' </summary>
    Private FromLpNum As Integer 'index to the 320 loop for the Cascade From loop

    ''' <summary>
    ''' Only stores the unit and opens the resources; no loop data is read until Loaded.
    ''' </summary>
    Public Sub New(ByVal Unit As clsBF315Unit)

        Me.InitializeComponent()
        mo315Unit = Unit
        ' Resources come from the base name R320.CascRes in the assembly that holds MainWindow.
        locCas = New System.Resources.ResourceManager("R320.CascRes", GetType(MainWindow).Assembly)

    End Sub
    ''' <summary>
    ''' The buttons must be looked up before RefreshCascadeTo runs, since that method writes through
    ''' the arrays.
    ''' </summary>
    Private Sub UCAdvCascade_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        For j = 0 To 4
            ' Names are the prefix plus the 1-based line number, so j = 0 finds btnCascTo1. A name
            ' that is not found leaves Nothing in the slot, and later use of that slot raises a
            ' NullReferenceException.
            btnCascTo(j) = CType(Me.FindName("btnCascTo" & (j + 1)), Primitives.ToggleButton)
            btnOn(j) = CType(Me.FindName("btnOn" & (j + 1)), Primitives.ToggleButton)
            btnOff(j) = CType(Me.FindName("btnOff" & (j + 1)), Primitives.ToggleButton)
            btnStSP(j) = CType(Me.FindName("btnStSP" & (j + 1)), Primitives.ToggleButton)
            btnEndSP(j) = CType(Me.FindName("btnEndSP" & (j + 1)), Primitives.ToggleButton)
            btnStOU(j) = CType(Me.FindName("btnStOU" & (j + 1)), Primitives.ToggleButton)
            btnEndOU(j) = CType(Me.FindName("btnEndOU" & (j + 1)), Primitives.ToggleButton)
            mnuTo(j) = CType(Me.FindName("mnuTo" & (j + 1)), ContextMenu)
            ToLoopNum(j) = -1
        Next
        LocalizeText()

        ' With -1 no loop is active, so only the line names are blanked.
        FromLpNum = RefreshCascadeFrom()
        If FromLpNum >= 0 Then
            RefreshCascadeTo(FromLpNum)
        Else
            For i = 0 To 4 'starting in from the first control line
                btnCascTo(i).Content = ""
            Next
        End If

        'Cascade From loop selection
        FillCascFromMenu()

        'Cascade TO loop selection
        For k = 0 To 4
            FillCascToMenu(k)
        Next

    End Sub
    Private Sub LocalizeText()
        lblCascFrom.Text = locCas.GetString("sCascFrom")
        lblCascFromOU.Text = locCas.GetString("sCascFrom")
        lblCascTo.Text = locCas.GetString("sCascTo")
        lblCascToSP.Text = locCas.GetString("sCascTo")
        lblStartSP.Text = locCas.GetString("sStartSP")
        lblEndSP.Text = locCas.GetString("sEndSP")
        lblStartOU.Text = locCas.GetString("sStOU")
        lblEndOU.Text = locCas.GetString("sEndOU")
    End Sub
    ''' <summary>
    ''' The menu is rebuilt from scratch each time. Only active loops are listed, in index order, so
    ''' an inactive loop cannot be picked as the source.
    ''' </summary>
    Private Sub FillCascFromMenu()
        Dim mnuFTo As MenuItem
        Dim FNum As Integer

        mnuFrom.Items.Clear()

        For FNum = 0 To 31 'set up the possible menu items for cascade From loop selection
            If mo315Unit.Loops(FNum).Active Then
                mnuFTo = New MenuItem
                ' The tag is the loop index plus 1, so loop index 0 carries Tag 1; FromMenu_Click
                ' subtracts the 1 again.
                mnuFTo.Tag = FNum + 1
                mnuFTo.Header = mo315Unit.Loops(FNum).AliasName
                ' FindResource raises an exception if the style key is not found in the resource
                ' lookup.
                mnuFTo.Style = CType(FindResource("TelroliaMenuItemStyle"), Style)
                mnuFTo.Height = 36
                mnuFrom.Items.Add(mnuFTo)
                AddHandler mnuFTo.Click, AddressOf FromMenu_Click
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only FromLpNum and the display change; no loop's CascadeFrom is rewritten. Targets of the
    ''' old source stay linked to it, and the lines now show whichever loops already cascade from
    ''' the new source.
    ''' </summary>
    Private Sub FromMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim k As Integer

        ' Tag is read late-bound from the MenuItem; for example, Tag 4 gives loop index 3.
        FromLpNum = sender.Tag - 1

        Me.btnCascFrom.Content = mo315Unit.Loops(FromLpNum).AliasName
        ' Unchecking lets the next press raise Checked again, which reopens the menu.
        Me.btnCascFrom.IsChecked = False
        'clear the cascade to buttons
        If FromLpNum >= 0 Then
            RefreshCascadeTo(FromLpNum)
        Else
            For k = 0 To 4
                btnCascTo(k).Content = ""
            Next
        End If
        For k = 0 To 4
            FillCascToMenu(k)
        Next
    End Sub

    ''' <summary>
    ''' The None entry is a named menu item, for example mnuT3None for Index 2. It is put back first
    ''' after the menu is cleared, followed by one entry for each active loop.
    ''' </summary>
    Private Sub FillCascToMenu(ByVal Index As Integer)
        Dim i As Integer
        Dim mnuT As MenuItem

        mnuT = CType(Me.FindName("mnuT" & (Index + 1) & "None"), MenuItem)
        ' None tags are negative line numbers; Index 2 gets -3, which ToMenu_Click turns back into
        ' line index 2.
        mnuT.Tag = -1 * (Index + 1)
        mnuT.Header = locCas.GetString("sNone")
        mnuTo(Index).Items.Clear()
        mnuTo(Index).Items.Add(mnuT)
        AddHandler mnuT.Click, AddressOf ToMenu_Click

        For i = 0 To 31
            If mo315Unit.Loops(i).Active Then
                mnuT = New MenuItem
                ' One tag encodes both line and loop as Index*32 + i. For line index 2 and loop 5
                ' this gives 69, which ToMenu_Click splits with \ 32 and Mod 32; the encoding
                ' relies on there being 32 loops.
                mnuT.Tag = (Index * 32) + i
                mnuT.Header = mo315Unit.Loops(i).AliasName
                mnuT.Style = CType(FindResource("TelroliaMenuItemStyle"), Style)
                mnuT.Height = 36
                mnuTo(Index).Items.Add(mnuT)
                AddHandler mnuT.Click, AddressOf ToMenu_Click
            End If
        Next
    End Sub
    ''' <summary>
    ''' Links, relinks or unlinks the target loop of one control line, based on the tag of the
    ''' clicked item, and then rebuilds every line menu.
    ''' </summary>
    Private Sub ToMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'get the loop selected
        Dim i As Integer
        Dim k As Integer
        Dim ToLpNum As Integer
        Dim iDecPlaces As Integer
        Dim SP As Single

        ToLpNum = sender.Tag
        If ToLpNum < 0 Then 'the None option was selected
            ' A tag of -3 gives k = 3 - 1 = 2, the third line.
            k = (0 - ToLpNum) - 1 'Which control line was selected
            ' The item is acted on only while that line's Cascade To button is checked, as it is
            ' while its menu is open.
            If Me.btnCascTo(k).IsChecked = False Then Return
            btnCascTo(k).Content = ""
            btnOff(k).IsChecked = True
            btnOn(k).IsChecked = False
            btnStSP(k).Content = ""
            btnEndSP(k).Content = ""
            btnStOU(k).Content = ""
            btnEndOU(k).Content = ""
            ' Setting CascadeFrom to -1 and disabling the loop stops it cascading from the source
            ' and frees it to be picked again.
            If ToLoopNum(k) >= 0 Then
                mo315Unit.Loops(ToLoopNum(k)).CascadeFrom = -1
                mo315Unit.Loops(ToLoopNum(k)).CascadeEnable = False
                ToLoopNum(k) = -1
            End If
        Else
            ' A tag of 69 gives k = 2 here and i = 5 below.
            k = ToLpNum \ 32 'which control line is this?
            If Me.btnCascTo(k).IsChecked = False Then Return
            i = ToLpNum Mod 32
            ' Picking the loop already on this line changes nothing.
            If ToLoopNum(k) <> i Then
                'changing which loop is cascading into this control line
                If mo315Unit.Loops(i).CascadeFrom >= 0 Then
                    PublicData.MsgBox(locCas.GetString("sCascUsed"), WinPopupMsg.MessageType.OK, Nothing)
                ElseIf mo315Unit.Loops(i).ProfileEnabled Then
                    PublicData.MsgBox(locCas.GetString("sProActive"), WinPopupMsg.MessageType.OK, Nothing)
                Else
                    ' Lines are not kept in the order chosen. On the next RefreshCascadeTo they
                    ' are refilled in loop-number order, so this loop may show on a different
                    ' line. The loop this line showed before stops cascading, as with None.
                    If ToLoopNum(k) >= 0 Then
                        mo315Unit.Loops(ToLoopNum(k)).CascadeFrom = -1
                        mo315Unit.Loops(ToLoopNum(k)).CascadeEnable = False
                    End If
                    ToLoopNum(k) = i
                    btnCascTo(k).Content = mo315Unit.Loops(i).AliasName
                    btnOff(k).IsChecked = True
                    btnOn(k).IsChecked = False
                    iDecPlaces = mo315Unit.Loops(i).DecimalPlaces
                    ' The setpoint span starts as the loop's own limits, formatted to its decimal
                    ' places; DecimalPlaces 1 gives format F1.
                    btnStSP(k).Content = mo315Unit.Loops(i).SPLowLimit.ToString("F" & iDecPlaces)
                    btnEndSP(k).Content = mo315Unit.Loops(i).SPHighLimit.ToString("F" & iDecPlaces)
                    ' These texts match offset 0 and gain 1, since the end is 100 / 1 + 0 = 100.
                    btnStOU(k).Content = "0.0"
                    btnEndOU(k).Content = "100.0"
                    ' New targets start with the full setpoint range, out 0 to 100, offset 0 and a
                    ' cascade gain of 1, and always in the OFF state.
                    mo315Unit.Loops(i).CascadeFrom = FromLpNum
                    mo315Unit.Loops(i).CascadeEnable = False ' it will always come up as OFF.
                    mo315Unit.Loops(i).CascadeLoLim = mo315Unit.Loops(i).SPLowLimit
                    mo315Unit.Loops(i).CascadeHiLim = mo315Unit.Loops(i).SPHighLimit
                    mo315Unit.Loops(i).CascadeOffset = 0.0
                    mo315Unit.Loops(i).CascadeGain = 1.0
                End If
            End If
        End If

        ' This keeps the line button in step with its now-closed menu, as the Closed handler does.
        btnCascTo(k).IsChecked = False
        'refresh all the menus for all control lines as the cascade from has changed so all must be refreshed
        For k = 0 To 4
            FillCascToMenu(k)
        Next
    End Sub

    ''' <summary>
    ''' Returns the lowest loop index that any loop names as its CascadeFrom. If loop 7 cascades
    ''' from 12 and loop 2 from 5, the result is 5. The source button text is set to the chosen
    ''' loop's alias.
    ''' </summary>
    Private Function RefreshCascadeFrom() As Integer
        Dim i As Integer
        Dim j As Integer

        For i = 0 To 31
            For j = 0 To 31
                ' Whether loop i is active is not checked here; any stored CascadeFrom value from
                ' 0 to 31 counts.
                If mo315Unit.Loops(j).CascadeFrom = i Then
                    btnCascFrom.Content = mo315Unit.Loops(i).AliasName
                    Return i
                End If
            Next
        Next

        ' With no cascade set up, loop index 3 is the default when it is active; otherwise the
        ' first active loop is used.
        If mo315Unit.Loops(3).Active Then
            btnCascFrom.Content = mo315Unit.Loops(3).AliasName
            Return 3
        End If
        For j = 0 To 31
            If mo315Unit.Loops(j).Active Then
                btnCascFrom.Content = mo315Unit.Loops(j).AliasName
                Return j
            End If
        Next
        ' No active loop: -1 is returned and the button text is left as it was.
        Return -1
    End Function

    ''' <summary>
    ''' Fills the lines in loop-index order with loops whose CascadeFrom equals FromLp, showing
    ''' their stored cascade values, then clears the unused lines.
    ''' </summary>
    Private Sub RefreshCascadeTo(ByVal FromLp As Integer)
        Dim i As Integer
        Dim k As Integer
        Dim iDecPlaces As Integer
        Dim SP As Single
        Dim OFS As Single
        Dim GN As Single

        k = 0
        For i = 0 To 31
            If mo315Unit.Loops(i).CascadeFrom = FromLp Then
                ToLoopNum(k) = i
                btnCascTo(k).Content = mo315Unit.Loops(i).AliasName
                ' The On/Off pair mirrors CascadeEnable, with exactly one of the two checked.
                If mo315Unit.Loops(i).CascadeEnable Then
                    btnOn(k).IsChecked = True
                    btnOff(k).IsChecked = False
                Else
                    btnOn(k).IsChecked = False
                    btnOff(k).IsChecked = True
                End If
                iDecPlaces = mo315Unit.Loops(i).DecimalPlaces
                ' Start and End setpoint show the stored cascade limits, not the loop's SP limits.
                SP = mo315Unit.Loops(i).CascadeLoLim
                btnStSP(k).Content = SP.ToString("F" & iDecPlaces)

                SP = mo315Unit.Loops(i).CascadeHiLim
                btnEndSP(k).Content = SP.ToString("F" & iDecPlaces)

                OFS = mo315Unit.Loops(i).CascadeOffset
                ' Start OUT% is the stored offset with one decimal.
                btnStOU(k).Content = OFS.ToString("F1")

                GN = mo315Unit.Loops(i).CascadeGain
                ' End OUT% is 100 / gain + offset; offset 20 and gain 2 show 70. A gain of 0 is
                ' shown as 100 + offset instead of being divided by.
                If GN = 0.0 Then
                    SP = 100.0F + OFS
                Else
                    SP = (100.0F / GN) + OFS
                    If OFS > 100.0 Then OFS = 100.0
                    If OFS < -100.0 Then OFS = -100.0
                End If
                btnEndOU(k).Content = SP.ToString("F1")
                k = k + 1
            End If
            ' At most five lines are filled; a sixth loop cascading from FromLp is neither shown
            ' nor editable here.
            If k >= 5 Then Exit For
        Next

        'need to clear out any unused lines
        If k < 5 Then
            ' Unused lines are cleared and unlinked in ToLoopNum. Loop data is not touched.
            For i = k To 4
                ToLoopNum(i) = -1
                btnCascTo(i).Content = ""
                btnOff(i).IsChecked = True
                btnOn(i).IsChecked = False
                btnStSP(i).Content = ""
                btnEndSP(i).Content = ""
                btnStOU(i).Content = ""
                btnEndOU(i).Content = ""
            Next
        End If

    End Sub
    ''' <summary>
    ''' Opens a number dialog for one value of one line and, on OK, writes it to the line's target
    ''' loop. The sender is a late-bound ToggleButton that stays checked while the dialog is open
    ''' and is unchecked on every way out.
    ''' </summary>
    Private Sub DoNumberEntry(ByVal sender As Object, ByVal Index As Integer, ByVal Item As String)
        Dim retval As Single
        Dim msMin As String
        Dim msMax As String
        Dim LpNum As Integer
        Dim iDecPlaces As Integer

        sender.IsChecked = True
        LpNum = ToLoopNum(Index)
        ' A line with no linked loop has nothing to edit.
        If LpNum < 0 Then
            PublicData.MsgBox(locCas.GetString("sSelLp"))
            sender.IsChecked = False
            Return
        End If

        iDecPlaces = mo315Unit.Loops(LpNum).DecimalPlaces
        Dim numWin As WinNum
        Dim Min As Single
        Dim Max As Single

        ' Item must match one of the four labels exactly as the click handlers pass them; any
        ' other text unchecks the button and returns.
        If Item = "Start Setpoint" Then
            ' msMin holds the button's current text for all four items and is passed to the dialog
            ' as the existing value.
            msMin = btnStSP(Index).Content
            Min = mo315Unit.Loops(LpNum).SPLowLimit
            Max = mo315Unit.Loops(LpNum).SPHighLimit
        ElseIf Item = "End Setpoint" Then
            msMin = btnEndSP(Index).Content
            Min = mo315Unit.Loops(LpNum).SPLowLimit
            Max = mo315Unit.Loops(LpNum).SPHighLimit
        ElseIf Item = "Start OUT%" Then
            msMin = btnStOU(Index).Content
            ' OUT% limits follow the source loop's OutputAction, not the target's: direct, with or
            ' without enable, gives 0 to 100, reverse gives -100 to 0, and any other action gives
            ' -100 to 100.
            If (mo315Unit.Loops(FromLpNum).OutputAction = clsBF315Loop.Action.AC_DIRECT) Or (mo315Unit.Loops(FromLpNum).OutputAction = clsBF315Loop.Action.AC_DIRECT_W_EN) Then
                Min = 0.0
                Max = 100.0

            ElseIf mo315Unit.Loops(FromLpNum).OutputAction = clsBF315Loop.Action.AC_REVERSE Then
                Min = -100.0
                Max = 0.0
            Else
                Min = -100.0
                Max = 100.0
            End If
        ElseIf Item = "End OUT%" Then
            msMin = btnEndOU(Index).Content
            'NOTE: Minimum value for end OUT% can also be set so the limits will be the same as for the start OUT%
            If (mo315Unit.Loops(FromLpNum).OutputAction = clsBF315Loop.Action.AC_DIRECT) Or (mo315Unit.Loops(FromLpNum).OutputAction = clsBF315Loop.Action.AC_DIRECT_W_EN) Then
                Min = 0.0
                Max = 100.0

            ElseIf mo315Unit.Loops(FromLpNum).OutputAction = clsBF315Loop.Action.AC_REVERSE Then
                Min = -100.0
                Max = 0.0
            Else
                Min = -100.0
                Max = 100.0
            End If
        Else
            sender.IsChecked = False
            Return
        End If

        ' Value and limits are set before ShowDialog. A result of True commits the value; False or
        ' Nothing discards it.
        numWin = New WinNum(sender, False, False)
        numWin.SetExistingValue(Item, msMin)
        numWin.SetLimits(Min, Max)
        If numWin.ShowDialog() Then
            'save the vaule to the current site
            If Item = "Start Setpoint" Then
                ' Setpoints are stored as entered, with no check that the start is below the end.
                mo315Unit.Loops(LpNum).CascadeLoLim = numWin.ReturnValue
                sender.Content = numWin.ReturnValue.ToString("F" & iDecPlaces)
            ElseIf Item = "End Setpoint" Then
                mo315Unit.Loops(LpNum).CascadeHiLim = numWin.ReturnValue
                sender.Content = numWin.ReturnValue.ToString("F" & iDecPlaces)
            ElseIf Item = "Start OUT%" Then
                ' The new start is applied while End OUT% is kept fixed. The end is 100 / gain +
                ' offset, and the new gain is 100 / (end - new start). With offset 0 and gain 1
                ' the end is 100; a start of 20 gives gain 1.25, and 100 / 1.25 + 20 is still 100.
                ' A gain of 0 is treated as an end of 100.
                Dim ouG As Single
                ouG = mo315Unit.Loops(LpNum).CascadeGain
                If ouG = 0.0 Then
                    ouG = 100.0F / (100.0F - numWin.ReturnValue)
                Else
                    ouG = 100.0F / ((100.0F / ouG) + mo315Unit.Loops(LpNum).CascadeOffset - numWin.ReturnValue)
                End If
                ' The offset is written only after the gain has been computed from the old offset.
                mo315Unit.Loops(LpNum).CascadeOffset = numWin.ReturnValue
                mo315Unit.Loops(LpNum).CascadeGain = ouG
                sender.Content = numWin.ReturnValue.ToString("F1")
            ElseIf Item = "End OUT%" Then
                'need the control line to calc the start point based on the end points
                Dim ouG As Single
                ' The offset is kept, and the gain becomes 100 / (end - offset); offset 20 and end
                ' 70 give gain 2. An end equal to the offset gets gain 10000 instead, which
                ' RefreshCascadeTo later shows as offset + 0.01.
                If (numWin.ReturnValue = mo315Unit.Loops(LpNum).CascadeOffset) Then
                    ouG = 10000.0 ' as close to vertical as I'm willing to get. 
                Else
                    ouG = 100.0 / (numWin.ReturnValue - mo315Unit.Loops(LpNum).CascadeOffset)
                End If
                mo315Unit.Loops(LpNum).CascadeGain = ouG
                sender.Content = numWin.ReturnValue.ToString("F1")
            End If
        End If
        sender.IsChecked = False
    End Sub

    ''' <summary>
    ''' Writes CascadeEnable only for a line linked to a loop from 0 to 31, and only when the value
    ''' actually changes.
    ''' </summary>
    Private Sub SetCascadeEnable(ByVal Idx As Integer, ByVal CascOn As Boolean)
        Dim LpNum As Integer
        LpNum = ToLoopNum(Idx)
        If LpNum < 0 Or LpNum > 31 Then Return
        If mo315Unit.Loops(LpNum).CascadeEnable = CascOn Then Return
        mo315Unit.Loops(LpNum).CascadeEnable = CascOn
    End Sub

    ''' <summary>
    ''' Checking the button opens its menu; the Closed handler unchecks it again, so the checked
    ''' state follows the menu.
    ''' </summary>
    Private Sub btnCascFrom_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCascFrom.Checked
        mnuFrom.IsOpen = True
    End Sub

    Private Sub mnuFrom_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuFrom.Closed
        btnCascFrom.IsChecked = False
    End Sub

    ''' <summary>
    ''' Resetting the button lets the next press raise Checked, and ToMenu_Click acts only while it
    ''' is checked.
    ''' </summary>
    Private Sub mnuTo1_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuTo1.Closed
        btnCascTo1.IsChecked = False
    End Sub
    Private Sub mnuTo2_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuTo2.Closed
        btnCascTo2.IsChecked = False
    End Sub
    Private Sub mnuTo3_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuTo3.Closed
        btnCascTo3.IsChecked = False
    End Sub
    Private Sub mnuTo4_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuTo4.Closed
        btnCascTo4.IsChecked = False
    End Sub
    Private Sub mnuTo5_Closed(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuTo5.Closed
        btnCascTo5.IsChecked = False
    End Sub

    Private Sub btnCascTo1_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCascTo1.Checked
        mnuTo1.IsOpen = True
    End Sub
    Private Sub btnCascTo2_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCascTo2.Checked
        mnuTo2.IsOpen = True
    End Sub
    Private Sub btnCascTo3_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCascTo3.Checked
        mnuTo3.IsOpen = True
    End Sub
    Private Sub btnCascTo4_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCascTo4.Checked
        mnuTo4.IsOpen = True
    End Sub
    Private Sub btnCascTo5_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCascTo5.Checked
        mnuTo5.IsOpen = True
    End Sub

    ''' <summary>
    ''' Each edit button passes its 0-based line index and the label that DoNumberEntry matches on.
    ''' </summary>
    Private Sub btnStSP1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStSP1.Click
        DoNumberEntry(sender, 0, "Start Setpoint")
    End Sub

    Private Sub btnStSP2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStSP2.Click
        DoNumberEntry(sender, 1, "Start Setpoint")
    End Sub

    Private Sub btnStSP3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStSP3.Click
        DoNumberEntry(sender, 2, "Start Setpoint")
    End Sub

    Private Sub btnStSP4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStSP4.Click
        DoNumberEntry(sender, 3, "Start Setpoint")
    End Sub

    Private Sub btnStSP5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStSP5.Click
        DoNumberEntry(sender, 4, "Start Setpoint")
    End Sub
    Private Sub btnEndSP1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndSP1.Click
        DoNumberEntry(sender, 0, "End Setpoint")
    End Sub

    Private Sub btnEndSP2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndSP2.Click
        DoNumberEntry(sender, 1, "End Setpoint")
    End Sub

    Private Sub btnEndSP3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndSP3.Click
        DoNumberEntry(sender, 2, "End Setpoint")
    End Sub

    Private Sub btnEndSP4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndSP4.Click
        DoNumberEntry(sender, 3, "End Setpoint")
    End Sub

    Private Sub btnEndSP5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndSP5.Click
        DoNumberEntry(sender, 4, "End Setpoint")
    End Sub
    Private Sub btnStOU1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStOU1.Click
        DoNumberEntry(sender, 0, "Start OUT%")
    End Sub

    Private Sub btnStOU2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStOU2.Click
        DoNumberEntry(sender, 1, "Start OUT%")
    End Sub

    Private Sub btnStOU3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStOU3.Click
        DoNumberEntry(sender, 2, "Start OUT%")
    End Sub

    Private Sub btnStOU4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStOU4.Click
        DoNumberEntry(sender, 3, "Start OUT%")
    End Sub

    Private Sub btnStOU5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnStOU5.Click
        DoNumberEntry(sender, 4, "Start OUT%")
    End Sub
    Private Sub btnEndOU1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndOU1.Click
        DoNumberEntry(sender, 0, "End OUT%")
    End Sub

    Private Sub btnEndOU2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndOU2.Click
        DoNumberEntry(sender, 1, "End OUT%")
    End Sub

    Private Sub btnEndOU3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndOU3.Click
        DoNumberEntry(sender, 2, "End OUT%")
    End Sub

    Private Sub btnEndOU4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndOU4.Click
        DoNumberEntry(sender, 3, "End OUT%")
    End Sub

    Private Sub btnEndOU5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnEndOU5.Click
        DoNumberEntry(sender, 4, "End OUT%")
    End Sub
    ''' <summary>
    ''' On and Off act as a radio pair. Clicking the checked one toggles it off, so the Else branch
    ''' checks it again; checking one unchecks its partner and writes the enable state.
    ''' </summary>
    Private Sub btnOff1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOff1.Click
        If btnOff1.IsChecked Then
            btnOn1.IsChecked = False
            SetCascadeEnable(0, False)
        Else
            btnOff1.IsChecked = True
        End If
    End Sub
    Private Sub btnOff2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOff2.Click
        If btnOff2.IsChecked Then
            btnOn2.IsChecked = False
            SetCascadeEnable(1, False)
        Else
            btnOff2.IsChecked = True
        End If
    End Sub
    Private Sub btnOff3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOff3.Click
        If btnOff3.IsChecked Then
            btnOn3.IsChecked = False
            SetCascadeEnable(2, False)
        Else
            btnOff3.IsChecked = True
        End If
    End Sub
    Private Sub btnOff4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOff4.Click
        If btnOff4.IsChecked Then
            btnOn4.IsChecked = False
            SetCascadeEnable(3, False)
        Else
            btnOff4.IsChecked = True
        End If
    End Sub
    Private Sub btnOff5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOff5.Click
        If btnOff5.IsChecked Then
            btnOn5.IsChecked = False
            SetCascadeEnable(4, False)
        Else
            btnOff5.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' Turning a line on writes CascadeEnable = True through SetCascadeEnable, which does nothing
    ''' for an empty line.
    ''' </summary>
    Private Sub btnOn1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOn1.Click
        If btnOn1.IsChecked Then
            btnOff1.IsChecked = False
            SetCascadeEnable(0, True)
        Else
            btnOn1.IsChecked = True
        End If
    End Sub
    Private Sub btnOn2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOn2.Click
        If btnOn2.IsChecked Then
            btnOff2.IsChecked = False
            SetCascadeEnable(1, True)
        Else
            btnOn2.IsChecked = True
        End If
    End Sub
    Private Sub btnOn3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOn3.Click
        If btnOn3.IsChecked Then
            btnOff3.IsChecked = False
            SetCascadeEnable(2, True)
        Else
            btnOn3.IsChecked = True
        End If
    End Sub
    Private Sub btnOn4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOn4.Click
        If btnOn4.IsChecked Then
            btnOff4.IsChecked = False
            SetCascadeEnable(3, True)
        Else
            btnOn4.IsChecked = True
        End If
    End Sub
    Private Sub btnOn5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOn5.Click
        If btnOn5.IsChecked Then
            btnOff5.IsChecked = False
            SetCascadeEnable(4, True)
        Else
            btnOn5.IsChecked = True
        End If
    End Sub
    ''' <summary>
    ''' The preview opens modally for the current source loop only when one exists, and the toggle
    ''' is reset afterwards.
    ''' </summary>
    Private Sub btnPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPreview.Click
        Dim PreView As WinPreview

        If FromLpNum >= 0 Then
            PreView = New WinPreview(mo315Unit, FromLpNum, False)
            PreView.ShowDialog()
        End If
        btnPreview.IsChecked = False
    End Sub
End Class
