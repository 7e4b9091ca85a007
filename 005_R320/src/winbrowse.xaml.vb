Imports System.Management

Imports System.Data.SqlClient

Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Threading

Imports Microsoft.Win32

Imports System.Security.Cryptography
Imports System.Windows.Interop
Imports System.Drawing.Imaging
Imports System.Data.OleDb
Imports System.Windows.Markup


Partial Class SettingsPanel
    Inherits System.Windows.Controls.UserControl

End Class
