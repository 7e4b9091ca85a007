' Declares the named integer codes that describe a B310 control loop: its control mode, input and
' output hardware types, loop slot number, loop type, pump assignment and status. The enums hold
' no logic of their own. Any code that stores or compares these values as plain integers depends
' on each number staying as it is. Several enums put their "none" member at 0, so a variable that
' has not been set reads as none.
Partial Public Class clsB310Loop
    Implements IDisposable

    ''' <summary>
    ''' Some numbers carry two names here: 3 is both CM_FOAM and CM_LVL1_WET, 4 is CM_WET_ON and
    ''' CM_LVL2_WET, and 5 is CM_WET_OFF and CM_LVL3_DRY. A stored mode of 3 cannot tell which name
    ''' was meant, and turning such a value into text may give either name.
    ''' </summary>
    Public Enum ContMode
        CM_OFF = 0
        CM_AUTO = 1
        CM_MANUAL = 2
        CM_FOAM = 3
        CM_LVL1_WET = 3
        CM_WET_ON = 4
        CM_LVL2_WET = 4
        CM_WET_OFF = 5
        CM_LVL3_DRY = 5
        CM_O2_ENRH = 6
        CM_4GAS = 7
        CM_SPARGE = 8
        CM_NOA = 9
        CM_COA = 10
        CM_ON = 11
        CM_LVL2_DRY = 12
        CM_LVL3_WET = 13
        CM_NH3OA = 14
        CM_MIX = 15
        CM_O2N2 = 16
        CM_NOASPG = 17
        CM_COASPG = 18
        CM_VOLADD = 19
        CM_VOLHRV = 20
        CM_N2_ENRH = 21
        CM_3GAS = 22
    End Enum

    Public Enum InType
        IT_NONE = 0
        IT_RTD = 1
        IT_TACH = 2
        IT_COND = 3
        IT_PH = 4
        IT_DO = 5
        IT_DIGITAL = 6
        IT_ANALOG = 7
        IT_SERIAL = 8
        IT_SSPH = 9
        IT_SSDO = 10
        IT_MTSCALE = 11
        IT_DTMFC = 12
        IT_ISM = 13
        IT_1PH = 14
    End Enum

    ''' <summary>
    ''' Values run from 0 to 31 with no gaps, so they can serve as zero-based indexes into a
    ''' 32-entry set.
    ''' </summary>
    Public Enum LoopNumber
        AGITATION = 0
        TEMP = 1
        SENSOR1 = 2
        SENSOR2 = 3
        SENSOR3 = 4
        SENSOR4 = 5
        PUMP1 = 6
        PUMP2 = 7
        PUMP3 = 8
        PUMP4 = 9
        PUMP5 = 10
        PUMP6 = 11
        VOLUME = 12
        GASFLOW = 13
        GASFLOW1 = 14
        GASFLOW2 = 15
        GASFLOW3 = 16
        GASFLOW4 = 17
        OVLYFLOW = 18
        OVLYGAS1 = 19
        OVLYGAS2 = 20
        OVLYGAS3 = 21
        OVLYGAS4 = 22
        PHOPTICAL = 23
        USERDEFINED1 = 24
        USERDEFINED2 = 25
        USERDEFINED3 = 26
        USERDEFINED4 = 27
        USERDEFINED5 = 28
        USERDEFINED6 = 29
        USERDEFINED7 = 30
        USERDEFINED8 = 31
    End Enum

    ''' <summary>
    ''' LT_NONE is -1 rather than 0, so a default-initialised LpType holds 0, which is LT_TEMP and
    ''' not "none".
    ''' </summary>
    Public Enum LpType
        LT_NONE = -1
        LT_TEMP = 0
        LT_AGIT = 1
        LT_FS_PUMP = 2
        LT_PH = 3
        LT_DO = 4
        LT_GAS = 5
        LT_ANALOG = 6
        LT_SERIAL = 7
        LT_LEVEL = 8
        LT_FOAM = 9
        LT_VSPUMP = 10
        LT_AUXANALOG = 11
        LT_AUXOUT = 12
        LT_GASOVLY = 13
        LT_REDOX = 14
        LT_SSPH = 15
        LT_SSDO = 16
        LT_MTSCALE = 17
        LT_PRESSURE = 18
        LT_DGPH = 19
        LT_DGDO = 20
        LT_DGRX = 21
        LT_DGC2 = 22
    End Enum

    Public Enum OutType
        OT_NONE = 0
        OT_FPWM = 1
        OT_SPWM = 2
        OT_ANALOG_V5v = 3
        OT_ANALOG_V10v = 4
        OT_ANALOG_I = 5
        OT_ACPHASE = 6
        OT_SERIAL = 7
        OT_DTMFC = 8
    End Enum

    Public Enum PumpAsgn
        ASGN_NONE = 0
        ASGN_ACID = 1
        ASGN_BASE = 2
        ASGN_FOAM = 3
        ASGN_LV2HRV = 4
        ASGN_LV2ADD = 5
        ASGN_LV3HRV = 6
        ASGN_LV3ADD = 7
        ASGN_VOLHRV = 8
        ASGN_VOLADD = 9
        ASGN_CASC = 10
    End Enum

    ''' <summary>
    ''' Values rise with severity, from NONE at 0 to ALARM at 3, so the worse of two statuses is
    ''' simply the larger value.
    ''' </summary>
    Public Enum eStatus
        NONE = 0
        GOOD = 1
        WARN = 2
        ALARM = 3
    End Enum

End Class
