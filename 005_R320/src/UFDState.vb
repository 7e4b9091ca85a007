''' <summary>
''' Marks one of three stages; UFD_NONE has value zero, so it is the default.
''' </summary>
Public Enum UFDState
    UFD_NONE
    UFD_ENABLED
    UFD_DONE
End Enum
