Imports System.Windows.Threading
Imports System.Windows.Markup


Partial Public Class CalibrationPanel
    Inherits System.Windows.Controls.UserControl

    Private miRawDataIdx As Integer
    Private Const DOpAZeroLim As Single = 300
    Private Const DOpASpanLoLim As Single = -90
    Private Const DOpASpanHighLim As Single = -35

    Private meInType As clsBF315Loop.InType

    Friend WithEvents UCCalibrate As CalibrationPanel
    Friend WithEvents MainGrid As System.Windows.Controls.Grid
    Friend WithEvents btnDefCal As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents grdTComp As System.Windows.Controls.Grid
    Friend WithEvents lblTComp As System.Windows.Controls.TextBlock
    Friend WithEvents optTComp As System.Windows.Controls.CheckBox
    Friend WithEvents rectSlope As System.Windows.Shapes.Rectangle
    Friend WithEvents txtSlope As System.Windows.Controls.TextBlock
    Friend WithEvents recStable As System.Windows.Shapes.Rectangle
    Friend WithEvents grdSHealth As System.Windows.Controls.Grid
    Friend WithEvents recSHealth As System.Windows.Shapes.Rectangle
    Friend WithEvents btnCalTemp As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtCalTemp As System.Windows.Controls.TextBlock
    Friend WithEvents lblCalTemp As System.Windows.Controls.TextBlock
    Friend WithEvents btnCalSlope As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtCalSlope As System.Windows.Controls.TextBlock
    Friend WithEvents lblCalSlope As System.Windows.Controls.TextBlock
    Friend WithEvents pnlCalMain As System.Windows.Controls.Grid
    Friend WithEvents lblSens As System.Windows.Controls.TextBlock
    Friend WithEvents rectErr As System.Windows.Shapes.Rectangle
    Friend WithEvents lblErr As System.Windows.Controls.TextBlock
    Friend WithEvents rectMT As System.Windows.Shapes.Rectangle
    Friend WithEvents txtMT As System.Windows.Controls.TextBlock
    Friend WithEvents btnCalOff As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtCalOff As System.Windows.Controls.TextBlock
    Friend WithEvents lblCalOff As System.Windows.Controls.TextBlock
    Friend WithEvents btnCalP1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblCalP1 As System.Windows.Controls.TextBlock
    Friend WithEvents btnCalP2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblCalP2 As System.Windows.Controls.TextBlock
    Friend WithEvents btnCalP3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblCalP3 As System.Windows.Controls.TextBlock
    Friend WithEvents btnCalP4 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblCalP4 As System.Windows.Controls.TextBlock
    Friend WithEvents btnCalP5 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblCalP5 As System.Windows.Controls.TextBlock
    Friend WithEvents lblCalP6 As System.Windows.Controls.TextBlock
    Friend WithEvents lblCalP7 As System.Windows.Controls.TextBlock
    Friend WithEvents txtCalP8 As System.Windows.Controls.TextBlock
    Friend WithEvents lblCalP8 As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' Compute T/C Multiplier for dissolved oxygen
    ''' </summary>
    ''' <param name="MeasTemp">Temperature in centigrade</param>
    ''' <returns>Correction multiplier for T/C</returns>
    Private Function CalcDOTCompRatio(MeasTemp As Single) As Single
        Dim sTemp As Single

        ' Subtracting 25 centres the polynomial on 25 °C, so a reading of exactly 25 makes every
        ' term vanish and the ratio is exactly 1.
        sTemp = MeasTemp - 25
        ' This is a fifth-degree polynomial in sTemp written in nested form, so each power is
        ' built by repeated multiplication. Worked through, 35 °C (sTemp 10) gives about 1.273 and
        ' 15 °C (sTemp -10) gives about 0.772. The literals are Double, so the sum is evaluated in
        ' Double and narrowed to Single on return. No clamp is applied, so far from 25 °C the
        ' higher-order terms take over.
        Return ((((-5.1546E-12 * sTemp - 3.2246E-10) * sTemp + 7.8504E-07) * sTemp _
                + 0.00022807) * sTemp + 0.024974) * sTemp + 1

    End Function

    ''' <summary>
    ''' Returns 1.333 times ten raised to 8.0713 - 1730.6 / (233.4 + MeasTemp). At 25 the exponent
    ''' is 8.0713 - 6.6974 = 1.3739, ten to that is about 23.66, and the result is about 31.5. The
    ''' value climbs steeply as MeasTemp rises.
    ''' </summary>
    Private Function CalcWaterVaporPres(MeasTemp As Single) As Single
        Dim exp_exp As Single
        ' No range check is made. Near -233.4 the denominator approaches zero. Because this is
        ' floating-point division, it never throws; it yields an infinite or very large exponent
        ' instead of an error.
        exp_exp = 8.0713 - (1730.6 / (233.4 + MeasTemp))
        ' The ^ operator works in Double. CSng narrows that result, and a value beyond Single
        ' range becomes infinity rather than raising an exception.
        Return 1.333 * CSng(10 ^ exp_exp)
    End Function


End Class
