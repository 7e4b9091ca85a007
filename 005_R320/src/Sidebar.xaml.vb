Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl

End Class
