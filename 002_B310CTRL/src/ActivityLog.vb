''' <summary>
''' The shared event logger of the library: clsQUAVOVEXEventLogger sets it when it is created, and
''' every class logs through it when it is set.
''' </summary>
Public Module ActivityLog
    Public Logger As clsQUAVOVEXEventLogger
End Module
