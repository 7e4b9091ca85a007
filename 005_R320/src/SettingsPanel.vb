' Holds the declarations for a WPF settings user control: two public events, a dispatcher timer, a
' background worker, a popup whose events can be handled, and fields for computer settings, a
' selected unit and toggle buttons.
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
    Private _computerSettings As List(Of clsNetEnum.ComputerSettings)

    'Event Handler Declaration
    Public Event ChildEvnt As ChildEvntEventHandler
    Public Event SecEvnt As SecEvntEventHandler
    Private selectedUnit As Short
    'Timer for election of Unit and computer
    Dim dpTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' WithEvents lets Handles clauses in this partial class bind to the popup's events, and
    ''' assigning a new popup to this field moves those handlers to it.
    ''' </summary>
    Dim WithEvents Popup As WinPopupMsg
    ''' <summary>
    ''' Because this field is ReadOnly, only an initializer or a constructor of this class can
    ''' assign the worker.
    ''' </summary>
    Private ReadOnly worker As BackgroundWorker
    Dim FoundName As String
    Private msIPString As String
    Dim lstButtons As List(Of System.Windows.Controls.Primitives.ToggleButton)
#End Region

End Class
