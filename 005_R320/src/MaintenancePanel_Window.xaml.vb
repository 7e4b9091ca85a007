' Builds the sensor drop-down menus of a WPF maintenance panel from probe template IDs read off
' the unit, and turns each menu choice into loop settings that are later saved. FillSensorCombos
' must run before the menus open: it clears each menu and adds only the items that match what the
' unit reports for that sensor. Each click handler writes the chosen header into the sensor's text
' box and stores a loop type in the matching SensNSel field. Every selection also sets mbDirty.
' The Closed handlers keep each toggle button in step with its popup, and SaveSettings stores the
' chosen language before building the config file.
Imports System.Windows

Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Handles four sensors with the same pattern. Sensor N reads its template from module 1,
    ''' channel N+3, that is (1,4) through (1,7). It falls back to module 9, channel N-1, that is
    ''' (9,0) through (9,3). Each sensor has its own Try block, so a failed read on one sensor still
    ''' lets the others fill.
    ''' </summary>
    Private Sub FillSensorCombos()

        ' Clearing first lets the same MenuItem objects be added again when this method runs more
        ' than once. A MenuItem that is still in an Items collection cannot be added a second
        ' time.
        mnuSensor1.Items.Clear()
        mnuSensor2.Items.Clear()
        mnuSensor3.Items.Clear()
        mnuSensor4.Items.Clear()

        Dim TemplateID As System.Int32 = 0

        ' Any exception from a unit read is swallowed. The menu then keeps only what was added
        ' before the failure. If ProbeTemplateID throws, no item has been added yet, so that
        ' sensor's menu is left empty.
        Try
            'S1 is 04
            TemplateID = _bf315Unit.ProbeTemplateID(1, 4)
            ' The template values are tested in order 1, 9, 3. The module 9 query runs only when
            ' none of them matched. Example: ProbeTemplateID(1,4) returns 5 and
            ' ProbeTemplateID(9,0) returns 31, so the menu holds Sensor1OdoItem alone. If the
            ' second call returns anything else, the four default items are used.
            If TemplateID = 1 Then
                mnuSensor1.Items.Add(Sensor1PhDItem)
                mnuSensor1.Items.Add(Sensor1RedoxDItem)
            ElseIf TemplateID = 9 Then
                mnuSensor1.Items.Add(Sensor1Co2DItem)
            ElseIf TemplateID = 3 Then
                mnuSensor1.Items.Add(Sensor1DoDItem)
            ElseIf _bf315Unit.ProbeTemplateID(9, 0) = 31 Then
                mnuSensor1.Items.Add(Sensor1OdoItem)          'analog ODO
                'replace default menu with ODO options
            Else
                ' This default list for sensor 1 offers "none" plus three analog choices. Two of
                ' those choices are pH items that differ only in the Sens1Type they set.
                mnuSensor1.Items.Add(mnuS1none)
                mnuSensor1.Items.Add(Sensor1PhAItem)
                mnuSensor1.Items.Add(Sensor1Ph1Item)
                mnuSensor1.Items.Add(Sensor1RedoxAItem)
            End If

        Catch ex As Exception
            'do nothing

        End Try

        ' The reset happens before the next Try block. If ProbeTemplateID throws, TemplateID
        ' therefore holds 0 rather than sensor 1's value. It is not read again after a failure in
        ' any case.
        TemplateID = 0
        Try
            'S2 is 05
            TemplateID = _bf315Unit.ProbeTemplateID(1, 5)
            If TemplateID = 1 Then
                mnuSensor2.Items.Add(Sensor2PhDItem)
                mnuSensor2.Items.Add(Sensor2RedoxDItem)
            ElseIf TemplateID = 9 Then
                mnuSensor2.Items.Add(Sensor2Co2DItem)
            ElseIf TemplateID = 3 Then
                mnuSensor2.Items.Add(Sensor2DoDItem)
            ElseIf _bf315Unit.ProbeTemplateID(9, 1) = 31 Then
                mnuSensor2.Items.Add(Sensor2OdoItem)          'analog ODO
                'replace default menu with ODO options
            Else
                ' Sensor 2's default list differs from sensor 1's. It offers only "none" and the
                ' analog DO item, not the pH and redox choices.
                mnuSensor2.Items.Add(mnuS2none)
                mnuSensor2.Items.Add(Sensor2DoAItem)          'analog DO
            End If

        Catch ex As Exception
            'do nothing

        End Try

        TemplateID = 0
        Try
            'S3 is 06
            TemplateID = _bf315Unit.ProbeTemplateID(1, 6)
            If TemplateID = 1 Then
                mnuSensor3.Items.Add(Sensor3PhDItem)
                mnuSensor3.Items.Add(Sensor3RedoxDItem)
            ElseIf TemplateID = 9 Then
                mnuSensor3.Items.Add(Sensor3Co2DItem)
            ElseIf TemplateID = 3 Then
                mnuSensor3.Items.Add(Sensor3DoDItem)
            ElseIf _bf315Unit.ProbeTemplateID(9, 2) = 31 Then
                mnuSensor3.Items.Add(Sensor3OdoItem)          '' analog ODO is module 9 channel 2
                'replace default menu with ODO options
            Else
                ' Sensor 3's default list mirrors sensor 1's, with the same four kinds of item.
                mnuSensor3.Items.Add(mnuS3none)
                mnuSensor3.Items.Add(Sensor3PhAItem)
                mnuSensor3.Items.Add(Sensor3Ph1Item)
                mnuSensor3.Items.Add(Sensor3RedoxAItem)
            End If

        Catch ex As Exception
            'do nothing

        End Try

        TemplateID = 0
        Try
            'S4 is 07
            TemplateID = _bf315Unit.ProbeTemplateID(1, 7)
            If TemplateID = 1 Then
                mnuSensor4.Items.Add(Sensor4PhDItem)
                mnuSensor4.Items.Add(Sensor4RedoxDItem)
            ElseIf TemplateID = 9 Then
                mnuSensor4.Items.Add(Sensor4Co2DItem)
            ElseIf TemplateID = 3 Then
                mnuSensor4.Items.Add(Sensor4DoDItem)
            ElseIf _bf315Unit.ProbeTemplateID(9, 3) = 31 Then
                mnuSensor4.Items.Add(Sensor4OdoItem)          '' analog ODO is module 9 channel 3
                'replace default menu with ODO options
            Else
                ' Sensor 4's default list mirrors sensor 2's: "none" and analog DO only.
                mnuSensor4.Items.Add(mnuS4none)
                mnuSensor4.Items.Add(Sensor4DoAItem)
            End If

        Catch ex As Exception
            'do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Choosing "none" sets LT_NONE and hides the ISM button, because no probe identity applies.
    ''' Sens1Type is left as it was.
    ''' </summary>
    Private Sub mnuS1none_Click(sender As Object, e As RoutedEventArgs) Handles mnuS1none.Click
        txtSensor1.Text = "---"
        btnSensor1.IsChecked = False
        Sens1Sel = clsBF315Loop.LpType.LT_NONE
        btnISM1.Visibility = Visibility.Hidden
        ' mbDirty is raised by every selection handler in this class to mark an unsaved change.
        ' The Closed handlers do not raise it.
        mbDirty = True

    End Sub

    ''' <summary>
    ''' Both analog pH items store LT_PH in Sens1Sel. Sens1Type is the only thing that tells them
    ''' apart: this item sets IT_PH and the Ph1 item sets IT_1PH.
    ''' </summary>
    Private Sub mnuS1pHA_Click(sender As Object, e As RoutedEventArgs) Handles Sensor1PhAItem.Click
        txtSensor1.Text = Sensor1PhAItem.Header
        btnSensor1.IsChecked = False
        Sens1Sel = clsBF315Loop.LpType.LT_PH
        Sens1Type = clsBF315Loop.InType.IT_PH
        btnISM1.Visibility = Visibility.Hidden
        mbDirty = True

    End Sub

    Private Sub mnuS1pH1_Click(sender As Object, e As RoutedEventArgs) Handles Sensor1Ph1Item.Click
        txtSensor1.Text = Sensor1Ph1Item.Header
        btnSensor1.IsChecked = False
        Sens1Sel = clsBF315Loop.LpType.LT_PH
        Sens1Type = clsBF315Loop.InType.IT_1PH
        btnISM1.Visibility = Visibility.Hidden
        mbDirty = True

    End Sub
    ''' <summary>
    ''' The digital handlers read the model and serial number from address (1,4), the same address
    ''' FillSensorCombos used for sensor 1's template. The ISM button is shown only after both text
    ''' boxes are filled. Digital choices do not change Sens1Type.
    ''' </summary>
    Private Sub mnuS1pHD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor1PhDItem.Click
        txtSensor1.Text = Sensor1PhDItem.Header
        btnSensor1.IsChecked = False
        Sens1Sel = clsBF315Loop.LpType.LT_DGPH
        mbDirty = True
        txtISM1A.Text = _bf315Unit.ProbeModelNumber(1, 4)
        txtISM1B.Text = _bf315Unit.ProbeSerialNumber(1, 4)
        btnISM1.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Analog redox sets LT_REDOX but does not touch Sens1Type. Any value left by an earlier pH
    ''' choice stays in place.
    ''' </summary>
    Private Sub mnuS1RdxA_Click(sender As Object, e As RoutedEventArgs) Handles Sensor1RedoxAItem.Click
        txtSensor1.Text = Sensor1RedoxAItem.Header
        btnSensor1.IsChecked = False
        Sens1Sel = clsBF315Loop.LpType.LT_REDOX
        btnISM1.Visibility = Visibility.Hidden
        mbDirty = True
    End Sub

    ''' <summary>
    ''' The redox, DO and CO2 digital handlers repeat the digital pH pattern. They differ only in
    ''' the loop type stored: LT_DGRX, LT_DGDO and LT_DGC2.
    ''' </summary>
    Private Sub mnuS1RdxD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor1RedoxDItem.Click
        txtSensor1.Text = Sensor1RedoxDItem.Header
        btnSensor1.IsChecked = False
        Sens1Sel = clsBF315Loop.LpType.LT_DGRX
        mbDirty = True
        txtISM1A.Text = _bf315Unit.ProbeModelNumber(1, 4)
        txtISM1B.Text = _bf315Unit.ProbeSerialNumber(1, 4)
        btnISM1.Visibility = Visibility.Visible
    End Sub

    Private Sub mnuS1DOD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor1DoDItem.Click
        txtSensor1.Text = Sensor1DoDItem.Header
        btnSensor1.IsChecked = False
        Sens1Sel = clsBF315Loop.LpType.LT_DGDO
        mbDirty = True
        txtISM1A.Text = _bf315Unit.ProbeModelNumber(1, 4)
        txtISM1B.Text = _bf315Unit.ProbeSerialNumber(1, 4)
        btnISM1.Visibility = Visibility.Visible

    End Sub
    Private Sub mnuS1CO2D_Click(sender As Object, e As RoutedEventArgs) Handles Sensor1Co2DItem.Click
        txtSensor1.Text = Sensor1Co2DItem.Header
        btnSensor1.IsChecked = False
        Sens1Sel = clsBF315Loop.LpType.LT_DGC2
        mbDirty = True
        txtISM1A.Text = _bf315Unit.ProbeModelNumber(1, 4)
        txtISM1B.Text = _bf315Unit.ProbeSerialNumber(1, 4)
        btnISM1.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Analog DO for sensor 2 stores LT_DO. No Sens2Type is set in this class.
    ''' </summary>
    Private Sub mnuS2DOA_Click(sender As Object, e As RoutedEventArgs) Handles Sensor2DoAItem.Click
        txtSensor2.Text = Sensor2DoAItem.Header
        btnSensor2.IsChecked = False
        Sens2Sel = clsBF315Loop.LpType.LT_DO
        btnISM2.Visibility = Visibility.Hidden
        mbDirty = True
    End Sub

    ''' <summary>
    ''' Sensor 2's digital handlers read the model and serial number from (1,5), matching its
    ''' template address.
    ''' </summary>
    Private Sub mnuS2DOD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor2DoDItem.Click
        txtSensor2.Text = Sensor2DoDItem.Header
        btnSensor2.IsChecked = False
        Sens2Sel = clsBF315Loop.LpType.LT_DGDO
        mbDirty = True
        txtISM2A.Text = _bf315Unit.ProbeModelNumber(1, 5)
        txtISM2B.Text = _bf315Unit.ProbeSerialNumber(1, 5)
        btnISM2.Visibility = Visibility.Visible
    End Sub

    Private Sub mnuS2pHD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor2PhDItem.Click
        txtSensor2.Text = Sensor2PhDItem.Header
        btnSensor2.IsChecked = False
        Sens2Sel = clsBF315Loop.LpType.LT_DGPH
        mbDirty = True
        txtISM2A.Text = _bf315Unit.ProbeModelNumber(1, 5)
        txtISM2B.Text = _bf315Unit.ProbeSerialNumber(1, 5)
        btnISM2.Visibility = Visibility.Visible

    End Sub

    Private Sub mnuS2RdxD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor2RedoxDItem.Click
        txtSensor2.Text = Sensor2RedoxDItem.Header
        btnSensor2.IsChecked = False
        Sens2Sel = clsBF315Loop.LpType.LT_DGRX
        mbDirty = True
        txtISM2A.Text = _bf315Unit.ProbeModelNumber(1, 5)
        txtISM2B.Text = _bf315Unit.ProbeSerialNumber(1, 5)
        btnISM2.Visibility = Visibility.Visible

    End Sub

    Private Sub mnuS2CO2D_Click(sender As Object, e As RoutedEventArgs) Handles Sensor2Co2DItem.Click
        txtSensor2.Text = Sensor2Co2DItem.Header
        btnSensor2.IsChecked = False
        Sens2Sel = clsBF315Loop.LpType.LT_DGC2
        mbDirty = True
        txtISM2A.Text = _bf315Unit.ProbeModelNumber(1, 5)
        txtISM2B.Text = _bf315Unit.ProbeSerialNumber(1, 5)
        btnISM2.Visibility = Visibility.Visible

    End Sub

    Private Sub mnuS2none_Click(sender As Object, e As RoutedEventArgs) Handles mnuS2none.Click
        txtSensor2.Text = "---"
        btnSensor2.IsChecked = False
        Sens2Sel = clsBF315Loop.LpType.LT_NONE
        btnISM2.Visibility = Visibility.Hidden
        mbDirty = True
    End Sub

    ''' <summary>
    ''' Sensor 3's handlers mirror sensor 1's. They use Sens3Sel, Sens3Type, the ISM3 controls and
    ''' address (1,6).
    ''' </summary>
    Private Sub mnuS3none_Click(sender As Object, e As RoutedEventArgs) Handles mnuS3none.Click
        txtSensor3.Text = "---"
        btnSensor3.IsChecked = False
        Sens3Sel = clsBF315Loop.LpType.LT_NONE
        btnISM3.Visibility = Visibility.Hidden
        mbDirty = True
    End Sub

    Private Sub mnuS3pHA_Click(sender As Object, e As RoutedEventArgs) Handles Sensor3PhAItem.Click
        txtSensor3.Text = Sensor3PhAItem.Header
        btnSensor3.IsChecked = False
        Sens3Sel = clsBF315Loop.LpType.LT_PH
        Sens3Type = clsBF315Loop.InType.IT_PH
        btnISM3.Visibility = Visibility.Hidden
        mbDirty = True

    End Sub

    Private Sub mnuS3pH1_Click(sender As Object, e As RoutedEventArgs) Handles Sensor3Ph1Item.Click
        txtSensor3.Text = Sensor3Ph1Item.Header
        btnSensor3.IsChecked = False
        Sens3Sel = clsBF315Loop.LpType.LT_PH
        Sens3Type = clsBF315Loop.InType.IT_1PH
        btnISM3.Visibility = Visibility.Hidden
        mbDirty = True

    End Sub

    Private Sub mnuS3pHD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor3PhDItem.Click
        txtSensor3.Text = Sensor3PhDItem.Header
        btnSensor3.IsChecked = False
        Sens3Sel = clsBF315Loop.LpType.LT_DGPH
        mbDirty = True
        txtISM3A.Text = _bf315Unit.ProbeModelNumber(1, 6)
        txtISM3B.Text = _bf315Unit.ProbeSerialNumber(1, 6)
        btnISM3.Visibility = Visibility.Visible

    End Sub

    Private Sub mnuS3RdxA_Click(sender As Object, e As RoutedEventArgs) Handles Sensor3RedoxAItem.Click
        txtSensor3.Text = Sensor3RedoxAItem.Header
        btnSensor3.IsChecked = False
        Sens3Sel = clsBF315Loop.LpType.LT_REDOX
        btnISM3.Visibility = Visibility.Hidden
        mbDirty = True
    End Sub

    Private Sub mnuS3RdxD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor3RedoxDItem.Click
        txtSensor3.Text = Sensor3RedoxDItem.Header
        btnSensor3.IsChecked = False
        Sens3Sel = clsBF315Loop.LpType.LT_DGRX
        mbDirty = True
        txtISM3A.Text = _bf315Unit.ProbeModelNumber(1, 6)
        txtISM3B.Text = _bf315Unit.ProbeSerialNumber(1, 6)
        btnISM3.Visibility = Visibility.Visible
    End Sub

    Private Sub mnuS3RDOD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor3DoDItem.Click
        txtSensor3.Text = Sensor3DoDItem.Header
        btnSensor3.IsChecked = False
        Sens3Sel = clsBF315Loop.LpType.LT_DGDO
        mbDirty = True
        txtISM3A.Text = _bf315Unit.ProbeModelNumber(1, 6)
        txtISM3B.Text = _bf315Unit.ProbeSerialNumber(1, 6)
        btnISM3.Visibility = Visibility.Visible

    End Sub
    Private Sub mnuS3CO2D_Click(sender As Object, e As RoutedEventArgs) Handles Sensor3Co2DItem.Click
        txtSensor3.Text = Sensor3Co2DItem.Header
        btnSensor3.IsChecked = False
        Sens3Sel = clsBF315Loop.LpType.LT_DGC2
        mbDirty = True
        txtISM3A.Text = _bf315Unit.ProbeModelNumber(1, 6)
        txtISM3B.Text = _bf315Unit.ProbeSerialNumber(1, 6)
        btnISM3.Visibility = Visibility.Visible

    End Sub
    ''' <summary>
    ''' Sensor 4's digital handlers read from (1,7). Its analog choice is DO, as for sensor 2.
    ''' </summary>
    Private Sub mnuS4CO2D_Click(sender As Object, e As RoutedEventArgs) Handles Sensor4Co2DItem.Click
        txtSensor4.Text = Sensor4Co2DItem.Header
        btnSensor4.IsChecked = False
        Sens4Sel = clsBF315Loop.LpType.LT_DGC2
        mbDirty = True
        txtISM4A.Text = _bf315Unit.ProbeModelNumber(1, 7)
        txtISM4B.Text = _bf315Unit.ProbeSerialNumber(1, 7)
        btnISM4.Visibility = Visibility.Visible

    End Sub
    ''' <summary>
    ''' Like sensor 2's analog DO, this stores LT_DO, hides the ISM button and leaves any type field
    ''' alone.
    ''' </summary>
    Private Sub mnuS4DOA_Click(sender As Object, e As RoutedEventArgs) Handles Sensor4DoAItem.Click
        txtSensor4.Text = Sensor4DoAItem.Header
        btnSensor4.IsChecked = False
        Sens4Sel = clsBF315Loop.LpType.LT_DO
        btnISM4.Visibility = Visibility.Hidden
        mbDirty = True

    End Sub

    Private Sub mnuS4DOD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor4DoDItem.Click
        txtSensor4.Text = Sensor4DoDItem.Header
        btnSensor4.IsChecked = False
        Sens4Sel = clsBF315Loop.LpType.LT_DGDO
        mbDirty = True
        txtISM4A.Text = _bf315Unit.ProbeModelNumber(1, 7)
        txtISM4B.Text = _bf315Unit.ProbeSerialNumber(1, 7)
        btnISM4.Visibility = Visibility.Visible

    End Sub

    Private Sub mnuS4none_Click(sender As Object, e As RoutedEventArgs) Handles mnuS4none.Click
        txtSensor4.Text = "---"
        btnSensor4.IsChecked = False
        Sens4Sel = clsBF315Loop.LpType.LT_NONE
        btnISM4.Visibility = Visibility.Hidden
        mbDirty = True
    End Sub


    Private Sub mnuS4pHD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor4PhDItem.Click
        txtSensor4.Text = Sensor4PhDItem.Header
        btnSensor4.IsChecked = False
        Sens4Sel = clsBF315Loop.LpType.LT_DGPH
        mbDirty = True
        txtISM4A.Text = _bf315Unit.ProbeModelNumber(1, 7)
        txtISM4B.Text = _bf315Unit.ProbeSerialNumber(1, 7)
        btnISM4.Visibility = Visibility.Visible

    End Sub

    Private Sub mnuS4RdxD_Click(sender As Object, e As RoutedEventArgs) Handles Sensor4RedoxDItem.Click
        txtSensor4.Text = Sensor4RedoxDItem.Header
        btnSensor4.IsChecked = False
        Sens4Sel = clsBF315Loop.LpType.LT_DGRX
        mbDirty = True
        txtISM4A.Text = _bf315Unit.ProbeModelNumber(1, 7)
        txtISM4B.Text = _bf315Unit.ProbeSerialNumber(1, 7)
        btnISM4.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' The menu can close without a choice, for example by clicking outside it. Unchecking here
    ''' stops the toggle button from staying pressed. When an item is clicked, the button is
    ''' unchecked twice, which has no further effect.
    ''' </summary>
    Private Sub mnuSensor1_Closed(sender As Object, e As RoutedEventArgs) Handles mnuSensor1.Closed
        btnSensor1.IsChecked = False
    End Sub
    Private Sub mnuSensor2_Closed(sender As Object, e As RoutedEventArgs) Handles mnuSensor2.Closed
        btnSensor2.IsChecked = False
    End Sub
    Private Sub mnuSensor3_Closed(sender As Object, e As RoutedEventArgs) Handles mnuSensor3.Closed
        btnSensor3.IsChecked = False
    End Sub
    Private Sub mnuSensor4_Closed(sender As Object, e As RoutedEventArgs) Handles mnuSensor4.Closed
        btnSensor4.IsChecked = False
    End Sub

    ''' <summary>
    ''' The month, drive, temperature control, vessel, and language menus use the same rule: each
    ''' popup's Closed event releases its own toggle button.
    ''' </summary>
    Private Sub mnuMonth_Closed(sender As Object, e As RoutedEventArgs) Handles mnuMonth.Closed
        btnMonth.IsChecked = False
    End Sub

    Private Sub mnuDrive_Closed(sender As Object, e As RoutedEventArgs) Handles mnuDrive.Closed
        btnDrive.IsChecked = False
    End Sub

    Private Sub mnuTempControl_Closed(sender As Object, e As RoutedEventArgs) Handles mnuTempControl.Closed
        btnTempControl.IsChecked = False
    End Sub

    Private Sub mnuVesselType_Closed(sender As Object, e As RoutedEventArgs) Handles mnuVesselType.Closed
        btnVesselType.IsChecked = False
    End Sub

    Private Sub mnuVesselSize_Closed(sender As Object, e As RoutedEventArgs) Handles mnuVesselSize.Closed
        btnVesselSize.IsChecked = False
    End Sub

    Private Sub mnuLang_Closed(sender As Object, e As RoutedEventArgs) Handles mnuLang.Closed
        btnLang.IsChecked = False
    End Sub

    ''' <summary>
    ''' Writes the pending panel choices out. It does not clear mbDirty.
    ''' </summary>
    Private Sub SaveSettings()
        ' The language picked in the menu (btnLang.Tag) is the one LocalizeForm applies at the next start.
        If btnLang.Tag IsNot Nothing Then MainIni.Language = btnLang.Tag
        ' BuildConfigFile runs after the language assignment, whether or not btnLang.Tag held a
        ' value. When Tag is Nothing, MainIni.Language keeps its previous value.
        BuildConfigFile()

    End Sub


End Class
