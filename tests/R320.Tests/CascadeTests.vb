''' <summary>
''' The cascade setpoint curve (PublicData.CalcCascadeSP) that the cascade views, the pump gauge and
''' the preview window draw: a profile of "input|output;" pairs turned into a setpoint for the
''' driving loop's output.
''' </summary>
Public Class CascadeTests

    Private Const Profile As String = "0|10;50|20;100|40;"

    <Fact>
    Public Sub SetpointFollowsTheProfileWithinTheLimits()
        ' Between two points the outputs are interpolated.
        Assert.Equal(30.0F, CalcCascadeSP(Profile, 75, 0, 100), 3)
        Assert.Equal(15.0F, CalcCascadeSP(Profile, 25, 0, 100), 3)
        ' Below the first point the first output holds, above the last point the last one.
        Assert.Equal(10.0F, CalcCascadeSP(Profile, -20, 0, 100), 3)
        Assert.Equal(40.0F, CalcCascadeSP(Profile, 150, 0, 100), 3)
        ' Every result is clamped to the setpoint limits.
        Assert.Equal(35.0F, CalcCascadeSP(Profile, 100, 0, 35), 3)
        Assert.Equal(12.0F, CalcCascadeSP(Profile, 0, 12, 100), 3)
    End Sub

    <Fact>
    Public Sub AnUnusableProfileGivesTheLowLimit()
        Assert.Equal(5.0F, CalcCascadeSP("", 50, 5, 100), 3)
        Assert.Equal(5.0F, CalcCascadeSP("no table", 50, 5, 100), 3)
        Assert.Equal(5.0F, CalcCascadeSP("x|10;", 50, 5, 100), 3)
    End Sub

End Class

''' <summary>
''' Test stand-in for the WPF number pad that PublicData.Controls.vb names (DoChangeGasSPDialog);
''' only the members it calls. Not used by these tests.
''' </summary>
Public Class WinNum
    Public Property ReturnValue As Single
    Public Sub New(sender As Object, a As Boolean, b As Boolean)
    End Sub
    Public Sub SetExistingValue(x As String, y As String)
    End Sub
    Public Sub SetLimits(iLow As Double, iHigh As Double)
    End Sub
    Public Function ShowDialog() As Boolean?
        Return False
    End Function
End Class
