' Refreshes the gas-flow section of the maintenance panel from the current unit settings in
' _bf315Unit. It first disables the eight gas-flow buttons and saves the current TMFC, overlay and
' range texts. It then rewrites the TMFC count, overlay flag and the two flow-range texts. Finally
' it compares the new texts with the saved ones and sets mbDirty, except on the first refresh,
' which only clears mbFirstGasFRef.
Imports System

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation


Partial Public Class MaintenancePanel
    Inherits UserControl

#Region " Declarations "

#End Region

    Private Sub RefreshGasFlow()
        ' This method disables all eight buttons and never re-enables them.
        btnTMFCs.IsEnabled = False
        btnOvlyTMFC.IsEnabled = False
        btnOvlyRng.IsEnabled = False
        btnRange.IsEnabled = False
        btnISM1.IsEnabled = False
        btnISM2.IsEnabled = False
        btnISM3.IsEnabled = False
        btnISM4.IsEnabled = False

        ' save to detect if something is changed by user
        Dim sTmp As String = txtTMFCs.Text
        Dim sTmpOvly As String = txtOvlyTMFC.Text
        Dim sTmpRange As String = txtRange.Text
        ' The configured TMFC count, compared below with the count that SpargeConfig implies.
        Dim iTmp As Integer = _bf315Unit.NumTMFCs

        ' "FAULT" and any unrecognised SpargeConfig both show the one-TMFC menu header and expect
        ' a count of 1. A mismatch paints the button red with white text, and a match paints it
        ' dark gray.
        If _bf315Unit.SpargeConfig = "FAULT" Then
            txtTMFCs.Text = mnu1TMFC.Header
            If iTmp <> 1 Then
                btnTMFCs.Background = TryCast(FindResource("bkRed"), Brush)
                btnTMFCs.Foreground = TryCast(FindResource("btnWhite"), Brush)
            Else
                btnTMFCs.Background = TryCast(FindResource("mDarkGray"), Brush)
                btnTMFCs.Foreground = TryCast(FindResource("mAnthrazit"), Brush)
            End If
        ElseIf _bf315Unit.SpargeConfig = "3TMFC" Then
            txtTMFCs.Text = mnu3TMFC.Header
            If iTmp <> 3 Then
                btnTMFCs.Background = TryCast(FindResource("bkRed"), Brush)
                btnTMFCs.Foreground = TryCast(FindResource("btnWhite"), Brush)
            Else
                btnTMFCs.Background = TryCast(FindResource("mDarkGray"), Brush)
                btnTMFCs.Foreground = TryCast(FindResource("mAnthrazit"), Brush)
            End If

        ElseIf _bf315Unit.SpargeConfig = "4TMFC" Then
            txtTMFCs.Text = mnu4TMFC.Header
            If iTmp <> 4 Then
                btnTMFCs.Background = TryCast(FindResource("bkRed"), Brush)
                btnTMFCs.Foreground = TryCast(FindResource("btnWhite"), Brush)
            Else
                btnTMFCs.Background = TryCast(FindResource("mDarkGray"), Brush)
                btnTMFCs.Foreground = TryCast(FindResource("mAnthrazit"), Brush)
            End If
        Else
            txtTMFCs.Text = mnu1TMFC.Header
            If iTmp <> 1 Then
                btnTMFCs.Background = TryCast(FindResource("bkRed"), Brush)
                btnTMFCs.Foreground = TryCast(FindResource("btnWhite"), Brush)
            Else
                btnTMFCs.Background = TryCast(FindResource("mDarkGray"), Brush)
                btnTMFCs.Foreground = TryCast(FindResource("mAnthrazit"), Brush)
            End If

        End If

        ' The overlay range button is only visible when an overlay TMFC is configured. Hidden
        ' keeps its layout space.
        If _bf315Unit.OverlayTMFC Then
            txtOvlyTMFC.Text = PublicData.LocRM.GetString("sYes")
            btnOvlyRng.Visibility = Windows.Visibility.Visible
        Else
            txtOvlyTMFC.Text = PublicData.LocRM.GetString("sNo")
            btnOvlyRng.Visibility = Windows.Visibility.Hidden
        End If

        Dim fTmp As Single = _bf315Unit.TMFCRange
        ' The low end is the full-scale range divided by the turndown value at index 10. For
        ' example, a range of 10 with a turndown of 50 gives "0.20 - 10.0".
        Dim fTurnDown As Single = fTmp / _bf315Unit.HdwTMFCTurnDown(10)

        If fTmp > 5 Then
            txtRange.Text = fTurnDown.ToString("F2") & " - " & fTmp.ToString("F1")
        Else
            ' Ranges of 5 or less get one more decimal. For example, a range of 2 with a turndown
            ' of 50 gives "0.040 - 2.00".
            txtRange.Text = fTurnDown.ToString("F3") & " - " & fTmp.ToString("F2")

        End If

        fTmp = _bf315Unit.OvlyRange
        ' The overlay range is built the same way, using the turndown value at index 14.
        fTurnDown = fTmp / _bf315Unit.HdwTMFCTurnDown(14)

        If fTmp > 5 Then
            txtOvlyRng.Text = fTurnDown.ToString("F2") & " - " & fTmp.ToString("F1")
        Else
            txtOvlyRng.Text = fTurnDown.ToString("F3") & " - " & fTmp.ToString("F2")

        End If

        ' determine if changed by user
        If mbFirstGasFRef Then
            ' The first refresh only fills the controls, so it must not mark the panel as changed.
            mbFirstGasFRef = False
            Return
        Else
            ' A change in the TMFC, overlay or range text since the start of this refresh flags
            ' unsaved changes.
            If sTmp <> txtTMFCs.Text Or sTmpOvly <> txtOvlyTMFC.Text Or sTmpRange <> txtRange.Text Then
                mbDirty = True
            End If
        End If


    End Sub

End Class
