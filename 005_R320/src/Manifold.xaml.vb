' Rebuilds the maintenance panel's four sensor rows from the current state of _bf315Unit. For each
' row it sets the label, the model and serial fields, and the visibility and colours of the probe
' button. Row N first reads the probe template ID at loop LPS_1, input IN_(N+3), then the template
' ID at LPS_9, input IN_(N-1), then the SensNSel selection, and last the loop LPS_(N+1). A second
' pass paints the button red with the localised "NONE" when that loop is active with one of five
' listed types but no probe was shown. The old labels and two hardware-module flags are captured
' first, so mbDirty is raised only when a refresh changes one of them and is not the one flagged
' by mbFirstSensRef.
Imports System.Windows.Controls

Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Takes no arguments and returns nothing. It works through the form's controls, the shared
    ''' unit object and the fields Sens1Sel to Sens4Sel, Sens1Type, Sens3Type, mbVolEdit,
    ''' mbFirstSensRef and mbDirty. Rows 1 and 3 follow the same PH/REDOX decision tree, and rows 2
    ''' and 4 follow the same DO tree, so an edit to one row usually needs its twin edited too.
    ''' </summary>
    Private Sub RefreshSensors()
        Dim i As Integer
        Dim LoopActive As Boolean = True
        Dim sSens1 As String
        Dim sSens2 As String
        Dim sSens3 As String
        Dim sSens4 As String

        ' The four labels are captured before they are overwritten with "---" below, because the
        ' change test at the end compares these snapshots with the rebuilt labels. If this capture
        ' came after the reset, every refresh would compare against "---" and mark the panel dirty
        ' whenever any row received a header.
        sSens1 = Me.txtSensor1.Text       'copy existing values
        sSens2 = Me.txtSensor2.Text       'copy existing values
        sSens3 = Me.txtSensor3.Text       'copy existing values
        sSens4 = Me.txtSensor4.Text       'copy existing values

        ' The two hardware-module flags are captured for the same end-of-method comparison. Both
        ' are queried again in that test, so mbDirty is also set if HdwModActive returns a
        ' different value there than it does here.
        Dim bOptpH = _bf315Unit.HdwModActive(clsBF315Unit.HdwModuleId.M_BL_OPTpH) 'copy existing values
        Dim bRecycle As Boolean = _bf315Unit.HdwModActive(clsBF315Unit.HdwModuleId.MU_VA) 'copy existing values

        ' The button is left disabled on every refresh. The yes/no text beside it comes from a
        ' fresh M_BL_OPTpH query, not from bOptpH, and is looked up through the localised strings
        ' "sYes" and "sNo".
        Me.btnOptpH.IsEnabled = False
        If _bf315Unit.HdwModActive(clsBF315Unit.HdwModuleId.M_BL_OPTpH) Then
            Me.txtOptpH.Text = PublicData.LocRM.GetString("sYes")
        Else
            Me.txtOptpH.Text = PublicData.LocRM.GetString("sNo")
        End If
        ' While mbVolEdit is True the volume field is left exactly as it is. Otherwise it shows
        ' yes or no. LoopActive is never changed after its declaration, so the answer follows only
        ' the Active flag of the LPS_VOL loop.
        If mbVolEdit = False Then
            If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_VOL).Active And LoopActive) Then
                Me.txtVolume.Text = PublicData.LocRM.GetString("sYes")
            Else
                Me.txtVolume.Text = PublicData.LocRM.GetString("sNo")
            End If
        End If

        ' Each label falls back to "---". Any row whose tree below matches no branch keeps this
        ' placeholder. For example, row 1 keeps it when no probe is found, Sens1Sel is LT_PH and
        ' Sens1Type is neither IT_PH nor IT_1PH.
        Me.txtSensor1.Text = "---"
        Me.txtSensor2.Text = "---"
        Me.txtSensor3.Text = "---"
        Me.txtSensor4.Text = "---"

        ' Each probe button is reset to hidden with dark gray colours, and its model and serial
        ' fields are emptied. The red "NONE" pass after each row tests Visibility = Hidden to
        ' learn whether a probe was shown, so this reset must run before every row is built.
        Me.btnISM1.Visibility = Windows.Visibility.Hidden
        Me.btnISM1.Background = Me.FindResource("mDarkGray")
        Me.btnISM1.Foreground = Me.FindResource("mAnthrazit")
        Me.txtISM1A.Text = ""
        Me.txtISM1B.Text = ""
        Me.btnISM2.Visibility = Windows.Visibility.Hidden
        Me.btnISM2.Background = Me.FindResource("mDarkGray")
        Me.btnISM2.Foreground = Me.FindResource("mAnthrazit")
        Me.txtISM2A.Text = ""
        Me.txtISM2B.Text = ""
        Me.btnISM3.Visibility = Windows.Visibility.Hidden
        Me.btnISM3.Background = Me.FindResource("mDarkGray")
        Me.btnISM3.Foreground = Me.FindResource("mAnthrazit")
        Me.txtISM3A.Text = ""
        Me.txtISM3B.Text = ""
        Me.btnISM4.Visibility = Windows.Visibility.Hidden
        Me.btnISM4.Background = Me.FindResource("mDarkGray")
        Me.btnISM4.Foreground = Me.FindResource("mAnthrazit")
        Me.txtISM4A.Text = ""
        Me.txtISM4B.Text = ""

        ' This call runs after the reset and before any SensNSel, SensNType or menu item header is
        ' read below. Anything it sets is therefore already in place for those lookups.
        FillSensorCombos()

        ' Row 1 starts from the template ID of the probe at LPS_1/IN_4. IDs 1, 9 and 3 each show
        ' the button and read the model and serial from that same input.
        i = _bf315Unit.ProbeTemplateID(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
        ' Under ID 1, every path shows the button and fills the model and serial from LPS_1/IN_4;
        ' only the header varies. The header is RedoxD when Sens1Sel is LT_DGRX. It is also RedoxD
        ' when Sens1Sel is anything but LT_DGPH and the LPS_2 loop is active with type LT_DGRX.
        ' Every other case gets the PhD header.
        If i = 1 Then
            If (Sens1Sel = clsBF315Loop.LpType.LT_DGPH) Then
                Me.txtSensor1.Text = Sensor1PhDItem.Header
                Me.txtISM1A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                Me.txtISM1B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                Me.btnISM1.Visibility = Windows.Visibility.Visible
            Else
                ' If Sens1Sel is neither digital selection, the probe is still displayed; only the
                ' header choice moves on to the LPS_2 loop.
                If (Sens1Sel = clsBF315Loop.LpType.LT_DGRX) Then
                    Me.txtSensor1.Text = Sensor1RedoxDItem.Header
                    Me.txtISM1A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                    Me.txtISM1B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                    Me.btnISM1.Visibility = Windows.Visibility.Visible
                Else
                    ' The LPS_2 loop type now picks the header. An inactive LPS_2 loop, or one of
                    ' any type other than LT_DGPH and LT_DGRX, still gets the PhD header, because
                    ' template ID 1 alone was enough to display the probe.
                    If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_2).Active = True) Then
                        If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_2).LoopType = clsBF315Loop.LpType.LT_DGPH) Then
                            Me.txtSensor1.Text = Sensor1PhDItem.Header
                            Me.txtISM1A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                            Me.txtISM1B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                            Me.btnISM1.Visibility = Windows.Visibility.Visible
                        ElseIf (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_2).LoopType = clsBF315Loop.LpType.LT_DGRX) Then
                            Me.txtSensor1.Text = Sensor1RedoxDItem.Header
                            Me.txtISM1A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                            Me.txtISM1B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                            Me.btnISM1.Visibility = Windows.Visibility.Visible
                        Else
                            ' Any other LPS_2 type, for example LT_PH, lands here and is shown
                            ' with the PhD header.
                            Me.txtSensor1.Text = Sensor1PhDItem.Header
                            Me.txtISM1A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                            Me.txtISM1B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                            Me.btnISM1.Visibility = Windows.Visibility.Visible
                        End If
                    Else
                        ' LPS_2 is inactive, so the same PhD header and probe details are shown.
                        Me.txtSensor1.Text = Sensor1PhDItem.Header
                        Me.txtISM1A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                        Me.txtISM1B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
                        Me.btnISM1.Visibility = Windows.Visibility.Visible
                    End If
                End If
            End If
        ElseIf i = 9 Then
            Me.txtSensor1.Text = Sensor1Co2DItem.Header
            Me.txtISM1A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
            Me.txtISM1B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
            Me.btnISM1.Visibility = Windows.Visibility.Visible
        ElseIf i = 3 Then
            Me.txtSensor1.Text = Sensor1DoDItem.Header
            Me.txtISM1A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
            Me.txtISM1B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_4)
            Me.btnISM1.Visibility = Windows.Visibility.Visible
        ElseIf _bf315Unit.ProbeTemplateID(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_0) = 31 Then
            Me.txtSensor1.Text = Sensor1OdoItem.Header
            Me.txtISM1A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_0)
            Me.txtISM1B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_0)
            Me.btnISM1.Visibility = Windows.Visibility.Visible
        ElseIf (Sens1Sel = clsBF315Loop.LpType.LT_PH) Then
            ' No probe was found, so the label comes from the selection and the button stays
            ' hidden. The single-line If ... Else If nests, so a Sens1Type outside IT_PH and
            ' IT_1PH assigns nothing and leaves "---".
            If Sens1Type = clsBF315Loop.InType.IT_PH Then Me.txtSensor1.Text = Sensor1PhAItem.Header Else If Sens1Type = clsBF315Loop.InType.IT_1PH Then Me.txtSensor1.Text = Sensor1Ph1Item.Header
        ElseIf (Sens1Sel = clsBF315Loop.LpType.LT_REDOX) Then
            Me.txtSensor1.Text = Sensor1RedoxAItem.Header
        ElseIf (Sens1Sel = clsBF315Loop.LpType.LT_NONE) Then
            ' LT_NONE is labelled explicitly with the none menu item's header rather than being
            ' left as "---".
            Me.txtSensor1.Text = mnuS1none.Header
        Else
            ' When Sens1Sel is none of LT_PH, LT_REDOX or LT_NONE, the LPS_2 loop type is used
            ' with the same mapping. An inactive loop, or any other type, leaves "---".
            If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_2).Active = True) Then
                If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_2).LoopType = clsBF315Loop.LpType.LT_PH) Then
                    If Sens1Type = clsBF315Loop.InType.IT_PH Then Me.txtSensor1.Text = Sensor1PhAItem.Header Else If Sens1Type = clsBF315Loop.InType.IT_1PH Then Me.txtSensor1.Text = Sensor1Ph1Item.Header
                ElseIf (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_2).LoopType = clsBF315Loop.LpType.LT_REDOX) Then
                    Me.txtSensor1.Text = Sensor1RedoxAItem.Header
                End If
            End If
        End If

        ' This is the second pass for row 1. It runs only when no probe branch above made the
        ' button visible. If LPS_2 is then active with one of the listed types, the button is
        ' shown in bkRed and the model field reads the localised "NONE". For example, with an IN_4
        ' ID of 0, no ID 31 at LPS_9/IN_0, and LPS_2 active as LT_SSDO, the button turns red even
        ' though the label came from the selection tree.
        If Me.btnISM1.Visibility = Windows.Visibility.Hidden And _bf315Unit.Loops(clsBF315Unit.LoopId.LPS_2).Active Then
            Select Case _bf315Unit.Loops(clsBF315Unit.LoopId.LPS_2).LoopType
                Case clsBF315Loop.LpType.LT_DGPH, clsBF315Loop.LpType.LT_DGC2, clsBF315Loop.LpType.LT_DGRX, clsBF315Loop.LpType.LT_DGDO,
                     clsBF315Loop.LpType.LT_SSDO
                    Me.btnISM1.Visibility = Windows.Visibility.Visible
                    ' The background set here stays red until the reset at the top of the next
                    ' refresh puts it back to dark gray.
                    Me.btnISM1.Background = Me.FindResource("bkRed")
                    Me.txtISM1A.Foreground = Me.FindResource("btnWhite")
                    Me.txtISM1A.Text = PublicData.LocRM.GetString("NONE")
            End Select
        End If

        ' Row 2 repeats row 1's probe checks on LPS_1/IN_5, with LPS_3 as its loop, and uses the
        ' same PhD/RedoxD choice under ID 1. Its no-probe fallback differs: only LT_DO, from
        ' Sens2Sel or the LPS_3 type, maps to a header, and there is no input-type check like
        ' Sens1Type.
        i = _bf315Unit.ProbeTemplateID(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
        If i = 1 Then
            If (Sens2Sel = clsBF315Loop.LpType.LT_DGPH) Then
                Me.txtSensor2.Text = Sensor2PhDItem.Header
                Me.txtISM2A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                Me.txtISM2B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                Me.btnISM2.Visibility = Windows.Visibility.Visible
            Else
                If (Sens2Sel = clsBF315Loop.LpType.LT_DGRX) Then
                    Me.txtSensor2.Text = Sensor2RedoxDItem.Header
                    Me.txtISM2A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                    Me.txtISM2B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                    Me.btnISM2.Visibility = Windows.Visibility.Visible
                Else
                    ' Inactive LPS_3, or any type other than the two digital ones, gives the PhD
                    ' header.
                    If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_3).Active = True) Then
                        If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_3).LoopType = clsBF315Loop.LpType.LT_DGPH) Then
                            Me.txtSensor2.Text = Sensor2PhDItem.Header
                            Me.txtISM2A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                            Me.txtISM2B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                            Me.btnISM2.Visibility = Windows.Visibility.Visible
                        ElseIf (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_3).LoopType = clsBF315Loop.LpType.LT_DGRX) Then
                            Me.txtSensor2.Text = Sensor2RedoxDItem.Header
                            Me.txtISM2A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                            Me.txtISM2B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                            Me.btnISM2.Visibility = Windows.Visibility.Visible
                        Else
                            Me.txtSensor2.Text = Sensor2PhDItem.Header
                            Me.txtISM2A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                            Me.txtISM2B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                            Me.btnISM2.Visibility = Windows.Visibility.Visible
                        End If
                    Else
                        Me.txtSensor2.Text = Sensor2PhDItem.Header
                        Me.txtISM2A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                        Me.txtISM2B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
                        Me.btnISM2.Visibility = Windows.Visibility.Visible
                    End If
                End If
            End If
        ElseIf i = 9 Then
            Me.txtSensor2.Text = Sensor2Co2DItem.Header
            Me.txtISM2A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
            Me.txtISM2B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
            Me.btnISM2.Visibility = Windows.Visibility.Visible
        ElseIf i = 3 Then
            Me.txtSensor2.Text = Sensor2DoDItem.Header
            Me.txtISM2A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
            Me.txtISM2B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_5)
            Me.btnISM2.Visibility = Windows.Visibility.Visible
        ElseIf _bf315Unit.ProbeTemplateID(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_1) = 31 Then
            Me.txtSensor2.Text = Sensor2OdoItem.Header
            Me.txtISM2A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_1)
            Me.txtISM2B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_1)
            Me.btnISM2.Visibility = Windows.Visibility.Visible
        ElseIf (Sens2Sel = clsBF315Loop.LpType.LT_DO) Then
            Me.txtSensor2.Text = Sensor2DoAItem.Header
        ElseIf (Sens2Sel = clsBF315Loop.LpType.LT_NONE) Then
            ' LT_NONE is labelled with the row 2 none menu header.
            Me.txtSensor2.Text = mnuS2none.Header
        Else
            ' The LPS_3 loop is consulted only when Sens2Sel is neither LT_DO nor LT_NONE. For
            ' example, an active LPS_3 of type LT_PH assigns nothing here, so row 2 keeps "---".
            If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_3).Active = True) Then
                If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_3).LoopType = clsBF315Loop.LpType.LT_DO) Then Me.txtSensor2.Text = Sensor2DoAItem.Header
            End If
        End If


        ' This is the red "NONE" pass for row 2. It is keyed on the LPS_3 loop and the row 2
        ' button, with the same five types.
        If Me.btnISM2.Visibility = Windows.Visibility.Hidden And _bf315Unit.Loops(clsBF315Unit.LoopId.LPS_3).Active Then
            Select Case _bf315Unit.Loops(clsBF315Unit.LoopId.LPS_3).LoopType
                Case clsBF315Loop.LpType.LT_DGPH, clsBF315Loop.LpType.LT_DGC2, clsBF315Loop.LpType.LT_DGRX, clsBF315Loop.LpType.LT_DGDO,
                     clsBF315Loop.LpType.LT_SSDO
                    Me.btnISM2.Visibility = Windows.Visibility.Visible
                    Me.btnISM2.Background = Me.FindResource("bkRed")
                    Me.txtISM2A.Foreground = Me.FindResource("btnWhite")
                    Me.txtISM2A.Text = PublicData.LocRM.GetString("NONE")
            End Select
        End If

        ' Row 3 mirrors row 1. It uses LPS_1/IN_6, the secondary input LPS_9/IN_2, Sens3Sel,
        ' Sens3Type and the loop LPS_4.
        i = _bf315Unit.ProbeTemplateID(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
        If i = 1 Then
            If (Sens3Sel = clsBF315Loop.LpType.LT_DGPH) Then
                Me.txtSensor3.Text = Sensor3PhDItem.Header
                Me.txtISM3A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                Me.txtISM3B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                Me.btnISM3.Visibility = Windows.Visibility.Visible
            Else
                If (Sens3Sel = clsBF315Loop.LpType.LT_DGRX) Then
                    Me.txtSensor3.Text = Sensor3RedoxDItem.Header
                    Me.txtISM3A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                    Me.txtISM3B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                    Me.btnISM3.Visibility = Windows.Visibility.Visible
                Else
                    ' LPS_4 decides the header under ID 1. Inactive, or any type other than
                    ' LT_DGPH or LT_DGRX, gives the PhD header.
                    If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_4).Active = True) Then
                        If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_4).LoopType = clsBF315Loop.LpType.LT_DGPH) Then
                            Me.txtSensor3.Text = Sensor3PhDItem.Header
                            Me.txtISM3A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                            Me.txtISM3B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                            Me.btnISM3.Visibility = Windows.Visibility.Visible
                        ElseIf (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_4).LoopType = clsBF315Loop.LpType.LT_DGRX) Then
                            Me.txtSensor3.Text = Sensor3RedoxDItem.Header
                            Me.txtISM3A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                            Me.txtISM3B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                            Me.btnISM3.Visibility = Windows.Visibility.Visible
                        Else
                            Me.txtSensor3.Text = Sensor3PhDItem.Header
                            Me.txtISM3A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                            Me.txtISM3B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                            Me.btnISM3.Visibility = Windows.Visibility.Visible
                        End If
                    Else
                        Me.txtSensor3.Text = Sensor3PhDItem.Header
                        Me.txtISM3A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                        Me.txtISM3B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
                        Me.btnISM3.Visibility = Windows.Visibility.Visible
                    End If
                End If
            End If
        ElseIf i = 9 Then
            Me.txtSensor3.Text = Sensor3Co2DItem.Header
            Me.txtISM3A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
            Me.txtISM3B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
            Me.btnISM3.Visibility = Windows.Visibility.Visible
        ElseIf i = 3 Then
            Me.txtSensor3.Text = Sensor3DoDItem.Header
            Me.txtISM3A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
            Me.txtISM3B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_6)
            Me.btnISM3.Visibility = Windows.Visibility.Visible
        ElseIf _bf315Unit.ProbeTemplateID(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_2) = 31 Then
            Me.txtSensor3.Text = Sensor3OdoItem.Header
            Me.txtISM3A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_2)
            Me.txtISM3B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_2)
            Me.btnISM3.Visibility = Windows.Visibility.Visible
        ElseIf (Sens3Sel = clsBF315Loop.LpType.LT_PH) Then
            ' A Sens3Type outside IT_PH and IT_1PH leaves "---", as it does in row 1.
            If Sens3Type = clsBF315Loop.InType.IT_PH Then Me.txtSensor3.Text = Sensor3PhAItem.Header Else If Sens3Type = clsBF315Loop.InType.IT_1PH Then Me.txtSensor3.Text = Sensor3Ph1Item.Header
        ElseIf (Sens3Sel = clsBF315Loop.LpType.LT_REDOX) Then
            Me.txtSensor3.Text = Sensor3RedoxAItem.Header
        ElseIf (Sens3Sel = clsBF315Loop.LpType.LT_NONE) Then
            Me.txtSensor3.Text = mnuS3none.Header
        Else
            ' The LPS_4 fallback maps LT_PH and LT_REDOX the same way row 1 maps LPS_2.
            If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_4).Active = True) Then
                If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_4).LoopType = clsBF315Loop.LpType.LT_PH) Then
                    If Sens3Type = clsBF315Loop.InType.IT_PH Then Me.txtSensor3.Text = Sensor3PhAItem.Header Else If Sens3Type = clsBF315Loop.InType.IT_1PH Then Me.txtSensor3.Text = Sensor3Ph1Item.Header
                ElseIf (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_4).LoopType = clsBF315Loop.LpType.LT_REDOX) Then
                    Me.txtSensor3.Text = Sensor3RedoxAItem.Header
                End If
            End If
        End If

        ' This is the red "NONE" pass for row 3. It is keyed on LPS_4.
        If Me.btnISM3.Visibility = Windows.Visibility.Hidden And _bf315Unit.Loops(clsBF315Unit.LoopId.LPS_4).Active Then
            Select Case _bf315Unit.Loops(clsBF315Unit.LoopId.LPS_4).LoopType
                Case clsBF315Loop.LpType.LT_DGPH, clsBF315Loop.LpType.LT_DGC2, clsBF315Loop.LpType.LT_DGRX, clsBF315Loop.LpType.LT_DGDO,
                     clsBF315Loop.LpType.LT_SSDO
                    Me.btnISM3.Visibility = Windows.Visibility.Visible
                    Me.btnISM3.Background = Me.FindResource("bkRed")
                    Me.txtISM3A.Foreground = Me.FindResource("btnWhite")
                    Me.txtISM3A.Text = PublicData.LocRM.GetString("NONE")
            End Select
        End If

        ' Row 4 mirrors row 2. It uses LPS_1/IN_7, the secondary input LPS_9/IN_3, Sens4Sel and
        ' the loop LPS_5.
        i = _bf315Unit.ProbeTemplateID(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
        If i = 1 Then
            If (Sens4Sel = clsBF315Loop.LpType.LT_DGPH) Then
                Me.txtSensor4.Text = Sensor4PhDItem.Header
                Me.txtISM4A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                Me.txtISM4B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                Me.btnISM4.Visibility = Windows.Visibility.Visible
            Else
                If (Sens4Sel = clsBF315Loop.LpType.LT_DGRX) Then
                    Me.txtSensor4.Text = Sensor4RedoxDItem.Header
                    Me.txtISM4A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                    Me.txtISM4B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                    Me.btnISM4.Visibility = Windows.Visibility.Visible
                Else
                    ' LPS_5 decides the header under ID 1, with the PhD header as the default.
                    If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_5).Active = True) Then
                        If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_5).LoopType = clsBF315Loop.LpType.LT_DGPH) Then
                            Me.txtSensor4.Text = Sensor4PhDItem.Header
                            Me.txtISM4A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                            Me.txtISM4B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                            Me.btnISM4.Visibility = Windows.Visibility.Visible
                        ElseIf (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_5).LoopType = clsBF315Loop.LpType.LT_DGRX) Then
                            Me.txtSensor4.Text = Sensor4RedoxDItem.Header
                            Me.txtISM4A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                            Me.txtISM4B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                            Me.btnISM4.Visibility = Windows.Visibility.Visible
                        Else
                            Me.txtSensor4.Text = Sensor4PhDItem.Header
                            Me.txtISM4A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                            Me.txtISM4B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                            Me.btnISM4.Visibility = Windows.Visibility.Visible
                        End If
                    Else
                        Me.txtSensor4.Text = Sensor4PhDItem.Header
                        Me.txtISM4A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                        Me.txtISM4B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
                        Me.btnISM4.Visibility = Windows.Visibility.Visible
                    End If
                End If
            End If
        ElseIf i = 9 Then
            Me.txtSensor4.Text = Sensor4Co2DItem.Header
            Me.txtISM4A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
            Me.txtISM4B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
            Me.btnISM4.Visibility = Windows.Visibility.Visible
        ElseIf i = 3 Then
            Me.txtSensor4.Text = Sensor4DoDItem.Header
            Me.txtISM4A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
            Me.txtISM4B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_1, clsBF315Unit.LoopInputNum.IN_7)
            Me.btnISM4.Visibility = Windows.Visibility.Visible
        ElseIf _bf315Unit.ProbeTemplateID(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_3) = 31 Then
            Me.txtSensor4.Text = Sensor4OdoItem.Header
            Me.txtISM4A.Text = _bf315Unit.ProbeModelNumber(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_3)
            Me.txtISM4B.Text = _bf315Unit.ProbeSerialNumber(clsBF315Unit.LoopId.LPS_9, clsBF315Unit.LoopInputNum.IN_3)
            Me.btnISM4.Visibility = Windows.Visibility.Visible
        ElseIf (Sens4Sel = clsBF315Loop.LpType.LT_DO) Then
            Me.txtSensor4.Text = Sensor4DoAItem.Header
        ElseIf (Sens4Sel = clsBF315Loop.LpType.LT_NONE) Then
            Me.txtSensor4.Text = mnuS4none.Header
        Else
            ' Only an active LPS_5 of type LT_DO labels row 4 here. Anything else leaves "---".
            If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_5).Active = True) Then
                If (_bf315Unit.Loops(clsBF315Unit.LoopId.LPS_5).LoopType = clsBF315Loop.LpType.LT_DO) Then Me.txtSensor4.Text = Sensor4DoAItem.Header
            End If
        End If

        ' This is the red "NONE" pass for row 4. It is keyed on LPS_5.
        If Me.btnISM4.Visibility = Windows.Visibility.Hidden And _bf315Unit.Loops(clsBF315Unit.LoopId.LPS_5).Active Then
            Select Case _bf315Unit.Loops(clsBF315Unit.LoopId.LPS_5).LoopType
                Case clsBF315Loop.LpType.LT_DGPH, clsBF315Loop.LpType.LT_DGC2, clsBF315Loop.LpType.LT_DGRX, clsBF315Loop.LpType.LT_DGDO,
                     clsBF315Loop.LpType.LT_SSDO
                    Me.btnISM4.Visibility = Windows.Visibility.Visible
                    Me.btnISM4.Background = Me.FindResource("bkRed")
                    Me.txtISM4A.Foreground = Me.FindResource("btnWhite")
                    Me.txtISM4A.Text = PublicData.LocRM.GetString("NONE")
            End Select
        End If

        ' This call runs once all four labels and buttons are final. Because the change test comes
        ' after it, any label it alters is counted in that comparison.
        CheckDuplicateSensors()

        ' On the refresh where mbFirstSensRef is True, the flag is cleared and the method returns
        ' before the change test. That refresh has already built the whole display but never sets
        ' mbDirty. Every later call reaches the test.
        If mbFirstSensRef = True Then
            mbFirstSensRef = False
            Exit Sub
        End If

        ' The Or operators do not short-circuit, so every comparison and both HdwModActive queries
        ' run on each pass. For example, row 2 showing "---" before and the DoA header now makes
        ' sSens2 differ, so mbDirty becomes True.
        If (sSens1 <> Me.txtSensor1.Text) Or (sSens2 <> Me.txtSensor2.Text) Or (sSens3 <> Me.txtSensor3.Text) Or
           (sSens4 <> Me.txtSensor4.Text) Or (bOptpH <> _bf315Unit.HdwModActive(clsBF315Unit.HdwModuleId.M_BL_OPTpH)) Or
           bRecycle <> _bf315Unit.HdwModActive(clsBF315Unit.HdwModuleId.MU_VA) Then
            ' mbDirty is only ever raised here, never cleared. A later refresh that brings the
            ' labels back to their old text leaves it True.
            mbDirty = True
        End If

    End Sub


End Class
