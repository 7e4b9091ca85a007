Imports System.Data.OleDb
Imports System.Threading
Imports System.ComponentModel
Imports System.Management
Imports R320.clsNetEnum
Imports System.Net.Mail
Partial Public Class SettingsPanel
    Inherits System.Windows.Controls.UserControl
#Region "Declarations"
    Private enableRemoteConnectivity As Boolean
    ''' <summary>
    ''' This list is Nothing until it is created, so Add or For Each on it fails before then.
    ''' </summary>
    Private _computerSettings As List(Of clsNetEnum.ComputerSettings)

    'Event Handler Declaration
    Public Event ChildEvnt As ChildEvntEventHandler
    ''' <summary>
    ''' RaiseEvent on an event with no subscribers does nothing, so raising it is harmless when
    ''' nothing listens.
    ''' </summary>
    Public Event SecEvnt As SecEvntEventHandler
    ''' <summary>
    ''' Short holds -32768 to 32767, so any unit number stored here must fit that range.
    ''' </summary>
    Private selectedUnit As Short
    'Timer for election of Unit and computer
    Dim dpTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' WithEvents lets handlers declared with Handles Popup follow this field. Assigning a new
    ''' popup moves those subscriptions to it, and assigning Nothing removes them.
    ''' </summary>
    Dim WithEvents Popup As WinPopupMsg
    ''' <summary>
    ''' ReadOnly means this field can be assigned only in a declaration or a constructor of this
    ''' class. Its DoWork handler runs on a pool thread, so it must not touch the WPF controls
    ''' below; ProgressChanged and RunWorkerCompleted return to the UI thread only if the worker is
    ''' started from that thread.
    ''' </summary>
    Private ReadOnly worker As BackgroundWorker
    Dim FoundName As String
    Private msIPString As String
    ''' <summary>
    ''' This list is Nothing until it is created, so it must be built before any loop over the
    ''' buttons.
    ''' </summary>
    Dim lstButtons As List(Of System.Windows.Controls.Primitives.ToggleButton)
#End Region

    ''' <summary>
    ''' This field has the same type as the class that holds it. It is Nothing until an instance is
    ''' assigned, so handlers on it do not fire before then.
    ''' </summary>
    Friend WithEvents UCBrowse As SettingsPanel

    ''' <summary>
    ''' All the WithEvents fields below are Nothing until they are assigned. Any Handles clause tied
    ''' to one of them is attached only when that assignment happens.
    ''' </summary>
    Friend WithEvents tbControl As System.Windows.Controls.TabControl

    Friend WithEvents tbConfig As System.Windows.Controls.TabItem

    Friend WithEvents lstServers As System.Windows.Controls.ListBox

    ''' <summary>
    ''' A ToggleButton flips IsChecked on every click and stays checked until the code clears it, so
    ''' a button used as a one-shot action keeps looking pressed otherwise.
    ''' </summary>
    Friend WithEvents btnRemove As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnBrowse As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnDone As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents lblBrowse As System.Windows.Controls.Label

    Friend WithEvents Group_view_2 As System.Windows.Controls.Canvas

    Friend WithEvents btnGV21 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtGV21 As System.Windows.Controls.TextBlock

    Friend WithEvents lblGV21 As System.Windows.Controls.TextBlock

    Friend WithEvents btnGV22 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtGV22 As System.Windows.Controls.TextBlock

    Friend WithEvents lblGV22 As System.Windows.Controls.TextBlock

    Friend WithEvents btnGV23 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtGV23 As System.Windows.Controls.TextBlock

    Friend WithEvents lblGV23 As System.Windows.Controls.TextBlock

    Friend WithEvents btnGV24 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtGV24 As System.Windows.Controls.TextBlock

    Friend WithEvents lblGV24 As System.Windows.Controls.TextBlock

    Friend WithEvents txtGV2 As System.Windows.Controls.TextBlock

    Friend WithEvents Group_view_1 As System.Windows.Controls.Canvas

    Friend WithEvents btnGV11 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtGV11 As System.Windows.Controls.TextBlock

    Friend WithEvents lblGV11 As System.Windows.Controls.TextBlock

    Friend WithEvents btnGV12 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtGV12 As System.Windows.Controls.TextBlock

    Friend WithEvents lblGV12 As System.Windows.Controls.TextBlock

    Friend WithEvents btnGV13 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtGV13 As System.Windows.Controls.TextBlock

    Friend WithEvents lblGV13 As System.Windows.Controls.TextBlock

    Friend WithEvents btnGV14 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtGV14 As System.Windows.Controls.TextBlock

    Friend WithEvents lblGV14 As System.Windows.Controls.TextBlock

    Friend WithEvents txtGV1 As System.Windows.Controls.TextBlock

    Friend WithEvents tbSec As System.Windows.Controls.TabItem

    Friend WithEvents Rounded_Rectangle_3_copy_3 As System.Windows.Controls.Image

    Friend WithEvents btnLogOffTime As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents mnuNone As System.Windows.Controls.MenuItem

    Friend WithEvents mnu5MIn As System.Windows.Controls.MenuItem

    Friend WithEvents imgSmsDel As System.Windows.Controls.Image

    Friend WithEvents imgDelOn As System.Windows.Controls.Image

    Friend WithEvents imgDelOff As System.Windows.Controls.Image

    Friend WithEvents tbSettings As System.Windows.Controls.TabItem

    Friend WithEvents pnldateTime As System.Windows.Controls.Grid

    Friend WithEvents rectDateTime As System.Windows.Controls.Image

    Friend WithEvents lblDate As System.Windows.Controls.TextBlock

    Friend WithEvents btnDate As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtDate As System.Windows.Controls.TextBlock

    Friend WithEvents lblColon As System.Windows.Controls.TextBlock

    Friend WithEvents lblTime As System.Windows.Controls.TextBlock

    Friend WithEvents btnYear As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtYear As System.Windows.Controls.TextBlock

    Friend WithEvents btnMonth As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents mnuMonth As System.Windows.Controls.ContextMenu

    Friend WithEvents mnuJan As System.Windows.Controls.MenuItem

    Friend WithEvents mnuFeb As System.Windows.Controls.MenuItem

    Friend WithEvents mnuMar As System.Windows.Controls.MenuItem

    Friend WithEvents mnuApr As System.Windows.Controls.MenuItem

    Friend WithEvents mnuMay As System.Windows.Controls.MenuItem

    Friend WithEvents mnuJun As System.Windows.Controls.MenuItem

    Friend WithEvents mnuJul As System.Windows.Controls.MenuItem

    Friend WithEvents mnuAug As System.Windows.Controls.MenuItem

    Friend WithEvents mnuSep As System.Windows.Controls.MenuItem

    Friend WithEvents mnuOct As System.Windows.Controls.MenuItem

    Friend WithEvents mnuNov As System.Windows.Controls.MenuItem

    Friend WithEvents mnuDec As System.Windows.Controls.MenuItem

    Friend WithEvents txtMonth As System.Windows.Controls.TextBlock

    Friend WithEvents btnHour As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtHour As System.Windows.Controls.TextBlock

    Friend WithEvents btnMinute As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtMinute As System.Windows.Controls.TextBlock

    Friend WithEvents btnSetDate As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnCanDate As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents lblDateCan As System.Windows.Controls.TextBlock

    Friend WithEvents IP As System.Windows.Controls.Canvas

    Friend WithEvents rectTCP As System.Windows.Shapes.Rectangle

    Friend WithEvents lblIPSettings As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' IsChecked is a Nullable(Of Boolean), so it must be compared with True rather than used
    ''' directly as a condition.
    ''' </summary>
    Friend WithEvents chkDHCP As System.Windows.Controls.CheckBox

    Friend WithEvents lblDHCP As System.Windows.Controls.TextBlock

    Friend WithEvents btnIP As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtIP As System.Windows.Controls.TextBlock

    Friend WithEvents lblIP As System.Windows.Controls.TextBlock

    Friend WithEvents btnMSK As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtMSK As System.Windows.Controls.TextBlock

    Friend WithEvents lblMSK As System.Windows.Controls.TextBlock

    Friend WithEvents btnDG As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtDG As System.Windows.Controls.TextBlock

    Friend WithEvents lblDG As System.Windows.Controls.TextBlock

    Friend WithEvents btnSavIP As System.Windows.Controls.Primitives.ToggleButton

End Class
