' Partial WPF user control whose only members here are three private integer constants with the
' distinct values 3, 2 and 1.
Imports System.Windows
Imports System.Windows.Media
Partial Public Class GasMixPanel
    Inherits System.Windows.Controls.UserControl

#Region " FIELD DECLARATIONS "

#End Region

#Region " BF315 Functionality declarations "

#End Region

#Region " VISIBILITY CONSTANTS "

    Private Const GAS4OR3MIXMAX As Integer = 3
    Private Const O2MIXMAX As Integer = 2
    Private Const N2MIXMAX As Integer = 1

#End Region

#Region " WPF CONTROLS "

#End Region

End Class
