Imports System.Net.NetworkInformation
Imports System.Timers
Imports System.Management
Imports System.Windows.Interop
Imports System.IO
Imports System.Windows.Media.Animation
Imports System.Security.Cryptography

Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

End Class
