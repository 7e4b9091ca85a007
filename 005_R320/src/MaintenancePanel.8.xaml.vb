Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

#Region " Top Contents of MaintenancePanel.xaml"

#End Region

End Class
