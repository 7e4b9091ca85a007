' Test support: the two WPF pieces that the linked R320 classes name (PublicData.MsgBox and
' WinPopupMsg.MessageType). A message is recorded instead of shown.
Partial Public Module PublicData
    Public LastMessage As String

    Public Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As Object = Nothing, Optional ByVal Title As Object = Nothing) As Integer
        LastMessage = CStr(Prompt)
        Return 1
    End Function
End Module

Public Class WinPopupMsg
    Public Enum MessageType As Integer
        OK
        OKCancel
        None
    End Enum
End Class
