' Partial WPF user control holding dissolved-oxygen calibration limits and two temperature
' helpers: a fifth-order correction multiplier and a water vapor pressure.
Imports System.Windows.Threading
Imports System.Windows.Markup


Partial Public Class CalibrationPanel
    Inherits System.Windows.Controls.UserControl

    Private miRawDataIdx As Integer
    Private Const DOpAZeroLim As Single = 300
    Private Const DOpASpanLoLim As Single = -90
    Private Const DOpASpanHighLim As Single = -35

    Private meInType As clsBF315Loop.InType

    ''' <summary>
    ''' Compute T/C Multiplier for dissolved oxygen
    ''' </summary>
    ''' <param name="MeasTemp">Temperature in centigrade</param>
    ''' <returns>Correction multiplier for T/C</returns>
    Private Function CalcDOTCompRatio(MeasTemp As Single) As Single
        Dim sTemp As Single

        ' Centering on 25 °C makes every polynomial term vanish there, so an input of 25 yields
        ' exactly 1.
        sTemp = MeasTemp - 25
        Return ((((-5.1546E-12 * sTemp - 3.2246E-10) * sTemp + 7.8504E-07) * sTemp _
                + 0.00022807) * sTemp + 0.024974) * sTemp + 1

    End Function

    Private Function CalcWaterVaporPres(MeasTemp As Single) As Single
        Dim exp_exp As Single
        ' Antoine-form exponent, giving log10 of the water vapor pressure in mmHg.
        exp_exp = 8.0713 - (1730.6 / (233.4 + MeasTemp))
        ' The ^ operator returns Double, hence CSng; 1.333 scales mmHg to hPa.
        Return 1.333 * CSng(10 ^ exp_exp)
    End Function


End Class
