' Drives a modal dialog for setting up one trend trace: the loop to plot, its high and low display
' limits, whether the PV or the SP is plotted, and a line color from twelve color toggle buttons.
' When the window loads, it reads the unit's trend configuration XML to learn which loop and color
' each of the twelve trend slots uses. It then disables the colors taken by other loops and checks
' either the given color or the first free one. The loop picker is a menu rebuilt on demand in
' pages of up to sixteen active loops, with More and Back items. Display limits are typed in a
' child numeric-entry window, or copied from the chosen loop's setpoint limits when the loop menu
' closes. Callers set the public properties before showing the dialog and read them back
' afterwards, with Cancel telling whether OK or Delete ended it.
Imports System.Resources
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class WinTrendSetup

    ''' <summary>
    ''' Unit whose Loops collection and TrendConfig text feed the menu, the limits and the
    ''' used-color scan.
    ''' </summary>
    Private mo315Unit As clsBF315Unit
    Private miLoop As clsBF315Loop.LoopNumber
    Private mfDispH As Single
    Private mfDispL As Single
    ''' <summary>
    ''' Defaults to True, so the PV option shows as selected unless the caller sets DispPV to False.
    ''' </summary>
    Private mbPV As Boolean = True
    Private miSamp As Integer
    ''' <summary>
    ''' Index 0 to 11 of the selected color button, matching the button Tag values set in the
    ''' constructor; -1 means none, which makes Loaded pick the first enabled color.
    ''' </summary>
    Private miColorIdx As Integer = -1
    ''' <summary>
    ''' Declared WithEvents so that NumEntry_Closed receives Closed from whichever numeric-entry
    ''' window is currently assigned.
    ''' </summary>
    Private WithEvents NumEntry As WinNum
    ''' <summary>
    ''' Either "DispH" or "DispL", telling NumEntry_Closed which limit the returned number belongs
    ''' to.
    ''' </summary>
    Private EditItem As String
    ''' <summary>
    ''' The toggle button that opened the numeric entry; it is late-bound so NumEntry_Closed can
    ''' clear its IsChecked.
    ''' </summary>
    Private EditControl As Object
    ''' <summary>
    ''' Stays True unless OK or Delete closes the window, so closing by any other path reports a
    ''' cancel.
    ''' </summary>
    Private mbCancel As Boolean = True
    Private locTR As ResourceManager
    ''' <summary>
    ''' Index of the loop at which the first menu page reached sixteen items; the More item resumes
    ''' at the next index.
    ''' </summary>
    Private LastMenuLp As Integer = 0
    Private PopupTarget As UIElement         ' Used as menu placement target 
    ''' <summary>
    ''' One entry per trend slot 0 to 11, filled by ReadTrendColorsUsed; -1 marks a slot with no
    ''' loop read.
    ''' </summary>
    Private miTrendLpNum(11) As Integer
    ''' <summary>
    ''' Color index per trend slot, read alongside miTrendLpNum and compared against the button tags
    ''' in Loaded.
    ''' </summary>
    Private miTrendColor(11) As Integer


    Public Sub New(ByVal B315Unit As clsBF315Unit, ByVal control As FrameworkElement)

        ' This call is required by the designer.
        InitializeComponent()

        ' Resource strings for the labels and menu headers come from the R320.UCTrend resources in
        ' the main window's assembly.
        locTR = New ResourceManager("R320.UCTrend", GetType(MainWindow).Assembly)
        mo315Unit = B315Unit

        ' Initialize the color to tag mapping for the color on buttons
        btnLtBlue.Tag = 0
        btnOrange.Tag = 1
        btnGreen.Tag = 2
        btnYellow.Tag = 3
        btnDkBlue.Tag = 4
        btnMag.Tag = 5
        btnPink.Tag = 6
        btnCyan.Tag = 7
        btnLime.Tag = 8
        btnVio.Tag = 9
        btnSlate.Tag = 10
        btnBrown.Tag = 11
        ' Placement runs in the constructor, before the window is shown, so it depends on the
        ' Width and Height already set on the window.
        PlaceWindow(control)

    End Sub

    ''' <summary>
    ''' True until OK or Delete is pressed; the caller should ignore the other properties while this
    ''' is True.
    ''' </summary>
    Public ReadOnly Property Cancel As Boolean
        Get
            Return mbCancel
        End Get
    End Property

    Public Property ColorIndex As Integer
        Get
            Return miColorIdx
        End Get
        Set(ByVal v As Integer)
            miColorIdx = v
        End Set
    End Property

    ''' <summary>
    ''' Zero-based loop index; -1 means no loop, which is the value that Delete and the None menu
    ''' item leave behind.
    ''' </summary>
    Public Property LoopNum As clsBF315Loop.LoopNumber
        Get
            Return miLoop
        End Get
        Set(ByVal v As clsBF315Loop.LoopNumber)
            miLoop = v
        End Set
    End Property

    Public Property DispHigh As Single
        Get
            Return mfDispH
        End Get
        Set(ByVal v As Single)
            mfDispH = v
        End Set
    End Property

    Public Property DispLow As Single
        Get
            Return mfDispL
        End Get
        Set(ByVal v As Single)
            mfDispL = v
        End Set
    End Property

    Public Property DispPV As Boolean
        Get
            Return mbPV
        End Get
        Set(ByVal v As Boolean)
            mbPV = v
        End Set
    End Property

    Public Property SampleRate As Integer
        Get
            Return miSamp
        End Get
        Set(ByVal v As Integer)
            miSamp = v
        End Set
    End Property

    ''' <summary>
    ''' Clears the check state and check-mark image of every color button except the one whose tag
    ''' equals SelTag. Passing -1, as Loaded may do, clears all twelve buttons.
    ''' </summary>
    Private Sub UncheckColorButtons(ByVal SelTag As Integer)
        ' Set all other buttons to "not selected"
        If SelTag <> 0 Then
            btnLtBlue.IsChecked = False
            imgLtBlu.Source = Nothing
        End If
        If SelTag <> 1 Then
            btnOrange.IsChecked = False
            imgOrange.Source = Nothing
        End If
        If SelTag <> 2 Then
            btnGreen.IsChecked = False
            imgGreen.Source = Nothing
        End If
        If SelTag <> 3 Then
            btnYellow.IsChecked = False
            imgYellow.Source = Nothing
        End If
        If SelTag <> 4 Then
            btnDkBlue.IsChecked = False
            imgDkBlue.Source = Nothing
        End If
        If SelTag <> 5 Then
            btnMag.IsChecked = False
            imgMag.Source = Nothing
        End If
        If SelTag <> 6 Then
            btnPink.IsChecked = False
            imgPink.Source = Nothing
        End If
        If SelTag <> 7 Then
            btnCyan.IsChecked = False
            imgCyan.Source = Nothing
        End If
        If SelTag <> 8 Then
            btnLime.IsChecked = False
            imgLime.Source = Nothing
        End If
        If SelTag <> 9 Then
            btnVio.IsChecked = False
            imgVio.Source = Nothing
        End If
        If SelTag <> 10 Then
            btnSlate.IsChecked = False
            imgSlate.Source = Nothing
        End If
        If SelTag <> 11 Then
            btnBrown.IsChecked = False
            imgBrown.Source = Nothing
        End If
    End Sub


    '****************************************************************************************************
    '*  Description:    When buttons are clicked they are disabled...set the appearance based on mouse down
    '*
    '*  Parameters:
    '*
    '*
    '*  Returns:
    '*  Modification history:
    '*
    '* Date     By      Reason
    '* 06/17/09         Add code to assign LineColor input array
    '****************************************************************************************************
    Private Sub btnCan_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCan.Checked
        ' Cancel also arrives through Checked, so mbCancel stays True and the caller sees a
        ' cancel.
        Me.Close()

    End Sub

    Private Sub btnBrown_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBrown.Checked
        ' Every color Checked handler works the same way. It clears the other eleven buttons,
        ' stores this button's tag as the color index, disables this button so a second click
        ' cannot uncheck it, and shows the check-mark image on it.
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgBrown.Source = imgChkOn.Source
    End Sub

    Private Sub btnBrown_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBrown.Unchecked
        ' Re-enables a color button once UncheckColorButtons clears it, because the Checked
        ' handler disabled it.
        sender.IsEnabled = True
    End Sub

    '****************************************************************************************************
    '*  Description:    Initialize the controls and disable the line colors used by other trend loops
    '*
    '*  Parameters:
    '*
    '*
    '*  Returns:
    '*  Modification history:
    '*
    '* Date     By      Reason
    '* 04/18/09         Handle multiple trend pages
    '****************************************************************************************************
    Private Sub WinTrendSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        ' The order matters. The text is localized first, the color images are cleared, the PV/SP
        ' and loop displays are filled, and only then are the used colors read. Disabling those
        ' colors has to come before a default color is picked from the enabled buttons.
        LocalizeText()
        
        ' Check the correct color button
        UncheckColorButtons(miColorIdx)

        ShowPV()
        PopulateLoopMenu(0)

        SetLooptext()
        ' The Single limits are shown through an implicit conversion to text.
        txtDispH.Text = mfDispH
        txtDispL.Text = mfDispL

        ' Fills miTrendLpNum and miTrendColor from the trend configuration before they are scanned
        ' below.
        ReadTrendColorsUsed()

    
        ' Disable buttons for loops already in use
        Dim lp As Integer
        For lp = 0 To 11
            ' Only slots holding a loop index from 0 to 31 count as in use, so slots left at -1
            ' disable nothing.
            If miTrendLpNum(lp) >= 0 And miTrendLpNum(lp) < 32 Then
                ' Check loop number (except the current loop to allow changes to it)
                If miTrendLpNum(lp) <> miLoop Then
                    Select Case miTrendColor(lp)
                        Case 0
                            btnLtBlue.IsEnabled = False
                            ' A white background marks a color as taken by another trace, on top
                            ' of it being disabled.
                            btnLtBlue.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 1
                            btnOrange.IsEnabled = False
                            btnOrange.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 2
                            btnGreen.IsEnabled = False
                            btnGreen.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 3
                            btnYellow.IsEnabled = False
                            btnYellow.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 4
                            btnDkBlue.IsEnabled = False
                            btnDkBlue.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 5
                            btnMag.IsEnabled = False
                            btnMag.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 6
                            btnPink.IsEnabled = False
                            btnPink.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 7
                            btnCyan.IsEnabled = False
                            btnCyan.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 8
                            btnLime.IsEnabled = False
                            btnLime.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 9
                            btnVio.IsEnabled = False
                            btnVio.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 10
                            btnSlate.IsEnabled = False
                            btnSlate.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                        Case 11
                            btnBrown.IsEnabled = False
                            btnBrown.Background = New System.Windows.Media.SolidColorBrush(Colors.White)
                    End Select
                End If
            End If
        Next

        ' If the color is invalid...look for the first available color to use
        If miColorIdx = -1 Then
            If btnLtBlue.IsEnabled Then
                miColorIdx = 0
            ElseIf btnOrange.IsEnabled Then
                miColorIdx = 1
            ElseIf btnGreen.IsEnabled Then
                miColorIdx = 2
            ElseIf btnYellow.IsEnabled Then
                miColorIdx = 3
            ElseIf btnDkBlue.IsEnabled Then
                miColorIdx = 4
            ElseIf btnMag.IsEnabled Then
                miColorIdx = 5
            ElseIf btnPink.IsEnabled Then
                miColorIdx = 6
            ElseIf btnCyan.IsEnabled Then
                miColorIdx = 7
            ElseIf btnLime.IsEnabled Then
                miColorIdx = 8
            ElseIf btnVio.IsEnabled Then
                miColorIdx = 9
            ElseIf btnSlate.IsEnabled Then
                miColorIdx = 10
            ElseIf btnBrown.IsEnabled Then
                miColorIdx = 11
            End If
        End If

        ' Setting IsChecked raises that button's Checked handler, which clears the other buttons,
        ' stores the index and shows the check mark.
        Select Case miColorIdx
            Case 0
                btnLtBlue.IsChecked = True
            Case 1
                btnOrange.IsChecked = True
            Case 2
                btnGreen.IsChecked = True
            Case 3
                btnYellow.IsChecked = True
            Case 4
                btnDkBlue.IsChecked = True
            Case 5
                btnMag.IsChecked = True
            Case 6
                btnPink.IsChecked = True
            Case 7
                btnCyan.IsChecked = True
            Case 8
                btnLime.IsChecked = True
            Case 9
                btnVio.IsChecked = True
            Case 10
                btnSlate.IsChecked = True
            Case 11
                btnBrown.IsChecked = True
        End Select
    End Sub


    '*** Sub LocalizeText
    ' Inputs:
    '   
    ' Returns:
    ' Description:  Get the text for the controls from the resource file. Function defaults to English text is specfied
    '                   text is not found
    '*** Modification history:
    ' Date       By      Reason
    ' 6/25/09            Add new function

    Private Sub LocalizeText()

        ' Each label and menu header is read by its resource key, so adding a control that needs
        ' text means adding a key to the UCTrend resources.
        lblLoop.Text = locTR.GetString("sLoop")
        lblDispH.Text = locTR.GetString("sDispH")
        lblDispL.Text = locTR.GetString("sDispL")
        lblPlot.Text = locTR.GetString("sPlot")
        lblColor.Text = locTR.GetString("sColor")
        txtPV.Text = locTR.GetString("sPV")
        txtSP.Text = locTR.GetString("sSP")

        mnuNone.Header = locTR.GetString("sNone")
        mnuMore.Header = locTR.GetString("sMore")
        mnuBack.Header = locTR.GetString("sBack")
    End Sub

   
    '****************************************************************************************************
    '*  Description:    Populate a list of the trend colors and assigned loop numbers used in the trend screens
    '*
    '*  Parameters:
    '*
    '*
    '*  Returns:
    '*  Modification history:
    '*
    '* Date     By      Reason
    '* 04/19/09         Address finding color and loop for all pages
    '****************************************************************************************************
    Private Sub ReadTrendColorsUsed()
        ' Walks the TrendConfig XML as a flat stream of elements. Each non-empty start element
        ' becomes the current section, and each empty "item" element inside a section named
        ' TREND_PARAMS_n supplies a key/value pair for trend slot n-1.
        Dim xr As XmlTextReader
        Dim sr As System.IO.MemoryStream
        Dim ChannelName As String
        Dim KeyName As String
        Dim ValueName As String
        Dim CurrentSection As String = ""
        ' Only the loop numbers are reset to -1 here; a slot with no LoopNumber item is therefore
        ' ignored by Loaded.
        For i As Integer = 0 To 11
            miTrendLpNum(i) = -1
        Next
        Try
            ' If no trend configuration is present...nothing to do
            If mo315Unit.TrendConfig = "" Then Return

            sr = New System.IO.MemoryStream
            ' The configuration string is turned into UTF-8 bytes in a memory stream so
            ' XmlTextReader can parse it; rewinding to position 0 is needed before reading.
            sr.Write(System.Text.Encoding.UTF8.GetBytes(mo315Unit.TrendConfig), 0, System.Text.Encoding.UTF8.GetByteCount(mo315Unit.TrendConfig))
            sr.Position = 0

            ' Read the items into the trend loop and color arrays
            xr = New XmlTextReader(sr)
            ' With no resolver, external entities or DTDs referenced by the XML are not fetched.
            xr.XmlResolver = Nothing

            While (xr.Read())
                If (xr.IsStartElement()) Then
                    ' Element is a Start tag
                    If xr.IsEmptyElement Then
                        If xr.Name = "item" Then
                            KeyName = xr.GetAttribute("key")
                            ValueName = xr.GetAttribute("value")
                            ' Trend configuration present...get array of loop ids to plot on each page 
                            If Strings.Left(CurrentSection, 13) = "TREND_PARAMS_" And KeyName <> "" Then
                                ChannelName = Right(CurrentSection, Len(CurrentSection) - 13)
                                Dim idx As Integer = CInt(ChannelName) - 1
                                ' A value is stored only when it is numeric, so a non-numeric
                                ' LoopNumber leaves the slot at -1.
                                If KeyName = "LoopNumber" And IsNumeric(ValueName) Then
                                    miTrendLpNum(idx) = ValueName
                                ElseIf KeyName = "ColorIndex" And IsNumeric(ValueName) Then
                                    miTrendColor(idx) = ValueName
                                End If
                            End If
                        End If
                    Else
                        ' Element is the beginning of the item name
                        CurrentSection = xr.Name
                    End If
                End If
            End While

            xr.Close()

        Catch ex As Exception

        End Try

    End Sub

    '****************************************************************************************************
    '*  Description:    When buttons are clicked...see if it is being checked or unchecked
    '*
    '*  Parameters:
    '*
    '*
    '*  Returns:
    '*  Modification history:
    '*
    '* Date     By      Reason
    '* 06/17/09         Add code to assign LineColor input array
    '****************************************************************************************************
    Private Sub btnCyan_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCyan.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgCyan.Source = imgChkOn.Source
    End Sub

    Private Sub btnCyan_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCyan.Unchecked
        sender.IsEnabled = True
    End Sub

    Private Sub btnDkBlue_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDkBlue.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgDkBlue.Source = imgChkOn.Source
    End Sub

    Private Sub btnDkBlue_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDkBlue.Unchecked
        sender.IsEnabled = True
    End Sub

    Private Sub btnGreen_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnGreen.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgGreen.Source = imgChkOn.Source
    End Sub

    Private Sub btnGreen_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnGreen.Unchecked
        sender.IsEnabled = True
    End Sub

    Private Sub btnLime_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnLime.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgLime.Source = imgChkOn.Source
    End Sub

    Private Sub btnLime_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnLime.Unchecked
        sender.IsEnabled = True
    End Sub

    Private Sub btnLtBlue_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnLtBlue.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgLtBlu.Source = imgChkOn.Source
    End Sub

    Private Sub btnLtBlue_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnLtBlue.Unchecked
        sender.IsEnabled = True
    End Sub

    Private Sub btnMag_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnMag.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgMag.Source = imgChkOn.Source
    End Sub

    Private Sub btnMag_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnMag.Unchecked
        sender.IsEnabled = True
    End Sub

    Private Sub btnOrange_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOrange.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgOrange.Source = imgChkOn.Source
    End Sub

    Private Sub btnOrange_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOrange.Unchecked
        sender.IsEnabled = True
    End Sub

    Private Sub btnPink_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnPink.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgPink.Source = imgChkOn.Source
    End Sub

    Private Sub btnPink_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnPink.Unchecked
        sender.IsEnabled = True
    End Sub

    Private Sub btnSlate_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSlate.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgSlate.Source = imgChkOn.Source
    End Sub

    Private Sub btnSlate_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSlate.Unchecked
        sender.IsEnabled = True
    End Sub


    Private Sub btnVio_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnVio.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgVio.Source = imgChkOn.Source
    End Sub

    Private Sub btnVio_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnVio.Unchecked
        sender.IsEnabled = True
    End Sub

    Private Sub btnYellow_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnYellow.Checked
        UncheckColorButtons(sender.Tag)
        miColorIdx = sender.Tag
        sender.IsEnabled = False
        imgYellow.Source = imgChkOn.Source
    End Sub

    Private Sub btnYellow_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnYellow.Unchecked
        sender.IsEnabled = True
    End Sub


    '****************************************************************************************************
    '*  Description:    Toggle the buttons for PV and SP
    '*
    '*  Parameters:
    '*
    '*
    '*  Returns:
    '*  Modification history:
    '*
    '* Date     By      Reason
    '* 02/12/09         Allow both pointer displays at once
    '****************************************************************************************************
    Private Sub ShowPV()
        ' Only one of the two inner markers is visible at a time, reflecting mbPV.
        If mbPV Then
            optPVInner.Visibility = Windows.Visibility.Visible
            optSPInner.Visibility = Windows.Visibility.Hidden
        Else
            optPVInner.Visibility = Windows.Visibility.Hidden
            optSPInner.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub btnPVSP_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnPVSP.Checked
        ' The toggle is cleared at once so it behaves as a push button. The side of the click
        ' inside the button picks the mode: an X beyond 96 pixels selects SP, and anything at or
        ' left of 96 selects PV.
        btnPVSP.IsChecked = False
        If Mouse.GetPosition(sender).X > 96 Then
            mbPV = False
        Else
            mbPV = True
        End If
        ShowPV()
    End Sub

    '****************************************************************************************************
    '*  Description:    Bring up a numeric entry to change display limit values
    '*
    '*  Parameters:
    '*
    '*
    '*  Returns:
    '*  Modification history:
    '*
    '* Date     By      Reason
    '* 06/15/09         Use win num to get range limits
    '****************************************************************************************************
    Private Sub btnDispH_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDispH.Checked
        ' Records which limit is being edited and which button opened the entry, for
        ' NumEntry_Closed to use. The existing text and a range of -10000 to 10000 are passed to
        ' the numeric-entry window, which is shown modally.
        EditItem = "DispH"
        EditControl = sender
        Me.NumEntry = New WinNum(EditControl, False, False)
        Me.NumEntry.SetExistingValue("Display High", txtDispH.Text)
        Me.NumEntry.SetLimits(-10000, 10000)
        Me.NumEntry.ShowDialog()

    End Sub

    Private Sub NumEntry_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles NumEntry.Closed
        ' A value is taken only when the entry window returns a True DialogResult and a numeric
        ' text. The text box is updated first, and the Single field is converted from that text.
        If Me.NumEntry.DialogResult = True Then
            If EditItem = "DispH" And IsNumeric(Me.NumEntry.ReturnValue) Then

                txtDispH.Text = Me.NumEntry.ReturnValue
                mfDispH = txtDispH.Text
            ElseIf EditItem = "DispL" And IsNumeric(Me.NumEntry.ReturnValue) Then

                txtDispL.Text = Me.NumEntry.ReturnValue
                mfDispL = txtDispL.Text
            End If
        End If
        ' The button that opened the entry is always unchecked, whatever the result, so it can be
        ' pressed again.
        EditControl.IsChecked = False
    End Sub

    '****************************************************************************************************
    '*  Description:    Bring up a numeric entry to change display limit values
    '*
    '*  Parameters:
    '*
    '*
    '*  Returns:
    '*  Modification history:
    '*
    '* Date     By      Reason
    '* 06/15/09         Use win num to get range limits
    '****************************************************************************************************
    Private Sub btnDispL_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDispL.Checked
        ' Same flow as the high limit, with "DispL" routing the returned value to the low limit.
        EditItem = "DispL"
        EditControl = sender
        Me.NumEntry = New WinNum(EditControl, False, False)
        Me.NumEntry.SetExistingValue("Display Low", txtDispL.Text)
        Me.NumEntry.SetLimits(-10000, 10000)
        Me.NumEntry.ShowDialog()


    End Sub

    '****************************************************************************************************
    '*  Description:    Fill the loop menu with the active loops, starting at StartLp
    '*
    '*  Parameters:
    '*
    '*  Returns:
    '*  Modification history:
    '*
    '* Date     By      Reason
    '*02/06/09          Dynamically generate menu when opened
    '****************************************************************************************************
    Private Sub PopulateLoopMenu(ByVal StartLp As Integer)
        ' Rebuilds the loop menu starting at loop index StartLp: a None item, then up to sixteen
        ' active loops, then a More or Back item. A StartLp past 31 wraps back to 0.
        Dim lp As Integer
        Dim NewItem As MenuItem
        Dim AddedLp As Integer

        If StartLp > 31 Then
            StartLp = 0
        End If

        mnuLoop.Items.Clear()
        ' The None item is always first, with tag 0, which LoopMenu_Click turns into loop -1.
        mnuLoop.Items.Add(mnuNone)

        ' Set the loop number tag
        mnuNone.Tag = 0
        ' The handler is removed before it is added, so rebuilding the menu many times never
        ' attaches it twice to the reused None, More and Back items.
        RemoveHandler mnuNone.Click, AddressOf LoopMenu_Click
        AddHandler mnuNone.Click, AddressOf LoopMenu_Click

        AddedLp = 0

        For lp = StartLp To 31

            If mo315Unit.Loops(lp).Active Then

                NewItem = New MenuItem
                ' Set the loop number tag
                NewItem.Tag = lp + 1
                NewItem.Header = mo315Unit.Loops(lp).AliasName
                NewItem.Style = Me.FindResource("TelroliaMenuItemStyle")
                NewItem.Height = 40
                mnuLoop.Items.Add(NewItem)
                AddHandler NewItem.Click, AddressOf LoopMenu_Click
                AddedLp += 1
                ' A page stops after sixteen loop items. For example, with every loop active and
                ' StartLp 0, the page holds loops 0 to 15, LastMenuLp becomes 15, and More starts
                ' the next page at 16.
                If AddedLp >= 16 Then
                    LastMenuLp = lp
                    Exit For
                End If
            End If
        Next

        ' Add a more item if there are more loop numbers 
        If StartLp = 0 And LastMenuLp <> 0 Then
            mnuLoop.Items.Add(mnuMore)
            ' Tags 50 and 51 lie above any loop tag (1 to 32), so LoopMenu_Click can tell paging
            ' items from loops.
            mnuMore.Tag = 50
            RemoveHandler mnuMore.Click, AddressOf LoopMenu_Click
            AddHandler mnuMore.Click, AddressOf LoopMenu_Click
        ElseIf StartLp <> 0 Then
            mnuLoop.Items.Add(mnuBack)
            mnuBack.Tag = 51
            RemoveHandler mnuBack.Click, AddressOf LoopMenu_Click
            AddHandler mnuBack.Click, AddressOf LoopMenu_Click
        End If
    End Sub

    Private Sub LoopMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' For More and Back, the menu is closed, refilled with the other page and reopened in
        ' place; any other tag selects a loop.
        If sender.Tag = 50 Then
            mnuLoop.IsOpen = False
            PopulateLoopMenu(LastMenuLp + 1)
            mnuLoop.IsOpen = True
        ElseIf sender.Tag = 51 Then
            mnuLoop.IsOpen = False
            PopulateLoopMenu(0)
            mnuLoop.IsOpen = True
        Else
            ' subtract 1 from the tag
            ' Save the loop number corresponding to the selected menu item
            miLoop = sender.Tag - 1
            SetLooptext()
            ' Clearing the loop toggle button lets it open the menu again.
            btnLoop.IsChecked = False
        End If
    End Sub

    Private Sub SetLooptext()
        ' Any negative loop shows the localized "None" text in place of a loop alias.
        If miLoop >= 0 Then
            txtLoop.Text = mo315Unit.Loops(miLoop).AliasName
        Else
            txtLoop.Text = locTR.GetString("sNone")
        End If
    End Sub

    ' See if the loop button is checked to turn on the menu
    Private Sub btnLoop_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLoop.Checked
        ' Each opening starts at the first page, and the loop button becomes the menu's placement
        ' target.
        PopulateLoopMenu(0)
        ' Set the placement target
        mnuLoop.PlacementTarget = btnLoop
        PopupTarget = mnuLoop.PlacementTarget
        mnuLoop.IsOpen = True
    End Sub

    '****************************************************************************************************
    '*  Description:    
    '*
    '*  Parameters:
    '*
    '*
    '*  Returns:
    '*  Modification history:
    '*
    '* Date     By      Reason
    '* 04/05/09         Incorporate changes from the scope
    '* 06/25/09         Add error handler
    '****************************************************************************************************
    Private Sub PlaceWindow(ByVal control As FrameworkElement)
        ' Places the window to the right of the given control, centered on its vertical midpoint.
        ' If that would run past the primary screen width, the window is flipped to the control's
        ' left. For example, with the control's right edge at X 1800, the control 100 wide, the
        ' window 300 wide and the screen 1920 wide, 2100 is over 1920, so Left = 1800 - 100 - 300
        ' + 10 = 1410.
        Try
            ' Assumes the popup has a defined width and height

            ' Indicates top-left placement will be used 
            Me.WindowStartupLocation = Windows.WindowStartupLocation.Manual
            ' The point is the control's right edge at half its height, converted to screen
            ' coordinates.
            Dim pp As Point = control.PointToScreen(New Point(control.ActualWidth, control.ActualHeight / 2))

            Top = pp.Y
            ' Avoid popup off edge of screen
            If (pp.X + Me.Width > SystemParameters.FullPrimaryScreenWidth) Then
                Left = pp.X - control.ActualWidth - Me.Width + 10
            Else
                ' The window overlaps the control by 10 pixels when it opens on the right side.
                Left = pp.X - 10
            End If
        Catch ex As Exception
            ' Placement failures are logged to file, and shown in a message box when the popup
            ' debug flag is on; the window then opens wherever WPF puts it.
            If (debugMsg_Popup) Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub btnOK_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Checked
        ' Marks the dialog as accepted so the caller applies the properties.
        mbCancel = False
        Me.Close()
    End Sub

    Private Sub mnuLoop_Closed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuLoop.Closed
        ' Whenever the menu closes with a valid loop 0 to 31 selected, both display limits are
        ' replaced by that loop's setpoint limits, overwriting values typed earlier.
        btnLoop.IsChecked = False
        ' Use the loop setpoint limits for the display limits
        If miLoop >= 0 And miLoop < 32 Then
            txtDispH.Text = mo315Unit.Loops(miLoop).SPHighLimit
            mfDispH = mo315Unit.Loops(miLoop).SPHighLimit
            txtDispL.Text = mo315Unit.Loops(miLoop).SPLowLimit
            mfDispL = mo315Unit.Loops(miLoop).SPLowLimit
        End If

    End Sub

    Private Sub btnDel_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDel.Checked
        ' Delete is reported as an accepted result with no loop (-1), letting the caller remove
        ' this trace.
        miLoop = -1
        mbCancel = False
        Me.Close()
    End Sub

  
End Class
