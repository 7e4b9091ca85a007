' Handles the maintenance panel's vessel, sensor, language and date-time settings. Toggle buttons
' open their context menus on Checked, and each menu item writes fixed or localized text into a
' TextBlock, stores a numeric code in its button's Tag, raises edit flags and unchecks the button.
' Vessel type and size handlers set the shared VSize code and then call VesselTypeChanged. It
' rebuilds the size and temperature menus and derives drive, motor, temperature control and size
' text from the type Tag and VSize. CheckDuplicateSensors compares the four sensor fields and
' marks matches in red. The day, year, hour and minute buttons take their values from a modal
' WinNum dialog within fixed limits.
Imports System.Windows.Controls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Media.Animation
Imports System.Resources
Imports R320.PublicData


Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

    ' Boolean flags to denote whether change was made and wizard is finished
    ' Flag that denotes whether there is a duplicate sensor set up
    ' Flag that denotes whether an edit other than auto scan has been performed

    ' Check for duplicate sensors
    Private Sub CheckDuplicateSensors()
        ' Check for duplicate sensors
        Dim txtIns(3) As TextBlock
        ' Gathers the four sensor TextBlocks into one array so a single pair of nested loops can
        ' compare every field with every other. Each TextBlock's Tag is reused as that field's
        ' duplicate flag, and mbDupSens is the panel-wide flag.
        txtIns(0) = txtISM1B
        txtIns(1) = txtISM2B
        txtIns(2) = txtISM3B
        txtIns(3) = txtISM4B

        Dim i As Integer

        ' Both kinds of flag are cleared first, so a field that was a duplicate on the previous
        ' call goes back to black once it no longer matches anything.
        mbDupSens = False
        For i = 0 To 3
            txtIns(i).Tag = False
        Next
        For i = 0 To 3
            For j = 0 To 3
                ' Empty fields are skipped, so blank sensors never count as duplicates of each
                ' other. Because i runs over all four fields, each matching pair is found twice
                ' and both sides get flagged. Example: texts A, blank, A, B flag indexes 0 and 2
                ' and set mbDupSens, while indexes 1 and 3 stay unflagged.
                If i <> j And txtIns(i).Text <> "" Then
                    If txtIns(i).Text = txtIns(j).Text Then
                        txtIns(i).Tag = True
                        txtIns(j).Tag = True
                        mbDupSens = True
                    End If
                End If
            Next j
        Next i

        ' A flagged field turns red (FF,0,0) together with its A label, and an unflagged field and
        ' label are set back to black. So a pair that stops matching is reset on the next call.
        If CBool(txtIns(0).Tag) Then
            txtISM1A.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H0, &H0))
            txtISM1B.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H0, &H0))

        Else
            txtISM1A.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H0, &H0, &H0))
            txtISM1B.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H0, &H0, &H0))
        End If
        If CBool(txtIns(1).Tag) Then
            txtISM2A.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H0, &H0))
            txtISM2B.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H0, &H0))

        Else
            txtISM2A.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H0, &H0, &H0))
            txtISM2B.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H0, &H0, &H0))
        End If
        If CBool(txtIns(2).Tag) Then
            txtISM3A.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H0, &H0))
            txtISM3B.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H0, &H0))

        Else
            txtISM3A.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H0, &H0, &H0))
            txtISM3B.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H0, &H0, &H0))
        End If
        If CBool(txtIns(3).Tag) Then
            txtISM4A.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H0, &H0))
            txtISM4B.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&HFF, &H0, &H0))

        Else
            txtISM4A.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H0, &H0, &H0))
            txtISM4B.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(&H0, &H0, &H0))
        End If
    End Sub

    ' Open the context menu for vessel type
    Private Sub btnVesselType_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVesselType.Checked
        ' ToggleButton raises Checked only on the change to checked. For that reason the vessel
        ' type menu items uncheck btnVesselType, so the next press raises Checked and opens the
        ' menu again.
        btnVesselType.ContextMenu.IsOpen = True
    End Sub

    ' Open the context menu for vessel size
    Private Sub btnVesselSize_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnVesselSize.Checked
        btnVesselSize.ContextMenu.IsOpen = True
    End Sub

    Private Sub btnMotor_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMotor.Checked
        ' Unchecked at once, so the button never stays latched; it opens no menu here.
        btnMotor.IsChecked = False
    End Sub

    ''' <summary>
    ''' Motor choices set only bVesselEdit and mbDirty, not bVesselChg, and do not run
    ''' VesselTypeChanged. A later type, size or drive change rewrites txtMotorType and can replace
    ''' this choice.
    ''' </summary>
    Private Sub mnuESM60A_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Esm60AItem.Click
        ' Set the motor type
        btnMotor.IsChecked = False

        txtMotorType.Text = "ESM60A"
        bVesselEdit = True
        mbDirty = True
    End Sub
    Private Sub mnuESM80C_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Esm80CItem.Click
        ' Set the motor type
        btnMotor.IsChecked = False

        txtMotorType.Text = "ESM80K-C1"
        bVesselEdit = True
        mbDirty = True
    End Sub

    ''' <summary>
    ''' Tag 1 marks single use and Tag 0 autoclavable. VesselTypeChanged branches on this Tag, so it
    ''' has to be set before the call at the end of the handler.
    ''' </summary>
    Private Sub mnuSingleUse_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSingleUse.Click
        ' Set Single Use
        txtVesselType.Text = LocRM.GetString("sSngUse")
        btnVesselType.Tag = 1
        btnVesselType.IsChecked = False
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True

        VesselTypeChanged()
    End Sub
    Private Sub mnuAutoClavable_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuAutoClavable.Click
        ' Set AutoClavable
        txtVesselType.Text = LocRM.GetString("aAutoCl")
        btnVesselType.Tag = 0
        btnVesselType.IsChecked = False
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True

        VesselTypeChanged()
    End Sub

    ''' <summary>
    ''' Reconciles every choice that depends on vessel type and VSize. It rebuilds the size and
    ''' temperature menus, fixes drive, motor and temperature control, then rewrites the size text.
    ''' It runs after each type change and after most size choices have stored their VSize code.
    ''' </summary>
    Private Sub VesselTypeChanged()
        ' Set allowable vessel sizes
        If btnVesselType.Tag = 0 Then
            ' The same MenuItem objects are re-added on every call, so the collection is cleared
            ' first to keep an item from being added twice.
            mnuVesselSize.Items.Clear()
            mnuVesselSize.Items.Add(Size25LItem)
            mnuVesselSize.Items.Add(Size5LItem)
            mnuVesselSize.Items.Add(Size7LItem)
            mnuVesselSize.Items.Add(Size14LItem)

            ' Force jackets for now for autoclave
            mnuTempControl.Items.Clear()
            mnuTempControl.Items.Add(mnuJacketed)
            mnuTempControl.Items.Add(mnuSSDish)
            btnDrive.IsEnabled = True

            ' The motor follows the drive Tag: 0 (direct) gives ESM80K-C1 and any other value
            ' gives ESM60A. These are the same pairs that the drive menu handlers write.
            If btnDrive.Tag = 0 Then
                txtMotorType.Text = "ESM80K-C1"
            Else
                txtMotorType.Text = "ESM60A"
            End If

            btnTempControl.IsEnabled = True
            ' Tag 1 (heating blanket) is not in the autoclavable menu, so it is switched back to
            ' jacketed. Tag 2 (dish) is kept.
            If btnTempControl.Tag = 1 Then
                btnTempControl.Tag = 0
                txtTempControl.Text = mnuJacketed.Header
            End If
        Else
            mnuVesselSize.Items.Clear()
            mnuVesselSize.Items.Add(Size1LItem)
            mnuVesselSize.Items.Add(Size1FItem)
            mnuVesselSize.Items.Add(Size3FItem)
            mnuVesselSize.Items.Add(Size5PItem)
            mnuVesselSize.Items.Add(Size10LItem)
            mnuVesselSize.Items.Add(Size10FItem)
            mnuVesselSize.Items.Add(Size40LItem)
            mnuVesselSize.Items.Add(Size3HtItem)
            mnuVesselSize.Items.Add(Size10HtItem)

            ' The 50C item is listed only while BioBlu50c20SLPM is true.
            If BioBlu50c20SLPM Then
                mnuVesselSize.Items.Add(Size50C20SlpmItem)
            End If

            mnuTempControl.Items.Clear()
            mnuTempControl.Items.Add(mnuJacketed)
            mnuTempControl.Items.Add(mnuHeatBlanket)
            ' Single-use vessels get no drive or temperature choice. The drive is forced to
            ' magnetic (Tag 1), and temperature control is derived from VSize below.
            btnTempControl.IsEnabled = False
            btnDrive.IsEnabled = False
            txtDriveType.Text = LocRM.GetString("sMag")
            btnDrive.Tag = 1

            ' txtVesselSize.Text is read here before the size text is rewritten at the end, so on
            ' a type change it still holds the previous label. Example: VSize 10.5 with
            ' Size10HtItem.Tag 0 and a label other than the 10F header gives ESM80K-C1. The 10F
            ' header gives ESM80A, and VSize 5 falls through to ESM60A.
            If VSize = 3.5 Or (VSize = 10.5 And txtVesselSize.Text <> Size10FItem.Header And Size10HtItem.Tag = 0) Then
                txtMotorType.Text = "ESM80K-C1"
            ElseIf (VSize = 10.5 And txtVesselSize.Text = Size10FItem.Header) Then
                txtMotorType.Text = "ESM80A"
            Else
                txtMotorType.Text = "ESM60A"
            End If

            btnTempControl.IsEnabled = False
            ' VSize 1.5, VSize 3.5, or VSize 10.5 with Size10HtItem.Tag 0 keep jacketed (Tag 0).
            ' Every other code, for example 40, gets heating blanket (Tag 1).
            If VSize = 1.5 Or VSize = 3.5 Or (VSize = 10.5 And (Size10HtItem.Tag = 0)) Then
                txtTempControl.Text = mnuJacketed.Header
                btnTempControl.Tag = 0
            Else
                txtTempControl.Text = LocRM.GetString("sHB")
                btnTempControl.Tag = 1
            End If
        End If

        ' Set vessel size to match new type.
        If btnVesselType.Tag = 0 Then
            ' Only codes 3, 5 and 10 survive on an autoclavable vessel. Any other code collapses
            ' to 1 with "1.0" and the localized liters word. Example: switching a single-use
            ' vessel with VSize 40 to autoclavable leaves VSize 1.
            If VSize = 3 Then txtVesselSize.Text = "3.0 " + LocRM.GetString("Liters")
            If VSize = 5 Then txtVesselSize.Text = "5.0 " + LocRM.GetString("Liters")
            If VSize = 10 Then txtVesselSize.Text = "10 " + LocRM.GetString("Liters")
            If VSize <> 3 And VSize <> 5 And VSize <> 10 Then
                txtVesselSize.Text = "1.0 " + LocRM.GetString("Liters")
                VSize = 1
            End If
        Else
            ' Single-use codes map back to menu headers, and some codes share a header: 3.75 and
            ' 5.1F both show Size3HtItem, and 15.1F shows Size10HtItem. An unlisted code shows the
            ' 1L header but VSize is left unchanged. For example, autoclavable code 3 switched to
            ' single use shows the 1L header while VSize stays 3.
            Select Case VSize
                Case 1
                    txtVesselSize.Text = Size1LItem.Header
                Case 1.5
                    txtVesselSize.Text = Size1FItem.Header
                Case 5
                    txtVesselSize.Text = Size5PItem.Header
                Case 10
                    txtVesselSize.Text = Size10LItem.Header
                Case 40
                    txtVesselSize.Text = Size40LItem.Header
                Case 50
                    txtVesselSize.Text = Size50C20SlpmItem.Header
                Case 4
                    txtVesselSize.Text = mnu5Micro.Header
                Case 12
                    txtVesselSize.Text = mnu10Micro.Header
                Case 3.5
                    txtVesselSize.Text = Size3FItem.Header
                Case 10.5
                    ' Code 10.5 is shared by two items, and Size10HtItem.Tag decides which header
                    ' appears, the same test used for motor and temperature above.
                    If Size10HtItem.Tag = 0 Then
                        txtVesselSize.Text = Size10FItem.Header
                    Else
                        txtVesselSize.Text = Size10HtItem.Header
                    End If
                Case 3.75
                    txtVesselSize.Text = Size3HtItem.Header
                Case 5.1F
                    txtVesselSize.Text = Size3HtItem.Header
                Case 15.1F
                    txtVesselSize.Text = Size10HtItem.Header
                Case Else
                    txtVesselSize.Text = Size1LItem.Header
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Stores code 10 and formats it with F0, giving "10" and the liters word. Unlike the other
    ''' size handlers it does not call VesselTypeChanged. The text equals what the autoclavable
    ''' branch of VesselTypeChanged writes for 10.
    ''' </summary>
    Private Sub mnu14L_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size14LItem.Click
        ' Display as 14L
        VSize = 10
        txtVesselSize.Text = VSize.ToString("F0") + " " + LocRM.GetString("Liters")
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
    End Sub
    ''' <summary>
    ''' Stores code 1, which F1 formats as "1.0". VesselTypeChanged then runs with this code and, on
    ''' an autoclavable vessel, writes the same text again.
    ''' </summary>
    Private Sub mnu25L_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size25LItem.Click
        ' Display as 25L
        VSize = 1
        txtVesselSize.Text = VSize.ToString("F1") + " " + LocRM.GetString("Liters")
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub
    ''' <summary>
    ''' Code 5 is shown with the 5P header. On a single-use vessel, VesselTypeChanged then gives
    ''' ESM60A and heating blanket, and Case 5 writes the same header back.
    ''' </summary>
    Private Sub mnu5P_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size5PItem.Click
        ' Display as 5P
        VSize = 5
        txtVesselSize.Text = Size5PItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    ''' <summary>
    ''' Code 40 gets ESM60A and heating blanket from VesselTypeChanged on a single-use vessel, and
    ''' Case 40 keeps the 40L header.
    ''' </summary>
    Private Sub mnu40L_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size40LItem.Click
        ' Display as 40L
        VSize = 40
        txtVesselSize.Text = Size40LItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub
    ''' <summary>
    ''' Code 50 maps back to Size50C20SlpmItem's header only in the single-use Select Case. On an
    ''' autoclavable vessel, VesselTypeChanged would collapse it to code 1.
    ''' </summary>
    Private Sub mnu50C_20SLPM_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size50C20SlpmItem.Click
        ' Display as 50C
        VSize = 50
        txtVesselSize.Text = Size50C20SlpmItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub
    ''' <summary>
    ''' Code 3 formats as "3.0", and the autoclavable branch keeps 3 and writes the same text.
    ''' </summary>
    Private Sub mnu5L_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size5LItem.Click
        ' Display as 5L
        VSize = 3
        txtVesselSize.Text = VSize.ToString("F1") + " " + LocRM.GetString("Liters")
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub
    ''' <summary>
    ''' Code 5 formats as "5.0"; the autoclavable branch keeps it unchanged.
    ''' </summary>
    Private Sub mnu7L_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size7LItem.Click
        ' Display as 7L
        VSize = 5
        txtVesselSize.Text = VSize.ToString("F1") + " " + LocRM.GetString("Liters")
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub
    ''' <summary>
    ''' Code 10 is shown with the 10L header. On an autoclavable vessel, VesselTypeChanged replaces
    ''' that header with "10" and the liters word; on single use, Case 10 keeps the header.
    ''' </summary>
    Private Sub mnu10L_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Size10LItem.Click
        ' Display as 10L
        VSize = 10
        txtVesselSize.Text = Size10LItem.Header
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnVesselSize.IsChecked = False
        VesselTypeChanged()
    End Sub

    ' Open the context menu for temp control
    Private Sub btnTempControl_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnTempControl.Checked
        ' The temperature menu items uncheck btnTempControl again, so every press reopens this
        ' menu.
        btnTempControl.ContextMenu.IsOpen = True
    End Sub
    ''' <summary>
    ''' Direct drive is Tag 0 and always pairs with ESM80K-C1, matching the autoclavable branch of
    ''' VesselTypeChanged. This handler does not call VesselTypeChanged itself.
    ''' </summary>
    Private Sub mnuDirect_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuDirect.Click
        ' Set Direct Drive
        txtDriveType.Text = LocRM.GetString("sDir")
        btnDrive.Tag = 0
        txtMotorType.Text = "ESM80K-C1"
        bVesselEdit = True
        mbDirty = True
        bVesselChg = True
        btnDrive.IsChecked = False

    End Sub
    ''' <summary>
    ''' Magnetic drive is Tag 1 and pairs with ESM60A, the same pair that the single-use branch of
    ''' VesselTypeChanged forces.
    ''' </summary>
    Private Sub mnuMagnetic_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMagnetic.Click
        ' Set Magnetic Drive
        txtDriveType.Text = LocRM.GetString("sMag")
        btnDrive.Tag = 1
        txtMotorType.Text = "ESM60A"
        bVesselEdit = True
        bVesselChg = True
        mbDirty = True
        btnDrive.IsChecked = False

    End Sub
    ''' <summary>
    ''' Temperature Tags are 0 for jacketed, 1 for heating blanket and 2 for dish. These handlers
    ''' set bVesselEdit and mbDirty but not bVesselChg.
    ''' </summary>
    Private Sub mnuJacketed_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuJacketed.Click
        ' Set Jacketed
        txtTempControl.Text = LocRM.GetString("sJck")
        btnTempControl.Tag = 0
        bVesselEdit = True
        mbDirty = True
        btnTempControl.IsChecked = False
    End Sub
    Private Sub mnuHeatBlanket_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuHeatBlanket.Click
        ' Set Heating Blanket
        txtTempControl.Text = LocRM.GetString("sHB")
        btnTempControl.Tag = 1
        bVesselEdit = True
        mbDirty = True
        btnTempControl.IsChecked = False
    End Sub
    Private Sub mnuSSDish_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSSDish.Click
        ' Set SSD
        txtTempControl.Text = LocRM.GetString("sDish")
        btnTempControl.Tag = 2
        bVesselEdit = True
        mbDirty = True
        btnTempControl.IsChecked = False
    End Sub

    ' Open the context menu for temp sensor set up
    Private Sub btnSensor1_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSensor1.Checked
        ' Each sensor button only opens its own context menu when it becomes checked.
        btnSensor1.ContextMenu.IsOpen = True
    End Sub
    Private Sub btnSensor2_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSensor2.Checked
        btnSensor2.ContextMenu.IsOpen = True
    End Sub
    Private Sub btnSensor3_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSensor3.Checked
        btnSensor3.ContextMenu.IsOpen = True
    End Sub
    Private Sub btnSensor4_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSensor4.Checked
        btnSensor4.ContextMenu.IsOpen = True
    End Sub
    Private Sub btnScan_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnScan.Checked
        ' Writes 2 into _hdwRefreshTimer and unchecks the button at once, so every press raises
        ' Checked again.
        _hdwRefreshTimer = 2
        btnScan.IsChecked = False
    End Sub

    Private Sub btnLang_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLang.Checked
        ' Open the context menu for language set up
        btnLang.ContextMenu.IsOpen = True
    End Sub

    Private Sub btnMonth_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMonth.Checked
        ' DateTimeEditFlag is raised as soon as the month menu opens, before any month is picked.
        DateTimeEditFlag = True
        btnMonth.ContextMenu.IsOpen = True
    End Sub
    Private Sub mnuEng_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuEng.Click
        ' Set language to English
        txtLang.Text = LocRM.GetString("sEnglish")
        ' The chosen language is kept as a LanguageSelection value in btnLang.Tag, and the shown
        ' name comes from the resource manager. No edit flags are set here.
        btnLang.IsChecked = False
        btnLang.Tag = LanguageSelection.English
    End Sub
    Private Sub mnuFr_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuFr.Click
        ' Set language to French
        txtLang.Text = LocRM.GetString("sFrench")
        btnLang.IsChecked = False
        btnLang.Tag = LanguageSelection.French
    End Sub
    Private Sub mnuGer_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuGer.Click
        ' Set language to German
        txtLang.Text = LocRM.GetString("sGerman")
        btnLang.IsChecked = False
        btnLang.Tag = LanguageSelection.German
    End Sub
    Private Sub mnuChi_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuChi.Click
        ' Set language to Chinese
        txtLang.Text = LocRM.GetString("sChinese")
        btnLang.IsChecked = False
        btnLang.Tag = LanguageSelection.Chinese
    End Sub
    Private Sub mnuIta_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuIta.Click
        ' Set language to Italian
        txtLang.Text = LocRM.GetString("sItalian")
        btnLang.IsChecked = False
        btnLang.Tag = LanguageSelection.Italian
    End Sub
    Private Sub mnuSpa_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSpa.Click
        ' Set language to Spanish
        txtLang.Text = LocRM.GetString("sSpanish")
        btnLang.IsChecked = False
        btnLang.Tag = LanguageSelection.Spanish
    End Sub
    Private Sub mnuJan_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuJan.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sJan")
        ' The month number 1 to 12 goes into btnMonth.Tag, while the text holds only the localized
        ' month name.
        btnMonth.Tag = 1
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuFeb_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuFeb.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sFeb")
        btnMonth.Tag = 2
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuMar_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMar.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sMar")
        btnMonth.Tag = 3
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuApr_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuApr.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sApr")
        btnMonth.Tag = 4
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuMay_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuMay.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sMay")
        btnMonth.Tag = 5
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuJun_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuJun.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sJun")
        btnMonth.Tag = 6
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuJul_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuJul.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sJul")
        btnMonth.Tag = 7
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuAug_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuAug.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sAug")
        btnMonth.Tag = 8
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuSep_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuSep.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sSep")
        btnMonth.Tag = 9
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuOct_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuOct.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sOct")
        btnMonth.Tag = 10
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuNov_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuNov.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sNov")
        btnMonth.Tag = 11
        btnMonth.IsChecked = False
    End Sub
    Private Sub mnuDec_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuDec.Click
        ' Set month
        txtMonth.Text = LocRM.GetString("sDec")
        btnMonth.Tag = 12
        btnMonth.IsChecked = False
    End Sub
    Private Sub btnDate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDate.Click
        ' The button is held checked while the modal WinNum dialog is open and is released
        ' afterward. ShowDialog returns Nullable(Of Boolean). A Nothing result makes bRes = True
        ' evaluate to Nothing, which If treats as false, so only an explicit True copies
        ' ReturnValue into the text.
        btnDate.IsChecked = True
        Dim wn As WinNum = New WinNum(sender, False, False)
        wn.SetExistingValue("Date", txtDate.Text)
        wn.SetLimits(1, 31)
        Dim bRes As Nullable(Of Boolean) = wn.ShowDialog()
        If bRes = True Then
            txtDate.Text = CType(wn.ReturnValue, String)
        End If
        btnDate.IsChecked = False
    End Sub
    Private Sub btnYear_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnYear.Click
        ' Same dialog pattern as the day button, with its own limits. A cancelled dialog leaves
        ' txtYear unchanged.
        btnYear.IsChecked = True
        Dim wn As WinNum = New WinNum(sender, False, False)
        wn.SetExistingValue("Year", txtYear.Text)
        wn.SetLimits(2012, 2100)
        Dim bRes As Nullable(Of Boolean) = wn.ShowDialog()
        If bRes = True Then
            txtYear.Text = CType(wn.ReturnValue, String)
        End If
        btnYear.IsChecked = False
    End Sub
    Private Sub btnMinute_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMinute.Click
        ' Minute values are limited to 0 through 59. A cancelled dialog leaves the old text.
        btnMinute.IsChecked = True
        Dim wn As WinNum = New WinNum(sender, False, False)
        wn.SetExistingValue("Minute", txtMinute.Text)
        wn.SetLimits(0, 59)
        Dim bRes As Nullable(Of Boolean) = wn.ShowDialog()
        If bRes = True Then
            txtMinute.Text = CType(wn.ReturnValue, String)
        End If
        btnMinute.IsChecked = False
    End Sub
    Private Sub btnHour_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHour.Click
        ' Hour values are limited to 0 through 23, a 24-hour range. A cancelled dialog leaves the
        ' old text.
        btnHour.IsChecked = True
        Dim wn As WinNum = New WinNum(sender, False, False)
        wn.SetExistingValue("Hour", txtHour.Text)
        wn.SetLimits(0, 23)
        Dim bRes As Nullable(Of Boolean) = wn.ShowDialog()
        If bRes = True Then
            txtHour.Text = CType(wn.ReturnValue, String)
        End If
        btnHour.IsChecked = False
    End Sub

End Class
