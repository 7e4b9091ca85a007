Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Resources
Imports R320.PublicData
Imports System.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Reflection

''' <summary>
''' User control holding the cascade grid dgvBasCasc and the trend panel pnlTrend; it edits the
''' cascade fields of the loops in the unit passed to its constructor.
''' </summary>
Public Class UCBasicCasc
    Inherits UserControl
    ''' <summary>
    ''' Unit model whose Loops(0..31) array every method here reads and writes; assigned once in the
    ''' constructor.
    ''' </summary>
    Dim mo315Unit As clsBF315Unit
    'timer
    Private Tmr1 As DispatcherTimer
    ''' <summary>
    ''' Handler kept for Tmr1, which polls every 0.1 s until the unit's loop configuration is
    ''' available.
    ''' </summary>
    Private TmrCallback As EventHandler
    ''' <summary>
    ''' Source of the localized texts used in LocalizeText.
    ''' </summary>
    Dim locCas As ResourceManager
    ''' <summary>
    ''' Index of the gas loop: 13 if that loop is active, else 14 if active, else -1.
    ''' </summary>
    Dim GasLp As Integer
    ''' <summary>
    ''' Index of the O2Lp loop: 15 when that loop is active, else -1.
    ''' </summary>
    Dim O2Lp As Integer
    ''' <summary>
    ''' Index of the first DO-type loop found in Tmr_Tick, or -1 when none exists; every cascade
    ''' link written here points at it.
    ''' </summary>
    Dim DOLp As Integer
    ''' <summary>
    ''' Output range of the DO loop used as offset and span by the Set…Casc methods; if no DO loop
    ''' is found, the previous values stay in place.
    ''' </summary>
    Dim DOLowRange As Single = 0.0
    Dim DOHighRange As Single = 100.0
    ''' <summary>
    ''' Grid rows in the order loop 0, gas, O2Lp, rebuilt by each completed tick; lcvCascParams
    ''' wraps it and becomes the grid's ItemsSource.
    ''' </summary>
    Dim ocCascParams As ObservableCollection(Of CascadeParameters)
    Public lcvCascParams As ListCollectionView
    ''' <summary>
    ''' Width in pixels of each setpoint axis box and the font size of its labels, both set in
    ''' DrawStaticGraph.
    ''' </summary>
    Dim VAxisW, VAxisFont As Single
    ''' <summary>
    ''' Drawing target for the whole graph; it is not part of the XAML tree and is rendered through
    ''' the visual-child overrides.
    ''' </summary>
    Dim DVStatic As DrawingVisual
    ''' <summary>
    ''' Horizontal range of the graph, taken from the DO loop's output action in GetCascadeInfo.
    ''' </summary>
    Dim GOutStart, GOutEnd As Single
    ''' <summary>
    ''' Per-slot data for up to three loops linked to DOLp; slot order is loop-index order from
    ''' GetCascadeInfo, not the grid row order.
    ''' </summary>
    Dim ProfStr(2) As String
    Dim NumDec(2) As Integer
    Dim LpTo(2) As String
    Dim SPMin(2), SPMax(2) As Single
    Dim CascEn(2) As Boolean
    ''' <summary>
    ''' Axis boxes per graph slot, created in DrawStaticGraph and used by DrawVerticalAxis to find
    ''' the axis's screen position.
    ''' </summary>
    Dim rectAxis(5) As Rectangle
    ''' <summary>
    ''' Trace and axis colour per graph slot; Loaded fills entries 0 to 2 (blue, red, dark green).
    ''' </summary>
    Dim mcSelectableColors(5) As Color

    Public Sub New(ByVal Unit As clsBF315Unit)

        ' This call is required by the designer.
        InitializeComponent()

        mo315Unit = Unit
        ' Localized strings come from the CascRes resource set in the assembly that holds
        ' MainWindow.
        locCas = New ResourceManager("R320.CascRes", GetType(MainWindow).Assembly)
        TmrCallback = New EventHandler(AddressOf Tmr_Tick)
        ' This DispatcherTimer overload starts the timer at once, so the Stop that follows keeps
        ' it from ticking before Loaded starts it.
        Tmr1 = New DispatcherTimer(TimeSpan.FromSeconds(0.1), DispatcherPriority.Normal, TmrCallback, Dispatcher)
        Tmr1.Stop()
        DVStatic = New DrawingVisual
        ' Registering DVStatic as both visual and logical child, together with the two overrides
        ' below, lets WPF render it as part of this control.
        AddVisualChild(DVStatic)
        AddLogicalChild(DVStatic)

    End Sub
    ''' <summary>
    ''' Finishes setup once the unit has loop configuration: it finds the DO loop and its range,
    ''' picks the gas and O2Lp indices, rebuilds the rows and draws the graph.
    ''' </summary>
    Private Sub Tmr_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim i As Integer

        ' Loaded sets RequestLoopCfg to True; until it reads False this tick does nothing, and
        ' once it does the timer is stopped so the setup runs once per load.
        If Not mo315Unit.RequestLoopCfg Then
            Tmr1.Stop()
            DOLp = -1
            ' Every matching branch leaves with Exit For, so the first loop in index order with
            ' type LT_DO, LT_DGDO or LT_SSDO becomes DOLp.
            For i = 0 To 31
                If ((mo315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DO) Or (mo315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_DGDO) Or (mo315Unit.Loops(i).LoopType = clsBF315Loop.LpType.LT_SSDO)) AndAlso (mo315Unit.Loops(i).Primary Or (DOLp = -1)) Then
                    DOLp = i
                    ' AC_2CH_DIRECT gives -100..100, AC_REVERSE gives -100..0, any other action
                    ' gives 0..100; the span is therefore 100 or 200 and never zero.
                    If Not mo315Unit.Loops(i).OutputAction = clsBF315Loop.Action.AC_2CH_DIRECT Then
                        If Not mo315Unit.Loops(i).OutputAction = clsBF315Loop.Action.AC_REVERSE Then

                            DOLowRange = 0.0
                            DOHighRange = 100.0
                            Exit For
                        Else

                            DOLowRange = -100.0
                            DOHighRange = 0.0
                            Exit For
                        End If
                    Else

                        DOLowRange = -100.0
                        DOHighRange = 100.0
                        Exit For
                    End If
                End If
            Next
            ' Loop 13 is preferred over loop 14 when both are active.
            If mo315Unit.Loops(13).Active Then
                GasLp = 13
            ElseIf mo315Unit.Loops(14).Active Then
                GasLp = 14
            Else
                GasLp = -1
            End If
            If mo315Unit.Loops(15).Active Then
                O2Lp = 15
            Else
                O2Lp = -1
            End If
            ' New collection and view on each completed tick, so rows from an earlier load are
            ' dropped; CreateTable binds the view to the grid.
            ocCascParams = New ObservableCollection(Of CascadeParameters)
            lcvCascParams = New ListCollectionView(ocCascParams)
            CreateTable()

            ' Runs after CreateTable so that every row it added is switched to enabled.
            For Each Obj As CascadeParameters In ocCascParams
                Obj.Enabled = True
            Next
        End If
    End Sub
    ''' <summary>
    ''' One child more than the base reports: DVStatic.
    ''' </summary>
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            Return MyBase.VisualChildrenCount + 1
        End Get
    End Property

    ''' <summary>
    ''' The index equal to the base count returns DVStatic, so it is the last child and is drawn on
    ''' top of the template content; a larger index throws.
    ''' </summary>
    Protected Overrides Function GetVisualChild(ByVal Index As Integer) As Visual
        If Index > MyBase.VisualChildrenCount Then
            Throw New ArgumentException("index")
        End If

        If Index = MyBase.VisualChildrenCount Then
            Return DVStatic
        Else
            Return MyBase.GetVisualChild(Index)
        End If
    End Function
    ''' <summary>
    ''' Prepares texts and colours, then starts the configuration request that Tmr_Tick waits for.
    ''' </summary>
    Private Sub UCBasicCasc_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        LocalizeText()
        mcSelectableColors(0) = Colors.Blue
        mcSelectableColors(1) = Colors.Red
        mcSelectableColors(2) = Colors.DarkGreen
        ' Raising the flag asks for the loop configuration; Tmr_Tick proceeds only once it is
        ' False again.
        If Not mo315Unit.RequestLoopCfg Then
            mo315Unit.RequestLoopCfg = True
        End If
        Tmr1.Start()

    End Sub

    ''' <summary>
    ''' Adds one row per loop whose type is not LT_NONE, in the order loop 0, gas, O2Lp, then fills
    ''' their values, binds the grid and draws the graph; GasLp and O2Lp must already be set by
    ''' Tmr_Tick.
    ''' </summary>
    Private Sub CreateTable()
        If Not mo315Unit.Loops(0).LoopType = clsBF315Loop.LpType.LT_NONE Then

            Dim cascAgit As New CascadeParameters(Me)
            ' ParameterId holds the loop index itself, which GetLoopId later returns for a clicked
            ' row.
            cascAgit.ParameterId = 0
            cascAgit.LpName = mo315Unit.Loops(0).AliasName
            ocCascParams.Add(cascAgit)

        End If
        '==================================================== FLOW CASCADE PARAM SET ==========================================================
        If (GasLp >= 0) Then
            If Not mo315Unit.Loops(GasLp).LoopType = clsBF315Loop.LpType.LT_NONE Then

                Dim cascFlow As New CascadeParameters(Me)
                cascFlow.ParameterId = GasLp
                cascFlow.LpName = mo315Unit.Loops(GasLp).AliasName
                ocCascParams.Add(cascFlow)
            End If

        End If

        '=============================================== O2 CASCADE PARAM SET =================================================================
        If (O2Lp >= 0) Then
            If Not mo315Unit.Loops(O2Lp).LoopType = clsBF315Loop.LpType.LT_NONE Then

                Dim cascO2 As New CascadeParameters(Me)
                cascO2.ParameterId = O2Lp
                cascO2.LpName = mo315Unit.Loops(O2Lp).AliasName
                ocCascParams.Add(cascO2)

            End If
        End If

        'Update status
        Update_Status()
        dgvBasCasc.ItemsSource = lcvCascParams
        DrawStaticGraph()
    End Sub
    ''' <summary>
    ''' Copies each row's cascade limits and enable flag from its loop, formatting the limits with
    ''' the loop's decimal places; for example DecimalPlaces 2 and CascadeLoLim 20 give "20.00".
    ''' </summary>
    Private Sub Update_Status()
        Dim dec As Integer

        Try
            For Each Obj As CascadeParameters In ocCascParams
                dec = mo315Unit.Loops(Obj.ParameterId).DecimalPlaces

                Obj.LpCascLo = mo315Unit.Loops(Obj.ParameterId).CascadeLoLim.ToString("F" & dec)
                Obj.LpCascHi = mo315Unit.Loops(Obj.ParameterId).CascadeHiLim.ToString("F" & dec)
                ' A loop whose CascadeEnable is True but whose CascadeFrom is not DOLp shows as
                ' off, since it does not follow this DO loop.
                If mo315Unit.Loops(Obj.ParameterId).CascadeFrom = DOLp Then
                    Obj.LpCascEn = mo315Unit.Loops(Obj.ParameterId).CascadeEnable
                Else
                    Obj.LpCascEn = False
                End If
            Next
        Catch ex As Exception
            ' Any failure is logged as CRITICAL; the message box appears only when debugMsg_Popup
            ' is set.
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the title and the four column headers; the grid must already define at least four
    ''' columns.
    ''' </summary>
    Private Sub LocalizeText()
        txtCascade.Text = locCas.GetString("sDOCasc")
        dgvBasCasc.Columns(0).Header = locCas.GetString("sCascTo")
        dgvBasCasc.Columns(1).Header = locCas.GetString("sStartSP")
        dgvBasCasc.Columns(2).Header = locCas.GetString("sEndSP")
        dgvBasCasc.Columns(3).Header = locCas.GetString("sOn")
    End Sub

    ''' <summary>
    ''' Writes loop 0's profile as "Offset|MinSP;StartOut|MaxSP;": output Offset maps to the low
    ''' limit and StartOut to the high limit. With offset 0, gain 1 and limits 100 and 500 the
    ''' string is "0.0|100;100.0|500;".
    ''' </summary>
    Private Sub SetAgitCascProfile()
        Dim CascProfile As String
        Dim Offset, StartOut, MinSP, MaxSP As Single

        Offset = mo315Unit.Loops(0).CascadeOffset
        ' StartOut is the output where the ramp ends: Offset plus 100 divided by the gain, so gain
        ' 2 with offset 0 ends the ramp at 50.
        StartOut = Offset + 100.0 / mo315Unit.Loops(0).CascadeGain
        MinSP = mo315Unit.Loops(0).CascadeLoLim
        MaxSP = mo315Unit.Loops(0).CascadeHiLim
        ' Loop 0's setpoints are written with no decimals, the other two profiles with one.
        CascProfile = Offset.ToString("F1") & "|" & MinSP.ToString("F0") & ";" & StartOut.ToString("F1") & "|" & MaxSP.ToString("F0") & ";"
        mo315Unit.Loops(0).CascadeProfile = CascProfile
    End Sub

    ''' <summary>
    ''' Same two-point profile as SetAgitCascProfile, for the gas loop, with one decimal on the
    ''' setpoints.
    ''' </summary>
    Private Sub SetFlowCascProfile()
        Dim CascProfile As String
        Dim Offset, StartOut, MinSP, MaxSP As Single

        Offset = mo315Unit.Loops(GasLp).CascadeOffset
        StartOut = Offset + 100.0 / mo315Unit.Loops(GasLp).CascadeGain
        MinSP = mo315Unit.Loops(GasLp).CascadeLoLim
        MaxSP = mo315Unit.Loops(GasLp).CascadeHiLim
        CascProfile = Offset.ToString("F1") & "|" & MinSP.ToString("F1") & ";" & StartOut.ToString("F1") & "|" & MaxSP.ToString("F1") & ";"
        mo315Unit.Loops(GasLp).CascadeProfile = CascProfile
    End Sub

    ''' <summary>
    ''' Same two-point profile as SetAgitCascProfile, for the O2Lp loop, with one decimal on the
    ''' setpoints.
    ''' </summary>
    Private Sub SetO2CascProfile()
        Dim CascProfile As String
        Dim Offset, StartOut, MinSP, MaxSP As Single

        Offset = mo315Unit.Loops(O2Lp).CascadeOffset
        StartOut = Offset + 100.0 / mo315Unit.Loops(O2Lp).CascadeGain
        MinSP = mo315Unit.Loops(O2Lp).CascadeLoLim
        MaxSP = mo315Unit.Loops(O2Lp).CascadeHiLim
        CascProfile = Offset.ToString("F1") & "|" & MinSP.ToString("F1") & ";" & StartOut.ToString("F1") & "|" & MaxSP.ToString("F1") & ";"
        mo315Unit.Loops(O2Lp).CascadeProfile = CascProfile
    End Sub

    ''' <summary>
    ''' Links loop 0 alone to DOLp over the whole DO range and unlinks the gas and O2Lp loops.
    ''' </summary>
    Private Sub SetAgitCasc()
        Try
            If (DOLp >= 0) And (DOLp < 32) Then

                mo315Unit.Loops(0).CascadeFrom = DOLp
                mo315Unit.Loops(0).CascadeOffset = DOLowRange
                ' The gain makes the ramp span the full range: for -100..100 the gain is 0.5 and
                ' StartOut = -100 + 100/0.5 = 100.
                mo315Unit.Loops(0).CascadeGain = 100 / (DOHighRange - DOLowRange)
                mo315Unit.Loops(0).CascadeEnable = True
                SetAgitCascProfile()
            End If
            ' Unlinking the other loops keeps loop 0 as the only one following the DO output.
            If (GasLp >= 0) Then

                mo315Unit.Loops(GasLp).CascadeFrom = -1
                mo315Unit.Loops(GasLp).CascadeEnable = False
            End If
            If (O2Lp >= 0) Then

                mo315Unit.Loops(O2Lp).CascadeFrom = -1

                mo315Unit.Loops(O2Lp).CascadeEnable = False
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Links only the O2Lp loop to DOLp over the whole DO range; loop 0 is unlinked only when DOLp
    ''' is a valid index.
    ''' </summary>
    Private Sub SetO2Casc()
        Try
            If (DOLp >= 0) And (DOLp < 32) Then

                mo315Unit.Loops(0).CascadeFrom = -1
                mo315Unit.Loops(0).CascadeEnable = False
            End If
            If (O2Lp >= 0) Then

                mo315Unit.Loops(O2Lp).CascadeFrom = DOLp
                mo315Unit.Loops(O2Lp).CascadeOffset = DOLowRange
                mo315Unit.Loops(O2Lp).CascadeGain = 100 / (DOHighRange - DOLowRange)
                mo315Unit.Loops(O2Lp).CascadeEnable = True
                SetO2CascProfile()
            End If
            If (GasLp >= 0) Then

                mo315Unit.Loops(GasLp).CascadeFrom = -1
                mo315Unit.Loops(GasLp).CascadeEnable = False
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Links only the gas loop over the whole DO range; loop 0 is unlinked in every case, the gas
    ''' loop is linked only when both GasLp and DOLp are valid.
    ''' </summary>
    Private Sub SetGasCasc()
        Try
            mo315Unit.Loops(0).CascadeFrom = -1
            mo315Unit.Loops(0).CascadeEnable = False
            If (GasLp >= 0) And (DOLp >= 0) And (DOLp < 32) Then

                mo315Unit.Loops(GasLp).CascadeFrom = DOLp
                mo315Unit.Loops(GasLp).CascadeOffset = DOLowRange
                mo315Unit.Loops(GasLp).CascadeGain = 100 / (DOHighRange - DOLowRange)
                mo315Unit.Loops(GasLp).CascadeEnable = True
                SetFlowCascProfile()
            End If
            If (O2Lp >= 0) Then

                mo315Unit.Loops(O2Lp).CascadeFrom = -1
                mo315Unit.Loops(O2Lp).CascadeEnable = False
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the DO range between loop 0 (first 65 %) and the O2Lp loop (remaining 35 %); the O2Lp
    ''' link is written only when DOLp is valid.
    ''' </summary>
    Private Sub SetAgitO2Casc()
        Try
            If (DOLp >= 0) And (DOLp < 32) Then

                mo315Unit.Loops(0).CascadeFrom = DOLp
                mo315Unit.Loops(0).CascadeOffset = DOLowRange
                ' For range 0..100 the gain is 1/0.65 ≈ 1.538, so StartOut = 0 + 100/1.538 = 65
                ' and loop 0 ramps over output 0..65.
                mo315Unit.Loops(0).CascadeGain = 1.0 / 0.65 * (100 / (DOHighRange - DOLowRange))
                mo315Unit.Loops(0).CascadeEnable = True
                SetAgitCascProfile()
                If (O2Lp >= 0) Then

                    mo315Unit.Loops(O2Lp).CascadeFrom = DOLp

                    ' The O2Lp ramp starts where loop 0's ends: offset 0.65·100 + 0 = 65, gain
                    ' 2/0.7 ≈ 2.857, so StartOut = 65 + 35 = 100.
                    mo315Unit.Loops(O2Lp).CascadeOffset = 0.65 * (DOHighRange - DOLowRange) + DOLowRange
                    mo315Unit.Loops(O2Lp).CascadeGain = 2.0 / 0.7 * (100 / (DOHighRange - DOLowRange))
                    mo315Unit.Loops(O2Lp).CascadeEnable = True
                    SetO2CascProfile()
                End If
            End If
            If (GasLp >= 0) Then

                mo315Unit.Loops(GasLp).CascadeFrom = -1
                mo315Unit.Loops(GasLp).CascadeEnable = False
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the DO range between loop 0 (first 60 %) and the gas loop (remaining 40 %), and
    ''' unlinks the O2Lp loop.
    ''' </summary>
    Private Sub SetAgitGasCasc()
        Try
            If (DOLp >= 0) And (DOLp < 32) Then

                mo315Unit.Loops(0).CascadeFrom = DOLp
                mo315Unit.Loops(0).CascadeOffset = DOLowRange
                ' For range 0..100 the gain is 1/0.6 ≈ 1.667, so loop 0 ramps over output 0..60.
                mo315Unit.Loops(0).CascadeGain = 1.0 / 0.6 * (100 / (DOHighRange - DOLowRange))
                mo315Unit.Loops(0).CascadeEnable = True
                SetAgitCascProfile()
                If (GasLp >= 0) Then

                    mo315Unit.Loops(GasLp).CascadeFrom = DOLp
                    ' Gas ramp: offset 60, gain 2.5, so StartOut = 60 + 100/2.5 = 100.
                    mo315Unit.Loops(GasLp).CascadeOffset = 0.6 * (DOHighRange - DOLowRange) + DOLowRange
                    mo315Unit.Loops(GasLp).CascadeGain = 5.0 / 2.0 * (100 / (DOHighRange - DOLowRange))
                    mo315Unit.Loops(GasLp).CascadeEnable = True
                    SetFlowCascProfile()
                End If
            End If
            If (O2Lp >= 0) Then

                mo315Unit.Loops(O2Lp).CascadeFrom = -1
                mo315Unit.Loops(O2Lp).CascadeEnable = False
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Unlinks loop 0 and splits the DO range between the gas loop (first 30 %) and the O2Lp loop
    ''' (remaining 70 %).
    ''' </summary>
    Private Sub SetGasO2Casc()
        Try
            mo315Unit.Loops(0).CascadeFrom = -1

            mo315Unit.Loops(0).CascadeEnable = False
            If (DOLp >= 0) And (DOLp < 32) Then
                If (GasLp >= 0) Then

                    mo315Unit.Loops(GasLp).CascadeFrom = DOLp
                    mo315Unit.Loops(GasLp).CascadeOffset = DOLowRange
                    ' For range 0..100 the gain is 10/3 ≈ 3.333, so the gas loop ramps over output
                    ' 0..30.
                    mo315Unit.Loops(GasLp).CascadeGain = 10.0 / 3.0 * (100 / (DOHighRange - DOLowRange))
                    mo315Unit.Loops(GasLp).CascadeEnable = True
                    SetFlowCascProfile()
                End If
                If (O2Lp >= 0) Then

                    mo315Unit.Loops(O2Lp).CascadeFrom = DOLp
                    ' O2Lp ramp: offset 30, gain 2/1.4 ≈ 1.429, so StartOut = 30 + 70 = 100.
                    mo315Unit.Loops(O2Lp).CascadeOffset = 0.3 * (DOHighRange - DOLowRange) + DOLowRange
                    mo315Unit.Loops(O2Lp).CascadeGain = 2.0 / 1.4 * (100 / (DOHighRange - DOLowRange))
                    mo315Unit.Loops(O2Lp).CascadeEnable = True
                    SetO2CascProfile()
                End If
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the DO range into three consecutive ramps: loop 0 over the first 50 %, gas over the
    ''' next 15 %, O2Lp over the last 35 %.
    ''' </summary>
    Private Sub SetAgitGasO2Casc()
        Try
            If (DOLp >= 0) And (DOLp < 32) Then

                mo315Unit.Loops(0).CascadeFrom = DOLp
                mo315Unit.Loops(0).CascadeOffset = DOLowRange
                ' For range 0..100 the gain is 2, so loop 0 ramps over output 0..50.
                mo315Unit.Loops(0).CascadeGain = 1.0 / 0.5 * (100 / (DOHighRange - DOLowRange))
                mo315Unit.Loops(0).CascadeEnable = True
                SetAgitCascProfile()
                If (GasLp >= 0) Then

                    mo315Unit.Loops(GasLp).CascadeFrom = DOLp
                    ' Gas ramp: offset 50, gain 10/1.5 ≈ 6.667, so StartOut = 50 + 15 = 65.
                    mo315Unit.Loops(GasLp).CascadeOffset = 0.5 * (DOHighRange - DOLowRange) + DOLowRange
                    mo315Unit.Loops(GasLp).CascadeGain = 10.0 / 1.5 * (100 / (DOHighRange - DOLowRange))
                    mo315Unit.Loops(GasLp).CascadeEnable = True
                    SetFlowCascProfile()
                End If
                If (O2Lp >= 0) Then

                    mo315Unit.Loops(O2Lp).CascadeFrom = DOLp
                    ' O2Lp ramp: offset 65, gain 2/0.7 ≈ 2.857, so StartOut = 65 + 35 = 100.
                    mo315Unit.Loops(O2Lp).CascadeOffset = 0.65 * (DOHighRange - DOLowRange) + DOLowRange
                    mo315Unit.Loops(O2Lp).CascadeGain = 2.0 / 0.7 * (100 / (DOHighRange - DOLowRange))
                    mo315Unit.Loops(O2Lp).CascadeEnable = True
                    SetO2CascProfile()
                End If
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Unlinks all three loops from any source and clears their enable flags.
    ''' </summary>
    Private Sub SetNoCasc()
        Try
            mo315Unit.Loops(0).CascadeFrom = -1

            mo315Unit.Loops(0).CascadeEnable = False
            If (O2Lp >= 0) Then

                mo315Unit.Loops(O2Lp).CascadeFrom = -1
                mo315Unit.Loops(O2Lp).CascadeEnable = False
            End If
            If (GasLp >= 0) Then

                mo315Unit.Loops(GasLp).CascadeFrom = -1
                mo315Unit.Loops(GasLp).CascadeEnable = False
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the loop index of the grid row under a mouse event, or -1 when the cell is editing or
    ''' the row cannot be resolved.
    ''' </summary>
    Private Function GetLoopId(sender As Object, e As MouseButtonEventArgs) As Integer
        Dim depObj As DependencyObject
        Dim dc As DataGridCell
        Dim row As DataGridRow

        'Traverse the visual tree to locate the cell or column header clicked on
        Try
            depObj = CType(e.OriginalSource, DependencyObject)
            ' Walks up from the element actually hit until it reaches a cell or a column header,
            ' or runs out of parents.
            While ((depObj IsNot Nothing) And (Not TypeOf depObj Is DataGridCell) And (Not TypeOf depObj Is DataGridColumnHeader))
                depObj = VisualTreeHelper.GetParent(depObj)
            End While
            dc = CType(sender, DataGridCell)
            ' A cell that is being edited yields -1 so the dialog is not opened over an edit.
            If (dc IsNot Nothing) And (Not dc.IsEditing) Then
                Dim boundColumn As DataGridBoundColumn = CType(dc.Column, DataGridBoundColumn)
                Dim propName As String = CType(boundColumn.Binding, Binding).Path.Path
                ' Only a cell hit leads on to its DataGridRow; otherwise row stays Nothing, and
                ' the exception that follows ends in the Catch with -1.
                If (TypeOf depObj Is DataGridCell) Then
                    dc = CType(depObj, DataGridCell)
                    While ((depObj IsNot Nothing) And (Not TypeOf depObj Is DataGridRow))
                        depObj = VisualTreeHelper.GetParent(depObj)
                    End While
                    row = CType(depObj, DataGridRow)
                End If
                Dim I As Integer = CType(ItemsControl.ItemsControlFromItemContainer(row), DataGrid).ItemContainerGenerator.IndexFromContainer(row)

                ' Returns the row's ParameterId, which is a loop index, not the row position.
                Return CType(row.Item, CascadeParameters).ParameterId
            End If
            Return -1
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens a numeric dialog for a row's start setpoint, stores the result as CascadeLoLim,
    ''' rebuilds that loop's profile and redraws the graph.
    ''' </summary>
    Private Sub EnterCascLo(sender As Object, e As MouseEventArgs)
        Dim LoopId As Integer
        Dim dc As DataGridCell

        dc = CType(sender, DataGridCell)
        If (dc Is Nothing) Or (dc.IsEditing) Then
            Exit Sub
        End If

        ' The cell is highlighted while the dialog is open and restored at the end whether or not
        ' a value was accepted.
        dc.Background = FindResource("mBlue")
        dc.BorderBrush = FindResource("mBlue")
        dc.Content.Foreground = FindResource("mWhite")
        LoopId = GetLoopId(dc, e)
        ' -1 from GetLoopId skips the dialog, leaving only the colour restore below.
        If (LoopId >= 0) And (LoopId < 32) Then

            Dim NW As WinNum
            Dim Temp, MinSP, MaxSP As Single

            NW = New WinNum(dc, False, False)
            NW.SetExistingValue("Start Setpoint", dc.Content.Text)
            Temp = mo315Unit.Loops(LoopId).SPHighLimit
            ' The start setpoint may go from 0 up to the loop's SPHighLimit.
            MinSP = 0.0
            MaxSP = Temp
            NW.SetLimits(MinSP, MaxSP)
            If (NW.ShowDialog()) Then

                dc.Content.Text = NW.ReturnValue
                ' After storing the limit, the matching profile builder is chosen by comparing the
                ' index with 0, GasLp and O2Lp, so CascadeProfile stays in step with the new
                ' limit.
                mo315Unit.Loops(LoopId).CascadeLoLim = NW.ReturnValue
                If LoopId = 0 Then
                    SetAgitCascProfile()
                ElseIf LoopId = GasLp Then
                    SetFlowCascProfile()
                ElseIf LoopId = O2Lp Then
                    SetO2CascProfile()
                End If
                DrawStaticGraph()
            End If
        End If
        dc.IsSelected = False
        dc.Background = FindResource("mWhite")
        dc.BorderBrush = FindResource("mWhite")
        dc.Content.Foreground = FindResource("mAnthrazit")
    End Sub

    ''' <summary>
    ''' Same flow as EnterCascLo for the end setpoint, stored as CascadeHiLim.
    ''' </summary>
    Public Sub EnterCascHi(sender As Object, e As MouseEventArgs)
        Dim LoopId As Integer
        Dim dc As DataGridCell

        dc = CType(sender, DataGridCell)
        If (dc Is Nothing) Or (dc.IsEditing) Then
            Exit Sub
        End If

        dc.Background = FindResource("mBlue")
        dc.BorderBrush = FindResource("mBlue")
        dc.Content.Foreground = FindResource("mWhite")
        LoopId = GetLoopId(dc, e)
        If (LoopId >= 0) And (LoopId < 32) Then

            Dim NW As WinNum
            Dim MinSP, MaxSP As Single

            NW = New WinNum(dc, False, False)
            NW.SetExistingValue("End Setpoint", dc.Content.Text)
            ' The end setpoint is bounded by the loop's own SPLowLimit and SPHighLimit.
            MinSP = mo315Unit.Loops(LoopId).SPLowLimit
            MaxSP = mo315Unit.Loops(LoopId).SPHighLimit
            NW.SetLimits(MinSP, MaxSP)
            If (NW.ShowDialog()) Then

                dc.Content.Text = NW.ReturnValue
                mo315Unit.Loops(LoopId).CascadeHiLim = NW.ReturnValue
                If LoopId = 0 Then
                    SetAgitCascProfile()
                ElseIf LoopId = GasLp Then
                    SetFlowCascProfile()
                ElseIf LoopId = O2Lp Then
                    SetO2CascProfile()
                End If
                DrawStaticGraph()
            End If
        End If
        dc.IsSelected = False
        dc.Background = FindResource("mWhite")
        dc.BorderBrush = FindResource("mWhite")
        dc.Content.Foreground = FindResource("mAnthrazit")
    End Sub

    ''' <summary>
    ''' Sets the link state of loop LpID (0, GasLp or O2Lp) by choosing the Set…Casc method matching
    ''' the resulting set of enabled loops, so the segments of the DO range are recomputed each
    ''' time.
    ''' </summary>
    Public Sub SetCascadeEnable(ByVal LpID As Integer, ByVal En As Boolean)
        Dim AgitEn As Boolean = False
        Dim GasEn As Boolean = False
        Dim O2En As Boolean = False

        ' The current flags of the other loops decide which combination applies; GasEn and O2En
        ' stay False when that loop does not exist.
        AgitEn = mo315Unit.Loops(0).CascadeEnable
        If GasLp >= 0 Then
            GasEn = mo315Unit.Loops(GasLp).CascadeEnable
        End If
        If O2Lp >= 0 Then
            O2En = mo315Unit.Loops(O2Lp).CascadeEnable
        End If
        ' Nothing is written when the loop already has the requested state or LpID is none of the
        ' three loops.
        If Not mo315Unit.Loops(LpID).CascadeEnable = En Then
            ' Enabling adds LpID to the loops already on: e.g. turning on the O2Lp loop while loop
            ' 0 is on and gas is off calls SetAgitO2Casc, so loop 0 now covers 0..65 % and O2Lp
            ' the rest.
            If En Then
                If LpID = 0 Then
                    If GasEn And O2En Then
                        SetAgitGasO2Casc()
                    ElseIf GasEn Then
                        SetAgitGasCasc()
                    ElseIf O2En Then
                        SetAgitO2Casc()
                    Else
                        SetAgitCasc()
                    End If
                ElseIf LpID = GasLp Then
                    If AgitEn And O2En Then
                        SetAgitGasO2Casc()
                    ElseIf AgitEn Then
                        SetAgitGasCasc()
                    ElseIf O2En Then
                        SetGasO2Casc()
                    Else
                        SetGasCasc()
                    End If
                ElseIf LpID = O2Lp Then
                    If AgitEn And GasEn Then
                        SetAgitGasO2Casc()
                    ElseIf AgitEn Then
                        SetAgitO2Casc()
                    ElseIf GasEn Then
                        SetGasO2Casc()
                    Else
                        SetO2Casc()
                    End If
                End If
            Else
                ' Disabling keeps only the other loops that are on: e.g. turning off loop 0 while
                ' gas and O2Lp are on calls SetGasO2Casc.
                If LpID = 0 Then
                    If GasEn And O2En Then
                        SetGasO2Casc()
                    ElseIf GasEn Then
                        SetGasCasc()
                    ElseIf O2En Then
                        SetO2Casc()
                    Else
                        SetNoCasc()
                    End If
                ElseIf LpID = GasLp Then
                    If AgitEn And O2En Then
                        SetAgitO2Casc()
                    ElseIf AgitEn Then
                        SetAgitCasc()
                    ElseIf O2En Then
                        SetO2Casc()
                    Else
                        SetNoCasc()
                    End If
                ElseIf LpID = O2Lp Then
                    If AgitEn And GasEn Then
                        SetAgitGasCasc()
                    ElseIf AgitEn Then
                        SetAgitCasc()
                    ElseIf GasEn Then
                        SetGasCasc()
                    Else
                        SetNoCasc()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the graph's output range from the DO loop and copies up to three loops linked to DOLp
    ''' into the slot arrays.
    ''' </summary>
    Private Sub GetCascadeInfo()
        Dim I As Integer
        Dim J As Integer

        If DOLp >= 0 Then
            ' AC_DIRECT and AC_DIRECT_W_EN give 0..100, AC_REVERSE gives -100..0, any other action
            ' gives -100..100.
            If (mo315Unit.Loops(DOLp).OutputAction = clsBF315Loop.Action.AC_DIRECT) Or (mo315Unit.Loops(DOLp).OutputAction = clsBF315Loop.Action.AC_DIRECT_W_EN) Then
                GOutStart = 0.0
                GOutEnd = 100.0
            ElseIf mo315Unit.Loops(DOLp).OutputAction = clsBF315Loop.Action.AC_REVERSE Then
                GOutStart = -100.0
                GOutEnd = 0.0
            Else
                GOutStart = -100.0
                GOutEnd = 100.0
            End If
            ' J counts the filled slots; clearing LpTo marks all three as empty before the scan.
            J = 0
            For I = 0 To 2
                LpTo(I) = ""
            Next
            ' Slots are filled in loop-index order, so loop 0 always lands in slot 0 when it is
            ' linked.
            For I = 0 To 31
                If mo315Unit.Loops(I).CascadeFrom = DOLp Then
                    LpTo(J) = mo315Unit.Loops(I).LpName
                    SPMin(J) = mo315Unit.Loops(I).SPLowLimit
                    SPMax(J) = mo315Unit.Loops(I).SPHighLimit
                    ProfStr(J) = mo315Unit.Loops(I).CascadeProfile
                    NumDec(J) = mo315Unit.Loops(I).DecimalPlaces
                    CascEn(J) = mo315Unit.Loops(I).CascadeEnable
                    SetCascadeEnable(I, CascEn(J))
                    J += 1
                End If
                ' The scan stops after three links have been found.
                If (I >= 31) Or (J >= 3) Then
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Refreshes cascade data and, when the control is visible, redraws grid, setpoint axes, output
    ''' axis and one trace per linked loop that is enabled into DVStatic.
    ''' </summary>
    Public Sub DrawStaticGraph()
        Dim I As Integer
        Dim J, tVal As Integer
        Dim Dc As DrawingContext

        ' Runs before the visibility check, so the slot arrays are refreshed even when nothing is
        ' drawn.
        GetCascadeInfo()
        If Visibility = Visibility.Visible Then
            tVal = 0
            ' tVal is the number of filled slots, 0 to 3.
            For I = 0 To 2
                If Not LpTo(I) = "" Then
                    tVal += 1
                End If
            Next

            pnlTrend.BeginInit()
            rectTAxis.Height = 20.0

            VAxisW = 40.0
            VAxisFont = 12
            Dim GraphWidth As Single = CType(pnlTrend.ActualWidth, Single)
            ' The panel is reset to just pnlGraph, and the axis boxes are then inserted ahead of
            ' it.
            pnlTrend.Children.Clear()
            pnlTrend.Children.Add(pnlGraph)
            ' The graph width leaves room for one axis per filled slot: ActualWidth 600 with two
            ' slots gives 600 − 2·40 = 520.
            rectGraph.Width = GraphWidth - tVal * VAxisW
            rectGraph.Height = pnlTrend.ActualHeight - rectTAxis.ActualHeight - rectHeader.ActualHeight
            J = 0
            For I = 0 To tVal - 1
                ' Filled slots are contiguous from 0, so this picks the same enabled slots that
                ' get an axis and a trace below.
                If CascEn(I) Then
                    rectAxis(I) = New Rectangle
                    rectAxis(I).Width = VAxisW
                    rectAxis(I).Fill = New SolidColorBrush(Color.FromArgb(CType(255, Byte), CType(255, Byte), CType(255, Byte), CType(255, Byte)))
                    pnlTrend.Children.Insert(J, rectAxis(I))
                    J += 1
                End If
            Next
            pnlTrend.EndInit()
            pnlTrend.InvalidateArrange()
            ' Forcing layout here gives the new rectangles and rectGraph valid positions before
            ' PointToScreen is used in the drawing helpers.
            pnlTrend.UpdateLayout()

            ' RenderOpen replaces whatever DVStatic drew before; the drawing takes effect at
            ' Close.
            Dc = DVStatic.RenderOpen()
            DrawGridLines(Dc)
            J = 0
            For I = 0 To 2
                If Not LpTo(I) = "" And CascEn(I) Then
                    DrawVerticalAxis(Dc, J, I)
                    J += 1
                End If
            Next
            DrawOutputAxis(Dc)

            For I = 0 To 2
                If Not LpTo(I) = "" And CascEn(I) Then
                    DrawTrace(Dc, I)

                End If
            Next
            Dc.Close()
        End If

    End Sub

    ''' <summary>
    ''' Draws a 5×5 dashed grid over rectGraph: six horizontal and six vertical lines including both
    ''' edges.
    ''' </summary>
    Private Sub DrawGridLines(ByVal dc As DrawingContext)
        Dim mPen As Pen
        Dim PointSh, PointEn As Point
        Dim ScreenStart, ScreenEnd As Point
        Dim StepW, StepH As Single
        Dim I As Integer
        Dim pixelOffset As Single

        mPen = New Pen(Brushes.LightGray, 1)
        mPen.DashStyle = DashStyles.Dash

        ' Corners are taken in screen coordinates and each point is mapped back with
        ' PointFromScreen, because DVStatic draws in this control's coordinate space, not
        ' rectGraph's.
        ScreenStart = rectGraph.PointToScreen(New Point(0, 0))
        ScreenEnd = rectGraph.PointToScreen(New Point(rectGraph.ActualWidth, rectGraph.ActualHeight))

        ' One step is a fifth of the graph height or width.
        StepH = (ScreenEnd.Y - ScreenStart.Y) / 5.0
        StepW = (ScreenEnd.X - ScreenStart.X) / 5.0

        pixelOffset = 0.5F
        ' using a GuidelineSet permits crisp-edged lines, i.e. renders them so
        ' that they align with pixel boundaries. An alternative approach is to use
        ' SnapsToPixelBoundary(s), but that requires a much deeper understanding
        ' of the interactions between transforms.
        Dim guidelines As GuidelineSet = New GuidelineSet()
        guidelines.GuidelinesX.Add(pixelOffset)
        guidelines.GuidelinesY.Add(pixelOffset)
        dc.PushGuidelineSet(guidelines)

        For I = 0 To 5
            PointSh.X = ScreenStart.X
            PointSh.Y = ScreenStart.Y + StepH * I
            PointEn.X = ScreenEnd.X
            PointEn.Y = PointSh.Y
            PointSh = Me.PointFromScreen(PointSh)
            PointEn = Me.PointFromScreen(PointEn)
            dc.DrawLine(mPen, PointSh, PointEn)
        Next
        For I = 0 To 5
            PointSh.Y = ScreenStart.Y
            PointSh.X = ScreenStart.X + StepW * I
            PointEn.Y = ScreenEnd.Y
            PointEn.X = PointSh.X
            PointSh = Me.PointFromScreen(PointSh)
            PointEn = Me.PointFromScreen(PointEn)
            dc.DrawLine(mPen, PointSh, PointEn)
        Next
        ' Removes the guideline set pushed above so later drawing is not snapped to it.
        dc.Pop()
    End Sub

    ''' <summary>
    ''' Draws the setpoint axis of slot GIdx inside its rectAxis box: a vertical line, six ticks,
    ''' labels from SPMax at the top to SPMin at the bottom, and the loop name above.
    ''' </summary>
    Private Sub DrawVerticalAxis(ByVal dc As DrawingContext, ByVal Pos As Integer, ByVal GIdx As Integer)
        Dim mPen As Pen
        Dim PointSh, PointEn As Point
        Dim ScreenStart, ScreenEnd As Point
        Dim BoxTopLeft As Point
        Dim StepH As Single
        Dim TxtStr As String
        Dim PosX As Single
        Dim FormatedText As FormattedText
        Dim I As Integer
        Dim pixelOffset As Single

        mPen = New Pen(New SolidColorBrush(mcSelectableColors(GIdx)), 1)
        ScreenStart = rectGraph.PointToScreen(New Point(0, 0))
        ScreenEnd = rectGraph.PointToScreen(New Point(0, rectGraph.ActualHeight))
        ' The axis x position comes from the slot's rectangle, which DrawStaticGraph created for
        ' each enabled slot.
        BoxTopLeft = rectAxis(GIdx).PointToScreen(New Point(0, 0))
        PosX = BoxTopLeft.X
        StepH = (ScreenEnd.Y - ScreenStart.Y) / 5.0

        ' The axis line sits 5 px left of the box's right edge; ticks run from 10 to 5 px left of
        ' it.
        PointSh.X = PosX + VAxisW - 5.0
        PointEn.X = PosX + VAxisW - 5.0

        PointSh.Y = ScreenStart.Y
        PointEn.Y = ScreenEnd.Y

        pixelOffset = 0.5F
        ' using a GuidelineSet permits crisp-edged lines, i.e. renders them so
        ' that they align with pixel boundaries. An alternative approach is to use
        ' SnapsToPixelBoundary(s), but that requires a much deeper understanding
        ' of the interactions between transforms.
        Dim guidelines As GuidelineSet = New GuidelineSet()
        guidelines.GuidelinesX.Add(pixelOffset)
        guidelines.GuidelinesY.Add(pixelOffset)
        dc.PushGuidelineSet(guidelines)

        PointSh = Me.PointFromScreen(PointSh)
        PointEn = Me.PointFromScreen(PointEn)
        dc.DrawLine(mPen, PointSh, PointEn)
        For I = 0 To 5
            PointSh.X = PosX + VAxisW - 10.0
            PointEn.X = PosX + VAxisW - 5.0

            PointSh.Y = ScreenStart.Y + I * StepH
            PointEn.Y = PointSh.Y
            ' Each label starts 2 px inside the box and 6 px above its tick so it is roughly
            ' centred on it.
            BoxTopLeft.X = PosX + 2
            BoxTopLeft.Y = PointSh.Y - 6
            PointSh = Me.PointFromScreen(PointSh)
            PointEn = Me.PointFromScreen(PointEn)
            dc.DrawLine(mPen, PointSh, PointEn)

            TxtStr = (SPMin(GIdx) + (SPMax(GIdx) - SPMin(GIdx)) / 5 * (5 - I)).ToString("F" & NumDec(GIdx))
            FormatedText = New FormattedText(TxtStr, System.Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, New SolidColorBrush(mcSelectableColors(GIdx)))
            dc.DrawText(FormatedText, Me.PointFromScreen(BoxTopLeft))
        Next
        ' The loop name is placed 18 px above the top of the graph.
        BoxTopLeft.Y = ScreenStart.Y - 18
        TxtStr = LpTo(GIdx)
        FormatedText = New FormattedText(TxtStr, System.Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, New SolidColorBrush(mcSelectableColors(GIdx)))
        dc.DrawText(FormatedText, Me.PointFromScreen(BoxTopLeft))
        dc.Pop()
    End Sub

    ''' <summary>
    ''' Writes six output labels under the graph at each fifth from GOutStart to GOutEnd.
    ''' </summary>
    Private Sub DrawOutputAxis(ByVal dc As DrawingContext)
        Dim BoxTopLeft As Point
        Dim ScreenStart, ScreenEnd As Point
        Dim FormatedText As FormattedText
        Dim TxtStr As String
        Dim FontSize, StepW As Single

        ScreenStart = rectGraph.PointToScreen(New Point(0, rectGraph.ActualHeight))
        ScreenEnd = rectGraph.PointToScreen(New Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
        StepW = (ScreenEnd.X - ScreenStart.X) / 5.0
        FontSize = 12.0

        ' For -100..100 the labels read -100.0, -60.0, -20.0, 20.0, 60.0, 100.0.
        TxtStr = Format(GOutStart, "##0.0")
        FormatedText = New FormattedText(TxtStr, System.Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), FontSize, New SolidColorBrush(Color.FromArgb(CType(255, Byte), CType(61, Byte), CType(61, Byte), CType(63, Byte))))
        BoxTopLeft.X = ScreenStart.X - 10
        BoxTopLeft.Y = ScreenStart.Y + 5
        dc.DrawText(FormatedText, Me.PointFromScreen(BoxTopLeft))

        TxtStr = Format(GOutEnd, "##0.0")
        FormatedText = New FormattedText(TxtStr, System.Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), FontSize, New SolidColorBrush(Color.FromArgb(CType(255, Byte), CType(61, Byte), CType(61, Byte), CType(63, Byte))))
        ' The end label is moved 32 px left so it stays under the right edge; the others are moved
        ' 10 px left to sit near their gridline.
        BoxTopLeft.X = ScreenEnd.X - 32
        BoxTopLeft.Y = ScreenEnd.Y + 5
        dc.DrawText(FormatedText, Me.PointFromScreen(BoxTopLeft))

        TxtStr = Format(GOutStart + (GOutEnd - GOutStart) / 5, "##0.0")
        FormatedText = New FormattedText(TxtStr, System.Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), FontSize, New SolidColorBrush(Color.FromArgb(CType(255, Byte), CType(61, Byte), CType(61, Byte), CType(63, Byte))))
        BoxTopLeft.X = ScreenStart.X + StepW * 1 - 10
        BoxTopLeft.Y = ScreenStart.Y + 5
        dc.DrawText(FormatedText, Me.PointFromScreen(BoxTopLeft))

        TxtStr = Format(GOutStart + (GOutEnd - GOutStart) * 2 / 5, "##0.0")
        FormatedText = New FormattedText(TxtStr, System.Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), FontSize, New SolidColorBrush(Color.FromArgb(CType(255, Byte), CType(61, Byte), CType(61, Byte), CType(63, Byte))))
        BoxTopLeft.X = ScreenStart.X + StepW * 2 - 10
        BoxTopLeft.Y = ScreenStart.Y + 5
        dc.DrawText(FormatedText, Me.PointFromScreen(BoxTopLeft))

        TxtStr = Format(GOutStart + (GOutEnd - GOutStart) * 3 / 5, "##0.0")
        FormatedText = New FormattedText(TxtStr, System.Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), FontSize, New SolidColorBrush(Color.FromArgb(CType(255, Byte), CType(61, Byte), CType(61, Byte), CType(63, Byte))))
        BoxTopLeft.X = ScreenStart.X + StepW * 3 - 10
        BoxTopLeft.Y = ScreenStart.Y + 5
        dc.DrawText(FormatedText, Me.PointFromScreen(BoxTopLeft))

        TxtStr = Format(GOutStart + (GOutEnd - GOutStart) * 4 / 5, "##0.0")
        FormatedText = New FormattedText(TxtStr, System.Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), FontSize, New SolidColorBrush(Color.FromArgb(CType(255, Byte), CType(61, Byte), CType(61, Byte), CType(63, Byte))))
        BoxTopLeft.X = ScreenStart.X + StepW * 4 - 10
        BoxTopLeft.Y = ScreenStart.Y + 5
        dc.DrawText(FormatedText, Me.PointFromScreen(BoxTopLeft))
    End Sub

    ''' <summary>
    ''' Plots slot GIdx's setpoint against the DO output as 100 line segments, sampling the output
    ''' from GOutStart to GOutEnd.
    ''' </summary>
    Private Sub DrawTrace(ByVal dc As DrawingContext, ByVal GIdx As Integer)
        Dim mPen As Pen
        Dim WGrRect, HGrRect As Single
        Dim MaxSP, MinSP As Single
        Dim DeltaDV As Single
        Dim CascOut As Single
        Dim J As Integer
        Dim ScreenStart As Point
        Dim PointSh, PointEn As Point
        Dim PointPrev As Point

        mPen = New Pen(New SolidColorBrush(mcSelectableColors(GIdx)), 1)
        ScreenStart = rectGraph.PointToScreen(New Point(0, 0))
        WGrRect = rectGraph.ActualWidth
        HGrRect = rectGraph.ActualHeight
        MaxSP = SPMax(GIdx)
        MinSP = SPMin(GIdx)
        PointPrev.X = 0
        ' Y is flipped because screen y grows downward: the setpoint at MinSP lands at the bottom
        ' (HGrRect), MaxSP at the top (0).
        PointPrev.Y = HGrRect - HGrRect * ((CalcCascadeSP(ProfStr(GIdx), GOutStart, MinSP, MaxSP) - MinSP) / (MaxSP - MinSP))
        ' Step J samples output GOutStart + J% of the range, e.g. J = 50 over 0..100 is output 50
        ' at half the width.
        For J = 1 To 100
            CascOut = GOutStart + (GOutEnd - GOutStart) * J / 100
            PointEn.X = WGrRect * J / 100
            DeltaDV = CalcCascadeSP(ProfStr(GIdx), CascOut, MinSP, MaxSP)
            DeltaDV = (DeltaDV - MinSP) / (MaxSP - MinSP)
            PointEn.Y = HGrRect - HGrRect * (DeltaDV)
            ' Points are kept relative to the graph's top-left, offset by its screen position and
            ' then mapped back into this control's space.
            PointSh = Me.PointFromScreen(ScreenStart + PointPrev)
            PointPrev = PointEn
            PointEn = Me.PointFromScreen(ScreenStart + PointEn)
            dc.DrawLine(mPen, PointSh, PointEn)
        Next
    End Sub


    ''' <summary>
    ''' Clicking the graph opens a modal WinPreview for the DO loop, when one was found.
    ''' </summary>
    Private Sub rectGraph_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles rectGraph.MouseDown
        Dim WinPrev As WinPreview
        Dim PosBox As Point

        If DOLp >= 0 Then
            WinPrev = New WinPreview(mo315Unit, DOLp, False)
            ' The window's top-left is placed 32 px right and 10 px down from this control's
            ' top-left, in screen coordinates.
            PosBox = PointToScreen(New Point(32, 10))
            WinPrev.Left = PosBox.X
            WinPrev.Top = PosBox.Y
            WinPrev.ShowDialog()
        End If
    End Sub
End Class
