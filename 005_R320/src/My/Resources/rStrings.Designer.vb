'''<summary>
'''  The strings the gas mix view (UCGasMixG.2.xaml) shows through x:Static, from rStrings.resx.
'''</summary>
Public Class rStrings

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                resourceMan = New Global.System.Resources.ResourceManager("R320.rStrings", GetType(rStrings).Assembly)
            End If
            Return resourceMan
        End Get
    End Property

    Public Shared ReadOnly Property Combined_Flow() As String
        Get
            Return ResourceManager.GetString("Combined_Flow")
        End Get
    End Property

    Public Shared ReadOnly Property Combined_Flow_Setpoint() As String
        Get
            Return ResourceManager.GetString("Combined_Flow_Setpoint")
        End Get
    End Property
End Class
