' Lets the user choose which other loops are shut down when a given loop, or level 40 or 41, goes
' into alarm. When the window loads, ShowShutDown fills the list with eligible loops and then
' GetShutdownMask preselects those whose bits are set in the stored mask. Back converts the
' selection into a new mask and writes it back, while Cancel closes without writing. In the mask,
' bit n stands for loop index n, from 0 to 31. The target number maps the same way in both
' directions: below 32 means a loop's AlarmShutDnMask, and 40 or 41 means the unit's level 2 or
' level 3 mask.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Timers
Imports System.Resources


Public Class WinAlarmSetup
    Public LocalStrings As ResourceManager
    Private mo315Unit As clsBF315Unit
    Private lstLpObj As System.Collections.ObjectModel.ObservableCollection(Of LoopObject)
    Private lPNum As Integer
    Private movePoint As TouchPoint
    Private minimum, maximum As Double

    Public Shadows Property BF315Unit As clsBF315Unit
        Get
            Return Me.mo315Unit
        End Get
        Set(value As clsBF315Unit)
            Me.mo315Unit = value
        End Set
    End Property

    Sub New(ByVal unit As clsBF315Unit, LoopNumber As Integer, con As Controls.Control)
        InitializeComponent()
        ' Must be created before Localize, which reads from it.
        LocalStrings = New ResourceManager("R320.UCAlarms", GetType(MainWindow).Assembly)
        Me.BF315Unit = unit
        lPNum = LoopNumber
        Localize()
        PlaceWindow(con)
        ' The collection must exist before the Loaded event, because ShowShutDown adds to it
        ' there.
        lstLpObj = New System.Collections.ObjectModel.ObservableCollection(Of LoopObject)
    End Sub

    ''' <summary>
    ''' Converts the bottom-right corner of con to screen coordinates, then places the window so its
    ''' own bottom-right sits 60 above and 10 left of that point. For example, with the corner at
    ''' (800,600) and a 400x300 window, Top = 600-300-60 = 240 and Left = 800-400-10 = 390.
    ''' </summary>
    Private Sub PlaceWindow(ByVal con As System.Windows.Controls.Control)
        Try
            Dim loc As Point
            ' Manual placement is needed, or WPF ignores the Top and Left set below.
            Me.WindowStartupLocation = Windows.WindowStartupLocation.Manual
            Dim tpVar, lPvar As Double

            With con
                loc = .PointToScreen(New Point(.ActualWidth, .ActualHeight))
            End With
            tpVar = loc.Y
            lPvar = loc.X

            Me.Top = tpVar - Me.Height - 60
            Me.Left = lPvar - Me.Width - 10
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                                "Method- " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub Update_AlSetup()
        Me.ShowShutDown()
        Me.lstShLoops.Focus()
    End Sub

    Private Sub Localize()
        Try
            Me.lblLoops.Content = Me.LocalStrings.GetString("LPINTER")
            Me.lblLoops.Content = PublicData.LocRM.GetString("sInterlock")
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                            "Method- " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Lists loops 0 to 31 that have a type and are not the loop being set up, leaving out gas
    ''' loops whose OutputADevice is 1. For example, a GAS loop with OutputADevice 2 is listed. LpID
    ''' is set to the array index, not LpNumber, because the mask bits are keyed by index.
    ''' </summary>
    Private Sub ShowShutDown()

        Me.lstShLoops.Items.Clear()
        For itr = 0 To 31
            If (mo315Unit.Loops(itr).LoopType <> clsBF315Loop.LpType.LT_NONE And
                Me.BF315Unit.Loops(itr).LpNumber <> Me.lPNum) And
                    (Me.BF315Unit.Loops(itr).LoopType <> clsBF315Loop.LpType.LT_GAS Or
                   Me.BF315Unit.Loops(itr).OutputADevice <> 1) Then
                Dim lp As New LoopObject
                lp.LPName = Me.BF315Unit.Loops(itr).AliasName
                lp.LpID = itr
                Me.lstLpObj.Add(lp)
            End If
        Next
        ' The list is bound before GetShutdownMask runs, because that method searches
        ' lstShLoops.Items for the matching loops.
        Me.lstShLoops.ItemsSource = Me.lstLpObj
        Me.GetShutdownMask()
    End Sub

    Private Sub WinAlarmSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.Update_AlSetup()
    End Sub

    Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
        ' The mask is written after DialogResult is set and before Close.
        Me.DialogResult = True
        Me.CreateShutdownMask()
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()

    End Sub

    Private Sub btnClearAll_Click(sender As Object, e As RoutedEventArgs) Handles btnClearAll.Click
        Me.lstShLoops.UnselectAll()
        ' The button is reset to unchecked so it acts as a momentary action rather than staying
        ' pressed.
        Me.btnClearAll.IsChecked = False
    End Sub

    ''' <summary>
    ''' ORs 2^LpID for each selected item. For example, selecting loops 0 and 3 gives 1 Or 8 = 9.
    ''' For any number other than below 32, 40 or 41, the mask is built but stored nowhere.
    ''' </summary>
    Private Sub CreateShutdownMask()
        Try
            Dim tmpMask As Long = 0

            For Each itm As LoopObject In Me.lstShLoops.SelectedItems
                ' 2 ^ yields a Double that is converted to Long; powers of two up to 2^31 convert
                ' exactly.
                tmpMask = tmpMask Or (2 ^ itm.LpID)
            Next
            If Me.lPNum < 32 Then
                Me.BF315Unit.Loops(Me.lPNum).AlarmShutDnMask = tmpMask
            ElseIf Me.lPNum = 40 Then
                Me.BF315Unit.Level2ShutDnMask = tmpMask
            ElseIf Me.lPNum = 41 Then
                Me.BF315Unit.Level3ShutDnMask = tmpMask
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                                    "Method- " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Reverse of CreateShutdownMask: for each set bit, it selects the listed item with that LpID.
    ''' A stored mask of 9 selects loops 0 and 3. Bits for loops that ShowShutDown did not list are
    ''' skipped, and tmpMask stays 0 for an unmapped number, so nothing is selected.
    ''' </summary>
    Private Sub GetShutdownMask()
        Try
            Dim tmpMask As Long
            If Me.lPNum < 32 Then
                tmpMask = Me.BF315Unit.Loops(Me.lPNum).AlarmShutDnMask
            ElseIf Me.lPNum = 40 Then
                tmpMask = Me.BF315Unit.Level2ShutDnMask
            ElseIf Me.lPNum = 41 Then
                tmpMask = Me.BF315Unit.Level3ShutDnMask
            End If
            Dim tmpLp As New List(Of LoopObject)
            For itr = 0 To 31
                If tmpMask And (2 ^ itr) Then
                    For Each itm As LoopObject In Me.lstShLoops.Items
                        If itm.LpID = itr Then
                            ' Containers may not be generated yet; SelectedItems.Add below selects the item either way.
                            Dim cont As ListBoxItem = TryCast(Me.lstShLoops.ItemContainerGenerator.ContainerFromItem(itm), ListBoxItem)
                            If cont IsNot Nothing Then cont.IsSelected = True
                            itm.LpSelected = True
                            Me.lstShLoops.SelectedItems.Add(itm)
                            tmpLp.Add(itm)
                        End If
                    Next
                End If
            Next
            ' Forces a redraw so the preselected items show as selected.
            Me.lstShLoops.InvalidateVisual()
            Me.InvalidateVisual()
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                                    "Method- " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

End Class


''' <summary>
''' One row of the shutdown list. ToString returns LPName, which the ListBox displays when no item
''' template is set. LpID carries the loop index used as the mask bit.
''' </summary>
Public Class LoopObject
    Implements INotifyPropertyChanged, System.ComponentModel.IEditableObject
    Public Property LPName As String
    Public Property LpID As Short
    Public Property LpSelected As Boolean

    Overrides Function ToString() As String
        Return Me.LPName
    End Function
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' These edit methods are empty, so edits made through a grid apply immediately.
    ''' </summary>
    Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit

    End Sub

    Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit

    End Sub

    Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit

    End Sub
End Class
