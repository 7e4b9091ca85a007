Imports System.Windows.Media.Animation
Imports System.Math
Imports System.Windows.Threading

Partial Public Class CalibrationPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Declared WithEvents, so any Handles clause for this field in another part of the partial
    ''' class moves with it when the field is reassigned. As a TextBlock, it only displays text.
    ''' </summary>
    Friend WithEvents lstStatus As System.Windows.Controls.TextBlock
    Friend WithEvents grdInv As System.Windows.Controls.Grid
    ''' <summary>
    ''' These are CheckBoxes, not grouped RadioButtons, so checking one medium leaves the others
    ''' checked unless code clears them.
    ''' </summary>
    Friend WithEvents optInV As System.Windows.Controls.CheckBox
    Friend WithEvents grdOutV As System.Windows.Controls.Grid
    ''' <summary>
    ''' Also a CheckBox, so its checked state stays independent of optInV and optAtm unless code
    ''' clears it.
    ''' </summary>
    Friend WithEvents optOutV As System.Windows.Controls.CheckBox
    Friend WithEvents grdAtm As System.Windows.Controls.Grid
    Friend WithEvents optAtm As System.Windows.Controls.CheckBox
    Friend WithEvents grdElec As System.Windows.Controls.Grid
    Friend WithEvents grdN2 As System.Windows.Controls.Grid
    ''' <summary>
    ''' These unit labels are TextBlocks, so their text comes from code or markup, never from
    ''' typing.
    ''' </summary>
    Friend WithEvents lblTempUnit As System.Windows.Controls.TextBlock
    Friend WithEvents lblGasUnit As System.Windows.Controls.TextBlock
    Friend WithEvents lblPolUnit As System.Windows.Controls.TextBlock
    Friend WithEvents lblAgitUnit As System.Windows.Controls.TextBlock
    Friend WithEvents lblCalFacUnit As System.Windows.Controls.TextBlock
    Friend WithEvents lblCalFacUnitL As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' A Rectangle shape, declared WithEvents like its neighbours, so handlers can respond to its
    ''' mouse events.
    ''' </summary>
    Friend WithEvents rectPVDer As System.Windows.Shapes.Rectangle
    Friend WithEvents txtPVDer As System.Windows.Controls.TextBlock
    Friend WithEvents lblPVDer As System.Windows.Controls.TextBlock

End Class
