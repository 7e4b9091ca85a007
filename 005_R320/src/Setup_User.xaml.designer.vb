Partial Public Class SettingsPanel
    Inherits System.Windows.Controls.UserControl
    
    Friend WithEvents Logoff15MinItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Logoff30MinItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Logoff1HourItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Logoff2HoursItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents Logoff4HoursItem As System.Windows.Controls.MenuItem
    
    Friend WithEvents lblEnbSecurity As System.Windows.Controls.Label
    
    Friend WithEvents lblAutoLogoff As System.Windows.Controls.Label
    
    Friend WithEvents chkSecurityOn As System.Windows.Controls.CheckBox
    
    Friend WithEvents lblAdmin As System.Windows.Controls.Label
    
    Friend WithEvents lblSuper As System.Windows.Controls.Label
    
    Friend WithEvents lblOper As System.Windows.Controls.Label
    
    Friend WithEvents lstAdmins As System.Windows.Controls.ListBox
    
    Friend WithEvents SupervisorsList As System.Windows.Controls.ListBox
    
    Friend WithEvents lstOper As System.Windows.Controls.ListBox
    
    Friend WithEvents btnAtoS As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents btnStoA As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents btnStoO As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents btnOtoS As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents btnAddUsr As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents RemoveUserButton As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents tbNotifications As System.Windows.Controls.TabItem
    
    Friend WithEvents btnMailServer As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents txtMailServer As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblMailServer As System.Windows.Controls.TextBlock
    
    Friend WithEvents btneMailSender As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents txteMailSender As System.Windows.Controls.TextBlock
    
    Friend WithEvents lbleMailSender As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnUser As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents txtUser As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblUser As System.Windows.Controls.TextBlock
    
    Friend WithEvents PasswordButton As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents txtPswd As System.Windows.Controls.PasswordBox
    
    Friend WithEvents PasswordLabel As System.Windows.Controls.TextBlock
    
    Friend WithEvents SslEnabledLabel As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnSSLEn As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents btnSSLDis As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents btnTestEmail As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents txtTestEmail As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblTestEmail As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnPort As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents txtPort As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblPort As System.Windows.Controls.TextBlock
    
    Friend WithEvents btnTest As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents lblEmail As System.Windows.Controls.Label
    
    Friend WithEvents lstEmail As System.Windows.Controls.ListBox
    
    Friend WithEvents btnEmailAdd As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents btnEmailDel As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents imgEmailDel As System.Windows.Controls.Image
    
    Friend WithEvents lblSMS As System.Windows.Controls.Label
    
    Friend WithEvents lstSMS As System.Windows.Controls.ListBox
    
    Friend WithEvents btnSMSAdd As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents btnSMSDel As System.Windows.Controls.Primitives.ToggleButton
End Class
