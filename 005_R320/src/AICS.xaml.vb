' Applies and clears hardware output overrides through the HdwModOutOverride table of
' `_moduleUnit`, and keeps the panel's toggle buttons in step with what is written. Analog and
' level outputs are released by raising their entries to &H100000000. Sparge gas uses relay-rack
' entries 0–3 and overlay gas uses entries 4–7. Each release method writes &H100000000 to its four
' entries and checks its R buttons. Each override writes &H7D007D0 to the selected entry and
' &H7D00000 to the other three, then checks the matching button.
Imports System.Windows.Media.Animation

Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Every method here reads and writes HdwModOutOverride on this unit, so it must be assigned
    ''' before any of them runs, or the first access throws a NullReferenceException.
    ''' </summary>
    Private _moduleUnit As clsBF315Unit

#Region "IO Overrides"

#Region "Releases"
    ''' <summary>
    ''' The test is "less than", so only entries below &amp;H100000000 are replaced. An entry
    ''' holding &amp;H7D007D0 is raised, while an entry already at or above &amp;H100000000 is left
    ''' alone.
    ''' </summary>
    Private Sub ReleaseAnOut0()
        If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMAnOutRack, 0) < &H100000000 Then
            _moduleUnit.HdwModOutOverride(M315DIOModule.ICMAnOutRack, 0) = &H100000000
        End If
    End Sub

    Private Sub ReleaseAnOut1()
        If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMAnOutRack, 1) < &H100000000 Then
            _moduleUnit.HdwModOutOverride(M315DIOModule.ICMAnOutRack, 1) = &H100000000
        End If
    End Sub

    Private Sub ReleaseAnOut2()
        If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMAnOutRack, 2) < &H100000000 Then
            _moduleUnit.HdwModOutOverride(M315DIOModule.ICMAnOutRack, 2) = &H100000000
        End If
    End Sub

    Private Sub ReleaseAnOut3()
        If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMAnOutRack, 3) < &H100000000 Then
            _moduleUnit.HdwModOutOverride(M315DIOModule.ICMAnOutRack, 3) = &H100000000
        End If
    End Sub

    ''' <summary>
    ''' The method names count level outputs from 1, but the rack index counts from 0, so
    ''' ReleaseLvlOut1 writes index 0 and ReleaseLvlOut3 writes index 2.
    ''' </summary>
    Private Sub ReleaseLvlOut1()
        If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMLvlOutRack, 0) < &H100000000 Then
            _moduleUnit.HdwModOutOverride(M315DIOModule.ICMLvlOutRack, 0) = &H100000000
        End If
    End Sub

    Private Sub ReleaseLvlOut2()
        If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMLvlOutRack, 1) < &H100000000 Then
            _moduleUnit.HdwModOutOverride(M315DIOModule.ICMLvlOutRack, 1) = &H100000000
        End If
    End Sub

    Private Sub ReleaseLvlOut3()
        If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMLvlOutRack, 2) < &H100000000 Then
            _moduleUnit.HdwModOutOverride(M315DIOModule.ICMLvlOutRack, 2) = &H100000000
        End If
    End Sub

    ''' <summary>
    ''' Releases analog indexes 0–3 and level indexes 0–2. Each call touches only its own entry, so
    ''' the order of the calls does not matter.
    ''' </summary>
    Private Sub ReleaseAnOutOverrides()
        ReleaseAnOut0()
        ReleaseAnOut1()
        ReleaseAnOut2()
        ReleaseAnOut3()

        ReleaseLvlOut1()
        ReleaseLvlOut2()
        ReleaseLvlOut3()
    End Sub

#End Region

#Region "Sparge Overrides"
    ''' <summary>
    ''' Unlike the analog releases, the test here is "not equal", so a value above &amp;H100000000
    ''' is also reset.
    ''' </summary>
    Private Sub ReleaseSpargeOverride()
        btnSAirR.IsChecked = True
        btnTMFC4R.IsChecked = True
        btnTMFC3R.IsChecked = True
        btnTMFC2R.IsChecked = True

        btnSAirOff.IsChecked = False
        btnSAirOn.IsChecked = False
        btnTMFC4Off.IsChecked = False
        btnTMFC4On.IsChecked = False
        btnTMFC3Off.IsChecked = False
        btnTMFC3On.IsChecked = False
        btnTMFC2Off.IsChecked = False
        btnTMFC2On.IsChecked = False

        For Board = 0 To 3
            If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, Board) <> &H100000000 Then
                _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, Board) = &H100000000
            End If
        Next
    End Sub

    ''' <summary>
    ''' Num 1 to 4 picks relay entry Num−1. For example, Num 3 writes &amp;H7D007D0 to entry 2 and
    ''' &amp;H7D00000 to entries 0, 1 and 3, then checks btnTMFC3On.
    ''' </summary>
    Private Sub OverrideSpargeGas(ByVal Num As Integer)
        btnSAirR.IsChecked = False
        btnTMFC4R.IsChecked = False
        btnTMFC3R.IsChecked = False
        btnTMFC2R.IsChecked = False

        btnSAirOn.IsChecked = False
        btnSAirOff.IsChecked = False
        btnTMFC2On.IsChecked = False
        btnTMFC2Off.IsChecked = False
        btnTMFC3On.IsChecked = False
        btnTMFC3Off.IsChecked = False
        btnTMFC4On.IsChecked = False
        btnTMFC4Off.IsChecked = False

        ' For Num above 4, nothing is written, and every sparge button, the R buttons included, is
        ' left unchecked. For Num 0 or below, no entry matches, so all four entries get &H7D00000.
        If Num <= 4 Then
            Dim i As Integer = Num - 1
            For X = 0 To 3
                If Num = X + 1 Then
                    If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, X) <> &H7D007D0 Then
                        _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, X) = &H7D007D0
                    End If
                Else
                    If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, X) <> &H7D00000 Then
                        _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, X) = &H7D00000
                    End If
                End If
            Next
            ' The button order runs opposite to the numbering, so Num 2 checks TMFC4 and Num 4
            ' checks TMFC2. Only Num 0 checks the Off buttons, and a negative Num checks none.
            Select Case Num
                Case 0
                    btnSAirOff.IsChecked = True
                    btnTMFC2Off.IsChecked = True
                    btnTMFC3Off.IsChecked = True
                    btnTMFC4Off.IsChecked = True
                Case 1
                    btnSAirOn.IsChecked = True
                Case 2
                    btnTMFC4On.IsChecked = True
                Case 3
                    btnTMFC3On.IsChecked = True
                Case 4
                    btnTMFC2On.IsChecked = True
            End Select
        End If
    End Sub
#End Region

#Region "Overlay Overrides"
    Private Sub ReleaseOvlyOverride()
        btnOvlR.IsChecked = True

        btnOvAir.IsChecked = False
        btnOvO2.IsChecked = False
        btnOvN2.IsChecked = False
        btnOvCO2.IsChecked = False
        btnOvOff.IsChecked = False

        ' The offset of 4 keeps the overlay inside relay entries 4–7, apart from the sparge
        ' entries 0–3.
        For Board = 0 To 3
            If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, Board + 4) <> &H100000000 Then
                _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, Board + 4) = &H100000000
            End If
        Next
    End Sub

    Private Sub OverrideOvlyGas(ByVal Num As Integer)
        btnOvlR.IsChecked = False

        btnOvAir.IsChecked = False
        btnOvO2.IsChecked = False
        btnOvN2.IsChecked = False
        btnOvCO2.IsChecked = False
        btnOvOff.IsChecked = False

        If Num <= 4 Then
            Dim i As Integer = Num - 1
            For X = 0 To 3
                ' Here i is Num−1. Num 2 gives i 1, so entry 5 gets &H7D007D0 and entries 4, 6 and
                ' 7 get &H7D00000.
                If i = X Then
                    If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, X + 4) <> &H7D007D0 Then
                        _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, X + 4) = &H7D007D0
                    End If
                Else
                    If _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, X + 4) <> &H7D00000 Then
                        _moduleUnit.HdwModOutOverride(M315DIOModule.ICMRelayOutRack, X + 4) = &H7D00000
                    End If
                End If
            Next
            ' Num 0 leaves all four entries at &H7D00000 and checks only btnOvOff. Above 4, no
            ' entry is written and no overlay button is checked.
            Select Case Num
                Case 0
                    btnOvOff.IsChecked = True
                Case 1
                    btnOvAir.IsChecked = True
                Case 2
                    btnOvO2.IsChecked = True
                Case 3
                    btnOvN2.IsChecked = True
                Case 4
                    btnOvCO2.IsChecked = True
            End Select
        End If
    End Sub
#End Region

#End Region
End Class
