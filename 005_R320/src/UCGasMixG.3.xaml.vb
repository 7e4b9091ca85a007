Partial Public Class GasMixPanel
    Inherits System.Windows.Controls.UserControl
End Class
