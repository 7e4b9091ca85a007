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

    ''' <summary>
    ''' Same value as System.IO.DriveType.Removable and the Win32 drive-type code for removable
    ''' media, so it can be compared directly against either.
    ''' </summary>
    Private Const DRIVE_REMOVABLE As Integer = 2

    Private VAxisW As Single
    Private VAxisFont As Single



    ''' <summary>
    ''' Integer fields default to 0. An integer division by one of them before it is set throws
    ''' DivideByZeroException, unlike the Single fields.
    ''' </summary>
    Private miSecsPerPixel As Integer

    Private mdZoomDate As Date

    ''' <summary>
    ''' Both limits start at 0. A scale computed from High minus Low has zero span until they are
    ''' set. Single division by that span gives Infinity or NaN instead of throwing.
    ''' </summary>
    Private mfVZoomLow As Single
    Private mfVZoomHigh As Single

    Friend WithEvents UCTrend As R320.TrendView

    Friend WithEvents MainGrid As System.Windows.Controls.Grid

    Friend WithEvents TopRow As System.Windows.Controls.RowDefinition

    Friend WithEvents rectBorder As System.Windows.Shapes.Rectangle

    Friend WithEvents SetupButtons As System.Windows.Controls.Grid

    Friend WithEvents can1 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet1 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet1 As System.Windows.Controls.TextBlock

    Friend WithEvents rect1 As System.Windows.Controls.Image

    Friend WithEvents txtOU1 As System.Windows.Controls.TextBlock

    Friend WithEvents lblOU1 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP1 As System.Windows.Controls.TextBlock

    Friend WithEvents lblSP1 As System.Windows.Controls.TextBlock

    Friend WithEvents txtPV1 As System.Windows.Controls.TextBlock

    Friend WithEvents lblPV1 As System.Windows.Controls.TextBlock

    Friend WithEvents can2 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet2 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet2 As System.Windows.Controls.TextBlock

    Friend WithEvents rect2 As System.Windows.Controls.Image

    Friend WithEvents txtOU2 As System.Windows.Controls.TextBlock

    Friend WithEvents lblOU2 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP2 As System.Windows.Controls.TextBlock

    Friend WithEvents lblSP2 As System.Windows.Controls.TextBlock

    Friend WithEvents txtPV2 As System.Windows.Controls.TextBlock

    Friend WithEvents lblPV2 As System.Windows.Controls.TextBlock

    Friend WithEvents can3 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet3 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet3 As System.Windows.Controls.TextBlock

    Friend WithEvents rect3 As System.Windows.Controls.Image

    Friend WithEvents txtOU3 As System.Windows.Controls.TextBlock

    Friend WithEvents lblOU3 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP3 As System.Windows.Controls.TextBlock

    Friend WithEvents lblSP3 As System.Windows.Controls.TextBlock

    Friend WithEvents txtPV3 As System.Windows.Controls.TextBlock

    Friend WithEvents lblPV3 As System.Windows.Controls.TextBlock

    Friend WithEvents can4 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet4 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet4 As System.Windows.Controls.TextBlock

    Friend WithEvents rect4 As System.Windows.Controls.Image

    Friend WithEvents txtOU4 As System.Windows.Controls.TextBlock

    Friend WithEvents lblOU4 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP4 As System.Windows.Controls.TextBlock

    Friend WithEvents lblSP4 As System.Windows.Controls.TextBlock

    Friend WithEvents txtPV4 As System.Windows.Controls.TextBlock

    Friend WithEvents lblPV4 As System.Windows.Controls.TextBlock

    Friend WithEvents can5 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet5 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet5 As System.Windows.Controls.TextBlock

    Friend WithEvents rect5 As System.Windows.Controls.Image

    Friend WithEvents txtOU5 As System.Windows.Controls.TextBlock

    Friend WithEvents lblOU5 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP5 As System.Windows.Controls.TextBlock

    Friend WithEvents lblSP5 As System.Windows.Controls.TextBlock

    Friend WithEvents txtPV5 As System.Windows.Controls.TextBlock

    Friend WithEvents lblPV5 As System.Windows.Controls.TextBlock

    Friend WithEvents can6 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet6 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet6 As System.Windows.Controls.TextBlock

    Friend WithEvents rect6 As System.Windows.Controls.Image

    Friend WithEvents txtOU6 As System.Windows.Controls.TextBlock

    Friend WithEvents lblOU6 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP6 As System.Windows.Controls.TextBlock

    Friend WithEvents lblSP6 As System.Windows.Controls.TextBlock

    Friend WithEvents txtPV6 As System.Windows.Controls.TextBlock

    Friend WithEvents lblPV6 As System.Windows.Controls.TextBlock

    Friend WithEvents can7 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet7 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet7 As System.Windows.Controls.TextBlock

    Friend WithEvents rect7 As System.Windows.Controls.Image

    Friend WithEvents txtOU7 As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' Slots 7 to 12 use OutputLabel, SetpointLabel, ProcessValueText and ProcessValueLabel in
    ''' place of lblOU, lblSP, txtPV and lblPV, so any lookup by name pattern must cover both forms.
    ''' </summary>
    Friend WithEvents OutputLabel7 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP7 As System.Windows.Controls.TextBlock

    Friend WithEvents SetpointLabel7 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueText7 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueLabel7 As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' Slots 8 to 12 use ChannelCanvas in place of canN; slot 7 still uses can7.
    ''' </summary>
    Friend WithEvents ChannelCanvas8 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet8 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet8 As System.Windows.Controls.TextBlock

    Friend WithEvents rect8 As System.Windows.Controls.Image

    Friend WithEvents txtOU8 As System.Windows.Controls.TextBlock

    Friend WithEvents OutputLabel8 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP8 As System.Windows.Controls.TextBlock

    Friend WithEvents SetpointLabel8 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueText8 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueLabel8 As System.Windows.Controls.TextBlock

    Friend WithEvents ChannelCanvas9 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet9 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet9 As System.Windows.Controls.TextBlock

    Friend WithEvents rect9 As System.Windows.Controls.Image

    Friend WithEvents txtOU9 As System.Windows.Controls.TextBlock

    Friend WithEvents OutputLabel9 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP9 As System.Windows.Controls.TextBlock

    Friend WithEvents SetpointLabel9 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueText9 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueLabel9 As System.Windows.Controls.TextBlock

    Friend WithEvents ChannelCanvas10 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet10 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet10 As System.Windows.Controls.TextBlock

    Friend WithEvents rect10 As System.Windows.Controls.Image

    Friend WithEvents txtOU10 As System.Windows.Controls.TextBlock

    Friend WithEvents OutputLabel10 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP10 As System.Windows.Controls.TextBlock

    Friend WithEvents SetpointLabel10 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueText10 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueLabel10 As System.Windows.Controls.TextBlock

    Friend WithEvents ChannelCanvas11 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet11 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet11 As System.Windows.Controls.TextBlock

    Friend WithEvents rect11 As System.Windows.Controls.Image

    Friend WithEvents txtOU11 As System.Windows.Controls.TextBlock

    Friend WithEvents OutputLabel11 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP11 As System.Windows.Controls.TextBlock

    Friend WithEvents SetpointLabel11 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueText11 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueLabel11 As System.Windows.Controls.TextBlock

    Friend WithEvents ChannelCanvas12 As System.Windows.Controls.Canvas

    Friend WithEvents btnSet12 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtSet12 As System.Windows.Controls.TextBlock

    Friend WithEvents rect12 As System.Windows.Controls.Image

    Friend WithEvents txtOU12 As System.Windows.Controls.TextBlock

    Friend WithEvents OutputLabel12 As System.Windows.Controls.TextBlock

    Friend WithEvents txtSP12 As System.Windows.Controls.TextBlock

    Friend WithEvents SetpointLabel12 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueText12 As System.Windows.Controls.TextBlock

    Friend WithEvents ProcessValueLabel12 As System.Windows.Controls.TextBlock

    Friend WithEvents pnlTrend As System.Windows.Controls.StackPanel

    Friend WithEvents pnlGraph As System.Windows.Controls.StackPanel

    Friend WithEvents rectLbls As System.Windows.Shapes.Rectangle

    Friend WithEvents rectGraph As System.Windows.Shapes.Rectangle

    Friend WithEvents rectTAxis As System.Windows.Shapes.Rectangle

    Friend WithEvents pnlButtons As System.Windows.Controls.StackPanel

    Friend WithEvents btnSummary As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnSingle As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnExport As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnSpace1 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnSmpl As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents mnuSample As System.Windows.Controls.ContextMenu

    ''' <summary>
    ''' Context menu items for btnSmpl. Their handlers are expected to update txtSecs.
    ''' </summary>
    Friend WithEvents mnu5Sec As System.Windows.Controls.MenuItem

    Friend WithEvents mnu30Sec As System.Windows.Controls.MenuItem

    Friend WithEvents mnu60Sec As System.Windows.Controls.MenuItem

    Friend WithEvents txtSecs As System.Windows.Controls.TextBlock

    Friend WithEvents lblSmpl As System.Windows.Controls.TextBlock

    Friend WithEvents btnHours As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents mnuHours As System.Windows.Controls.ContextMenu

    ''' <summary>
    ''' Context menu items for btnHours. Their handlers are expected to update txtHours.
    ''' </summary>
    Friend WithEvents mnu1Hour As System.Windows.Controls.MenuItem

    Friend WithEvents mnu5Hour As System.Windows.Controls.MenuItem

    Friend WithEvents mnu10Hour As System.Windows.Controls.MenuItem

    Friend WithEvents mnu1Day As System.Windows.Controls.MenuItem

    Friend WithEvents mnu5Day As System.Windows.Controls.MenuItem

    Friend WithEvents mnu10Day As System.Windows.Controls.MenuItem

    Friend WithEvents mnu30Day As System.Windows.Controls.MenuItem

    Friend WithEvents mnu60Day As System.Windows.Controls.MenuItem

    Friend WithEvents txtHours As System.Windows.Controls.TextBlock

    Friend WithEvents lblHours As System.Windows.Controls.TextBlock

    Friend WithEvents btnSpace2 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnZoom As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtZoom As System.Windows.Controls.TextBlock

    Friend WithEvents lblZA As System.Windows.Controls.TextBlock

    Friend WithEvents lblZB As System.Windows.Controls.TextBlock

    Friend WithEvents btnLeft As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnRead As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnRight As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnClear As System.Windows.Controls.Primitives.ToggleButton

End Class
