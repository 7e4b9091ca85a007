' Holds the per-instance state of a WPF user control: diagnostic parameter and status collections,
' a collection view, a firmware version string and a loop object.
Option Strict On
Option Explicit On
Imports System.Windows.Threading
Imports System.Windows.Controls

Partial Public Class MaintenancePanel
    Inherits UserControl

    Dim VSize As Single
    ''' <summary>
    ''' Equals the value the Windows GetDriveType API returns for a removable drive.
    ''' </summary>
    Const DRIVE_REMOVABLE As Integer = 2

    Dim ocDiagParams As System.Collections.ObjectModel.Collection(Of DiagParameters)
    Dim oStatus As DiagnosticsStatus
    Dim oMaintStatus As System.Collections.ObjectModel.Collection(Of MStatus)
    Dim lcvDiagParams As System.Windows.Data.ListCollectionView
    Dim mFirmwareVer As String
    Dim moLoop As clsBF315Loop

End Class
