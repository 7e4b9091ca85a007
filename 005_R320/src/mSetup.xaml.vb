' Declares the WPF control fields of a maintenance panel built as a partial UserControl; it holds
' no logic. Declaring them WithEvents lets Handles clauses bind event handlers to them. The fields
' come in repeated per-pump groups for four pumps, then a summary data grid with its columns, then
' timer text blocks.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class MaintenancePanel
    Inherits UserControl

    Friend WithEvents ChkAutoNotification As CheckBox
    Friend WithEvents btnPreMain As ToggleButton
    ''' <summary>
    ''' Each pump repeats the same six controls in the same order (label, run-time toggle, run-time
    ''' text, diagnostic text, units text, reset toggle), so adding a pump means repeating the whole
    ''' set.
    ''' </summary>
    Friend WithEvents lblMaintPump1 As TextBlock
    Friend WithEvents btnPump1RunTime As ToggleButton
    Friend WithEvents lblPump1RunTime As TextBlock
    Friend WithEvents lblDiagPump1 As TextBlock
    Friend WithEvents lblPump1Units As TextBlock
    Friend WithEvents btnRstPump1 As ToggleButton
    Friend WithEvents lblMaintPump2 As TextBlock
    Friend WithEvents btnPump2RunTime As ToggleButton
    Friend WithEvents lblPump2RunTime As TextBlock
    Friend WithEvents lblDiagPump2 As TextBlock
    Friend WithEvents lblPump2Units As TextBlock
    Friend WithEvents btnRstPump2 As ToggleButton
    Friend WithEvents lblMaintPump3 As TextBlock
    Friend WithEvents btnPump3RunTime As ToggleButton
    Friend WithEvents lblPump3RunTime As TextBlock
    Friend WithEvents lblDiagPump3 As TextBlock
    Friend WithEvents lblPump3Units As TextBlock
    Friend WithEvents btnRstPump3 As ToggleButton
    Friend WithEvents lblMaintPump4 As TextBlock
    Friend WithEvents btnPump4RunTime As ToggleButton
    Friend WithEvents lblPump4RunTime As TextBlock
    Friend WithEvents lblDiagPump4 As TextBlock
    Friend WithEvents lblPump4Units As TextBlock
    Friend WithEvents btnRstPump4 As ToggleButton
    Friend WithEvents lblDiagMod As TextBlock
    Friend WithEvents lblDiagStat As TextBlock
    Friend WithEvents dgvDiagSummary As DataGrid
    ''' <summary>
    ''' The brackets are needed because Module is a reserved word in Visual Basic.
    ''' </summary>
    Friend WithEvents [Module] As DataGridTemplateColumn
    ''' <summary>
    ''' These three checkbox columns belong to the summary grid declared just above.
    ''' </summary>
    Friend WithEvents DiagGood As DataGridCheckBoxColumn
    Friend WithEvents DiagWarn As DataGridCheckBoxColumn
    Friend WithEvents DiagAlarm As DataGridCheckBoxColumn
    Friend WithEvents lblMntTmr As TextBlock
    Friend WithEvents lblUsrTmr1 As TextBlock
    Friend WithEvents lblUsrTmr2 As TextBlock
    Friend WithEvents lblPump1Tmr As TextBlock
    Friend WithEvents lblPump2Tmr As TextBlock
    Friend WithEvents lblPump3Tmr As TextBlock
    Friend WithEvents lblPump4Tmr As TextBlock

End Class
