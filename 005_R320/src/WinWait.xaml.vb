''' <summary>
''' The WinWait code-behind declares no members or handlers of its own.
''' </summary>
Public Class WinWait
End Class
