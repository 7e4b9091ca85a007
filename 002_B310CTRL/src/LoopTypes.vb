''' <summary>
''' Types that the clsB310Loop pieces name and no piece declares. Their members are worked out from
''' the callers (and the comments beside the fields that use them).
''' </summary>
Partial Public Class clsB310Loop

    ' Flowmeter k factor held by a loop (moKFactor); nothing reads a member of it.
    Public Class KFactor
    End Class

    ' One entry of LoopPumpData(,); nothing reads a member of it.
    Public Class PumpRec
    End Class

    ' Current action of a loop (meAct): start, stop.
    Public Enum Operation
        OP_STOP = 0
        OP_START = 1
    End Enum

    ' Solenoid (OutputADevice) of a gas loop that a gas mix mode leaves off: 3 CO2, 2 N2, 0 air.
    Public Enum AInType
        IN_S2000 = 3
        IN_S3000 = 2
        IN_S4000 = 0
    End Enum

    ' CalibrationMode values: 0 full stroke (flow in proportion to output), else the two-segment curve.
    Public Enum CalMode
        CO_FULLSTROKE = 0
    End Enum

    ' State of the accumulator loop state machine (meCLState).
    Public Enum CLState
        CL_IDLE = 0
    End Enum

End Class
