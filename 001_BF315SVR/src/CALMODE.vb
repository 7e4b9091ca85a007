' Integer enum with two modes: CAL_100 is 0, CAL_2ND_PT is 1.
Option Strict On
Option Explicit On 

Public Enum CALMODE As Integer
    CAL_100 = 0
    CAL_2ND_PT = 1
End Enum
