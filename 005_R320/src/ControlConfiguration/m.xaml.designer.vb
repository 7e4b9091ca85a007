Imports R320
Namespace Global.ControlConfiguration
Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl
    
    Friend WithEvents tabDiagnostic As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents tabService As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents pnlSystem As System.Windows.Controls.Grid
    
    Friend WithEvents btnVesselType As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents mnuVesselType As System.Windows.Controls.ContextMenu
    
    Friend WithEvents mnuAutoClavable As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuSingleUse As System.Windows.Controls.MenuItem
    
    Friend WithEvents txtVesselType As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblVesselType As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnVesselSize As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents mnuVesselSize As System.Windows.Controls.ContextMenu
    
    Friend WithEvents Size1LItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size1FItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size25LItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size3FItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnu5Micro As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size5PItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size5LItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size7LItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnu10Micro As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size10LItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size10FItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size14LItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size40LItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size50C20SlpmItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size3HtItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Size10HtItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents txtVesselSize As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblVesselSize As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnMotor As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents mnuMotor As System.Windows.Controls.ContextMenu
    
    Friend WithEvents Esm60AItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Esm80CItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Esm80AItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents txtMotorType As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblMotorType As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnTempControl As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents mnuTempControl As System.Windows.Controls.ContextMenu
    
    Friend WithEvents mnuJacketed As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuSSDish As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuHeatBlanket As System.Windows.Controls.MenuItem
    
    Friend WithEvents txtTempControl As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblTempControl As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnDrive As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents mnuDrive As System.Windows.Controls.ContextMenu
    
    Friend WithEvents mnuDirect As System.Windows.Controls.MenuItem
    
End Class
End Namespace
