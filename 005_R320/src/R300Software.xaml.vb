Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

End Class
