' Holds the fields of a WPF user control: a dispatcher timer, an event handler and two integers.
Imports System.Windows.Threading
Imports System.Math

Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl

#Region " DECLARATIONS "
    ''' <summary>
    ''' A DispatcherTimer raises its Tick on the UI thread, so a handler can update controls
    ''' directly.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer
    Private TmrCallback As EventHandler
    Private miUnitNum As Integer
    Private miTimerDelay As Integer
#End Region

End Class
