Partial Public Class TrendView : Inherits System.Windows.Controls.UserControl

End Class
