' Provides a WPF user control for editing and previewing the setpoint profile of one control loop
' of a clsBF315Unit. The profile is stored on the loop as repeated "EFT|SP|Action;" steps, with
' EFT in en-US decimal hours. After Loaded, a 0.1 s timer waits for the unit's loop configuration,
' then builds the loop menu, picks a starting loop and loads its profile. Cell clicks open entry
' dialogs or an action menu, and a row click offers deletion; editing is refused while no loop is
' selected or while profile control is on. Every accepted change rebuilds the profile string in
' EFT order, writes it to the loop and to loops of the same kind, then calls CreateTable and
' DrawStaticGraph. The graph is drawn into a DrawingVisual that the control hosts as an extra
' visual child.
Imports System.Globalization
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

Partial Public Class ProfileControl
    ''' <summary>
    ''' The unit whose Loops collection supplies loop types, limits, names and the stored profile
    ''' strings that this control reads and writes.
    ''' </summary>
    Private mo315Unit As clsBF315Unit
    ''' <summary>
    ''' Index of the selected loop in mo315Unit.Loops; -1 means none is selected, and the editing
    ''' handlers refuse input in that state.
    ''' </summary>
    Private miLpNum
    ''' <summary>
    ''' Rows shown in dgvPro: one per profile step plus a trailing blank row. CreateTable clears it
    ''' and refills it from msProfileString.
    ''' </summary>
    Private ocParams As Collections.ObjectModel.ObservableCollection(Of ProfileParameters)
    ''' <summary>
    ''' Unsorted, unfiltered view over ocParams that is set as the grid's ItemsSource, so an index
    ''' into dgvPro.Items matches the same index into ocParams.
    ''' </summary>
    Private lcvParams As ListCollectionView
    ''' <summary>
    ''' Resource lookup for localized headers, menu text, messages and the step and ramp action
    ''' words that DrawPreview compares against.
    ''' </summary>
    Private locCas As System.Resources.ResourceManager

    Private DVStatic As DrawingVisual           ' Preview profile
    Private DVTraces As DrawingVisual          ' Actual profiles

    Private Tmr1 As System.Windows.Threading.DispatcherTimer ' startup timer
    Private TmrCallback As EventHandler

    ''' <summary>
    ''' Vertical axis range set by SetVerticalScale; DrawVerticalAxis labels it and DrawPreview maps
    ''' setpoints into it.
    ''' </summary>
    Private mfGraphMax As Single = 100.0
    Private mfGraphMin As Single = 0.0
    ''' <summary>
    ''' Time axis range in decimal hours, set by SetTimeScale and used by DrawTimeAxis and
    ''' DrawPreview.
    ''' </summary>
    Private mfStartEFT As Single = 0.0
    Private mfEndEFT As Single = 0.0

    ''' <summary>
    ''' Profile of the selected loop as repeated EFT|SP|Action; groups with EFT as an en-US decimal
    ''' number of hours, for example 0.5|37|Step;2|40|Ramp;.
    ''' </summary>
    Private msProfileString As String
    ''' <summary>
    ''' Grid row that the action menu writes to. TglAction sets it from the click position; it is
    ''' reset to -1 after use or when another cell is entered.
    ''' </summary>
    Private miSelRow As Integer
    ''' <summary>
    ''' Set while the deletion prompt and rebuild run, so selection changes raised by them do not
    ''' start a second prompt.
    ''' </summary>
    Private DelFlag As Boolean = False

    ''' <summary>
    ''' Fixed at 40 in DrawStaticGraph; it sizes rectAxis and places the axis line and tick marks.
    ''' </summary>
    Private VAxisW As Single           ' width of Vertical Axis
    Private VAxisFont As Single        ' Font size of Vertical axis
    ''' <summary>
    ''' White strip left of the graph that holds the vertical axis labels; recreated on every
    ''' DrawStaticGraph.
    ''' </summary>
    Private rectAxis As Shapes.Rectangle

    ''' <summary>
    ''' Display EFT (H:MM text) of the row picked for deletion; rows whose EFT text equals it are
    ''' dropped.
    ''' </summary>
    Private msSelEFT As String
    ''' <summary>
    ''' Cell from TglAction that the Step or Ramp menu entry writes into; cleared after the write or
    ''' when the menu closes.
    ''' </summary>
    Private moSelectedCell As DataGridCell = Nothing
    ''' <summary>
    ''' Index of the first loop to list when the menu's More entry is used; 0 when every active loop
    ''' fits on the first page.
    ''' </summary>
    Private LastMenuLp As Integer

    ''' <summary>
    ''' Tests the text with en-US rules, so "2.5" passes and "2,5" does not whatever the user's
    ''' culture. This keeps profile fields in one fixed number format.
    ''' </summary>
    Private Function IsNumericUS(ByVal InpStr As String)
        Dim bRet As Boolean
        Dim sTemp As Single
        Dim myCI As New CultureInfo("en-us")
        bRet = Single.TryParse(InpStr, NumberStyles.Float _
                                    , myCI, sTemp)
        Return bRet
    End Function

    ''' <summary>
    ''' Converts decimal hours to H:MM text, rounding to whole minutes on the assignment to Integer.
    ''' For example, 2.25 gives 135 minutes, which is 2 hours and 15 minutes, shown as "2:15". Hours
    ''' are neither padded nor capped, so 26.5 gives "26:30".
    ''' </summary>
    Private Function DecEFTToHrMn(ByVal DecEFT As Single) As String
        Dim allMin As Integer = DecEFT * 60.0
        Dim iHrs As Integer = allMin \ 60  'integer divide (truncate result)
        Dim iMin As Integer = allMin Mod 60
        DecEFTToHrMn = iHrs & ":" & Format(iMin, "00")
    End Function

    ''' <summary>
    ''' Inverse of DecEFTToHrMn: it splits at the first colon and returns hours plus minutes/60. So
    ''' "1:30" gives 1.5, ":45" gives 0.75, "3:" gives 3.0 and "2" gives 2.0. Empty input returns 0.
    ''' Both parts go through CSng, which follows the current culture and throws on non-numeric
    ''' text.
    ''' </summary>
    Private Function HrMnToDecEFT(ByVal HrMn As String) As Single
        Dim iTemp As Integer
        Dim sHrs As String
        Dim sMin As String

        If HrMn = "" Then
            Return (0)
        End If
        ' InStr is 1-based and returns 0 when there is no colon, which selects the no-colon branch
        ' below.
        iTemp = InStr(HrMn, ":")
        If iTemp > 1 Then        ' input contains ':'
            sHrs = Microsoft.VisualBasic.Left(HrMn, iTemp - 1)
            sMin = Microsoft.VisualBasic.Right(HrMn, Len(HrMn) - iTemp)
        ElseIf iTemp = 1 Then    ' input contains ':' in first position
            sHrs = "0"
            sMin = Microsoft.VisualBasic.Right(HrMn, Len(HrMn) - 1)
        Else
            sHrs = HrMn
            sMin = "0"
        End If
        If sMin = "" Then        ' handle difference between blank and 0 value
            sMin = "0"
        End If
        Return (CSng(sHrs) + CSng(sMin) / 60.0F)
    End Function
    ' Create and name columns for params datagrid
    ' Create and load a collection of parameters
    Private Sub CreateTable()
        Dim Temp As ProfileParameters
        Dim sParseStr, sT1, sT2, sT3 As String
        Dim sEFTNum As Single
        Dim sEFTDisp As String
        Dim NumSets As Integer = 0
        Dim myCI As New CultureInfo("en-us")
        Dim iTemp As Integer

        ' Clearing first means every call shows exactly the parsed steps plus one blank row, so
        ' callers can rebuild after any change without duplicating rows.
        ocParams.Clear()
        ' With no loop selected the grid gets only the blank row.
        If miLpNum < 0 Then   ' I/O not selected
        Else
            sParseStr = msProfileString
            ' parse profile string
            iTemp = InStr(sParseStr, "|")
            ' Consumes one field at a time from the working copy. Each step needs a non-empty EFT
            ' before '|', SP before '|' and Action before ';'. Steps whose EFT or SP are not en-US
            ' numbers are skipped. For example, "0.5|37|Step;2|40|Ramp;" yields rows
            ' "0:30"/37/Step and "2:00"/40/Ramp.
            While iTemp > 1
                sT1 = Microsoft.VisualBasic.Left(sParseStr, iTemp - 1)
                sParseStr = Microsoft.VisualBasic.Right(sParseStr, Len(sParseStr) - iTemp)
                iTemp = InStr(sParseStr, "|")
                If iTemp > 1 Then
                    sT2 = Microsoft.VisualBasic.Left(sParseStr, iTemp - 1)
                    sParseStr = Microsoft.VisualBasic.Right(sParseStr, Len(sParseStr) - iTemp)
                    iTemp = InStr(sParseStr, ";")
                    If iTemp > 1 Then
                        sT3 = Microsoft.VisualBasic.Left(sParseStr, iTemp - 1)
                        sParseStr = Microsoft.VisualBasic.Right(sParseStr, Len(sParseStr) - iTemp)
                        If (IsNumericUS(sT1) And IsNumericUS(sT2)) Then
                            NumSets += 1
                            Temp = New ProfileParameters
                            ' EFT is stored numerically but shown as H:MM, so 0.5 becomes "0:30";
                            ' SP and Action keep their stored text.
                            sEFTNum = Convert.ToSingle(sT1, myCI)
                            sEFTDisp = DecEFTToHrMn(sEFTNum)
                            Temp.EFT = sEFTDisp
                            Temp.SP = sT2
                            Temp.Action = sT3
                            ' StepText "X" marks a filled row; the blank row below gets an empty
                            ' StepText.
                            Temp.StepText = "X"
                            ocParams.Add(Temp)
                        End If
                    End If
                End If
                ' Looks for the next step; the loop ends when no '|' remains or the remainder
                ' starts with '|'.
                iTemp = InStr(sParseStr, "|")
            End While
            dgvPro.IsEnabled = True
        End If

        ' Add a blank line for data entry

        Temp = New ProfileParameters
        Temp.EFT = ""
        Temp.SP = ""
        Temp.Action = ""
        Temp.StepText = ""

        ' New steps are typed into this blank last row. SetTimeScale and DrawPreview ignore a last
        ' row that lacks EFT, SP or Action.
        ocParams.Add(Temp)
        dgvPro.ItemsSource = lcvParams

        ' Rows are added only through the blank row and ValidateNewParams, never by the grid
        ' itself.
        dgvPro.CanUserAddRows = False

    End Sub

    ''' <summary>
    ''' Mouse handler for an Action cell. After the no-loop and profile-on guards, it works out the
    ''' clicked row from the mouse Y position, remembers the cell and opens mnuAction at the
    ''' pointer. mnuStep_Click or mnuRamp_Click then writes the chosen word and validates that row.
    ''' </summary>
    Private Sub TglAction(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim miCoord As Windows.Point
        If miLpNum < 0 Then ' No loop selected
            Dim EntryMsg As New WinPopupMsg()
            EntryMsg.Header = locCas.GetString("R320")
            EntryMsg.Message = locCas.GetString("sSelLp")
            EntryMsg.OKButton = True

            ' Places the message just below the top-left of the clicked element. sender is used
            ' late-bound, so it must offer PointToScreen and IsSelected.
            Dim LeftTop As Windows.Point = sender.PointToScreen(New Windows.Point(0, 10))
            EntryMsg.Left = LeftTop.X
            EntryMsg.Top = LeftTop.Y
            EntryMsg.ShowDialog()
            ' Deselecting keeps a refused click from leaving the cell highlighted.
            sender.IsSelected = False
            Exit Sub
        End If
        If btnOn.IsChecked Then     ' Profile control on
            Dim EntryMsg As New WinPopupMsg()
            EntryMsg.Header = locCas.GetString("R320")
            EntryMsg.Message = locCas.GetString("sProOn")
            EntryMsg.OKButton = True

            Dim LeftTop As Windows.Point = sender.PointToScreen(New Windows.Point(0, 10))
            EntryMsg.Left = LeftTop.X
            EntryMsg.Top = LeftTop.Y
            EntryMsg.ShowDialog()
            sender.IsSelected = False
            Exit Sub
        End If

        miCoord = e.GetPosition(dgvPro)
        ' Row index assumes rows of height dgvPro.RowHeight stacked under the header. For example,
        ' header 30, RowHeight 40 and Y 115 give Int(85/40) = 2, the third item.
        miSelRow = Int((miCoord.Y - dgvPro.ColumnHeaderHeight) / dgvPro.RowHeight)

        ' Cell selection keeps dgvPro_SelectedCellsChanged from treating this click as a row
        ' deletion, since it prompts only in FullRow mode.
        dgvPro.SelectionUnit = DataGridSelectionUnit.Cell

        moSelectedCell = sender

        Me.mnuAction.Placement = System.Windows.Controls.Primitives.PlacementMode.Mouse
        Me.mnuAction.IsOpen = True
        Exit Sub

    End Sub

    ''' <summary>
    ''' Writes the localized step word into the cell remembered by TglAction, then validates the
    ''' item at miSelRow. That item is rewritten into the profile only when its EFT and SP are also
    ''' filled.
    ''' </summary>
    Private Sub mnuStep_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuStep.Click
        If Not (moSelectedCell Is Nothing) Then
            dgvPro.BeginEdit()
            ' The text is written between BeginEdit and CommitEdit, as the other cell writers do.
            moSelectedCell.Content.Text = locCas.GetString("sStep")
            dgvPro.CommitEdit()
            ' The item is looked up by the row computed in TglAction rather than taken from the
            ' cell.
            ValidateNewParams(dgvPro.Items(miSelRow))
            miSelRow = -1
            moSelectedCell.IsSelected = False

            dgvPro.SelectedItem = Nothing
            moSelectedCell = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Same as mnuStep_Click with the ramp word. DrawPreview draws any action other than the step
    ''' word as a straight ramp.
    ''' </summary>
    Private Sub mnuRamp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuRamp.Click
        Me.mnuAction.IsOpen = False
        If Not (moSelectedCell Is Nothing) Then
            dgvPro.BeginEdit()
            moSelectedCell.Content.Text = locCas.GetString("sRamp")
            dgvPro.CommitEdit()
            ValidateNewParams(dgvPro.Items(miSelRow))
            miSelRow = -1
            moSelectedCell.IsSelected = False

            dgvPro.SelectedItem = Nothing
            moSelectedCell = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Mouse handler for an EFT cell. After the guards, it finds the clicked row through the visual
    ''' tree and asks WinNum for a time. It then either moves an existing complete step to the new
    ''' time or just fills the cell of an incomplete row.
    ''' </summary>
    Private Sub EnterEFT(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If miLpNum < 0 Then    ' No loop selected
            Dim EntryMsg As New WinPopupMsg()
            EntryMsg.Header = locCas.GetString("R320")
            EntryMsg.Message = locCas.GetString("sSelLp")
            EntryMsg.OKButton = True

            Dim LeftTop As Windows.Point = sender.PointToScreen(New Windows.Point(0, 10))
            EntryMsg.Left = LeftTop.X
            EntryMsg.Top = LeftTop.Y
            EntryMsg.ShowDialog()
            sender.IsSelected = False
            Exit Sub
        End If

        If btnOn.IsChecked Then     ' Profile control on
            Dim EntryMsg As New WinPopupMsg()
            EntryMsg.Header = locCas.GetString("R320")
            EntryMsg.Message = locCas.GetString("sProOn")
            EntryMsg.OKButton = True

            Dim LeftTop As Windows.Point = sender.PointToScreen(New Windows.Point(0, 10))
            EntryMsg.Left = LeftTop.X
            EntryMsg.Top = LeftTop.Y
            EntryMsg.ShowDialog()
            sender.IsSelected = False
            Exit Sub
        End If

        dgvPro.SelectionUnit = DataGridSelectionUnit.Cell
        Dim targetPoint As DependencyObject

        Dim cell As DataGridCell
        Dim rowContainer As DataGridRow = Nothing

        ' OriginalSource is the element actually hit, usually inside the cell's template. The loop
        ' climbs parents until it reaches a cell or column header, or the tree ends.
        targetPoint = e.OriginalSource     ' Get pointer to parent of textblock

        ' Walk up the visual tree until we find a cell
        While (targetPoint IsNot Nothing) And _
              Not TypeOf (targetPoint) Is DataGridCell And _
        Not TypeOf (targetPoint) Is DataGridColumnHeader
            targetPoint = VisualTreeHelper.GetParent(targetPoint)
        End While

        ' Kept when the walk ends on a column header instead of a cell.
        cell = CType(sender, DataGridCell)      ' get and set it as seen by rest of code

        ' Only a cell hit yields a row container; otherwise rowContainer stays Nothing.
        If (TypeOf targetPoint Is DataGridCell) Then
            ' Walk up to the container to get the row
            cell = CType(targetPoint, DataGridCell)
            While (targetPoint IsNot Nothing) And Not TypeOf (targetPoint) Is DataGridRow
                targetPoint = VisualTreeHelper.GetParent(targetPoint)
            End While
            rowContainer = CType(targetPoint, DataGridRow)
        End If

        ' Maps the row container back to its index in dgvPro.Items, which is also its index in
        ' ocParams.
        Dim index As Integer = ItemsControl.ItemsControlFromItemContainer(rowContainer).ItemContainerGenerator.IndexFromContainer(rowContainer)

        miSelRow = -1               ' Reset to spread mode
        sender.IsSelected = True
        ' Pop Data input window and collect new value
        Dim EnterNum As New WinNum(sender, True, False)
        EnterNum.SetExistingValue("EFT", sender.Content.Text)
        EnterNum.SetLimits(0, 10000)       ' determine units
        If EnterNum.ShowDialog Then   ' Check for cancel
            Dim sTemp As String
            sTemp = EnterNum.ReturnString
            Dim iTemp = Microsoft.VisualBasic.InStr(sTemp, ":")
            ' When a colon is present, the text is reassembled as hours, colon, minutes, keeping a
            ' leading colon for minutes-only input, before conversion.
            If iTemp > 0 Then           ' if the HH:MM format is used - complete the input
                If iTemp > 1 Then
                    sTemp = Microsoft.VisualBasic.Left(sTemp, iTemp - 1) & ":" & _
                        Microsoft.VisualBasic.Right(sTemp, Microsoft.VisualBasic.Len(sTemp) - iTemp)
                Else
                    sTemp = ":" & Microsoft.VisualBasic.Right(sTemp, Microsoft.VisualBasic.Len(sTemp) - 1)
                End If
            End If
            ' Converting to decimal hours and back normalizes the input. For example, "1:75" gives
            ' 2.25 and is shown as "2:15", and "90" is shown as "90:00".
            Dim sFltVal As Single = HrMnToDecEFT(sTemp)
            ' A row that already has SP and Action is a complete step, so a time change is handled
            ' as a move.
            If dgvPro.Items(index).SP <> "" And dgvPro.Items(index).Action <> "" Then  ' previous data entered
                Dim Temp As New ProfileParameters
                Temp.EFT = DecEFTToHrMn(sFltVal)
                Temp.SP = dgvPro.Items(index).SP
                Temp.Action = dgvPro.Items(index).Action
                ' Blanking the old row's EFT makes ValidateNewParams skip it. The step is
                ' therefore written at the new time only, not at both, and the rebuild discards
                ' the blanked row.
                dgvPro.Items(index).EFT = ""        ' Ensure initial value Is not just amended
                ValidateNewParams(Temp)
            Else
                ' For an incomplete row only the cell text changes; the profile is rewritten once
                ' the row holds all three values.
                sTemp = DecEFTToHrMn(sFltVal)
                dgvPro.BeginEdit()
                sender.Content.Text = sTemp
                dgvPro.CommitEdit()
            End If

        End If

        sender.IsSelected = False
        Exit Sub
    End Sub

    ''' <summary>
    ''' Mouse handler for an SP cell. After the guards, it asks WinNum for a value inside the
    ''' selected loop's setpoint limits and writes it back formatted to the loop's decimal places.
    ''' </summary>
    Private Sub EnterVal(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If miLpNum < 0 Then    ' No loop selected
            Dim EntryMsg As New WinPopupMsg()
            EntryMsg.Header = locCas.GetString("R320")
            EntryMsg.Message = locCas.GetString("sSelLp")
            EntryMsg.OKButton = True
            Dim LeftTop As Windows.Point = sender.PointToScreen(New Windows.Point(0, 10))
            EntryMsg.Left = LeftTop.X
            EntryMsg.Top = LeftTop.Y
            EntryMsg.ShowDialog()
            sender.IsSelected = False
            Exit Sub
        End If

        If btnOn.IsChecked Then     ' Profile control on
            Dim EntryMsg As New WinPopupMsg()
            EntryMsg.Header = locCas.GetString("R320")
            EntryMsg.Message = locCas.GetString("sProOn")
            EntryMsg.OKButton = True
            Dim LeftTop As Windows.Point = sender.PointToScreen(New Windows.Point(0, 10))
            EntryMsg.Left = LeftTop.X
            EntryMsg.Top = LeftTop.Y
            EntryMsg.ShowDialog()
            sender.IsSelected = False
            Exit Sub
        End If

        dgvPro.SelectionUnit = DataGridSelectionUnit.Cell

        miSelRow = -1               ' Reset to spread mode
        sender.IsSelected = True

        ' Pop Data input window and collect new value
        Dim EnterNum As New WinNum(sender)
        EnterNum.SetExistingValue("Setpoint", sender.Content.Text)
        ' Limits come from the selected loop's SPLowLimit and SPHighLimit.
        EnterNum.SetLimits(mo315Unit.Loops(miLpNum).SPLowLimit, mo315Unit.Loops(miLpNum).SPHighLimit)
        If EnterNum.ShowDialog Then   ' Check for cancel
            dgvPro.BeginEdit()                  ' Only update setpoint
            Dim sFltVal As Single = EnterNum.ReturnValue
            ' Formats with en-US rules and F plus the loop's decimal places, so the text stays
            ' parseable by IsNumericUS and the en-US conversions elsewhere. For example, 37.456
            ' with one decimal place becomes "37.5".
            sender.Content.text = sFltVal.ToString("F" & mo315Unit.Loops(miLpNum).DecimalPlaces, New CultureInfo("en-us"))
            dgvPro.CommitEdit()
        End If
        sender.IsSelected = False
        Exit Sub
    End Sub


    ''' <summary>
    ''' Builds a new profile string containing the given step in EFT order. Complete rows are copied
    ''' in grid order, and the new step is inserted before the first row with an equal or later EFT.
    ''' A row with exactly the same EFT is dropped as replaced. For example, rows at 1:00 and 3:00
    ''' plus a new 2:00 give 1, 2, 3, while a new 3:00 replaces the old 3:00 step.
    ''' </summary>
    Private Sub ValidateNewParams(ByVal NewParams As ProfileParameters)
        Dim TempEFTNum As Single
        Dim NewStp As Boolean
        Dim myCI As New CultureInfo("en-us")

        ' All three values are required; a partly filled row is left alone until it is completed.
        If (NewParams.EFT <> "") And (NewParams.SP <> "") And (NewParams.Action <> "") Then
            NewStp = True
            TempEFTNum = HrMnToDecEFT(NewParams.EFT)
            ' The string is rebuilt from scratch while ocParams is iterated; CreateTable clears
            ' ocParams only after the loop has finished.
            msProfileString = ""
            For Each Listrow As ProfileParameters In ocParams
                If Listrow.EFT <> "" And Listrow.SP <> "" And Listrow.Action <> "" Then
                    Dim EFTNumStr As String
                    Dim EFTNum As Single = HrMnToDecEFT(Listrow.EFT)
                    EFTNumStr = EFTNum.ToString(myCI)
                    ' Insertion assumes ocParams is already in EFT order, which every rebuild
                    ' through this method preserves.
                    If TempEFTNum <= EFTNum And NewStp Then  ' New step needs To be added
                        NewStp = False
                        msProfileString &= TempEFTNum.ToString(myCI) & "|"     ' save as numeric string
                        msProfileString &= NewParams.SP & "|"
                        msProfileString &= NewParams.Action & ";"
                    End If
                    ' Times are compared as Singles after HrMnToDecEFT, so a row "1:30" and a new
                    ' value of 1.5 count as the same time.
                    If EFTNum <> TempEFTNum Then       'ignore any replacement step (same EFT)
                        msProfileString &= EFTNumStr & "|"              ' Save previous step
                        msProfileString &= Listrow.SP & "|"
                        msProfileString &= Listrow.Action & ";"
                    End If
                End If
            Next
            ' If no existing step is at or after the new time, the new step goes last; with an
            ' empty table it becomes the only step.
            If NewStp Then                          ' New step is at the end of the existing data
                msProfileString &= TempEFTNum.ToString(myCI) & "|"     ' save as numeric string
                msProfileString &= NewParams.SP & "|"
                msProfileString &= NewParams.Action & ";"
            End If

            ' Only loop indices 0 to 31 are written. The table is still rebuilt from
            ' msProfileString either way.
            If miLpNum >= 0 And miLpNum < 32 Then
                SetProfileString(msProfileString)
            End If
            ' finally update grid to reorder rows
            CreateTable()
            ' DrawStaticGraph recalculates both axes from the rebuilt rows before drawing.
            DrawStaticGraph()
        End If
    End Sub

    ''' <summary>
    ''' Called for every ending cell edit; the row's item is the bound ProfileParameters, validated
    ''' exactly like a new step.
    ''' </summary>
    Private Sub ValidateRow(ByVal Row As DataGridRow)
        Dim Item As ProfileParameters
        Item = Row.Item
        ValidateNewParams(Item)    ' Do exactly the same function for a changed row.

    End Sub

    ''' <summary>
    ''' Mouse handler for a row-selection click. It finds the clicked row via the visual tree. For a
    ''' complete row it records the index and EFT text and switches the grid to FullRow, which makes
    ''' dgvPro_SelectedCellsChanged ask to delete that row. Clicks on the blank row or outside the
    ''' items, or made while editing is blocked, leave cell mode in place.
    ''' </summary>
    Private Sub SelectRow(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim targetItem As DependencyObject
        Dim targetCell As DataGridCell
        Dim targetRow As DataGridRow = Nothing

        targetItem = e.OriginalSource     ' Get pointer to parent of textblock

        ' Walk up the visual tree until we find a cell
        While (targetItem IsNot Nothing) And _
              Not TypeOf (targetItem) Is DataGridCell And _
        Not TypeOf (targetItem) Is DataGridColumnHeader
            targetItem = VisualTreeHelper.GetParent(targetItem)
        End While

        targetCell = CType(sender, DataGridCell)      ' get and set it as seen by rest of code

        If (TypeOf targetItem Is DataGridCell) Then
            ' Walk up to the container to get the row
            targetCell = CType(targetItem, DataGridCell)
            While (targetItem IsNot Nothing) And Not TypeOf (targetItem) Is DataGridRow
                targetItem = VisualTreeHelper.GetParent(targetItem)
            End While
            targetRow = CType(targetItem, DataGridRow)
        End If
        Dim targetRowIndex As Integer = ItemsControl.ItemsControlFromItemContainer(targetRow).ItemContainerGenerator.IndexFromContainer(targetRow)

        DelFlag = False
        ' An index of -1 means the container was not found among the grid's rows.
        If (targetRowIndex < 0) Or (targetRowIndex >= ocParams.Count) Then
            miSelRow = -1 ' spread for all empty rows
            sender.IsSelected = False
            DelFlag = False
            Exit Sub
        End If
        ' The blank entry row has no EFT and cannot be deleted.
        If ocParams.Item(targetRowIndex).EFT = "" Then
            miSelRow = -1               ' spread for all empty rows
            sender.IsSelected = False
            DelFlag = False
            Exit Sub
        End If
        If miLpNum < 0 Then     ' No loop selected
            Dim EntryMsg As New WinPopupMsg()
            EntryMsg.Header = locCas.GetString("R320")
            EntryMsg.Message = locCas.GetString("sSelLp")
            EntryMsg.OKButton = True

            Dim LeftTop As Windows.Point = sender.PointToScreen(New Windows.Point(0, 10))
            EntryMsg.Left = LeftTop.X
            EntryMsg.Top = LeftTop.Y
            EntryMsg.ShowDialog()
            sender.IsSelected = False
            Exit Sub
        End If
        If btnOn.IsChecked Then     ' Profile control on
            Dim EntryMsg As New WinPopupMsg()
            EntryMsg.Header = locCas.GetString("R320")
            EntryMsg.Message = locCas.GetString("sProOn")
            EntryMsg.OKButton = True
            Dim LeftTop As Windows.Point = sender.PointToScreen(New Windows.Point(0, 10))
            EntryMsg.Left = LeftTop.X
            EntryMsg.Top = LeftTop.Y
            EntryMsg.ShowDialog()
            sender.IsSelected = False
            Exit Sub
        End If

        ' miSelRow and msSelEFT are set before the switch to FullRow, because the delete handler
        ' reads msSelEFT once the row is selected in that mode.
        miSelRow = targetRowIndex
        msSelEFT = ocParams.Item(targetRowIndex).EFT
        dgvPro.SelectionUnit = DataGridSelectionUnit.FullRow
    End Sub

    ''' <summary>
    ''' Sets up data and drawing state only. Loops are first read once Tmr_Tick sees the
    ''' configuration request completed.
    ''' </summary>
    Public Sub New(ByVal Unit As clsBF315Unit)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        miLpNum = 0         ' set a loop in case called before a loop is explicitly selected
        mo315Unit = Unit
        ocParams = New Collections.ObjectModel.ObservableCollection(Of ProfileParameters)
        ' The grid binds to this view of ocParams, so refilling ocParams updates the grid.
        lcvParams = New ListCollectionView(ocParams)
        ' Resources are looked up in the assembly that contains MainWindow.
        locCas = New System.Resources.ResourceManager("R320.CascRes", GetType(MainWindow).Assembly)

        ' create a dispatch timer for animation control
        TmrCallback = New System.EventHandler(AddressOf Tmr_Tick)
        ' The timer fires every 0.1 s on this control's dispatcher, so Tmr_Tick runs on the UI
        ' thread. It is stopped here and started in the Loaded handler.
        Tmr1 = New System.Windows.Threading.DispatcherTimer(TimeSpan.FromSeconds(0.1), System.Windows.Threading.DispatcherPriority.Normal, TmrCallback, Me.Dispatcher)
        Tmr1.Stop()
        'Now create drawing objects for axes components and add them to the drawingvisual:

        DVStatic = New DrawingVisual
        ' Both visuals are registered as visual and logical children. VisualChildrenCount and
        ' GetVisualChild below must also report them, or WPF never renders them.
        MyBase.AddVisualChild(DVStatic)
        MyBase.AddLogicalChild(DVStatic)

        ' Added after DVStatic, so it sits at the higher child index and renders above it.
        DVTraces = New DrawingVisual
        MyBase.AddVisualChild(DVTraces)
        MyBase.AddLogicalChild(DVTraces)

    End Sub

    ''' <summary>
    ''' The base children plus DVStatic and DVTraces.
    ''' </summary>
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            'Return the number of visuals that are children to this visual object
            Return MyBase.VisualChildrenCount + 2
        End Get
    End Property

    ''' <summary>
    ''' Indices below the base count go to the base class; the base count maps to DVStatic and the
    ''' base count plus one to DVTraces. For example, with one base child, index 0 is that child, 1
    ''' is DVStatic, 2 is DVTraces and 3 throws.
    ''' </summary>
    Protected Overrides Function GetVisualChild(ByVal Index As Integer) As Visual
        'Check that the parameter is correct
        If Index > MyBase.VisualChildrenCount + 1 Then
            Throw New ArgumentException("index")
        End If
        'Determine which object is being requested
        If Index = MyBase.VisualChildrenCount Then
            Return DVStatic
        ElseIf Index = MyBase.VisualChildrenCount + 1 Then
            Return DVTraces
        Else
            Return MyBase.GetVisualChild(Index)
        End If

    End Function

    ''' <summary>
    ''' Localizes labels, turns the profile button off and resets menu paging. It also asks the unit
    ''' for its loop configuration unless a request is already pending; the timer then polls until
    ''' RequestLoopCfg reads False again.
    ''' </summary>
    Private Sub UCProfile_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Localizetext()
        btnOn.IsChecked = False
        LastMenuLp = 0
        If mo315Unit.RequestLoopCfg = False Then
            mo315Unit.RequestLoopCfg = True
        Else
            ' Actions requested in on a timer tick after loop params have been received
        End If
        Tmr1.Start()

    End Sub

    ''' <summary>
    ''' The EFT column header joins a label resource and a format resource.
    ''' </summary>
    Private Sub Localizetext()

        lblSteps.Text = locCas.GetString("sTo")
        dgvPro.Columns(0).Header = locCas.GetString("sEFT") & locCas.GetString("sEFTFormat")
        dgvPro.Columns(1).Header = locCas.GetString("sSP")
        dgvPro.Columns(2).Header = locCas.GetString("sAction")

        mnuStep.Header = locCas.GetString("sStep")
        mnuRamp.Header = locCas.GetString("sRamp")

    End Sub


    ''' <summary>
    ''' Runs every 0.1 s until the loop configuration request is no longer pending, then does
    ''' one-time setup: it builds the loop menu, an empty table and graph, and chooses a starting
    ''' loop. The first pass picks the first menu entry whose loop, or for grouped entries a
    ''' matching loop, has its profile enabled. Failing that, a second pass picks the first entry
    ''' with a non-empty profile string.
    ''' </summary>
    Private Sub Tmr_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If mo315Unit.RequestLoopCfg = False Then  ' parameters have now been returned
            ' Stopping first keeps the setup from repeating on later ticks.
            Tmr1.Stop()

            ' Initialise the pop-up loops menu
            PopulateLoopMenu(0)

            ' PopulateLoopMenu has just set miLpNum to -1, so CreateTable produces only the blank
            ' row here.
            CreateTable()        ' required for datagrid
            DrawStaticGraph()               ' Static screen data
            ' see if there is a Loop with a profile to display
            For Each LoopMenuItem As System.Windows.Controls.MenuItem In mnuLoop.Items
                ' A single loop's Tag is its index plus one, so Tag - 1 between 0 and 31 names a
                ' loop directly. Grouped entries have Tag - 1 compared with the unit's cascade
                ' constants.
                If (LoopMenuItem.Tag - 1 >= 0) And (LoopMenuItem.Tag - 1 < 32) Then     ' Test for loops
                    If (mo315Unit.Loops(LoopMenuItem.Tag - 1).ProfileEnabled = True) Then
                        Dim e1 As New RoutedEventArgs
                        ' LoopMenu_Click does the loading exactly as if the user had chosen the
                        ' entry; the search stops at the first hit.
                        LoopMenu_Click(LoopMenuItem, e1) ' Try this loop
                        Exit Sub            ' Terminate search
                    End If
                ElseIf LoopMenuItem.Tag - 1 = clsBF315Unit.DOCasc Then   '  Test for DO's   (128 = DO IO index
                    ' DO, Redox and CO2 loops are looked for only among loops 2 to 5, while pH
                    ' loops are searched across all 32.
                    For ii = 2 To 5                    ' Step through as 2 - 5 available loops
                        Dim TestLp As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                        If (TestLp = clsBF315Loop.LpType.LT_DGDO Or _
                            TestLp = clsBF315Loop.LpType.LT_DO Or _
                            TestLp = clsBF315Loop.LpType.LT_SSDO) Then ' We have at least one DO
                            If mo315Unit.Loops(ii).ProfileEnabled = True Then
                                Dim e2 As New RoutedEventArgs
                                LoopMenu_Click(LoopMenuItem, e2) ' Try this loop
                                Exit Sub            ' Terminate search
                            End If
                        End If
                    Next

                ElseIf LoopMenuItem.Tag - 1 = clsBF315Unit.PHCasc Then   '  Test for pH's   (129 = pH loop IO index
                    For ii = 0 To 31
                        Dim TestLp As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                        If (TestLp = clsBF315Loop.LpType.LT_DGPH Or _
                            TestLp = clsBF315Loop.LpType.LT_PH Or _
                            TestLp = clsBF315Loop.LpType.LT_SSPH) Then ' We have at least one pH
                            If mo315Unit.Loops(ii).ProfileEnabled = True Then
                                Dim e2 As New RoutedEventArgs
                                LoopMenu_Click(LoopMenuItem, e2) ' Try this loop
                                Exit Sub            ' Terminate search
                            End If
                        End If
                    Next

                ElseIf LoopMenuItem.Tag - 1 = clsBF315Unit.RDCasc Then   '  Test for Redox's   (130 = Redox loop IO index
                    For ii = 2 To 5                    ' Step through as 2 - 5 available loops
                        Dim TestLp As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                        If (TestLp = clsBF315Loop.LpType.LT_DGRX Or _
                            TestLp = clsBF315Loop.LpType.LT_REDOX) Then ' We have at least one Redox
                            If mo315Unit.Loops(ii).ProfileEnabled = True Then
                                Dim e2 As New RoutedEventArgs
                                LoopMenu_Click(LoopMenuItem, e2) ' Try this loop
                                Exit Sub            ' Terminate search
                            End If
                        End If
                    Next
                ElseIf LoopMenuItem.Tag - 1 = clsBF315Unit.C2Casc Then   '  Test for CO2's   (131 = CO2 loop IO index
                    For ii = 2 To 5                    ' Step through as 2 - 5 available loops
                        Dim TestLp As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                        If TestLp = clsBF315Loop.LpType.LT_DGC2 Then ' We have at least one CO2
                            If mo315Unit.Loops(ii).ProfileEnabled = True Then
                                Dim e2 As New RoutedEventArgs
                                LoopMenu_Click(LoopMenuItem, e2) ' Try this loop
                                Exit Sub            ' Terminate search
                            End If
                        End If
                    Next
                End If
            Next
            ' No profiles found - just choose the first one with parameters set.
            For Each LoopMenuItem As System.Windows.Controls.MenuItem In mnuLoop.Items
                ' In this fallback pass a directly listed loop only needs a non-empty profile;
                ' grouped kinds also need an active loop.
                If (LoopMenuItem.Tag - 1 >= 0) And (LoopMenuItem.Tag - 1 < 32) Then     ' Test for loops
                    If mo315Unit.Loops(LoopMenuItem.Tag - 1).SetpointProfile <> "" Then
                        Dim e1 As New RoutedEventArgs
                        LoopMenu_Click(LoopMenuItem, e1) ' Try this loop
                        Exit Sub            ' Terminate search
                    End If
                ElseIf LoopMenuItem.Tag - 1 = clsBF315Unit.DOCasc Then   '  Test for DO's   (128 = DO IO index
                    For ii = 2 To 5                    ' Step through as 2 - 5 available loops
                        Dim TestLp As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                        If (TestLp = clsBF315Loop.LpType.LT_DGDO Or _
                            TestLp = clsBF315Loop.LpType.LT_DO Or _
                            TestLp = clsBF315Loop.LpType.LT_SSDO) And _
                            mo315Unit.Loops(ii).SetpointProfile <> "" Then   ' We have at least one DO with parameters set
                            ' An inactive loop of the right kind with a profile does not qualify.
                            If mo315Unit.Loops(ii).Active Then
                                Dim e2 As New RoutedEventArgs
                                LoopMenu_Click(LoopMenuItem, e2) ' Try this loop
                                Exit Sub            ' Terminate search
                            End If
                        End If
                    Next

                ElseIf LoopMenuItem.Tag - 1 = clsBF315Unit.PHCasc Then   '  Test for pH's   (129 = pH loop IO index
                    For ii = 0 To 31
                        Dim TestLp As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                        If (TestLp = clsBF315Loop.LpType.LT_DGPH Or _
                            TestLp = clsBF315Loop.LpType.LT_PH Or _
                            TestLp = clsBF315Loop.LpType.LT_SSPH) And _
                            mo315Unit.Loops(ii).SetpointProfile <> "" Then    ' We have at least one pH with parameters set
                            If mo315Unit.Loops(ii).Active Then
                                Dim e2 As New RoutedEventArgs
                                LoopMenu_Click(LoopMenuItem, e2) ' Try this loop
                                Exit Sub            ' Terminate search
                            End If
                        End If
                    Next

                ElseIf LoopMenuItem.Tag - 1 = clsBF315Unit.RDCasc Then   '  Test for Redox         (130 = Redox loop IO index
                    For ii = 2 To 5                    ' Step through as 2 - 5 available loops
                        Dim TestLp As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                        If ((TestLp = clsBF315Loop.LpType.LT_DGRX Or _
                            TestLp = clsBF315Loop.LpType.LT_REDOX) And _
                            mo315Unit.Loops(ii).SetpointProfile <> "") Then   ' We have at least one Redox with parameters set
                            If mo315Unit.Loops(ii).Active Then
                                Dim e2 As New RoutedEventArgs
                                LoopMenu_Click(LoopMenuItem, e2) ' Try this loop
                                Exit Sub            ' Terminate search
                            End If
                        End If
                    Next
                ElseIf LoopMenuItem.Tag - 1 = clsBF315Unit.C2Casc Then   '  Test for CO2's   (131 = CO2 loop IO index
                    For ii = 2 To 5                    ' Step through as 2 - 5 available loops
                        Dim TestLp As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                        If (TestLp = clsBF315Loop.LpType.LT_DGC2 And
                            mo315Unit.Loops(ii).SetpointProfile <> "") And  ' We have at least one CO2 with parameters set
                            mo315Unit.Loops(ii).Active Then
                            Dim e2 As New RoutedEventArgs
                            LoopMenu_Click(LoopMenuItem, e2) ' Try this loop
                            Exit Sub            ' Terminate search
                        End If
                    Next
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds mnuLoop from loop StartLp upward, listing only active loops. Each pH, DO, Redox and
    ''' CO2 kind collapses into one named entry, and other loops get their alias name and Tag =
    ''' index + 1. After 16 entries it stops and stores the next loop index in LastMenuLp. The first
    ''' page then gets a More entry and later pages a Back entry.
    ''' </summary>
    Private Sub PopulateLoopMenu(ByVal StartLp As Integer)

        ' For example, if the 16th entry came from loop 31, LastMenuLp is 32; More then calls this
        ' with 32, which restarts at the first page.
        If StartLp > 31 Then StartLp = 0 ' Reset to full loop list in case of a startup issue
        ' Only a first-page rebuild resets paging, so a later page keeps the earlier LastMenuLp
        ' unless it fills 16 entries itself.
        If StartLp = 0 Then LastMenuLp = 0

        mnuLoop.Items.Clear()

        Dim iLpCount As Integer = 0

        For ii = StartLp To 31      ' Loop through loops
            Dim LpType As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
            Dim NewMenuItem As New System.Windows.Controls.MenuItem
            If mo315Unit.Loops(ii).Active Then

                ' Add loop to the menu
                If (LpType = clsBF315Loop.LpType.LT_DGPH Or _
                    LpType = clsBF315Loop.LpType.LT_PH Or _
                    LpType = clsBF315Loop.LpType.LT_SSPH) Then      ' coalesce pH loops
                    ' Each grouped tag minus one must equal the matching clsBF315Unit cascade
                    ' constant for LoopMenu_Click and Tmr_Tick to resolve the entry.
                    NewMenuItem.Tag = 130          ' loop ID for pH from miLoopEntry procedure
                    NewMenuItem.Header = "pH"         ' menu item displays LpName
                    NewMenuItem.Style = Me.FindResource("TelroliaMenuItemStyle")
                    NewMenuItem.Height = 40
                ElseIf (LpType = clsBF315Loop.LpType.LT_DGDO Or _
                      LpType = clsBF315Loop.LpType.LT_DO Or _
                      LpType = clsBF315Loop.LpType.LT_SSDO) Then    ' coalesce DO loops
                    NewMenuItem.Tag = 129          ' loop ID for DO from miLoopEntry procedure
                    NewMenuItem.Header = "DO"         ' menu item displays LpName
                    NewMenuItem.Style = Me.FindResource("TelroliaMenuItemStyle")
                    NewMenuItem.Height = 40
                ElseIf (LpType = clsBF315Loop.LpType.LT_DGRX Or _
                      LpType = clsBF315Loop.LpType.LT_REDOX) Then    ' coalesce REDOX loops
                    NewMenuItem.Tag = 131          ' loop ID for Redox from miLoopEntry procedure
                    NewMenuItem.Header = "Redox"         ' menu item displays LpName
                    NewMenuItem.Style = Me.FindResource("TelroliaMenuItemStyle")
                    NewMenuItem.Height = 40
                ElseIf LpType = clsBF315Loop.LpType.LT_DGC2 Then
                    NewMenuItem.Tag = 132         ' loop ID for CO2 from miLoopEntry procedure
                    NewMenuItem.Header = "CO2"
                    NewMenuItem.Style = Me.FindResource("TelroliaMenuItemStyle")
                    NewMenuItem.Height = 40
                Else
                    NewMenuItem.Tag = ii + 1            ' loop ID
                    NewMenuItem.Header = mo315Unit.Loops(ii).AliasName  ' menu item displays LpName
                    NewMenuItem.Style = Me.FindResource("TelroliaMenuItemStyle")
                    NewMenuItem.Height = 40
                End If
                ' check that this item has not already been added (ie coalesced)
                Dim bAlreadyAdded As Boolean = False
                ' Tags are compared because grouped loops share one tag. The first loop of a kind
                ' adds the entry; later ones are skipped and do not count toward the 16.
                For Each ExistingItem As System.Windows.Controls.MenuItem In mnuLoop.Items
                    If ExistingItem.Tag = NewMenuItem.Tag Then  ' already added
                        bAlreadyAdded = True
                        Exit For            ' terminate search
                    End If
                Next
                If bAlreadyAdded = False Then
                    iLpCount += 1
                    mnuLoop.Items.Add(NewMenuItem)
                    AddHandler NewMenuItem.Click, AddressOf LoopMenu_Click
                    ' set up for more loops if there are any remaining
                    If iLpCount >= 16 Then
                        LastMenuLp = ii + 1
                        Exit For    ' Only add 16 more items unless 0 - then add 17
                    End If
                End If
            End If

        Next

        ' Add a "More" button to display following loops if required
        If (StartLp = 0) And (LastMenuLp <> 0) Then
            ' More and Back are named items that are re-added on each rebuild. Removing the
            ' handler before adding it keeps exactly one Click handler however often the menu is
            ' rebuilt. Tag -6 gives miLpNum -7 and Tag -11 gives -12, which LoopMenu_Click
            ' separates at -9.
            Dim MoreMenu As System.Windows.Controls.MenuItem = Me.FindName("mnuMore")
            mnuLoop.Items.Add(MoreMenu)
            MoreMenu.Header = locCas.GetString("sMore")
            MoreMenu.Tag = -6   ' More = 5 + 1
            RemoveHandler MoreMenu.Click, AddressOf LoopMenu_Click
            AddHandler MoreMenu.Click, AddressOf LoopMenu_Click
        ElseIf StartLp <> 0 Then
            Dim BackMenu As System.Windows.Controls.MenuItem = Me.FindName("mnuBack")
            mnuLoop.Items.Add(BackMenu)
            BackMenu.Header = locCas.GetString("sBack")
            BackMenu.Tag = -11  ' Back = -10 - 1
            RemoveHandler BackMenu.Click, AddressOf LoopMenu_Click
            AddHandler BackMenu.Click, AddressOf LoopMenu_Click
        End If
        ' Clears the selection, so no loop is edited until an entry is clicked.
        miLpNum = -1
    End Sub

    ''' <summary>
    ''' Handles every loop menu entry, including More and Back. The tag minus one is a paging code,
    ''' a grouped alias resolved to the first matching loop, or a direct loop index. A loop with an
    ''' enabled cascade input is refused. Otherwise its profile string and enabled state are loaded,
    ''' and the table and graph are rebuilt.
    ''' </summary>
    Private Sub LoopMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' get the tag of the menu item that was selected
        miLpNum = sender.Tag - 1
        ' Values below -1 come from More (-7) and Back (-12). The menu is closed and reopened so
        ' the new items show.
        If miLpNum < -1 Then     'IO locations (-10 = LP-10 represents IO points - currently analogue and digital outputs)
            If miLpNum < -9 Then      ' page back
                mnuLoop.IsOpen = False
                PopulateLoopMenu(0)
                mnuLoop.IsOpen = True
            Else
                mnuLoop.IsOpen = False
                PopulateLoopMenu(LastMenuLp)
                mnuLoop.IsOpen = True
            End If
            Exit Sub
        ElseIf miLpNum = clsBF315Unit.DOCasc Then   ' alias for DO loop  - look for first DO
            For ii = 2 To 5
                Dim LpType As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                If LpType = clsBF315Loop.LpType.LT_DGDO Or _
                    LpType = clsBF315Loop.LpType.LT_DO Or _
                    LpType = clsBF315Loop.LpType.LT_SSDO Then
                    miLpNum = ii
                    txtLoop.Text = "DO"
                    Exit For
                End If
            Next
        ElseIf miLpNum = clsBF315Unit.PHCasc Then      ' alias for pH loop (start digital pH loop first)
            For ii = 0 To 31
                Dim LpType As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                If LpType = clsBF315Loop.LpType.LT_DGPH Or _
                   LpType = clsBF315Loop.LpType.LT_PH Or _
                   LpType = clsBF315Loop.LpType.LT_SSPH Then
                    miLpNum = ii
                    txtLoop.Text = "pH"
                    Exit For
                End If
            Next
        ElseIf miLpNum = clsBF315Unit.RDCasc Then      ' alias for REDOX loop
            For ii = 2 To 5
                Dim LpType As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                If LpType = clsBF315Loop.LpType.LT_DGRX Or _
                   LpType = clsBF315Loop.LpType.LT_REDOX Then
                    miLpNum = ii
                    txtLoop.Text = "Redox"
                    Exit For
                End If
            Next
        ElseIf miLpNum = clsBF315Unit.C2Casc Then      ' alias for CO2 loop
            For ii = 2 To 5
                Dim LpType As clsBF315Loop.LpType = mo315Unit.Loops(ii).LoopType
                If LpType = clsBF315Loop.LpType.LT_DGC2 Then
                    miLpNum = ii
                    txtLoop.Text = "CO2"
                    Exit For
                End If
            Next
        Else
            txtLoop.Text = mo315Unit.Loops(miLpNum).AliasName
        End If

        ' Check whether the loop has a cascaded input
        If mo315Unit.Loops(miLpNum).CascadeFrom >= 0 And mo315Unit.Loops(miLpNum).CascadeEnable Then
            Dim EntryMsg As New WinPopupMsg(locCas.GetString("sCascUsed"), WinPopupMsg.MessageType.OK)
            EntryMsg.ShowDialog()      ' popup the message
            ' Clearing the selection and profile text keeps the handlers' no-loop guard in force.
            miLpNum = -1    ' Clear loop selection
            txtLoop.Text = ""
            msProfileString = ""
            btnOn.IsChecked = False
            imgbtn.Source = imgOff.Source
            Exit Sub
        End If

        ' The profile and its on/off state are read from the loop each time it is selected.
        msProfileString = mo315Unit.Loops(miLpNum).SetpointProfile

        btnOn.IsChecked = mo315Unit.Loops(miLpNum).ProfileEnabled
        If (btnOn.IsChecked) Then
            imgbtn.Source = imgOn.Source
        Else
            imgbtn.Source = imgOff.Source
        End If


        btnLoop.IsChecked = False
        CreateTable()
        DrawStaticGraph()
    End Sub

    ''' <summary>
    ''' Shows the alias name of the selected loop, or a blank when none is selected.
    ''' </summary>
    Private Sub SetLooptext()
        If miLpNum >= 0 Then
            txtLoop.Text = mo315Unit.Loops(miLpNum).AliasName
        Else
            txtLoop.Text = ""
        End If
    End Sub
    ''' <summary>
    ''' Recomputes both axis ranges from the grid and rebuilds the panel so layout sizes are
    ''' current. It then redraws gridlines, axes and the profile preview into DVStatic. RenderOpen
    ''' replaces the visual's previous drawing, so each call draws a complete new picture; any
    ''' exception ends the redraw without a message.
    ''' </summary>
    Private Sub DrawStaticGraph()

        Try
            If Me.Visibility <> Windows.Visibility.Visible Then
                Return                          ' Activate to avoid null reference exception
            End If
            ' Scales are set first because all four drawing routines read mfGraphMax, mfGraphMin,
            ' mfStartEFT and mfEndEFT.
            SetVerticalScale()
            SetTimeScale()

            pnlTrend.BeginInit()
            rectTAxis.Height = 24
            VAxisW = 40
            VAxisFont = 12
            Dim TotalAWidth As Single = pnlTrend.ActualWidth
            ' pnlGraph is added back first, and the new axis rectangle is then inserted ahead of
            ' it at index 0.
            pnlTrend.Children.Clear()       ' Detach existing objects, Rebuild with graph first then print statics
            pnlTrend.Children.Add(pnlGraph)
            ' Graph width is the panel width minus the axis strip; its height leaves room for the
            ' time axis and header.
            rectGraph.Width = TotalAWidth - VAxisW
            rectGraph.Height = pnlTrend.ActualHeight - rectTAxis.ActualHeight - rectHeader.ActualHeight
            rectAxis = New Shapes.Rectangle
            rectAxis.Width = VAxisW
            rectAxis.Fill = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
            pnlTrend.Children.Insert(0, rectAxis)
            pnlTrend.EndInit()
            ' Forcing layout here makes ActualWidth, ActualHeight and PointToScreen reflect the
            ' new sizes before they are used for drawing.
            pnlTrend.InvalidateArrange()
            pnlTrend.UpdateLayout()

            Dim dc As DrawingContext = DVStatic.RenderOpen

            DrawGridLines(dc)
            DrawVerticalAxis(dc)
            DrawTimeAxis(dc)
            DrawPreview(dc)

            ' Closing the context commits the drawing to DVStatic.
            dc.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Draws a dashed grid over rectGraph: six horizontal lines splitting its height into five
    ''' bands and five vertical lines splitting its width into four. Points are built in screen
    ''' coordinates and converted with PointFromScreen, because DVStatic draws in this control's
    ''' coordinates. For example, a 200-high graph gets a line every 40.
    ''' </summary>
    Private Sub DrawGridLines(ByVal dc As DrawingContext)

        Dim gridpen As New Pen(Brushes.LightGray, 1)
        gridpen.DashStyle = DashStyles.Dash
        Dim StartP, EndP As Windows.Point
        ' Determine point of base of Vertical Axis according to min and max values
        Dim graphorig As Windows.Point = rectGraph.PointToScreen(New Windows.Point(0, 0))
        Dim graphbot As Windows.Point = rectGraph.PointToScreen(New Windows.Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
        Dim fVGStep As Single = (graphbot.Y - graphorig.Y) / 5.0
        Dim fHGStep As Single = (graphbot.X - graphorig.X) / 4.0
        Dim xoff As Single = 0.5    ' align lines
        Dim MyGuides As New GuidelineSet
        ' Half-unit guidelines snap the 1-unit lines to pixel boundaries, so they draw sharp
        ' rather than spread over two pixels.
        MyGuides.GuidelinesX.Add(xoff)
        MyGuides.GuidelinesY.Add(xoff)
        dc.PushGuidelineSet(MyGuides)

        For ii = 0 To 5
            StartP.X = graphorig.X
            StartP.Y = graphorig.Y + fVGStep * ii
            EndP.X = graphbot.X
            EndP.Y = StartP.Y
            StartP = PointFromScreen(StartP)
            EndP = PointFromScreen(EndP)
            dc.DrawLine(gridpen, StartP, EndP)
        Next
        For ii = 0 To 4
            StartP.Y = graphorig.Y
            StartP.X = graphorig.X + fHGStep * ii
            EndP.Y = graphbot.Y
            EndP.X = StartP.X
            StartP = PointFromScreen(StartP)
            EndP = PointFromScreen(EndP)
            dc.DrawLine(gridpen, StartP, EndP)
        Next
        ' Removes the guideline set pushed above, so later drawing is unaffected.
        dc.Pop()            ' Reinstate original guidelines
    End Sub

    ''' <summary>
    ''' Draws the axis line just inside the right edge of rectAxis and six ticks level with the
    ''' horizontal gridlines. It labels them from mfGraphMax down to mfGraphMin and writes the loop
    ''' name and units above the graph.
    ''' </summary>
    Private Sub DrawVerticalAxis(ByVal dc As DrawingContext)
        Dim txtpen As New Pen(Brushes.Blue, 1)
        Dim StartP, EndP, tP As Windows.Point
        ' Determine points of base of Vertical Axis according to min and max values
        Dim graphorig As Windows.Point = rectGraph.PointToScreen(New Windows.Point(0, 0))
        Dim graphbot As Windows.Point = rectGraph.PointToScreen(New Windows.Point(0, rectGraph.ActualHeight))
        Dim axisorig As Windows.Point = rectAxis.PointToScreen(New Windows.Point(0, 0))
        Dim axisleft As Single = axisorig.X
        ' pick up vertical screen scale from the global rectangle extents
        Dim vscale As Single = (graphbot.Y - graphorig.Y) / 5.0
        StartP.X = axisleft + VAxisW - 5         ' Draw vertical axis just inside the right edge
        EndP.X = axisleft + VAxisW - 5
        StartP.Y = graphorig.Y              ' Y (X1) used for vertical limit timearrow
        EndP.Y = graphbot.Y
        Dim xoff As Single = 0.5    ' align lines
        Dim MyGuides As New GuidelineSet
        MyGuides.GuidelinesX.Add(xoff)
        MyGuides.GuidelinesY.Add(xoff)
        dc.PushGuidelineSet(MyGuides)

        StartP = PointFromScreen(StartP)
        EndP = PointFromScreen(EndP)
        dc.DrawLine(txtpen, StartP, EndP)       ' Draw vertical line (timeline)
        ' Draw intermediate values on the Vertical Axis.
        For ii = 0 To 5
            StartP.X = axisleft + VAxisW - 10
            EndP.X = axisleft + VAxisW - 5
            StartP.Y = graphorig.Y + ii * vscale
            EndP.Y = StartP.Y
            tP.X = axisorig.X + 2
            tP.Y = StartP.Y - 6
            StartP = PointFromScreen(StartP)
            EndP = PointFromScreen(EndP)
            dc.DrawLine(txtpen, StartP, EndP)
            ' Labels step down by a fifth of the range; for example, max 50 and min -10 give 50,
            ' 38, 26, 14, 2, -10.
            Dim TxtVal As Single = mfGraphMax - ii * (mfGraphMax - mfGraphMin) / 5
            Dim DecPlcs As Integer
            ' Outside loop indices 0 to 31, one decimal place is used.
            If (miLpNum >= 0 And miLpNum < 32) Then
                DecPlcs = mo315Unit.Loops(miLpNum).DecimalPlaces
            Else
                DecPlcs = 1
            End If
            Dim sTxT As String = TxtVal.ToString("F" & DecPlcs)
            Dim txt As New FormattedText(sTxT, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont,
                                         New SolidColorBrush(Colors.Blue))
            dc.DrawText(txt, PointFromScreen(tP))
        Next
        ' draw units and description above axis
        tP.Y = graphorig.Y - 34
        ' The name is drawn 34 units and the units 22 units above the top of the graph.
        Dim sTest As String
        If (miLpNum >= 0 And miLpNum < 32) Then
            sTest = mo315Unit.Loops(miLpNum).LpName
        Else
            sTest = ""
        End If
        Dim txt1 As New FormattedText(sTest, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont,
                                         New SolidColorBrush(Colors.Blue))
        dc.DrawText(txt1, PointFromScreen(tP))
        tP.Y = graphorig.Y - 22
        If (miLpNum >= 0 And miLpNum < 32) Then
            sTest = mo315Unit.Loops(miLpNum).Units
        Else
            sTest = ""
        End If
        txt1 = New FormattedText(sTest, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont,
                                         New SolidColorBrush(Colors.Blue))
        dc.DrawText(txt1, PointFromScreen(tP))

        dc.Pop()            ' Reinstate original guidelines
    End Sub

    ''' <summary>
    ''' Labels only the start, middle and end of the time range as H:MM text below the graph. For
    ''' example, a range of 0 to 4 hours gives "0:00", "2:00" and "4:00". The middle label sits two
    ''' quarter-widths in, which is halfway.
    ''' </summary>
    Private Sub DrawTimeAxis(ByVal dc As DrawingContext)
        Dim txt As FormattedText
        Dim StartP As Windows.Point
        Dim TAxOrig As Windows.Point = rectGraph.PointToScreen(New Windows.Point(0, rectGraph.ActualHeight))
        Dim TAxFar As Windows.Point = rectGraph.PointToScreen(New Windows.Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
        Dim hscalevar As Single = (TAxFar.X - TAxOrig.X) / 4.0
        Dim tfont As Single = 12.0

        Dim EFTStr As String = DecEFTToHrMn(mfStartEFT)
        txt = New FormattedText(EFTStr, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), tfont,
                                         New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        ' Each label is shifted left of its point: the start by 10 units and the end by 32, so the
        ' end label stays within the graph width.
        StartP.X = TAxOrig.X - 10       ' The Start
        StartP.Y = TAxOrig.Y + 5
        dc.DrawText(txt, PointFromScreen(StartP))
        EFTStr = DecEFTToHrMn(mfEndEFT)
        txt = New FormattedText(EFTStr, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), tfont,
                                         New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        StartP.X = TAxFar.X - 32           ' The End
        StartP.Y = TAxFar.Y + 5
        dc.DrawText(txt, PointFromScreen(StartP))
        EFTStr = DecEFTToHrMn((mfStartEFT + mfEndEFT) / 2)
        txt = New FormattedText(EFTStr, CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), tfont,
                                         New SolidColorBrush(Color.FromArgb(255, 61, 61, 63)))
        StartP.X = TAxOrig.X + 2 * hscalevar - 10          ' The Mid time
        StartP.Y = TAxOrig.Y + 5
        dc.DrawText(txt, PointFromScreen(StartP))
    End Sub

    ''' <summary>
    ''' Rounds up to the next value in the 1-2-5 series that starts at 0.1. For example, 37 gives
    ''' 50, 12 gives 20 and 0 gives 0.1. Anything above 5000 returns 10000.
    ''' </summary>
    Private Function PickMaxScale(ByVal num As Single) As Single
        Dim exp As Single = 0.1F
        While exp < 10000
            If num <= exp Then Return exp
            If num <= 2 * exp Then
                Return 2 * exp
            End If
            If num <= 5 * exp Then
                Return 5 * exp
            End If
            exp *= 10
        End While
        Return 10000
    End Function

    ''' <summary>
    ''' Negative values are scaled on their magnitude and returned negative, so -3 gives -5. Zero
    ''' and positive values give 0, so the axis always includes zero.
    ''' </summary>
    Private Function PickMinScale(ByVal num As Single) As Single
        ' PickMinScale
        If num < 0 Then
            Dim posnum As Single = -num
            posnum = PickMaxScale(posnum)
            Return -posnum
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Sets the vertical range to enclose every complete row's SP after rounding with PickMaxScale
    ''' and PickMinScale. Both bounds start at 0, so the range always contains zero. For example,
    ''' SPs 37 and 40 give 0 to 50, and adding -3 gives -5 to 50.
    ''' </summary>
    Private Sub SetVerticalScale()
        Dim CurVal As ProfileParameters, fSetPnt As Single, fGrphMax As Single = 0, fGrphMin As Single = 0

        ' More than two items means at least two filled rows besides the blank row; with fewer,
        ' the default 0 to 100 is used.
        If dgvPro.Items.Count > 2 Then
            For Each CurVal In dgvPro.Items
                If IsNumeric(CurVal.SP) And CurVal.EFT <> "" And CurVal.Action <> "" Then
                    fSetPnt = Convert.ToSingle(CurVal.SP, New CultureInfo("en-us"))
                Else
                    ' Incomplete rows, including the blank row, count as 0, which cannot widen the
                    ' range beyond 0.1.
                    fSetPnt = 0
                End If
                If PickMaxScale(fSetPnt) > fGrphMax Then
                    fGrphMax = PickMaxScale(fSetPnt)
                End If
                If PickMinScale(fSetPnt) < fGrphMin Then
                    fGrphMin = PickMinScale(fSetPnt)
                End If
            Next
            mfGraphMax = fGrphMax
            mfGraphMin = fGrphMin
        Else
            mfGraphMax = 100
            mfGraphMin = 0
        End If
    End Sub

    ''' <summary>
    ''' Uses the first row's EFT rounded down and the last complete row's EFT rounded up as the time
    ''' range. For example, 0:30 to 3:12 gives 0 to 4 hours. Equal ends are widened by one hour, and
    ''' a table with no complete row gives 0 to 2.
    ''' </summary>
    Private Sub SetTimeScale()
        Dim CurVal As ProfileParameters, fEFT, fEFTA As Single, fActStep As Integer
        fActStep = dgvPro.Items.Count
        ' CreateTable always adds the blank row, so Items has at least one entry; an incomplete
        ' last row is left out of the count.
        CurVal = dgvPro.Items(fActStep - 1)
        If CurVal.EFT = "" Or CurVal.SP = "" Or CurVal.Action = "" Then
            fActStep = fActStep - 1
        End If
        If fActStep > 0 Then
            CurVal = dgvPro.Items(0)
            fEFT = HrMnToDecEFT(CurVal.EFT)
            mfStartEFT = Math.Truncate(fEFT)
            CurVal = dgvPro.Items(fActStep - 1)
            fEFTA = HrMnToDecEFT(CurVal.EFT)
            mfEndEFT = Math.Ceiling(fEFTA)
            If mfStartEFT = mfEndEFT Then
                mfEndEFT = mfStartEFT + 1
            End If
        Else
            mfStartEFT = 0         ' defaults
            mfEndEFT = 2
        End If
    End Sub

    ''' <summary>
    ''' Plots the profile over rectGraph, mapping each complete row's EFT to X across the time range
    ''' and its SP to Y down from mfGraphMax. A step row is drawn flat at the previous SP, then
    ''' straight up or down at its own time; any other action is a straight ramp from the previous
    ''' point. The line is solid when the loop's profile is enabled and dashed when it is not.
    ''' </summary>
    Private Sub DrawPreview(ByVal dc As DrawingContext)
        Dim bckpen As New Pen(Brushes.Blue, 1), LastPnt, CurPnt, RampPnt As Windows.Point
        If miLpNum >= 0 Then    ' Solid line when the profile is enabled
            If mo315Unit.Loops(miLpNum).ProfileEnabled = True Then
                bckpen.DashStyle = DashStyles.Solid
            Else
                bckpen.DashStyle = DashStyles.Dash
            End If
        End If

        Dim graphorig As Windows.Point = rectGraph.PointToScreen(New Windows.Point(0, 0))
        Dim graphterm As Windows.Point = rectGraph.PointToScreen(New Windows.Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
        Dim CurVal As ProfileParameters
        ' Create store for start of first line and set it to graph origin.
        LastPnt.X = 0 - 1
        LastPnt.Y = 0
        ' Draw the profile line, Save the point so we can start the next line from it.
        Dim rowscount As Integer = dgvPro.Items.Count
        CurVal = dgvPro.Items(rowscount - 1)
        If CurVal.EFT = "" Or CurVal.SP = "" Or CurVal.Action = "" Then
            rowscount = rowscount - 1
        End If
        If rowscount > 0 Then
            Dim EFTa, SetPnt As Single
            For ii As Integer = 0 To rowscount - 1
                CurVal = dgvPro.Items(ii)
                If CurVal.EFT <> "" And CurVal.SP <> "" And CurVal.Action <> "" Then
                    EFTa = HrMnToDecEFT(CurVal.EFT)
                    SetPnt = Convert.ToSingle(CurVal.SP, New CultureInfo("en-us"))
                    ' For example, a 400-wide graph over 0 to 4 hours puts 1:00 at 100 right of
                    ' the origin. A 200-high graph over 0 to 50 puts SP 20 at 200 × 30 / 50 = 120
                    ' below the top.
                    CurPnt.X = ((rectGraph.ActualWidth * (EFTa - mfStartEFT) / (mfEndEFT - mfStartEFT)) + graphorig.X)
                    CurPnt.Y = ((rectGraph.ActualHeight * (mfGraphMax - SetPnt) / (mfGraphMax - mfGraphMin)) + graphorig.Y)
                    If LastPnt.X >= 0 Then    ' not at start of the line
                        ' Compared with the localized step word, which is the same text the action
                        ' menu writes.
                        If CurVal.Action = locCas.GetString("sStep") Then
                            RampPnt.X = CurPnt.X
                            RampPnt.Y = LastPnt.Y
                            dc.DrawLine(bckpen, PointFromScreen(LastPnt), PointFromScreen(RampPnt))
                            dc.DrawLine(bckpen, PointFromScreen(RampPnt), PointFromScreen(CurPnt))
                        Else        ' default to ramp (ramping is the other action type)
                            dc.DrawLine(bckpen, PointFromScreen(LastPnt), PointFromScreen(CurPnt))
                        End If
                    End If
                    LastPnt.X = CurPnt.X
                    LastPnt.Y = CurPnt.Y
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Each ending cell edit is passed to ValidateRow, which rewrites the profile once the row is
    ''' complete.
    ''' </summary>
    Private Sub dgvPro_CellEditEnding(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles dgvPro.CellEditEnding
        ValidateRow(e.Row)
    End Sub

    ''' <summary>
    ''' Switches profile control for the selected loop. For pH, DO, Redox and CO2 it switches every
    ''' loop of that kind, matching how the loop menu groups them. miLpNum must be a valid loop
    ''' index when this runs.
    ''' </summary>
    Private Sub SetProfileEnabled(ByVal Enabled As Boolean)
        ' Copy the data to related loops as per front screen
        Dim LpType As clsBF315Loop.LpType = mo315Unit.Loops(miLpNum).LoopType
        ' DO, Redox and CO2 copies cover loops 2 to 5 only, while pH covers all 32.
        If LpType = clsBF315Loop.LpType.LT_DO Or LpType = clsBF315Loop.LpType.LT_DGDO Or LpType = clsBF315Loop.LpType.LT_SSDO Then
            For ii = 2 To 5
                If mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DO Or mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DGDO Or mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_SSDO Then
                    mo315Unit.Loops(ii).ProfileEnabled = Enabled
                End If
            Next
        ElseIf LpType = clsBF315Loop.LpType.LT_DGPH Or LpType = clsBF315Loop.LpType.LT_PH Or LpType = clsBF315Loop.LpType.LT_SSPH Then
            For ii = 0 To 31
                If mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_PH Or mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DGPH Or mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_SSPH Then
                    mo315Unit.Loops(ii).ProfileEnabled = Enabled
                End If
            Next
        ElseIf LpType = clsBF315Loop.LpType.LT_DGRX Or LpType = clsBF315Loop.LpType.LT_REDOX Then
            For ii = 2 To 5
                If mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_REDOX Or _
                    mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DGRX Then
                    mo315Unit.Loops(ii).ProfileEnabled = Enabled
                End If
            Next
        ElseIf LpType = clsBF315Loop.LpType.LT_DGC2 Then
            ' (None currently fitted with solids - so they are included in the DGC2 type)
            For ii = 2 To 5
                If mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DGC2 Then
                    mo315Unit.Loops(ii).ProfileEnabled = Enabled
                End If
            Next
        Else
            mo315Unit.Loops(miLpNum).ProfileEnabled = Enabled
        End If
    End Sub

    ''' <summary>
    ''' Stores the profile string with the same grouping as SetProfileEnabled, so every loop of a
    ''' grouped kind carries the same profile.
    ''' </summary>
    Private Sub SetProfileString(ByVal PrStr As String)
        ' Copy the data to related loops as per front screen
        Dim LpType As clsBF315Loop.LpType = mo315Unit.Loops(miLpNum).LoopType
        If LpType = clsBF315Loop.LpType.LT_DO Or LpType = clsBF315Loop.LpType.LT_DGDO Or LpType = clsBF315Loop.LpType.LT_SSDO Then
            For ii = 2 To 5
                If mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DO Or mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DGDO Or mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_SSDO Then
                    mo315Unit.Loops(ii).SetpointProfile = PrStr
                End If
            Next
        ElseIf LpType = clsBF315Loop.LpType.LT_DGPH Or LpType = clsBF315Loop.LpType.LT_PH Or LpType = clsBF315Loop.LpType.LT_SSPH Then
            For ii = 0 To 31
                If mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_PH Or mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DGPH Or mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_SSPH Then
                    mo315Unit.Loops(ii).SetpointProfile = PrStr
                End If
            Next
        ElseIf LpType = clsBF315Loop.LpType.LT_DGRX Or LpType = clsBF315Loop.LpType.LT_REDOX Then
            For ii = 2 To 5
                If mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_REDOX Or _
                    mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DGRX Then
                    mo315Unit.Loops(ii).SetpointProfile = PrStr
                End If
            Next
        ElseIf LpType = clsBF315Loop.LpType.LT_DGC2 Then
            For ii = 2 To 5
                If mo315Unit.Loops(ii).LoopType = clsBF315Loop.LpType.LT_DGC2 Then
                    mo315Unit.Loops(ii).SetpointProfile = PrStr
                End If
            Next
        Else
            mo315Unit.Loops(miLpNum).SetpointProfile = PrStr
        End If
    End Sub

    ''' <summary>
    ''' Turning the button on with no loop selected is undone at once. Turning it off updates the
    ''' loops only when one is selected, and the image follows the state either way. The graph is
    ''' redrawn so the preview line switches between solid and dashed.
    ''' </summary>
    Private Sub btnOn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOn.Click

        If btnOn.IsChecked Then
            If miLpNum >= 0 Then
                SetProfileEnabled(True)
                imgbtn.Source = imgOn.Source
            Else
                btnOn.IsChecked = False
                imgbtn.Source = imgOff.Source
            End If
        Else
            If miLpNum >= 0 Then  ' special ops in spread mode
                SetProfileEnabled(False)
            End If
            imgbtn.Source = imgOff.Source
        End If

        DrawStaticGraph()
    End Sub

    ''' <summary>
    ''' Opens WinPreview for the selected loop near the control's top-left corner; a click does
    ''' nothing when no loop is selected.
    ''' </summary>
    Private Sub rectGraph_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles rectGraph.MouseDown
        If miLpNum >= 0 Then
            Dim PreviewWin As New WinPreview(mo315Unit, miLpNum, True)
            Dim MiddlePoint As Windows.Point = Me.PointToScreen(New Windows.Point(32, 10))
            PreviewWin.Left = MiddlePoint.X
            PreviewWin.Top = MiddlePoint.Y
            PreviewWin.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Acts only while no deletion is in progress. In FullRow mode, set by SelectRow, it asks for
    ''' confirmation and on OK rebuilds the profile without rows whose EFT text equals msSelEFT,
    ''' then saves and refreshes. In cell mode the selection is cleared instead. Either way the grid
    ''' returns to cell mode with no row chosen.
    ''' </summary>
    Private Sub dgvPro_SelectedCellsChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectedCellsChangedEventArgs) Handles dgvPro.SelectedCellsChanged
        Dim ConfirmDel As WinPopupMsg
        Dim LeftTop As Windows.Point
        Dim myCI As New CultureInfo("en-us")

        If DelFlag = False Then
            If dgvPro.SelectionUnit = DataGridSelectionUnit.FullRow Then
                Try
                    ' Set before the dialog, so selection changes raised during this work return
                    ' at once.
                    DelFlag = True
                    ConfirmDel = New WinPopupMsg
                    ConfirmDel.Header = locCas.GetString("R320")
                    ConfirmDel.Message = locCas.GetString("sCfmDel") '"Please confirm row deletion"
                    ConfirmDel.OKButton = True
                    ConfirmDel.CanButton = True

                    LeftTop = sender.PointToScreen(New Windows.Point(0, 10))
                    ConfirmDel.Left = LeftTop.X
                    ConfirmDel.Top = LeftTop.Y
                    ConfirmDel.ShowDialog()
                    If ConfirmDel.Result = MessageBoxResult.OK Then
                        If msSelEFT <> "" Then  ' ensure valid selection
                            msProfileString = ""
                            For Each iitem In ocParams
                                ' Matching is on the H:MM text, so every row showing that time is
                                ' removed.
                                If iitem.EFT <> msSelEFT Then
                                    If iitem.EFT <> "" And iitem.SP <> "" And iitem.Action <> "" Then
                                        ' Kept rows are written back as en-US decimal hours, the
                                        ' same format ValidateNewParams writes.
                                        Dim EFTnumstr As String = HrMnToDecEFT(iitem.EFT).ToString(myCI)
                                        msProfileString &= EFTnumstr & "|"
                                        msProfileString &= iitem.SP & "|"
                                        msProfileString &= iitem.Action & ";"
                                    End If
                                End If
                            Next
                            ' update I/O object
                            If (miLpNum >= 0 And miLpNum < 32) Then
                                SetProfileString(msProfileString)
                            End If
                            ' finally update screen from I/O object
                            CreateTable()
                            DrawStaticGraph()
                        End If
                    End If

                Catch ex As Exception
                    ' A failure is logged as critical, and the grid still returns to cell mode
                    ' below.
                    EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, _
                                      clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                      "Profile DEl Line: " & ex.ToString)
                End Try

            Else
                CType(sender, DataGrid).UnselectAllCells()
            End If
            ' Cell mode is restored whatever the dialog result.
            dgvPro.SelectionUnit = DataGridSelectionUnit.Cell
            miSelRow = -1
            DelFlag = False
        End If
    End Sub


    Private Sub mnuLoop_Closed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuLoop.Closed
        btnLoop.IsChecked = False
    End Sub

    ''' <summary>
    ''' Clears the cell remembered by TglAction when the action menu closes, whether or not an entry
    ''' was chosen.
    ''' </summary>
    Private Sub mnuAction_Closed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuAction.Closed
        If Not (moSelectedCell Is Nothing) Then
            moSelectedCell.IsSelected = False
            moSelectedCell = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Stops the polling timer while the control is unloaded; the Loaded handler starts it again.
    ''' </summary>
    Private Sub UCProfile_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        Tmr1.Stop()
    End Sub

    ''' <summary>
    ''' Always opens at the first page. PopulateLoopMenu also clears miLpNum, so no loop is selected
    ''' until an entry is picked.
    ''' </summary>
    Private Sub btnLoop_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLoop.Click
        btnLoop.IsChecked = True        'show other loops are available
        PopulateLoopMenu(0)          ' reset to first 16 loops
        mnuLoop.IsOpen = True
    End Sub
End Class
