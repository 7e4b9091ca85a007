' Holds the element fields of the WPF user control TrendView, laid out as numbered groups whose
' members share a suffix digit. Each group has a toggle button with its text, an image, and three
' TextBlock pairs (OU, SP and PV). Because the fields are declared WithEvents, any method with a
' Handles clause for them receives their events. Assigning a new element to one of these fields
' moves those handlers from the old element to the new one.
Imports R320
Imports System.Windows.Controls

Namespace Global.ControlConfiguration
Partial Public Class TrendView

    Inherits UserControl


    ''' <summary>
    ''' Group 1's fields all end in 1, so keep suffixes matched when adding or renaming fields, or a
    ''' button, image and text may no longer line up as one group.
    ''' </summary>
    Friend WithEvents btnSet1 As Primitives.ToggleButton
    Friend WithEvents txtSet1 As TextBlock
    ''' <summary>
    ''' Despite its rect prefix, this field is typed as Image, so it shows an image source rather
    ''' than a drawn shape.
    ''' </summary>
    Friend WithEvents rect1 As Image
    Friend WithEvents txtOU1 As TextBlock
    Friend WithEvents lblOU1 As TextBlock
    Friend WithEvents txtSP1 As TextBlock
    Friend WithEvents lblSP1 As TextBlock
    Friend WithEvents txtPV1 As TextBlock
    Friend WithEvents lblPV1 As TextBlock
    ''' <summary>
    ''' Groups 2 through 6 each begin with a Canvas carrying the group's digit, followed by the same
    ''' nine fields as group 1.
    ''' </summary>
    Friend WithEvents can2 As Canvas
    Friend WithEvents btnSet2 As Primitives.ToggleButton
    Friend WithEvents txtSet2 As TextBlock
    Friend WithEvents rect2 As Image
    Friend WithEvents txtOU2 As TextBlock
    Friend WithEvents lblOU2 As TextBlock
    Friend WithEvents txtSP2 As TextBlock
    Friend WithEvents lblSP2 As TextBlock
    Friend WithEvents txtPV2 As TextBlock
    Friend WithEvents lblPV2 As TextBlock
    Friend WithEvents can3 As Canvas
    Friend WithEvents btnSet3 As Primitives.ToggleButton
    Friend WithEvents txtSet3 As TextBlock
    Friend WithEvents rect3 As Image
    Friend WithEvents txtOU3 As TextBlock
    Friend WithEvents lblOU3 As TextBlock
    Friend WithEvents txtSP3 As TextBlock
    Friend WithEvents lblSP3 As TextBlock
    Friend WithEvents txtPV3 As TextBlock
    Friend WithEvents lblPV3 As TextBlock
    Friend WithEvents can4 As Canvas
    Friend WithEvents btnSet4 As Primitives.ToggleButton
    Friend WithEvents txtSet4 As TextBlock
    Friend WithEvents rect4 As Image
    Friend WithEvents txtOU4 As TextBlock
    Friend WithEvents lblOU4 As TextBlock
    Friend WithEvents txtSP4 As TextBlock
    Friend WithEvents lblSP4 As TextBlock
    Friend WithEvents txtPV4 As TextBlock
    Friend WithEvents lblPV4 As TextBlock
    Friend WithEvents can5 As Canvas
    Friend WithEvents btnSet5 As Primitives.ToggleButton
    Friend WithEvents txtSet5 As TextBlock
    Friend WithEvents rect5 As Image
    Friend WithEvents txtOU5 As TextBlock
    Friend WithEvents lblOU5 As TextBlock
    Friend WithEvents txtSP5 As TextBlock
    Friend WithEvents lblSP5 As TextBlock
    Friend WithEvents txtPV5 As TextBlock
    Friend WithEvents lblPV5 As TextBlock
    Friend WithEvents can6 As Canvas
    Friend WithEvents btnSet6 As Primitives.ToggleButton
    Friend WithEvents txtSet6 As TextBlock
    Friend WithEvents rect6 As Image
    Friend WithEvents txtOU6 As TextBlock
    Friend WithEvents lblOU6 As TextBlock
    Friend WithEvents txtSP6 As TextBlock
    Friend WithEvents lblSP6 As TextBlock
    Friend WithEvents txtPV6 As TextBlock
    Friend WithEvents lblPV6 As TextBlock
    ''' <summary>
    ''' Group 7 begins with its Canvas in the same way as groups 2 to 6.
    ''' </summary>
    Friend WithEvents can7 As Canvas
    Friend WithEvents btnSet7 As Primitives.ToggleButton
    Friend WithEvents txtSet7 As TextBlock
    Friend WithEvents rect7 As Image
    Friend WithEvents txtOU7 As TextBlock
End Class
End Namespace
