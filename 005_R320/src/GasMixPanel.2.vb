' Declares the on-screen controls of a gas-mix UserControl, grouped by prefix as N2, CO2, O2, Air
' and Gas. The CO2, O2 and Air groups each repeat one layout: a limits caption, captions named
' M100 and P100, a bar held as an Image plus a Rectangle, an output image, text and caption, a PV
' image, text, unit text and caption, and low and high limit entries. Each limit entry is a
' ToggleButton, a value TextBlock and a caption TextBlock. Friend gives code anywhere in the same
' assembly access to these fields. WithEvents lets methods with Handles clauses receive events
' from whatever control instance is assigned to a field.
Imports System
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Timers
Imports System.IO.Ports


Partial Public Class GasMixPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' The N2 prefix appears only on this high-limit trio, which has the same button, value and
    ''' caption shape as the other gases' limit entries.
    ''' </summary>
    Friend WithEvents btnN2HiLim As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtN2HiLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblN2HiLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblCO2Limits As System.Windows.Controls.TextBlock
    Friend WithEvents lblCO2M100 As System.Windows.Controls.TextBlock
    Friend WithEvents lblCO2P100 As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Each bar is kept as two fields, an Image and a Rectangle, so code can change either one
    ''' without touching the other.
    ''' </summary>
    Friend WithEvents imgCO2Bar As System.Windows.Controls.Image
    Friend WithEvents rectCO2Bar As System.Windows.Shapes.Rectangle
    Friend WithEvents imgCO2Out As System.Windows.Controls.Image
    Friend WithEvents txtCO2Out As System.Windows.Controls.TextBlock
    Friend WithEvents lblCO2Out As System.Windows.Controls.TextBlock
    Friend WithEvents imgCO2PV As System.Windows.Controls.Image
    Friend WithEvents txtCO2PV As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' The unit text is a TextBlock separate from the PV value, so code can rewrite the number
    ''' without resetting the unit.
    ''' </summary>
    Friend WithEvents txtCO2UN As System.Windows.Controls.TextBlock
    Friend WithEvents lblCO2PV As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' The limit controls are ToggleButtons, not plain Buttons, so each one keeps a checked state
    ''' between clicks, and Checked or Unchecked handlers can key off it.
    ''' </summary>
    Friend WithEvents btnCO2LoLim As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtCO2LoLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblCO2LoLim As System.Windows.Controls.TextBlock
    Friend WithEvents btnCO2HiLim As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtCO2HiLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblCO2HiLim As System.Windows.Controls.TextBlock
    Friend WithEvents btnO2HiLim As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtO2HiLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblO2HiLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblO2Limits As System.Windows.Controls.TextBlock
    Friend WithEvents lblO2M100 As System.Windows.Controls.TextBlock
    Friend WithEvents lblO2P100 As System.Windows.Controls.TextBlock
    Friend WithEvents imgO2Bar As System.Windows.Controls.Image
    Friend WithEvents rectO2Bar As System.Windows.Shapes.Rectangle
    Friend WithEvents imgO2Out As System.Windows.Controls.Image
    Friend WithEvents txtO2Out As System.Windows.Controls.TextBlock
    Friend WithEvents lblO2Out As System.Windows.Controls.TextBlock
    Friend WithEvents imgO2PV As System.Windows.Controls.Image
    Friend WithEvents txtO2PV As System.Windows.Controls.TextBlock
    Friend WithEvents txtO2UN As System.Windows.Controls.TextBlock
    Friend WithEvents lblO2PV As System.Windows.Controls.TextBlock
    Friend WithEvents btnO2LoLim As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtO2LoLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblO2LoLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblAirLimits As System.Windows.Controls.TextBlock
    Friend WithEvents lblAirM100 As System.Windows.Controls.TextBlock
    Friend WithEvents lblAirP100 As System.Windows.Controls.TextBlock
    Friend WithEvents imgAirBar As System.Windows.Controls.Image
    Friend WithEvents rectAirBar As System.Windows.Shapes.Rectangle
    Friend WithEvents imgAirOut As System.Windows.Controls.Image
    Friend WithEvents txtAirOut As System.Windows.Controls.TextBlock
    Friend WithEvents lblAirOut As System.Windows.Controls.TextBlock
    Friend WithEvents imgAirPV As System.Windows.Controls.Image
    Friend WithEvents txtAirPV As System.Windows.Controls.TextBlock
    Friend WithEvents txtAirUN As System.Windows.Controls.TextBlock
    Friend WithEvents lblAirPV As System.Windows.Controls.TextBlock
    Friend WithEvents btnAirLoLim As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtAirLoLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblAirLoLim As System.Windows.Controls.TextBlock
    Friend WithEvents btnAirHiLim As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtAirHiLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblAirHiLim As System.Windows.Controls.TextBlock
    Friend WithEvents lblGasLimits As System.Windows.Controls.TextBlock
    Friend WithEvents lblGasM100 As System.Windows.Controls.TextBlock
    Friend WithEvents lblGasP100 As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' The Gas group uses the same bar, output and PV field names as the CO2, O2 and Air groups.
    ''' </summary>
    Friend WithEvents imgGasBar As System.Windows.Controls.Image
    Friend WithEvents rectGasBar As System.Windows.Shapes.Rectangle
    Friend WithEvents imgGasOut As System.Windows.Controls.Image
    Friend WithEvents txtGasOut As System.Windows.Controls.TextBlock
    Friend WithEvents lblGasOut As System.Windows.Controls.TextBlock
    Friend WithEvents imgGasPV As System.Windows.Controls.Image
    Friend WithEvents txtGasPV As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Like every field here, this one is Nothing until it is assigned. Because it is WithEvents,
    ''' assigning a new TextBlock detaches Handles-clause handlers from the old instance and
    ''' attaches them to the new one.
    ''' </summary>
    Friend WithEvents txtGasUN As System.Windows.Controls.TextBlock
End Class
