''' <summary>
''' Four status levels valued zero to three in order; NONE is the default.
''' </summary>
Friend Enum eStatus
    NONE
    GOOD
    WARN
    ALARM
End Enum
