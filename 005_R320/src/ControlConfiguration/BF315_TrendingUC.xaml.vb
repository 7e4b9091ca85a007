' Adds two nested delegate types, taking a unit, to the TrendView user control.
Imports R320
Partial Public Class TrendView
    Inherits System.Windows.Controls.UserControl

    Public Delegate Sub ChildEvntEventHandler(unit As clsBF315Unit)
    ''' <summary>
    ''' Also carries a loop number.
    ''' </summary>
    Public Delegate Sub GaugeEvntEventHandler(unit As clsBF315Unit, LpNum As clsBF315Loop.LoopNumber)

End Class
