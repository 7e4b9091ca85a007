' Declares the named controls of a WPF user control as Friend WithEvents fields of a partial
' class, so event handlers elsewhere in the class can attach through Handles clauses and other
' code in the assembly can reach them. The controls are toggle buttons and text blocks in groups:
' numbered outputs, heater controls, analog and level outputs, and analog inputs. Each field is
' Nothing until it is assigned; assigning a WithEvents field moves any Handles-bound handlers from
' the old object to the new one.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class AnalogIoPanel
    Inherits UserControl

    Friend WithEvents btnOffOut17 As ToggleButton
    Friend WithEvents btnOffOut18 As ToggleButton
    Friend WithEvents btnOffOut19 As ToggleButton
    Friend WithEvents btnOffOut20 As ToggleButton

    Friend WithEvents HeaterLimitLabel As TextBlock
    Friend WithEvents lblHtrTrip As TextBlock
    Friend WithEvents HeaterResetLabel As TextBlock
    Friend WithEvents btnHtrLim As ToggleButton
    Friend WithEvents btnHtrTrip As ToggleButton
    Friend WithEvents btnHtrRst As ToggleButton

    ''' <summary>
    ''' The analog output controls use channels 0 to 3, while the level controls beside them are
    ''' numbered 1 to 3.
    ''' </summary>
    Friend WithEvents pnlAnOut As Grid
    Friend WithEvents lblAnOut0 As TextBlock
    Friend WithEvents lblAnOut1 As TextBlock
    Friend WithEvents lblAnOut2 As TextBlock
    Friend WithEvents lblAnOut3 As TextBlock

    Friend WithEvents LevelLabel1 As TextBlock
    Friend WithEvents LevelLabel2 As TextBlock
    Friend WithEvents LevelLabel3 As TextBlock
    Friend WithEvents btnRAnOut0 As ToggleButton
    Friend WithEvents btnRAnOut1 As ToggleButton
    Friend WithEvents btnRAnOut2 As ToggleButton
    Friend WithEvents btnRAnOut3 As ToggleButton
    Friend WithEvents LevelOutputRangeButton1 As ToggleButton
    Friend WithEvents LevelOutputRangeButton2 As ToggleButton
    Friend WithEvents LevelOutputRangeButton3 As ToggleButton
    Friend WithEvents btnAnOut0 As ToggleButton
    Friend WithEvents btnAnOut1 As ToggleButton
    Friend WithEvents btnAnOut2 As ToggleButton
    Friend WithEvents btnAnOut3 As ToggleButton
    Friend WithEvents btnlvlOut1 As ToggleButton
    Friend WithEvents btnlvlOut2 As ToggleButton
    Friend WithEvents btnlvlOut3 As ToggleButton

    Friend WithEvents LevelInputLabel1 As TextBlock
    Friend WithEvents LevelInputLabel2 As TextBlock
    Friend WithEvents LevelInputLabel3 As TextBlock

    ''' <summary>
    ''' These three labels pair with the value, Min and Max toggle buttons declared for each analog
    ''' input below.
    ''' </summary>
    Friend WithEvents lblRaw As TextBlock
    Friend WithEvents lblMin As TextBlock
    Friend WithEvents lblMax As TextBlock

    ''' <summary>
    ''' Each analog input channel has a label and three toggle buttons: the value, its Min and its
    ''' Max.
    ''' </summary>
    Friend WithEvents AnalogInputLabel0 As TextBlock
    Friend WithEvents btnAIn0 As ToggleButton
    Friend WithEvents btnAIn0Min As ToggleButton
    Friend WithEvents btnAIn0Max As ToggleButton
    Friend WithEvents AnalogInputLabel1 As TextBlock
    Friend WithEvents btnAIn1 As ToggleButton
    Friend WithEvents btnAIn1Min As ToggleButton
    Friend WithEvents btnAIn1Max As ToggleButton
    Friend WithEvents AnalogInputLabel2 As TextBlock
    Friend WithEvents btnAIn2 As ToggleButton
    Friend WithEvents btnAIn2Min As ToggleButton
    Friend WithEvents btnAIn2Max As ToggleButton
    Friend WithEvents AnalogInputLabel3 As TextBlock
    Friend WithEvents btnAIn3 As ToggleButton
    Friend WithEvents btnAIn3Min As ToggleButton
    Friend WithEvents btnAIn3Max As ToggleButton
    Friend WithEvents AnalogInputLabel4 As TextBlock

End Class
