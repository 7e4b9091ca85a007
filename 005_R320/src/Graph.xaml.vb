' Declares a WPF user control's child controls as Friend WithEvents fields, so methods of this
' partial class with Handles clauses on them get their events, and assigning a new control to a
' field moves those handlers to it. The fields form groups: a process value with low and high
' limit toggles, totals for air, O2, N2 and CO2 with reset toggles, and per-gas off, on and mix
' toggles with cascade image and text.
Option Explicit On
Option Strict On
Option Compare Binary

Imports System.Windows

Imports System.Windows.Controls
Imports System.Windows.Markup

Imports System.Windows.Controls.Primitives

Partial Public Class GasMixPanel
	Inherits UserControl

	''' <summary>
	''' Each field stays Nothing until assigned, so touching it earlier throws
	''' NullReferenceException.
	''' </summary>
	Friend WithEvents lblGasPV As TextBlock
	Friend WithEvents btnGasLoLim As ToggleButton
	Friend WithEvents txtGasLoLim As TextBlock
	Friend WithEvents lblGasLoLim As TextBlock
	Friend WithEvents btnGasHiLim As ToggleButton
	Friend WithEvents txtGasHiLim As TextBlock
	Friend WithEvents lblGasHiLim As TextBlock
	Friend WithEvents Totalizer As TextBlock
	Friend WithEvents lblTotAir As TextBlock
	Friend WithEvents txtTotAir As TextBlock
	Friend WithEvents lblTotO2 As TextBlock
	Friend WithEvents txtTotO2 As TextBlock
	Friend WithEvents btnRstO2 As ToggleButton
	Friend WithEvents imgRst2 As Image
	Friend WithEvents lblTotN2 As TextBlock
	Friend WithEvents txtTotN2 As TextBlock
	Friend WithEvents btnRstN2 As ToggleButton
	Friend WithEvents imgRst3 As Image
	Friend WithEvents lblTotCO2 As TextBlock
	Friend WithEvents txtTotCO2 As TextBlock
	Friend WithEvents btnRstCO2 As ToggleButton
	Friend WithEvents imgRst4 As Image
	''' <summary>
	''' The air reset toggle and its image come after the other three resets, out of display order.
	''' </summary>
	Friend WithEvents btnRstAir As ToggleButton
	Friend WithEvents imgRst1 As Image
	Friend WithEvents lblGas As TextBlock
	Friend WithEvents btnGasOff As ToggleButton
	Friend WithEvents btnGasOn As ToggleButton
	Friend WithEvents imgGasCasc As Image
	Friend WithEvents txtGasCasc As TextBlock
	Friend WithEvents btnGasMix As ToggleButton
	Friend WithEvents glblAir As Grid
	Friend WithEvents lblAir As TextBlock
	Friend WithEvents btnAirOff As ToggleButton
	Friend WithEvents btnAirOn As ToggleButton
	Friend WithEvents imgAirCasc As Image
	Friend WithEvents txtAirCasc As TextBlock
	Friend WithEvents btnAirMix As ToggleButton
	Friend WithEvents glblO2 As Grid
	Friend WithEvents lblO2 As TextBlock
	Friend WithEvents btnO2Off As ToggleButton
	Friend WithEvents btnO2On As ToggleButton
	Friend WithEvents imgO2Casc As Image
	Friend WithEvents txtO2Casc As TextBlock
	Friend WithEvents btnO2Mix As ToggleButton
	Friend WithEvents glblN2 As Grid
	Friend WithEvents lblN2 As TextBlock
	Friend WithEvents btnN2Off As ToggleButton
	Friend WithEvents btnN2On As ToggleButton
	Friend WithEvents imgN2Casc As Image
	Friend WithEvents txtN2Casc As TextBlock
	Friend WithEvents btnN2Mix As ToggleButton
	''' <summary>
	''' The CO2 group follows the same grid, label and off and on toggle layout.
	''' </summary>
	Friend WithEvents glblCO2 As Grid
	Friend WithEvents lblCO2 As TextBlock
	Friend WithEvents btnCO2Off As ToggleButton
	Friend WithEvents btnCO2On As ToggleButton

End Class
