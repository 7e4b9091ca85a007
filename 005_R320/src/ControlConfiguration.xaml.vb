' Declares a WPF user control with two public checkboxes whose events Handles clauses can bind to.
Imports System.Management
Imports Microsoft.Win32

Partial Public Class CalibrationPanel
    Inherits System.Windows.Controls.UserControl

    Public WithEvents btnStbHealth As System.Windows.Controls.CheckBox
    Public WithEvents btnSHealth As System.Windows.Controls.CheckBox

End Class
