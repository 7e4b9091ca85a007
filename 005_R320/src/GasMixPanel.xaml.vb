Imports System.Windows
Imports System.Windows.Media
Partial Public Class GasMixPanel
    Inherits System.Windows.Controls.UserControl

#Region " FIELD DECLARATIONS "

#End Region

#Region " BF315 Functionality declarations "

#End Region

#Region " VISIBILITY CONSTANTS "

    ''' <summary>
    ''' These are private constants, so their values are fixed at compile time and used only within
    ''' this class. The three values are distinct and descend from 3 to 1.
    ''' </summary>
    Private Const GAS4OR3MIXMAX As Integer = 3
    Private Const O2MIXMAX As Integer = 2
    Private Const N2MIXMAX As Integer = 1

#End Region

#Region " WPF CONTROLS "

    Friend WithEvents lblN2P100 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents imgN2Bar As Global.System.Windows.Controls.Image
    Friend WithEvents rectN2Bar As Global.System.Windows.Shapes.Rectangle
    Friend WithEvents imgN2Out As Global.System.Windows.Controls.Image
    Friend WithEvents txtN2Out As Global.System.Windows.Controls.TextBlock
    Friend WithEvents imgN2PV As Global.System.Windows.Controls.Image
    Friend WithEvents txtN2PV As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtN2UN As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnN2LoLim As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtN2LoLim As Global.System.Windows.Controls.TextBlock
#End Region

End Class
