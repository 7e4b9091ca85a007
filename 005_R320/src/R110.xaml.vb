' Declares, as one part of a partial WPF user control, the toggle buttons and text blocks the
' control works with, each in a Friend WithEvents field. WithEvents lets any part of this partial
' class attach handlers with Handles clauses, and assigning a new object to a field moves those
' handlers to it. Nothing here assigns the fields, so each stays Nothing until it is set
' elsewhere, and any code that uses them must run after that.
Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' ROut buttons exist for outputs 1 to 3 and 12 to 14 here, and for 15 to 20 further down. No
    ''' field exists for 0 or for 4 to 11.
    ''' </summary>
    Friend WithEvents btnROut1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut12 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut13 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut14 As System.Windows.Controls.Primitives.ToggleButton
    ''' <summary>
    ''' Unlike the ROut group, the On group includes output 0.
    ''' </summary>
    Friend WithEvents btnOnOut0 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut12 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut13 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut14 As System.Windows.Controls.Primitives.ToggleButton
    ''' <summary>
    ''' Off buttons use the same numbers as the On buttons for 0 to 3 and 12 to 14.
    ''' </summary>
    Friend WithEvents btnOffOut0 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOffOut1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOffOut2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOffOut3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOffOut12 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOffOut13 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOffOut14 As System.Windows.Controls.Primitives.ToggleButton

    ''' <summary>
    ''' Text blocks exist only for outputs 15 to 20, the same range as the ROut and On buttons
    ''' declared below.
    ''' </summary>
    Friend WithEvents lblOut15 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut16 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut17 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut18 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut19 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut20 As System.Windows.Controls.TextBlock

    Friend WithEvents lblUnitLED As System.Windows.Controls.TextBlock

    Friend WithEvents btnRUnitLED As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnUnitNum As System.Windows.Controls.Primitives.ToggleButton


    Friend WithEvents btnROut15 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut16 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut17 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut18 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut19 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnROut20 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnOnOut15 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut16 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut17 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut18 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut19 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOnOut20 As System.Windows.Controls.Primitives.ToggleButton

    ''' <summary>
    ''' Only 15 and 16 are declared in the later Off group, so no Off button for 17 to 20 can be
    ''' reached by name.
    ''' </summary>
    Friend WithEvents btnOffOut15 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOffOut16 As System.Windows.Controls.Primitives.ToggleButton

End Class
