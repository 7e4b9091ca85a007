' Holds the named visual elements of the TrendView user control as fields of this partial class.
' It has repeated per-channel groups for channels eight through twelve, plus the last five fields
' of channel seven's group, then the panels, rectangles and toggle buttons of the trend area.
' Every field is declared Friend WithEvents. Methods of the class can therefore bind to these
' controls' events with Handles clauses, and assigning a new object to a field moves those
' bindings to it. A field is Nothing until something assigns it.
Imports R320
Imports System.Windows
Imports System.Windows.Controls

Namespace Global.ControlConfiguration
Partial Public Class TrendView
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents OutputLabel7 As TextBlock
    Friend WithEvents txtSP7 As TextBlock
    Friend WithEvents SetpointLabel7 As TextBlock
    Friend WithEvents ProcessValueText7 As TextBlock
    Friend WithEvents ProcessValueLabel7 As TextBlock
    ''' <summary>
    ''' Each full channel group has the same ten fields in the same order: a canvas, a toggle button
    ''' with its text block, an image, then text blocks for output, setpoint and process value with
    ''' their labels. Only the numeric suffix tells the groups apart, so a new channel repeats all
    ''' ten with the next suffix.
    ''' </summary>
    Friend WithEvents ChannelCanvas8 As Canvas
    Friend WithEvents btnSet8 As Primitives.ToggleButton
    Friend WithEvents txtSet8 As TextBlock
    Friend WithEvents rect8 As Image
    Friend WithEvents txtOU8 As TextBlock
    Friend WithEvents OutputLabel8 As TextBlock
    Friend WithEvents txtSP8 As TextBlock
    Friend WithEvents SetpointLabel8 As TextBlock
    Friend WithEvents ProcessValueText8 As TextBlock
    Friend WithEvents ProcessValueLabel8 As TextBlock
    Friend WithEvents ChannelCanvas9 As Canvas
    Friend WithEvents btnSet9 As Primitives.ToggleButton
    Friend WithEvents txtSet9 As TextBlock
    Friend WithEvents rect9 As Image
    Friend WithEvents txtOU9 As TextBlock
    Friend WithEvents OutputLabel9 As TextBlock
    Friend WithEvents txtSP9 As TextBlock
    Friend WithEvents SetpointLabel9 As TextBlock
    Friend WithEvents ProcessValueText9 As TextBlock
    Friend WithEvents ProcessValueLabel9 As TextBlock
    Friend WithEvents ChannelCanvas10 As Canvas
    Friend WithEvents btnSet10 As Primitives.ToggleButton
    Friend WithEvents txtSet10 As TextBlock
    Friend WithEvents rect10 As Image
    Friend WithEvents txtOU10 As TextBlock
    Friend WithEvents OutputLabel10 As TextBlock
    Friend WithEvents txtSP10 As TextBlock
    Friend WithEvents SetpointLabel10 As TextBlock
    Friend WithEvents ProcessValueText10 As TextBlock
    Friend WithEvents ProcessValueLabel10 As TextBlock
    Friend WithEvents ChannelCanvas11 As Canvas
    Friend WithEvents btnSet11 As Primitives.ToggleButton
    Friend WithEvents txtSet11 As TextBlock
    Friend WithEvents rect11 As Image
    Friend WithEvents txtOU11 As TextBlock
    Friend WithEvents OutputLabel11 As TextBlock
    Friend WithEvents txtSP11 As TextBlock
    Friend WithEvents SetpointLabel11 As TextBlock
    Friend WithEvents ProcessValueText11 As TextBlock
    Friend WithEvents ProcessValueLabel11 As TextBlock
    Friend WithEvents ChannelCanvas12 As Canvas
    Friend WithEvents btnSet12 As Primitives.ToggleButton
    Friend WithEvents txtSet12 As TextBlock
    Friend WithEvents rect12 As Image
    Friend WithEvents txtOU12 As TextBlock
    Friend WithEvents OutputLabel12 As TextBlock
    Friend WithEvents txtSP12 As TextBlock
    Friend WithEvents SetpointLabel12 As TextBlock
    Friend WithEvents ProcessValueText12 As TextBlock
    Friend WithEvents ProcessValueLabel12 As TextBlock
    ''' <summary>
    ''' After the channel groups come two stack panels and three rectangles that make up the trend
    ''' and graph area.
    ''' </summary>
    Friend WithEvents pnlTrend As StackPanel
    Friend WithEvents pnlGraph As StackPanel
    Friend WithEvents rectLbls As Shapes.Rectangle
    Friend WithEvents rectGraph As Shapes.Rectangle
    Friend WithEvents rectTAxis As Shapes.Rectangle
    Friend WithEvents pnlButtons As StackPanel
    ''' <summary>
    ''' These three are toggle buttons, so each keeps a checked or unchecked state between clicks
    ''' rather than only raising a click.
    ''' </summary>
    Friend WithEvents btnSummary As Primitives.ToggleButton
    Friend WithEvents btnSingle As Primitives.ToggleButton
    Friend WithEvents btnExport As Primitives.ToggleButton
End Class
End Namespace
