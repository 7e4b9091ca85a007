' Declares private fields of the TrendView user control: vertical-axis width and font values, a
' seconds-per-pixel scale, a zoom date, and a low and high pair of vertical zoom bounds.
Imports Microsoft.Win32
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Resources


Partial Public Class TrendView
    Inherits System.Windows.Controls.UserControl

    '----------------------------------------------------------------------------------------------------
    'EVENT DECLARATION

    Private Const DRIVE_REMOVABLE As Integer = 2

    Private VAxisW As Single
    Private VAxisFont As Single



    ''' <summary>
    ''' Declared as Integer, so this scale can only hold a whole number of seconds per pixel.
    ''' </summary>
    Private miSecsPerPixel As Integer

    Private mdZoomDate As Date

    Private mfVZoomLow As Single
    Private mfVZoomHigh As Single

End Class
