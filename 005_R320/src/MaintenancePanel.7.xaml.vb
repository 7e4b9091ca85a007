Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

#Region " Component Designer generated code "

#End Region

End Class
