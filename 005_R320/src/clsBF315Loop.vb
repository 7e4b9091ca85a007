''' <summary>
''' Holds the settings and live readings of one control loop on a BF-315 unit and keeps three copies
''' of each setting in step: a typed field, a text entry in a per-loop dictionary, and a write sent
''' through the owning clsBF315Unit connection. The constructor builds the dictionary with a fixed
''' set of keys, and FillLoopProperties parses those entries into the fields, using defaults for
''' missing or non-numeric text. Public setters clamp where needed, stamp a change time for some
''' values, update the dictionary and then call the connection. Friend Set and Refresh methods take
''' values reported back from the CC without writing them out, and several of them ignore a reported
''' value for about five seconds after a local change so that an older reading cannot undo it.
''' Data-log arrays handed in by the connection are looked up by time through GetLoggerData and
''' GetSPData.
''' </summary>
Public Class clsBF315Loop
    Implements IDisposable

    ''' <summary>
    ''' Names the 32 loop slots, numbered 0 through 31. ChangeSensitivity accepts only loop numbers
    ''' below 32, which matches this range, and SPHighLimit treats loop 17, GASFLOW4 here, as a
    ''' special case.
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
    ''' Output action codes held in meOutAction and meAuxAction. FillLoopProperties falls back to
    ''' AC_DIRECT (0) when the stored text is missing or not numeric.
    ''' </summary>
    Public Enum Action
        AC_DIRECT = 0
        AC_DIRECT_W_EN = 1
        AC_REVERSE = 2
        AC_2CH_LOWP = 3
        AC_2CH_DIRECT = 4
        AC_2CH_COMP = 5
        AC_2CH_OVERLP = 6
    End Enum

    ''' <summary>
    ''' Each alarm code is a distinct power of two, so several alarms fit in one integer. A status
    ''' of 5 is AL_ABSHI (1) plus AL_DEVHI (4), so a single alarm is tested by And-ing with its
    ''' value, not by comparing for equality. AL_NONE (0) means no bit is set.
    ''' </summary>
    Public Enum AlarmSource As Integer
        'Define BF-315 Alarm Values
        AL_NONE = 0
        AL_ABSHI = 1
        AL_ABSLO = 2
        AL_DEVHI = 4
        AL_DEVLO = 8
        AL_CMFAIL = 16
        AL_INFAIL = 32
        AL_OUTFAIL = 64
        AL_LVLWET = 128
        AL_LVLDRY = 256
        AL_PWR = 512
        AL_FLCRPT = 1024
    End Enum

    ''' <summary>
    ''' Several names share a number: 3 is both CM_FOAM and CM_LVL1_WET, 4 is CM_WET_ON and
    ''' CM_LVL2_WET, and 5 is CM_WET_OFF and CM_LVL3_DRY. Names that share a number compare equal.
    ''' Only the number is stored in the dictionary and sent by ControlMode, so the stored value
    ''' alone cannot tell which alias was chosen.
    ''' </summary>
    Public Enum ContMode As Integer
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
    End Enum

    ''' <summary>
    ''' Values run 0, 1, 2, 3 and then 5. There is no member for 4, so a 4 converted to this type
    ''' has no name.
    ''' </summary>
    Public Enum GasMixMode As Integer
        GM_OFF = 0
        GM_3GAS = 1
        GM_O2ENRH = 2
        GM_N2ENRH = 3
        GM_4GAS = 5
    End Enum

    ''' <summary>
    ''' Input kinds held in meInType. IT_NONE (0) is the fallback that FillLoopProperties uses for a
    ''' missing or non-numeric InputType entry.
    ''' </summary>
    Public Enum InType As Integer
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
    ''' LT_NONE is -1 because 0 is already taken by LT_TEMP. FillLoopProperties uses LT_NONE when
    ''' LoopType cannot be parsed. The type also steers two setters: AgitBoostInc skips its 0 to 5
    ''' clamp only for LT_VSPUMP, and SPHighLimit applies its flow cap only for LT_ANALOG.
    ''' </summary>
    Public Enum LpType As Integer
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
        LT_VSPUMP = 10      'Agitation loop controlling cycle capable pump.
        LT_AUXANALOG = 11
        LT_AUXOUT = 12      'Used for AO1, AO2, SerialOut.
        LT_GASOVLY = 13
        LT_REDOX = 14
        LT_SSPH = 15
        LT_SSDO = 16
        LT_MTSCALE = 17     'Used to control A-Out from mTSCALE.
        LT_PRESSURE = 18
        LT_DGPH = 19                'Controller-less pH
        LT_DGDO = 20                'Controller-less optical DO
        LT_DGRX = 21                'Controller-less ORP
        LT_DGC2 = 22                'Controller-less conductivity.
    End Enum

    ''' <summary>
    ''' OT_NONE (0) is the fallback for OutputTypeA, OutputTypeB and AuxOutType when their
    ''' dictionary entries are missing or not numeric.
    ''' </summary>
    Public Enum OutType As Integer
        OT_NONE = 0
        OT_FPWM = 1
        OT_SPWM = 2
        OT_ANALOG_V5v = 3
        OT_ANALOG_V10v = 4
        OT_ANALOG_I = 5
        OT_ACPHASE = 6
        OT_SERIAL = 7       'SerialOutput to external valve driver board.
        OT_DTMFC = 8        'Data logging option for Digital MFC flow measurement
    End Enum

    ''' <summary>
    ''' The members after UFD_NONE take the next numbers implicitly, so UFD_ENABLED is 1 and
    ''' UFD_DONE is 2. Reordering or inserting members changes those numbers.
    ''' </summary>
    Public Enum UFDState As Integer
        UFD_NONE = 0
        UFD_ENABLED
        UFD_DONE
    End Enum

    ''' <summary>
    ''' Connection to the owning unit, given once to the constructor and never reassigned here.
    ''' Every setter that persists a value calls WriteLoopCfgItem or WriteLoopStatusItem on it with
    ''' miLpNumber. The data-log lookups read DLogReadStart, DLogReadEnd and DLogReadInterval from
    ''' it, so it must not be Nothing when any of these run.
    ''' </summary>
    Private moBF315Conn As clsBF315Unit
    ''' <summary>
    ''' Key-to-value map of this loop's settings, created with all its keys in InitializeLoopCfg and
    ''' exposed through LoopCfg. Setters mostly store values as text via CStr; ProfileEnabled stores
    ''' a Boolean. FillLoopProperties reads every key with Item, which throws for a key that was
    ''' never added, so a new setting needs its key added in InitializeLoopCfg as well. Dispose sets
    ''' this to Nothing, after which any setter or refresh that touches it throws.
    ''' </summary>
    Private moLoopCfg As Dictionary(Of String, Object)

    Dim mbActive As Boolean
    Dim mbPrimary As Boolean
    Dim mbEnableCal As Boolean
    Dim msName As String
    Dim msAliasName As String
    Dim msUnits As String
    Dim meContMode As ContMode
    Dim miLpNumber As Integer
    Dim meLpType As LpType
    Dim mfCurrVal As Single
    Dim mfSetPt As Single
    ''' <summary>
    ''' mfOutPcnt is written only by SetOutPcnt and read by OutPercent; no setter sends it to the
    ''' unit.
    ''' </summary>
    Dim mfOutPcnt As Single     'Percent value of analog output or PWM duty cycle.
    Dim mfIntegral As Single

    Dim mfSPErr As Single
    Dim mfNormErr As Single
    Dim mfDerivative As Single
    Dim mbPBandFlag As Boolean
    ''' <summary>
    ''' The setpoint limits work as a pair. SetPoint clamps into the range from mfSPLoLim to
    ''' mfSPHiLim, SPHighLimit never goes below mfSPLoLim, and SPLowLimit never goes above
    ''' mfSPHiLim. FillLoopProperties defaults them to 0 and 100 when the entries are missing.
    ''' </summary>
    Dim mfSPHiLim As Single
    Dim mfSPLoLim As Single
    Dim miUnitNumber As Integer
    Dim mfDGain As Single
    Dim mfDeadBand As Single
    Dim mfNormConst As Single
    Dim mfOutputMult As Single
    Dim mfOnMdScale As Single
    Dim mfTransOutA As Single
    Dim mfTransOutB As Single
    Dim mfAgitBoostStart As Single
    Dim mfAgitBoostInc As Single
    Dim miPWMPeriod As Integer
    Dim meOutAction As Action
    Dim meInType As InType
    Dim meOutTypeA As OutType
    Dim meOutTypeB As OutType
    Dim meAuxAction As Action
    Dim meAuxOutType As OutType
    Dim miInpModule As Integer
    Dim miOutAModule As Integer
    Dim miOutBModule As Integer
    Dim miAuxModule As Integer
    Dim miInpDev As Integer
    Dim miOutADev As Integer
    Dim miOutBDev As Integer
    Dim miAuxOutDev As Integer
    Dim miCascadeFrom As Integer
    Dim mfCascOffset As Single
    Dim mfCascGain As Single
    Dim mfCascLoLim As Single
    Dim mfCascHiLim As Single
    Dim mfCascLinearity As Single
    Dim mbmAmp020 As Boolean
    Dim miInputOffset As Integer
    Dim mfCalZero As Single
    Dim mfCalGain As Single
    Dim miRawInput As Integer
    Dim mfSensitivity As Single
    ''' <summary>
    ''' The display and trend limits are set only through their own properties. They have no
    ''' dictionary keys and are never sent to the unit.
    ''' </summary>
    Dim mdDispHiLim As Double
    Dim mdDispLoLim As Double
    Dim miDecPlaces As Integer
    Dim mbCascEnable As Boolean
    Dim miDispNum As Integer
    Dim miPumpAss As Integer
    Dim mdPumpFlow As Double
    Dim mdPumpTot As Double
    Dim miTrendColor As Integer
    Dim mdTrendLoLim As Double
    Dim mdTrendHiLim As Double
    Dim mdABSLoLim As Double
    Dim mdABSHiLim As Double
    Dim mbABSEnable As Boolean
    Dim mbABSAudible As Boolean
    Dim mdDEVLoLim As Double
    Dim mdDEVHiLim As Double
    Dim mbDEVEnable As Boolean
    Dim mbDEVAudible As Boolean
    Dim mbPrime As Boolean
    Dim mPumpMode As Integer
    Dim mfFilterBand As Single
    Dim mfFilterGain As Single
    ''' <summary>
    ''' Backs CurrValue. SetCurrValue overwrites it with each reported reading, and no filtering is
    ''' computed in this class despite the name.
    ''' </summary>
    Dim mfFilterValue As Single
    Dim mfPVSlope As Single
    Dim miTempPrimeDelay As Integer
    Dim mbSupvShutDn As Boolean
    ''' <summary>
    ''' Held as Long and parsed with CLng, unlike the Integer alarm status. Its bits line up with
    ''' AlarmSource only if the unit uses the same encoding, which the code here does not check.
    ''' </summary>
    Dim miAlarmShutDnMask As Long
    ''' <summary>
    ''' Last alarm status stored by SetAlarmStatus. AlarmStatus returns it as AlarmSource, so
    ''' combined bits come back as an unnamed enum value.
    ''' </summary>
    Dim miAlmStatus As Integer
    Dim miRawAlmStat As Integer
    Dim mbAlarmAck As Boolean
    Dim miAlmStableCount As Integer = 0
    Dim miAlmRepostCount As Integer = 0
    Dim msSerialDriverFile As String = ""
    Dim miSerialDriverPort As Integer = 0
    Dim msSerialDriverParam As String = ""
    Dim mfFactoryPGain As Single
    Dim mfFactoryIGain As Single
    Dim mfFactoryDGain As Single
    Dim mfFactoryNormConst As Single
    Dim mfFactoryDeadBand As Single
    Dim mfFactorySPHighLim As Single
    Dim mfFactorySPLowLim As Single
    Dim mbProfileEnabled As Boolean
    Dim msSetpointProfile As String
    Dim msCascadeProfile As String
    Dim mbNotifyEnabled As Boolean
    ''' <summary>
    ''' Each data-log array holds one Single per logging interval, starting at the connection's
    ''' DLogReadStart. An element greater than 1e12 marks a slot with no data. Both arrays are
    ''' replaced by reference in RefreshPVDataLog and RefreshSPDataLog and set to Nothing by
    ''' ClearDataLog.
    ''' </summary>
    Dim mfPVDatalogArr() As Single
    Dim mfSPDatalogArr() As Single

    Dim mbCalPump As Boolean
    Dim mdLoopOnTime1 As Double
    Dim mdLoopOnTime2 As Double
    Dim mdLoopOnTime1Enabled As Boolean
    Dim mdLoopOnTime2Enabled As Boolean
    Dim miLoopPMTime As Integer
    Dim mbEnableTempComp As Boolean
    Dim miCalibrationMode As Integer
    Dim mfCalTemp As Single


    ''' <summary>
    ''' mdMaintAlarmState starts at 1 and mdMaintWarnLevel at 80. Both change only through
    ''' MaintAlarmState and MaintWarnLevel, which keep them in this object alone.
    ''' </summary>
    Dim mdMaintAlarmState As Integer = 1            'Enabled
    Dim mdMaintWarnLevel As Single = 80            '80%
    Dim mlDelayTmr As Integer = 0
    Dim miSerDrvStat As Integer
    Dim miHealth As Integer = 0
    ''' <summary>
    ''' These start at 0 and are set only by OrgAgitBoostInc and OrgOnModeScale. They are separate
    ''' from the live mfAgitBoostInc and mfOnMdScale, and setting one does not change the other.
    ''' </summary>
    Dim msOrgAgitBoostInc As Single = 0.0
    Dim msOrgOnModeScale As Single = 0.0
    Dim miTmpCalibrationMode As Integer = 0

    Const CarbonDioxide = 0
    Const Nitrogen = 1
    Const Oxygen = 2
    Const Air = 3

    ''' <summary>
    ''' Each of these change stamps records when a local setter last changed its value. Refresh
    ''' methods and FillLoopProperties compare the stamp with Date.Now and skip incoming values
    ''' until more than five seconds have passed. The constructor seeds ten of them with a fixed
    ''' past time so the first comparison always passes. mdModeChgDate is one of those ten; the
    ''' remaining stamps are only read by FillLoopProperties.
    ''' </summary>
    Private mdModeChgDate As Date
    Private mdShtDnChgDate As Date
    Private mdSPChgDate As Date
    Private mdSPHChgDate As Date
    Private mdSPLChgDate As Date
    Private mfPGain As Single
    Private mfIGain As Single
    Private mdCOffChgDate As Date
    Private mdNDPChgDate As Date
    Private mdCStdChgDate As Date
    Private mdCSpanChgDate As Date
    Private mdTotChgDate As Date
    ''' <summary>
    ''' Stored only in this object. Unlike most setters, nothing goes to the dictionary or the unit.
    ''' </summary>
    Public Property ParentUnitNumber() As Integer
        '***************************************************************************************
        'Description:   Gets or sets the Unit number of the parent unit.
        '***************************************************************************************
        Get
            Return miUnitNumber
        End Get
        Set(ByVal value As Integer)
            miUnitNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live dictionary, not a copy. Callers that write entries change what
    ''' FillLoopProperties parses next, but they cannot replace the reference itself.
    ''' </summary>
    Public ReadOnly Property LoopCfg() As Dictionary(Of String, Object)
        '***************************************************************************************
        'Description:   Access to moLoopCfg dictionary created in New.
        '***************************************************************************************
        Get
            Return moLoopCfg
        End Get
    End Property

    ''' <summary>
    ''' Setters follow a fixed order: update the field, store CStr text ("True" or "False") in the
    ''' dictionary, then send it to the unit. FillLoopProperties compares that text
    ''' case-insensitively with "TRUE", so the Boolean survives the round trip.
    ''' </summary>
    Public Property Active() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets Loop Active status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbActive
        End Get
        Set(ByVal value As Boolean)
            mbActive = value
            moLoopCfg.Item("Active") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "Active", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' miAlmStatus is an Integer converted to AlarmSource here. A status of 3 is returned as an
    ''' unnamed value holding both AL_ABSHI and AL_ABSLO.
    ''' </summary>
    Public ReadOnly Property AlarmStatus() As AlarmSource
        '***************************************************************************************
        'Description:   Gets alarm status
        '***************************************************************************************
        Get
            Return miAlmStatus
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored array reference. It is Nothing before the first RefreshPVDataLog call and
    ''' again after ClearDataLog, so callers must check before indexing.
    ''' </summary>
    Public ReadOnly Property PVDataLog() As Single()
        Get
            Return mfPVDatalogArr
        End Get
    End Property

    ''' <summary>
    ''' Keeps the caller's array itself rather than a copy. Later changes the caller makes to that
    ''' array show up in GetLoggerData.
    ''' </summary>
    Friend Sub RefreshPVDataLog(ByVal DLog() As Single)
        mfPVDatalogArr = DLog
    End Sub

    ''' <summary>
    ''' Looks up the process-value log by time and returns the value as text, or "No Data" when
    ''' there is no usable value. It relies on the connection's read window and interval matching
    ''' how the array was filled.
    ''' </summary>
    Public Function GetLoggerData(ByVal LogDate As Date) As String
        '***************************************************************************************
        'Desc:  Function returns string value record in the log data array.
        '
        'Parameters:    LogDate As Date
        '
        'Returns:       A string value
        '***************************************************************************************
        Dim Indx As Integer

        ' A time outside the connection's read window, or a missing array, returns No Data before
        ' any indexing. Or evaluates all three operands, but none of them indexes the array, so a
        ' missing array still takes this branch.
        If LogDate < moBF315Conn.DLogReadStart Or LogDate > moBF315Conn.DLogReadEnd Or mfPVDatalogArr Is Nothing Then
            Return "No Data"
        Else
            Try
                Indx = moBF315Conn.DLogReadInterval
                ' The index is the number of whole intervals since the start, rounded down by
                ' integer division. With start 10:00:00, interval 60 and LogDate 10:05:30,
                ' DateDiff gives 330 and 330 \ 60 = 5, so element 5 is read. An interval of 0
                ' throws DivideByZeroException, which the Catch turns into No Data.
                Indx = DateDiff(DateInterval.Second, moBF315Conn.DLogReadStart, LogDate) \ Indx
                ' A time inside the read window can still fall past the array's last element when
                ' the array covers less than the window. That case returns No Data instead of
                ' throwing.
                If Indx <= UBound(mfPVDatalogArr) Then
                    'Return No Data if the record is marked as no data.
                    If mfPVDatalogArr(Indx) > 1000000000000.0# Then
                        Return "No Data"
                    Else
                        ' CStr formats with the current culture, so the decimal separator in the
                        ' returned text follows the machine settings.
                        Return CStr(mfPVDatalogArr(Indx))
                    End If
                Else
                    Return "No Data"
                End If
            Catch ex As Exception
                'Ignore errors. Function will return No Data.
                Return "No Data"
            End Try
        End If
    End Function

    ''' <summary>
    ''' Clears both arrays together. Both lookups then return No Data until the Refresh methods
    ''' supply new arrays.
    ''' </summary>
    Public Sub ClearDataLog()
        mfPVDatalogArr = Nothing
        mfSPDatalogArr = Nothing

    End Sub

    Public ReadOnly Property SPDataLog() As Single()
        Get
            Return mfSPDatalogArr
        End Get
    End Property

    Friend Sub RefreshSPDataLog(ByVal DLog() As Single)
        mfSPDatalogArr = DLog
    End Sub

    ''' <summary>
    ''' Looks up the setpoint log by time, with the same window and index rules as GetLoggerData.
    ''' Both lookups use the same connection start and interval, so the PV and SP arrays must share
    ''' one time grid for a given time to hit matching slots.
    ''' </summary>
    Public Function GetSPData(ByVal LogDate As Date) As String
        '***************************************************************************************
        'Desc:  Function returns string value record in the setpoint log data array.
        '
        'Parameters:    LogDate As Date
        '
        'Returns:       A string value
        '***************************************************************************************
        Dim Indx As Integer

        If LogDate < moBF315Conn.DLogReadStart Or LogDate > moBF315Conn.DLogReadEnd Or mfSPDatalogArr Is Nothing Then
            Return "No Data"
        Else
            Try
                Indx = moBF315Conn.DLogReadInterval
                ' Example: start 08:00:00, interval 10 and LogDate 08:00:59 give 59 \ 10 = 5, so
                ' any time in the same 10-second step maps to the same slot.
                Indx = DateDiff(DateInterval.Second, moBF315Conn.DLogReadStart, LogDate) \ Indx
                If Indx <= UBound(mfSPDatalogArr) Then
                    'Return No Data if the record is marked as no data.
                    If mfSPDatalogArr(Indx) > 1000000000000.0# Then
                        Return "No Data"
                    Else
                        Return CStr(mfSPDatalogArr(Indx))
                    End If
                Else
                    Return "No Data"
                End If
            Catch ex As Exception
                'Ignore errors. Function will return No Data.
                Return "No Data"
            End Try
        End If
    End Function

    ''' <summary>
    ''' Takes the status as reported and stores it without writing anything back. Unlike the setting
    ''' refreshes, it has no change-time guard.
    ''' </summary>
    Friend Sub SetAlarmStatus(ByVal Stat As AlarmSource)
        '***************************************************************************************
        'Description:   Stores the current alarm status read from the CC.
        '***************************************************************************************
        miAlmStatus = Stat
    End Sub
    ''' <summary>
    ''' Takes the acknowledge flag reported by the CC without writing it. There is no change-time
    ''' guard, so the next reported value replaces a local AckAlarm at once.
    ''' </summary>
    Friend Sub SetAlarmAck(ByVal Stat As Boolean)
        '***************************************************************************************
        'Description:   Stores the current alarm acknowledge status read from the CC.
        '***************************************************************************************
        mbAlarmAck = Stat
    End Sub

    ''' <summary>
    ''' The setter goes through WriteLoopStatusItem with ItemType.AlarmAck rather than the config
    ''' path. It does not touch the dictionary, which has no key for the acknowledge flag.
    ''' </summary>
    Public Property AckAlarm() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets the alarm acknowledge status and writes it to the unit.
        '***************************************************************************************
        Get
            Return mbAlarmAck
        End Get
        Set(ByVal value As Boolean)
            mbAlarmAck = value
            moBF315Conn.WriteLoopStatusItem(miLpNumber, clsBF315Unit.ItemType.AlarmAck, value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike most setters, this one leaves the AlarmShutDnMask dictionary entry unchanged.
    ''' FillLoopProperties therefore parses whatever text that entry still holds.
    ''' </summary>
    Public Property AlarmShutDnMask() As Long
        '***************************************************************************************
        'Description:   Gets or sets the alarm shut down mask and writes it to the configuration.
        '***************************************************************************************
        Get
            Return miAlarmShutDnMask
        End Get
        Set(ByVal value As Long)
            miAlarmShutDnMask = value
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "AlarmShutDnMask", value)
        End Set
    End Property

    ''' <summary>
    ''' The dictionary and config key is "Primary1", not "Primary", and FillLoopProperties reads the
    ''' same key. Renaming it on one side alone would leave the flag always False after a fill.
    ''' </summary>
    Public Property Primary() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets Primary status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbPrimary
        End Get
        Set(ByVal value As Boolean)
            mbPrimary = value
            moLoopCfg.Item("Primary1") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "Primary1", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' Same write pattern as Active, under the key "Prime". FillLoopProperties restores it from
    ''' that entry.
    ''' </summary>
    Public Property Prime() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets Prime status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbPrime
        End Get
        Set(ByVal value As Boolean)
            mbPrime = value
            moLoopCfg.Item("Prime") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "Prime", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' Same write pattern, under the key "EnableCalibration". FillLoopProperties reads the flag
    ''' back from that entry.
    ''' </summary>
    Public Property EnableCalibration() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets EnableCalibration status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbEnableCal
        End Get
        Set(ByVal value As Boolean)
            mbEnableCal = value
            moLoopCfg.Item("EnableCalibration") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "EnableCalibration", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' Same write pattern, under the key "CalibratePump". FillLoopProperties defaults it to False
    ''' when the entry is not "TRUE" in any case.
    ''' </summary>
    Public Property CalibratePump() As Boolean
        Get
            Return mbCalPump
        End Get
        Set(ByVal value As Boolean)
            mbCalPump = value
            moLoopCfg.Item("CalibratePump") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CalibratePump", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' Enables the cascade settings (CascadeFrom, offset, gain, limits, linearity), which are
    ''' stored and sent separately. This flag is the only one that turns them on or off.
    ''' </summary>
    Public Property CascadeEnable() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets CascadeEnable status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbCascEnable
        End Get
        Set(ByVal value As Boolean)
            mbCascEnable = value
            moLoopCfg.Item("CascadeEnable") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CascadeEnable", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' The ABS and DEV enable and audible flags are stored independently of their limits. Setting a
    ''' flag does not check that ABSLowLimit or DEVLowLimit lies below its high limit.
    ''' </summary>
    Public Property ABSEnable() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets the Absolute Level Alarm enable status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbABSEnable
        End Get
        Set(ByVal value As Boolean)
            mbABSEnable = value
            moLoopCfg.Item("ABSEnable") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "ABSEnable", CStr(value))

        End Set
    End Property

    Public Property ABSAudible() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets the Absolute Level Alarm audible status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbABSAudible
        End Get
        Set(ByVal value As Boolean)
            mbABSAudible = value
            moLoopCfg.Item("ABSAudible") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "ABSAudible", CStr(value))
        End Set
    End Property

    Public Property DEVEnable() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets the Deviation Alarm enable status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbDEVEnable
        End Get
        Set(ByVal value As Boolean)
            mbDEVEnable = value
            moLoopCfg.Item("DEVEnable") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "DEVEnable", CStr(value))
        End Set
    End Property

    Public Property DEVAudible() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets the Deviation Alarm audible status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbDEVAudible
        End Get
        Set(ByVal value As Boolean)
            mbDEVAudible = value
            moLoopCfg.Item("DEVAudible") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "DEVAudible", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' Fixed when the object is built. Every unit write passes it as the loop identifier, and
    ''' ChangeSensitivity checks it against 32.
    ''' </summary>
    Public ReadOnly Property LpNumber() As Integer
        '***************************************************************************************
        'Description:   Gets the Loop number.
        '***************************************************************************************
        Get
            Return miLpNumber
        End Get
    End Property

    ''' <summary>
    ''' The public setter writes to the unit. RefreshLpName updates the field and dictionary only,
    ''' for names reported by the CC.
    ''' </summary>
    Public Property LpName() As String
        '***************************************************************************************
        'Description:   Gets or sets the Loop Name.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return msName
        End Get
        Set(ByVal value As String)
            msName = value
            moLoopCfg.Item("LoopName") = value
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "LoopName", value)
        End Set
    End Property

    ''' <summary>
    ''' Has no change-time guard, so a reported name replaces a just-set LpName immediately.
    ''' </summary>
    Friend Sub RefreshLpName(ByVal val As String)
        '***************************************************************************************
        'Parameters:    Takes a new value for Loop Name, but does not write to CC.
        '***************************************************************************************
        msName = val
        moLoopCfg.Item("LoopName") = val
    End Sub
    ''' <summary>
    ''' Same split as LpName: this setter writes to the unit, while RefreshAliasName changes only
    ''' the field and the dictionary.
    ''' </summary>
    Public Property AliasName() As String
        '***************************************************************************************
        'Description:   Gets or sets the Loop Alias Name.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return msAliasName
        End Get
        Set(ByVal value As String)
            msAliasName = value
            moLoopCfg.Item("AliasName") = value
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "AliasName", value)
        End Set
    End Property

    Friend Sub RefreshAliasName(ByVal val As String)
        '***************************************************************************************
        'Parameters:    takes new value for parameter, but does not write it to the CC.
        '***************************************************************************************
        msAliasName = val
        moLoopCfg.Item("AliasName") = val
    End Sub
    ''' <summary>
    ''' Takes an Integer and converts it implicitly to LpType, so any number is accepted, including
    ''' ones with no member. It updates the field and dictionary but not the unit.
    ''' </summary>
    Friend Sub SetLoopType(ByVal val As Integer)
        '***************************************************************************************
        'Description:   Moved private variable set to Friend method so assignment and unit type
        '   are not changed during operation.
        '***************************************************************************************
        meLpType = val            'Declare as a LpType and convert from incoming Int value.
        moLoopCfg.Item("LoopType") = CStr(val)
    End Sub

    Public Property Units() As String
        '***************************************************************************************
        'Description:   Gets or sets Loop Units.
        '***************************************************************************************
        Get
            Return msUnits
        End Get
        Set(ByVal value As String)
            msUnits = value
            moLoopCfg.Item("Units") = value
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "Units", value)
        End Set
    End Property

    Public Property NotifyEnabled() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets Notify Enabled status.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbNotifyEnabled
        End Get
        Set(ByVal value As Boolean)
            mbNotifyEnabled = value
            moLoopCfg.Item("NotifyEnabled") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "NotifyEnabled", CStr(value))
        End Set
    End Property

    Friend Sub RefreshUnits(ByVal val As String)
        '***************************************************************************************
        'Parameters:    Sets a new units value but does not write it to the CC.
        '***************************************************************************************
        msUnits = val
        moLoopCfg.Item("Units") = val
    End Sub

    ''' <summary>
    ''' Unlike SetLoopType, this setter sends the new type to the unit. Set it before AgitBoostInc
    ''' or SPHighLimit, since both setters branch on meLpType.
    ''' </summary>
    Public Property LoopType() As LpType
        Get
            Return meLpType
        End Get
        Set(ByVal value As LpType)
            meLpType = value
            moLoopCfg.Item("LoopType") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "LoopType", value)
        End Set

    End Property

    ''' <summary>
    ''' The stamp is taken first, so RefreshControlMode ignores reported modes for the next five
    ''' seconds. The value is sent as a status item, not a config item.
    ''' </summary>
    Public Property ControlMode() As ContMode
        Get
            Return meContMode
        End Get
        Set(ByVal value As ContMode)
            mdModeChgDate = Date.Now
            meContMode = value
            moLoopCfg.Item("ControlMode") = CStr(value)
            moBF315Conn.WriteLoopStatusItem(miLpNumber, clsBF315Unit.ItemType.Mode, value)
        End Set

    End Property

    ''' <summary>
    ''' Example: ControlMode is set at 12:00:00. A poll at 12:00:03 still carrying the old mode is
    ''' ignored, while one at 12:00:06 gives a difference of 6, which is more than 5, so it is
    ''' taken. At exactly 5 seconds the value is still ignored. The Integer is converted implicitly,
    ''' so unnamed values are kept as they are.
    ''' </summary>
    Friend Sub RefreshControlMode(ByVal val As Integer)
        '***************************************************************************************
        'Parameters:    Takes a new value for Control Mode, but does not write to CC.
        '***************************************************************************************
        If DateDiff(DateInterval.Second, mdModeChgDate, Date.Now) > 5 Then
            meContMode = val        'Declare as a ContMode and convert from incoming Int value.
            moLoopCfg.Item("ControlMode") = CStr(val)
        End If
    End Sub

    ''' <summary>
    ''' Returns mfFilterValue, the field SetCurrValue writes; mfCurrVal is not involved.
    ''' </summary>
    Public ReadOnly Property CurrValue() As Single
        '***************************************************************************************
        'Description:   Gets the Loop current value.
        '***************************************************************************************
        Get
            Return mfFilterValue
        End Get
    End Property

    ''' <summary>
    ''' Stores the reported value directly, with no clamping or smoothing.
    ''' </summary>
    Friend Sub SetCurrValue(ByVal val As Single)
        '***************************************************************************************
        'Description:   Updates the loop current value from the analyzer.
        '***************************************************************************************
        mfFilterValue = val
    End Sub

    Public ReadOnly Property PVSlope() As Single
        '***************************************************************************************
        'Description:   Gets the Loop PV slope.
        '***************************************************************************************
        Get
            Return mfPVSlope
        End Get
    End Property

    ''' <summary>
    ''' Stored as reported; nothing in this class computes a slope.
    ''' </summary>
    Friend Sub SetPVSlope(ByVal val As Single)
        '***************************************************************************************
        'Description:   Updates the loop PV slope.
        '***************************************************************************************
        mfPVSlope = val
    End Sub

    ''' <summary>
    ''' Read-only view of the status last passed to SetSerialDriverStatus. It is never written to
    ''' the unit.
    ''' </summary>
    Public ReadOnly Property SerialDriverStatus() As Integer
        Get
            Return miSerDrvStat
        End Get
    End Property

    Friend Sub SetSerialDriverStatus(ByVal val As Integer)
        miSerDrvStat = val
    End Sub
    ''' <summary>
    ''' The setter stamps mdShtDnChgDate before storing. Both RefreshShutdown and FillLoopProperties
    ''' then keep the local value for five seconds.
    ''' </summary>
    Public Property SupvShutDown() As Boolean
        '***************************************************************************************
        'Description:   Gets or Sets the SupvShutDown status. The Loop Shut down status can be
        '               set by the supervisory computer or by an alarm.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mbSupvShutDn
        End Get
        Set(ByVal value As Boolean)
            mdShtDnChgDate = Date.Now
            mbSupvShutDn = value
            moLoopCfg.Item("ShutDown") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "ShutDown", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' Guarded by the same five-second window as RefreshControlMode, counted from the last
    ''' SupvShutDown write.
    ''' </summary>
    Friend Sub RefreshShutdown(ByVal val As Boolean)
        '***************************************************************************************
        'Parameters:    Takes a new value for Shut down status, but does not write to CC.
        '               Date Check prevents toggling caused by update delay.
        '***************************************************************************************
        If DateDiff(DateInterval.Second, mdShtDnChgDate, Date.Now) > 5 Then
            mbSupvShutDn = val
            moLoopCfg.Item("ShutDown") = CStr(val)
        End If
    End Sub

    Public Property SetPoint() As Single
        '***************************************************************************************
        'Description:   Get/Set setpoint, limited to the setpoint limits.
        '***************************************************************************************
        Get
            Return mfSetPt
        End Get
        Set(ByVal value As Single)
            ' Example with limits 10 to 100: 0 stays 0, 5 becomes 10, 150 becomes 100, and 42
            ' stays 42. Zero is let through even when the low limit is above zero.
            mdSPChgDate = Date.Now
            If value = 0.0 Then        'If SetPt = 0
                mfSetPt = 0.0
            Else                    'Else
                If value > mfSPHiLim Then    ' if NewSetPt > HiLim then
                    mfSetPt = mfSPHiLim        'Setpt = Hilim
                ElseIf value < mfSPLoLim Then       'else if SetPt < Lolim then
                    mfSetPt = mfSPLoLim        'Setpt = Lolim
                Else                'else
                    mfSetPt = value     'SetPt = NewSetPt
                End If              'end if
            End If              'end if
            ' The dictionary and the unit both receive the clamped mfSetPt, so an out-of-range
            ' input never reaches either.
            moLoopCfg.Item("Setpoint") = CStr(mfSetPt)
            moBF315Conn.WriteLoopStatusItem(miLpNumber, clsBF315Unit.ItemType.Setpoint, mfSetPt)
        End Set
    End Property

    ''' <summary>
    ''' The reported value is stored without the SetPoint clamp, so a setpoint outside the current
    ''' limits can come in this way. The mdSPChgDate guard applies.
    ''' </summary>
    Friend Sub RefreshSetpoint(ByVal val As Single)
        '***************************************************************************************
        'Parameters:    Sets a new setpoint value but does not write it to the CC.
        '***************************************************************************************
        If DateDiff(DateInterval.Second, mdSPChgDate, Date.Now) > 5 Then
            mfSetPt = val
            moLoopCfg.Item("Setpoint") = CStr(val)
        End If

    End Sub
    Public ReadOnly Property OutPercent() As Single
        Get
            Return mfOutPcnt
        End Get
    End Property
    ''' <summary>
    ''' Stores the reported output level as is; OutPercent only reads it back.
    ''' </summary>
    Friend Sub SetOutPcnt(ByVal Pct As Single)
        '***************************************************************************************
        'Description:   Set analog or duty cycle % value.
        '***************************************************************************************
        mfOutPcnt = Pct

    End Sub

    Public Property SPHighLimit() As Single
        '***************************************************************************************
        'Description:   Gets or sets the Setpoint High Limit for the Loop.
        '               Limits DTMFC to 73.7% of total flow range.
        '***************************************************************************************
        Get
            Return mfSPHiLim
        End Get
        Set(ByVal value As Single)
            ' The cap starts at the factory high limit, so the factory value wins over a larger
            ' request. If FactorySPHighLimit was missing it is 0, and any positive request then
            ' clamps to 0.
            Dim SPMaxVal As Single = mfFactorySPHighLim
            mdSPHChgDate = Date.Now
            'If SetPoint setting for DTMFC is greater than 73.7% of range, limit setting.
            If miLpNumber = 17 _
                    And meLpType = LpType.LT_ANALOG Then
                If 0.737 * moBF315Conn.TMFCRange < SPMaxVal Then
                    SPMaxVal = moBF315Conn.TMFCRange * 0.737
                End If
            End If
            ' The checks run in order: above the cap, the value becomes the cap; otherwise below
            ' the low limit, it becomes the low limit. If the low limit is above the cap, the cap
            ' still wins, because the first branch is taken.
            If value > SPMaxVal Then
                mfSPHiLim = SPMaxVal
            ElseIf value < mfSPLoLim Then
                mfSPHiLim = mfSPLoLim
            Else
                mfSPHiLim = value
            End If
            moLoopCfg.Item("SetpointHighLimit") = CStr(mfSPHiLim)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "SetpointHighLimit", mfSPHiLim)
        End Set
    End Property

    ''' <summary>
    ''' SPHighLimit and SPLowLimit each check the other's current value. When both move in one
    ''' direction, set first the one that widens the range, or the second setting is clamped by the
    ''' old value.
    ''' </summary>
    Public Property SPLowLimit() As Single
        '***************************************************************************************
        'Description:   Gets or sets the Setpoint Low Limit for the Loop.
        '***************************************************************************************
        Get
            Return mfSPLoLim
        End Get
        Set(ByVal value As Single)
            mdSPLChgDate = Date.Now
            ' The factory low is checked before the high limit. Example with factory low 5 and
            ' high limit 80: 2 becomes 5, 90 becomes 80, and 30 stays 30.
            If value < mfFactorySPLowLim Then
                mfSPLoLim = mfFactorySPLowLim
            ElseIf value > mfSPHiLim Then
                mfSPLoLim = mfSPHiLim
            Else
                mfSPLoLim = value
            End If
            moLoopCfg.Item("SetpointLowLimit") = CStr(mfSPLoLim)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "SetpointLowLimit", mfSPLoLim)
        End Set
    End Property

    ''' <summary>
    ''' PGain, IGain, DGain and DeadBand are passed through unclamped. FillLoopProperties defaults
    ''' each to 0 when its entry is missing.
    ''' </summary>
    Public Property PGain() As Single
        '***************************************************************************************
        'Description:   Gets or sets the PGain Value
        '***************************************************************************************
        Get
            Return mfPGain
        End Get
        Set(ByVal value As Single)
            mfPGain = value
            moLoopCfg.Item("PGain") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "PGain", value)
        End Set
    End Property

    Public Property IGain() As Single
        '***************************************************************************************
        'Description:   Gets or sets the IGain Value
        '***************************************************************************************
        Get
            Return mfIGain
        End Get
        Set(ByVal value As Single)
            mfIGain = value
            moLoopCfg.Item("IGain") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "IGain", value)
        End Set
    End Property

    ''' <summary>
    ''' Returns mfIntegral, which no method in this class assigns, so it reads as 0.
    ''' </summary>
    Public ReadOnly Property Integral() As Single
        '***************************************************************************************
        'Description:   Gets the Integral value
        '***************************************************************************************
        Get
            Return mfIntegral
        End Get
    End Property

    Public Property DGain() As Single
        '***************************************************************************************
        'Description:   Gets or sets the DGain Value
        '***************************************************************************************
        Get
            Return mfDGain
        End Get
        Set(ByVal value As Single)
            mfDGain = value
            moLoopCfg.Item("DGain") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "DGain", value)
        End Set
    End Property

    Public Property DeadBand() As Single
        '***************************************************************************************
        'Description:   Gets or sets the DeadBand Value
        '***************************************************************************************
        Get
            Return mfDeadBand
        End Get
        Set(ByVal value As Single)
            mfDeadBand = value
            moLoopCfg.Item("DeadBand") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "DeadBand", value)
        End Set
    End Property

    Public Property NormConst() As Single
        '***************************************************************************************
        'Description:   Gets or sets the Normalization Constant Value
        '***************************************************************************************
        Get
            Return mfNormConst
        End Get
        Set(ByVal value As Single)
            ' Values below 1e-6 are raised to 1e-6, including 0 and negatives, so the stored
            ' constant is always positive. Example: 0 becomes 0.000001 and 0.5 is kept.
            If value < 0.000001 Then            'needed to pass input error from supervisor
                mfNormConst = 0.000001
            Else
                mfNormConst = value
            End If
            moLoopCfg.Item("NormConst") = CStr(mfNormConst)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "NormConst", mfNormConst)
        End Set
    End Property

    ''' <summary>
    ''' This setter stores the Boolean itself in the dictionary rather than CStr text.
    ''' FillLoopProperties still reads it correctly, because assigning it to a String yields "True"
    ''' or "False".
    ''' </summary>
    Public Property ProfileEnabled() As Boolean
        '***************************************************************************************
        'Description:   Gets or sets Profile Enabled status.
        '***************************************************************************************
        Get
            Return mbProfileEnabled
        End Get
        Set(ByVal value As Boolean)
            mbProfileEnabled = value
            moLoopCfg.Item("ProfileEnabled") = value
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "ProfileEnabled", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' SetpointProfile and CascadeProfile are stored as plain text. FillLoopProperties reads them
    ''' back with CStr and does no parsing.
    ''' </summary>
    Public Property SetpointProfile() As String
        '***************************************************************************************
        'Description:   Gets or sets SetpointProfile.
        '***************************************************************************************
        Get
            Return msSetpointProfile
        End Get
        Set(ByVal value As String)
            msSetpointProfile = value
            moLoopCfg.Item("SetpointProfile") = value
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "SetpointProfile", value)
        End Set
    End Property
    Public Property CascadeProfile() As String
        '***************************************************************************************
        'Description:   Gets or sets CascadeProfile.
        '***************************************************************************************
        Get
            Return msCascadeProfile
        End Get
        Set(ByVal value As String)
            msCascadeProfile = value
            moLoopCfg.Item("CascadeProfile") = value
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CascadeProfile", value)
        End Set
    End Property

    ''' <summary>
    ''' The factory values are read-only here and filled only from the Factory keys in
    ''' FillLoopProperties, each defaulting to 0. FactorySPHighLimit and FactorySPLowLimit act as
    ''' bounds in the setpoint-limit setters.
    ''' </summary>
    Public ReadOnly Property FactoryPGain() As Single
        '***************************************************************************************
        'Description:   Gets the Factory Value for the Tuning Parameter PGain.
        '***************************************************************************************
        Get
            Return mfFactoryPGain
        End Get
    End Property

    Public ReadOnly Property FactoryIGain() As Single
        '***************************************************************************************
        'Description:   Gets the Factory Value for the Tuning Parameter IGain.
        '***************************************************************************************
        Get
            Return mfFactoryIGain
        End Get
    End Property

    Public ReadOnly Property FactoryDGain() As Single
        '***************************************************************************************
        'Description:   Gets the Factory Value for the Tuning Parameter DGain.
        '***************************************************************************************
        Get
            Return mfFactoryDGain
        End Get
    End Property

    Public ReadOnly Property FactoryNormConst() As Single
        '***************************************************************************************
        'Description:   Gets the Factory Value for the Tuning Parameter Normalization Const.
        '***************************************************************************************
        Get
            Return mfFactoryNormConst
        End Get
    End Property

    Public ReadOnly Property FactoryDeadBand() As Single
        '***************************************************************************************
        'Description:   Gets the Factory Value for the Tuning Parameter Deadband.
        '***************************************************************************************
        Get
            Return mfFactoryDeadBand
        End Get
    End Property

    Public ReadOnly Property FactorySPHighLimit() As Single
        '***************************************************************************************
        'Description:   Gets the Factory Value for the Tuning Parameter SPHighLimit.
        '***************************************************************************************
        Get
            Return mfFactorySPHighLim
        End Get
    End Property

    Public ReadOnly Property FactorySPLowLimit() As Single
        '***************************************************************************************
        'Description:   Gets the Factory Value for the Tuning Parameter SPLowLimit.
        '***************************************************************************************
        Get
            Return mfFactorySPLowLim
        End Get
    End Property

    ''' <summary>
    ''' FilterBand and FilterGain are only stored and sent here. FillLoopProperties defaults the
    ''' band to 0 and the gain to 1.
    ''' </summary>
    Public Property FilterBand() As Single
        '***************************************************************************************
        'Description:   Gets or sets the Digital Filter Band for the Loop
        '***************************************************************************************
        Get
            Return mfFilterBand
        End Get
        Set(ByVal value As Single)
            mfFilterBand = value
            moLoopCfg.Item("FilterBand") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "FilterBand", value)
        End Set
    End Property

    Public Property FilterGain() As Single
        '***************************************************************************************
        'Description:   Gets or sets the Digital Filter Gain Value
        '***************************************************************************************
        Get
            Return mfFilterGain
        End Get
        Set(ByVal value As Single)
            mfFilterGain = value
            moLoopCfg.Item("FilterGain") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "FilterGain", value)
        End Set
    End Property

    ''' <summary>
    ''' FillLoopProperties defaults OutputMult to 100 when its entry is missing or not numeric.
    ''' </summary>
    Public Property OutputMult() As Single
        '***************************************************************************************
        'Description:   Gets or sets the Loop OutputMult constant value
        '***************************************************************************************
        Get
            Return mfOutputMult
        End Get
        Set(ByVal value As Single)
            mfOutputMult = value
            moLoopCfg.Item("OutputMult") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "OutputMult", value)
        End Set
    End Property

    ''' <summary>
    ''' FillLoopProperties defaults OnModeScale to 10. The value is stored unclamped.
    ''' </summary>
    Public Property OnModeScale() As Single
        '***************************************************************************************
        'Description:   Gets or sets the Agitation Loop OnModeScale value
        '***************************************************************************************
        Get
            Return mfOnMdScale
        End Get
        Set(ByVal value As Single)
            mfOnMdScale = value
            moLoopCfg.Item("OnModeScale") = CStr(mfOnMdScale)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "OnModeScale", value)
        End Set
    End Property

    Public Property AgitBoostStart() As Single
        '***************************************************************************************
        'Description:   Gets or sets the agitation boost start value, limited to 0 - 40.
        '***************************************************************************************
        Get
            Return mfAgitBoostStart
        End Get
        Set(ByVal value As Single)
            ' Clamped to the range 0 to 40. Example: 55 stores 40, -3 stores 0, and 12.5 is kept;
            ' the dictionary receives the clamped number.
            If value > 40.0 Then
                mfAgitBoostStart = 40.0
            ElseIf value < 0.0 Then
                mfAgitBoostStart = 0.0
            Else
                mfAgitBoostStart = value
            End If
            moLoopCfg.Item("AgitBoostStart") = CStr(mfAgitBoostStart)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "AgitBoostStart", value)
        End Set
    End Property

    Public Property AgitBoostInc() As Single
        '***************************************************************************************
        'Description:   Gets or sets the agitation boost increment, limited to 0 - 5
        '               unless the loop drives a VS pump.
        '***************************************************************************************
        Get
            Return mfAgitBoostInc
        End Get
        Set(ByVal value As Single)
            ' For every loop type except LT_VSPUMP the value is clamped to 0 to 5, so 7 becomes 5.
            ' LT_VSPUMP loops keep any value, negatives included.
            If meLpType <> LpType.LT_VSPUMP Then
                If value > 5.0 Then
                    mfAgitBoostInc = 5.0
                ElseIf value < 0.0 Then
                    mfAgitBoostInc = 0.0
                Else
                    mfAgitBoostInc = value
                End If
            Else
                mfAgitBoostInc = value
            End If
            moLoopCfg.Item("AgitBoostInc") = CStr(mfAgitBoostInc)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "AgitBoostInc", value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as "True" or "False" under the key "mAmp0To20". FillLoopProperties sets the flag only
    ''' when the text equals "TRUE" in any case.
    ''' </summary>
    Public Property Amp0To20() As Boolean
        '***************************************************************************************
        'Description:   Activates 0-20mA analog output
        '***************************************************************************************
        Get
            Return mbmAmp020
        End Get
        Set(ByVal value As Boolean)
            mbmAmp020 = value
            moLoopCfg.Item("mAmp0To20") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "mAmp0To20", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' FillLoopProperties defaults PWMPeriod to 10000 when its entry is missing. The setter accepts
    ''' any Integer.
    ''' </summary>
    Public Property PWMPeriod() As Integer
        '***************************************************************************************
        'Description:   Gets or sets the PWM Period value
        '***************************************************************************************
        Get
            Return miPWMPeriod
        End Get
        Set(ByVal value As Integer)
            miPWMPeriod = value
            moLoopCfg.Item("PWMPeriod") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "PWMPeriod", value)
        End Set
    End Property

    ''' <summary>
    ''' The enum is stored and sent as its number. Unnamed numbers pass through unchanged.
    ''' </summary>
    Public Property InputType() As InType
        '***************************************************************************************
        'Description:   Gets or sets the Loop Input Type
        '***************************************************************************************
        Get
            Return meInType
        End Get
        Set(ByVal value As InType)
            meInType = value
            moLoopCfg.Item("InputType") = CStr(meInType)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "InputType", meInType)
        End Set
    End Property

    Public Property OutputTypeA() As OutType
        '***************************************************************************************
        'Description:   Gets or sets the Loop Output type A.
        '***************************************************************************************
        Get
            Return meOutTypeA
        End Get
        Set(ByVal value As OutType)
            meOutTypeA = value
            moLoopCfg.Item("OutputTypeA") = CStr(meOutTypeA)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "OutputTypeA", meOutTypeA)
        End Set
    End Property

    Public Property OutputTypeB() As OutType
        '***************************************************************************************
        'Description:   Gets or sets the Loop Output type B.
        '***************************************************************************************
        Get
            Return meOutTypeB
        End Get
        Set(ByVal value As OutType)
            meOutTypeB = value
            moLoopCfg.Item("OutputTypeB") = CStr(meOutTypeB)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "OutputTypeB", meOutTypeB)
        End Set
    End Property

    Public Property AuxOutType() As OutType
        '***************************************************************************************
        'Description:   Gets or sets the Loop Aux Output type.
        '***************************************************************************************
        Get
            Return meAuxOutType
        End Get
        Set(ByVal value As OutType)
            meAuxOutType = value
            moLoopCfg.Item("AuxOutType") = CStr(meAuxOutType)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "AuxOutType", meAuxOutType)
        End Set
    End Property

    ''' <summary>
    ''' The module and device numbers default to -1 in FillLoopProperties when missing. The setters
    ''' accept any Integer and send it on unchanged.
    ''' </summary>
    Public Property InputModule() As Integer
        '***************************************************************************************
        'Description:   Gets or sets the Input Module Number.
        '***************************************************************************************
        Get
            Return miInpModule
        End Get
        Set(ByVal value As Integer)
            miInpModule = value
            moLoopCfg.Item("InputModule") = CStr(miInpModule)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "InputModule", miInpModule)
        End Set
    End Property

    Public Property OutputModuleA() As Integer
        '***************************************************************************************
        'Description:   Gets or sets Output Module Number for Type A Output.
        '***************************************************************************************
        Get
            Return miOutAModule
        End Get
        Set(ByVal value As Integer)
            miOutAModule = value
            moLoopCfg.Item("OutputModuleA") = CStr(miOutAModule)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "OutputModuleA", miOutAModule)
        End Set
    End Property

    Public Property OutputModuleB() As Integer
        '***************************************************************************************
        'Description:   Gets or sets Output Module Number for Type B Output.
        '***************************************************************************************
        Get
            Return miOutBModule
        End Get
        Set(ByVal value As Integer)
            miOutBModule = value
            moLoopCfg.Item("OutputModuleB") = CStr(miOutBModule)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "OutputModuleB", miOutBModule)
        End Set
    End Property

    Public Property AuxOutputModule() As Integer
        '***************************************************************************************
        'Description:   Gets or sets the Aux Output Module Number.
        '***************************************************************************************
        Get
            Return miAuxModule
        End Get
        Set(ByVal value As Integer)
            miAuxModule = value
            moLoopCfg.Item("AuxOutputModule") = CStr(miAuxModule)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "AuxOutputModule", miAuxModule)
        End Set
    End Property

    Public Property InputDevice() As Integer
        '***************************************************************************************
        'Description:   Gets or sets Device Number for the Input.
        '***************************************************************************************
        Get
            Return miInpDev
        End Get
        Set(ByVal value As Integer)
            miInpDev = value
            moLoopCfg.Item("InputDevice") = CStr(miInpDev)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "InputDevice", miInpDev)
        End Set
    End Property

    Public Property OutputADevice() As Integer
        '***************************************************************************************
        'Description:   Gets or sets Device Number for Output A.
        '***************************************************************************************
        Get
            Return miOutADev
        End Get
        Set(ByVal value As Integer)
            miOutADev = value
            moLoopCfg.Item("OutputADevice") = CStr(miOutADev)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "OutputADevice", miOutADev)
        End Set
    End Property

    Public Property OutputBDevice() As Integer
        '***************************************************************************************
        'Description:   Gets or sets Device Number for Output B.
        '***************************************************************************************
        Get
            Return miOutBDev
        End Get
        Set(ByVal value As Integer)
            miOutBDev = value
            moLoopCfg.Item("OutputBDevice") = CStr(miOutBDev)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "OutputBDevice", miOutBDev)
        End Set
    End Property

    Public Property AuxOutputDevice() As Integer
        '***************************************************************************************
        'Description:   Gets or sets Device Number for the Aux Output.
        '***************************************************************************************
        Get
            Return miAuxOutDev
        End Get
        Set(ByVal value As Integer)
            miAuxOutDev = value
            moLoopCfg.Item("AuxOutputDevice") = CStr(miAuxOutDev)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "AuxOutputDevice", miAuxOutDev)
        End Set
    End Property

    Public Property OutputAction() As Action
        '***************************************************************************************
        'Description:   Gets or sets Output Action Type
        '***************************************************************************************
        Get
            Return meOutAction
        End Get
        Set(ByVal value As Action)
            meOutAction = value
            moLoopCfg.Item("OutputAction") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "OutputAction", value)
        End Set
    End Property

    Public Property AuxOutAction() As Action
        '***************************************************************************************
        'Description:   Gets or sets Aux Output Action Type
        '***************************************************************************************
        Get
            Return meAuxAction
        End Get
        Set(ByVal value As Action)
            meAuxAction = value
            moLoopCfg.Item("AuxOutAction") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "AuxOutAction", value)
        End Set
    End Property

    ''' <summary>
    ''' FillLoopProperties uses -1 when the CascadeFrom entry is missing. A loop number is expected
    ''' here, but the setter does not range-check it.
    ''' </summary>
    Public Property CascadeFrom() As Integer
        '***************************************************************************************
        'Description:   Gets or sets Loop from which this loop's setpoint is cascaded.
        '***************************************************************************************
        Get
            Return miCascadeFrom
        End Get
        Set(ByVal value As Integer)
            miCascadeFrom = value
            moLoopCfg.Item("CascadeFrom") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CascadeFrom", value)
        End Set
    End Property

    Public Property CascadeOffset() As Single
        '***************************************************************************************
        'Description:   Gets or sets Cascade Offset
        '***************************************************************************************
        Get
            Return mfCascOffset
        End Get
        Set(ByVal value As Single)
            mfCascOffset = value
            moLoopCfg.Item("CascadeOffset") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CascadeOffset", value)
        End Set
    End Property

    Public Property CascadeGain() As Single
        '***************************************************************************************
        'Description:   Gets or sets Cascade Gain
        '***************************************************************************************
        Get
            Return mfCascGain
        End Get
        Set(ByVal value As Single)
            mfCascGain = value
            moLoopCfg.Item("CascadeGain") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CascadeGain", value)
        End Set
    End Property

    Public Property CascadeLoLim() As Single
        '***************************************************************************************
        'Description:   Gets or sets Low Limit for Cascading setpoint.
        '***************************************************************************************
        Get
            Return mfCascLoLim
        End Get
        Set(ByVal value As Single)
            mfCascLoLim = value
            moLoopCfg.Item("CascadeLowLimit") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CascadeLowLimit", value)
        End Set
    End Property

    Public Property CascadeHiLim() As Single
        '***************************************************************************************
        'Description:   Gets or sets High Limit for Cascading setpoint.
        '***************************************************************************************
        Get
            Return mfCascHiLim
        End Get
        Set(ByVal value As Single)
            mfCascHiLim = value
            moLoopCfg.Item("CascadeHighLimit") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CascadeHighLimit", value)
        End Set
    End Property

    ''' <summary>
    ''' FillLoopProperties defaults CascadeLinearity to 1, while the other cascade numbers default
    ''' to 0.
    ''' </summary>
    Public Property CascadeLinearity() As Single
        '***************************************************************************************
        'Description:   Gets or sets Cascade Linearity
        '***************************************************************************************
        Get
            Return mfCascLinearity
        End Get
        Set(ByVal value As Single)
            mfCascLinearity = value
            moLoopCfg.Item("CascadeLinearity") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CascadeLinearity", value)
        End Set
    End Property

    Public Property InputOffset() As Integer
        '***************************************************************************************
        'Description:   Gets or sets input offset.
        '***************************************************************************************
        Get
            Return miInputOffset
        End Get
        Set(ByVal value As Integer)
            ' The stamp makes FillLoopProperties keep this offset, rather than reparse the entry,
            ' for the next five seconds.
            mdCOffChgDate = Date.Now
            miInputOffset = value
            moLoopCfg.Item("InputOffset") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "InputOffset", value)
        End Set
    End Property

    Public Property DecimalPlaces() As Integer
        '***************************************************************************************
        'Description:   Gets or sets the number of decimal places.
        '***************************************************************************************
        Get
            Return miDecPlaces
        End Get
        Set(ByVal value As Integer)
            ' mdNDPChgDate is set after the field. Like the other stamps, it only makes
            ' FillLoopProperties skip reparsing DecimalPlaces for five seconds.
            miDecPlaces = value
            mdNDPChgDate = Date.Now
            moLoopCfg.Item("DecimalPlaces") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "DecimalPlaces", value)
        End Set
    End Property

    Public Property PumpAssign() As Integer
        '***************************************************************************************
        'Description:   Gets or sets pump assignment.
        '***************************************************************************************
        Get
            Return miPumpAss
        End Get
        Set(ByVal value As Integer)
            miPumpAss = value
            moLoopCfg.Item("PumpAsgn") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "PumpAsgn", value)
        End Set
    End Property

    Public Property PumpMode() As Integer
        '***************************************************************************************
        'Description:   Gets or sets pump mode.
        '***************************************************************************************
        Get
            Return mPumpMode
        End Get
        Set(ByVal value As Integer)
            mPumpMode = value
            moLoopCfg.Item("PumpMode") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "PumpMode", value)
        End Set
    End Property

    Public Property ZeroStandard() As Single
        '***************************************************************************************
        'Description:   Gets or sets the calibration zero standard.
        '***************************************************************************************
        Get
            Return mfCalZero
        End Get
        Set(ByVal value As Single)
            ' ZeroStandard and CalSpanGain each stamp their own date. FillLoopProperties therefore
            ' keeps either one untouched for five seconds after it is set.
            mdCStdChgDate = Date.Now
            mfCalZero = value
            moLoopCfg.Item("ZeroStandard") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "ZeroStandard", value)
        End Set
    End Property

    Public Property CalSpanGain() As Single
        '***************************************************************************************
        'Description:   Gets or sets the calibration span gain.
        '***************************************************************************************
        Get
            Return mfCalGain
        End Get
        Set(ByVal value As Single)
            mdCSpanChgDate = Date.Now
            mfCalGain = value
            moLoopCfg.Item("CalSpanGain") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CalSpanGain", value)
        End Set
    End Property

    ''' <summary>
    ''' The display and trend limit setters only store locally. FillLoopProperties never sets these
    ''' fields, so they stay 0 until assigned.
    ''' </summary>
    Public Property DisplayHighLimit() As Double
        Get
            Return mdDispHiLim
        End Get
        Set(ByVal value As Double)
            mdDispHiLim = value
        End Set
    End Property

    Public Property DisplayLowLimit() As Double
        Get
            Return mdDispLoLim
        End Get
        Set(ByVal value As Double)
            mdDispLoLim = value
        End Set
    End Property

    Public Property TrendHighLimit() As Double
        Get
            Return mdTrendHiLim
        End Get
        Set(ByVal value As Double)
            mdTrendHiLim = value
        End Set
    End Property

    Public Property TrendLowLimit() As Double
        Get
            Return mdTrendLoLim
        End Get
        Set(ByVal value As Double)
            mdTrendLoLim = value
        End Set
    End Property

    ''' <summary>
    ''' The ABS and DEV limits are written as Double values under their own keys. No ordering check
    ''' is made between the low and high limits.
    ''' </summary>
    Public Property ABSHighLimit() As Double
        '***************************************************************************************
        'Description:   Gets or sets the Absolute Level Alarm high limit.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mdABSHiLim
        End Get
        Set(ByVal value As Double)
            mdABSHiLim = value
            moLoopCfg.Item("ABSHigh") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "ABSHigh", value)
        End Set
    End Property

    Public Property ABSLowLimit() As Double
        '***************************************************************************************
        'Description:   Gets or sets the Absolute Level Alarm low limit.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mdABSLoLim
        End Get
        Set(ByVal value As Double)
            mdABSLoLim = value
            moLoopCfg.Item("ABSLow") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "ABSLow", value)
        End Set
    End Property

    Public Property DEVHighLimit() As Double
        '***************************************************************************************
        'Description:   Gets or sets the Deviation Alarm high limit.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mdDEVHiLim
        End Get
        Set(ByVal value As Double)
            mdDEVHiLim = value
            moLoopCfg.Item("DEVHigh") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "DEVHigh", value)
        End Set
    End Property

    Public Property DEVLowLimit() As Double
        '***************************************************************************************
        'Description:   Gets or sets the Deviation Alarm low limit.
        '   Changes made to the directory also made to the property and written to the configuration.
        '***************************************************************************************
        Get
            Return mdDEVLoLim
        End Get
        Set(ByVal value As Double)
            mdDEVLoLim = value
            moLoopCfg.Item("DEVLow") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "DEVLow", value)
        End Set
    End Property

    Public Property PumpCalFlowRate() As Double
        '***************************************************************************************
        'Description:   Gets or sets the pump calibration flow rate.
        '***************************************************************************************
        Get
            Return mdPumpFlow
        End Get
        Set(ByVal value As Double)
            mdPumpFlow = value
            moLoopCfg.Item("CalFlowRate") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CalFlowRate", value)
        End Set
    End Property

    ''' <summary>
    ''' The total is sent with WriteLoopStatusItem and ItemType.TempFlag, not the config path.
    ''' mdTotChgDate guards SetPumpTotalFlow for five seconds.
    ''' </summary>
    Public Property PumpTotalFlowRate() As Double
        '***************************************************************************************
        'Description:   Gets or sets the pump total flow and writes it to the unit.
        '***************************************************************************************
        Get
            Return mdPumpTot
        End Get
        Set(ByVal value As Double)
            mdTotChgDate = Date.Now
            mdPumpTot = value
            moLoopCfg.Item("TotalFlow") = CStr(value)
            moBF315Conn.WriteLoopStatusItem(miLpNumber, clsBF315Unit.ItemType.TempFlag, value)
        End Set
    End Property

    ''' <summary>
    ''' Example: the user sets the total to 0 at 09:00:00. A reported 57.3 at 09:00:04 is ignored,
    ''' and a report at 09:00:06 is taken.
    ''' </summary>
    Friend Sub SetPumpTotalFlow(ByVal Total As Double)
        '***************************************************************************************
        'Description:   Update TotalFlow variable with value read from the CC.
        '               Avoid overwriting immediately after user updates.
        '***************************************************************************************

        If DateDiff(DateInterval.Second, mdTotChgDate, Date.Now) > 5 Then
            mdPumpTot = Total
            moLoopCfg.Item("TotalFlow") = CStr(Total)
        End If
    End Sub

    Public ReadOnly Property RawInput() As Integer
        '***************************************************************************************
        'Description:   Gets the raw input value.
        '***************************************************************************************
        Get
            Return miRawInput
        End Get
    End Property

    ''' <summary>
    ''' Stores the raw reading without any scaling.
    ''' </summary>
    Friend Sub SetRawInput(ByVal Raw As Integer)
        '***************************************************************************************
        'Description:   Updates the loop raw input value read from the CC.
        '***************************************************************************************
        miRawInput = Raw
    End Sub

    Public Property Sensitivity() As Single
        '***************************************************************************************
        'Description:   Gets or sets the Sensitivity Value, limited to 0 - 100.
        '***************************************************************************************
        Get
            Return mfSensitivity
        End Get
        Set(ByVal value As Single)
            ' Clamped to 0 to 100. Example: 120 stores 100, -1 stores 0, and the dictionary gets
            ' the clamped number.
            If value > 100.0 Then
                mfSensitivity = 100.0
            ElseIf value < 0.0 Then
                mfSensitivity = 0.0
            Else
                mfSensitivity = value
            End If
            moLoopCfg.Item("Sensitivity") = CStr(mfSensitivity)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "Sensitivity", value)
        End Set
    End Property

    Public Property SerialDriverPort() As Integer
        Get
            Return miSerialDriverPort
        End Get
        Set(ByVal value As Integer)
            miSerialDriverPort = value
            moLoopCfg.Item("SerialDriverPort") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "SerialDriverPort", value)
        End Set
    End Property

    ''' <summary>
    ''' The driver file and parameter are plain text. FillLoopProperties reads them back with CStr
    ''' and applies no default.
    ''' </summary>
    Public Property SerialDriverFile() As String
        Get
            Return msSerialDriverFile
        End Get
        Set(ByVal value As String)
            msSerialDriverFile = value
            moLoopCfg.Item("SerialDriverFile") = value
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "SerialDriverFile", value)
        End Set
    End Property

    Public Property SerialDriverParam() As String
        Get
            Return msSerialDriverParam
        End Get
        Set(ByVal value As String)
            msSerialDriverParam = value
            moLoopCfg.Item("SerialDriverParam") = value
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "SerialDriverParam", value)
        End Set
    End Property

    ''' <summary>
    ''' The on-times are stored as Double with separate enable flags. FillLoopProperties defaults
    ''' the times to 0 and the flags to False.
    ''' </summary>
    Public Property LoopOnTime1() As Double
        Get
            Return mdLoopOnTime1
        End Get
        Set(ByVal value As Double)
            mdLoopOnTime1 = value
            moLoopCfg.Item("LoopOnTime1") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "LoopOnTime1", value)
        End Set
    End Property

    Public Property LoopOnTime1Enabled() As Boolean
        Get
            Return mdLoopOnTime1Enabled
        End Get
        Set(ByVal value As Boolean)
            mdLoopOnTime1Enabled = value
            moLoopCfg.Item("LoopOnTime1Enabled") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "LoopOnTime1Enabled", CStr(value))
        End Set
    End Property

    Public Property LoopOnTime2() As Double
        Get
            Return mdLoopOnTime2
        End Get
        Set(ByVal value As Double)
            mdLoopOnTime2 = value
            moLoopCfg.Item("LoopOnTime2") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "LoopOnTime2", value)
        End Set
    End Property

    Public Property LoopOnTime2Enabled() As Boolean
        Get
            Return mdLoopOnTime2Enabled
        End Get
        Set(ByVal value As Boolean)
            mdLoopOnTime2Enabled = value
            moLoopCfg.Item("LoopOnTime2Enabled") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "LoopOnTime2Enabled", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' FillLoopProperties defaults LoopPMTime to 2000 when its entry is missing.
    ''' </summary>
    Public Property LoopPMTime() As Integer
        Get
            Return miLoopPMTime
        End Get
        Set(ByVal value As Integer)
            miLoopPMTime = value
            moLoopCfg.Item("LoopPMTime") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "LoopPMTime", value)
        End Set
    End Property

    Public Property EnableTempComp() As Boolean
        Get
            Return mbEnableTempComp
        End Get
        Set(ByVal value As Boolean)
            mbEnableTempComp = value
            moLoopCfg.Item("EnableTempComp") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "EnableTempComp", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' Persisted under the key "CalibrationMode". TmpCalibrationMode is a separate local value that
    ''' is never persisted.
    ''' </summary>
    Public Property CalibrationMode() As Integer
        Get
            Return miCalibrationMode
        End Get
        Set(ByVal value As Integer)
            miCalibrationMode = value
            moLoopCfg.Item("CalibrationMode") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CalibrationMode", value)
        End Set
    End Property

    Public Property CalTemp() As Single
        Get
            Return mfCalTemp
        End Get
        Set(ByVal value As Single)
            mfCalTemp = value
            moLoopCfg.Item("CalTemp") = CStr(value)
            moBF315Conn.WriteLoopCfgItem(miLpNumber, "CalTemp", value)
        End Set
    End Property

    ''' <summary>
    ''' The rest of these properties, down to TmpCalibrationMode, are local only. Their setters
    ''' touch neither the dictionary nor the unit, and FillLoopProperties does not reset them.
    ''' </summary>
    Public Property MaintAlarmState() As Integer
        Get
            Return mdMaintAlarmState
        End Get
        Set(ByVal value As Integer)
            mdMaintAlarmState = value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is a Single that starts at 80, exposed as Integer. Reading converts with
    ''' rounding, so a stored 80.5 would read as 80.
    ''' </summary>
    Public Property MaintWarnLevel() As Integer
        Get
            Return mdMaintWarnLevel
        End Get
        Set(ByVal value As Integer)
            mdMaintWarnLevel = value
        End Set
    End Property

    Public Property DelayTmr() As Integer
        Get
            Return mlDelayTmr
        End Get
        Set(ByVal value As Integer)
            mlDelayTmr = value
        End Set
    End Property

    Public Property SensorHealth() As Integer
        Get
            Return miHealth
        End Get
        Set(ByVal value As Integer)
            miHealth = value
        End Set
    End Property

    Public Property OrgAgitBoostInc() As Single
        Get
            Return msOrgAgitBoostInc
        End Get
        Set(ByVal value As Single)
            msOrgAgitBoostInc = value
        End Set
    End Property

    Public Property OrgOnModeScale() As Single
        Get
            Return msOrgOnModeScale
        End Get
        Set(ByVal value As Single)
            msOrgOnModeScale = value
        End Set
    End Property

    Public Property TmpCalibrationMode() As Integer
        Get
            Return miTmpCalibrationMode
        End Get
        Set(ByVal value As Integer)
            miTmpCalibrationMode = value
        End Set
    End Property

    ''' <summary>
    ''' Releases the dictionary through Dispose(True) and then suppresses finalization. Declared
    ''' Friend, so outside code reaches it only through the IDisposable interface.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        'Dispose of moLoopCfg
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Drops only the dictionary reference, whatever the value of disposing. The connection
    ''' reference is kept.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        moLoopCfg = Nothing
    End Sub

    ''' <summary>
    ''' Stores the loop number and connection, seeds the change stamps and builds the empty
    ''' dictionary. Fields keep their type defaults until FillLoopProperties parses real entries.
    ''' </summary>
    Public Sub New(ByVal LpNum As Integer, ByVal BF315Conn As clsBF315Unit)
        miLpNumber = LpNum
        moBF315Conn = BF315Conn
        ' The text is converted to a Date on assignment. Any time well in the past would do, since
        ' the guards only need it to be more than five seconds before now.
        mdModeChgDate = "1/1/2000 00:00"
        mdShtDnChgDate = "1/1/2000 00:00"
        mdSPChgDate = "1/1/2000 00:00"
        mdTotChgDate = "1/1/2000 00:00"
        mdNDPChgDate = "1/1/2000 00:00"
        mdSPLChgDate = "1/1/2000 00:00"
        mdSPHChgDate = "1/1/2000 00:00"
        mdCSpanChgDate = "1/1/2000 00:00"
        mdCStdChgDate = "1/1/2000 00:00"
        mdCOffChgDate = "1/1/2000 00:00"

        ' Must run in the constructor, because every setter and FillLoopProperties uses moLoopCfg.
        Call InitializeLoopCfg()

    End Sub

    ''' <summary>
    ''' Each key starts as Nothing, which FillLoopProperties reads as missing and replaces with a
    ''' default. Add throws on a duplicate key, so each name may appear only once.
    ''' </summary>
    Private Sub InitializeLoopCfg()
        '***************************************************************************************
        'Description:   Called to create Loop dictionary instance
        '***************************************************************************************
        'Initialize Config Directory
        moLoopCfg = New Dictionary(Of String, Object)
        'Add variables to directory

        moLoopCfg.Add("LoopName", Nothing)
        moLoopCfg.Add("AliasName", Nothing)
        moLoopCfg.Add("LoopType", Nothing)
        moLoopCfg.Add("Units", Nothing)
        moLoopCfg.Add("InputType", Nothing)
        moLoopCfg.Add("InputModule", Nothing)
        moLoopCfg.Add("InputDevice", Nothing)
        moLoopCfg.Add("OutputTypeA", Nothing)
        moLoopCfg.Add("OutputTypeB", Nothing)
        moLoopCfg.Add("AuxOutType", Nothing)
        moLoopCfg.Add("OutputAction", Nothing)
        moLoopCfg.Add("AuxOutAction", Nothing)
        moLoopCfg.Add("OutputModuleA", Nothing)
        moLoopCfg.Add("OutputModuleB", Nothing)
        moLoopCfg.Add("OutputADevice", Nothing)
        moLoopCfg.Add("OutputBDevice", Nothing)
        moLoopCfg.Add("AuxOutputModule", Nothing)
        moLoopCfg.Add("AuxOutputDevice", Nothing)
        moLoopCfg.Add("mAmp0To20", Nothing)
        moLoopCfg.Add("OnModeScale", Nothing)
        moLoopCfg.Add("OutputMult", Nothing)
        moLoopCfg.Add("NormConst", Nothing)
        moLoopCfg.Add("PGain", Nothing)
        moLoopCfg.Add("IGain", Nothing)
        moLoopCfg.Add("DGain", Nothing)
        moLoopCfg.Add("DeadBand", Nothing)
        moLoopCfg.Add("EnableCalibration", Nothing)
        moLoopCfg.Add("InputOffset", Nothing)
        moLoopCfg.Add("ZeroStandard", Nothing)
        moLoopCfg.Add("CalSpanGain", Nothing)
        moLoopCfg.Add("CalFlowRate", Nothing)
        moLoopCfg.Add("CascadeFrom", Nothing)
        moLoopCfg.Add("CascadeLowLimit", Nothing)
        moLoopCfg.Add("CascadeHighLimit", Nothing)
        moLoopCfg.Add("CascadeOffset", Nothing)
        moLoopCfg.Add("CascadeGain", Nothing)
        moLoopCfg.Add("CascadeLinearity", Nothing)
        moLoopCfg.Add("CascadeEnable", Nothing)
        moLoopCfg.Add("ControlMode", Nothing)
        moLoopCfg.Add("FilterBand", Nothing)
        moLoopCfg.Add("FilterGain", Nothing)
        moLoopCfg.Add("Primary1", Nothing)
        moLoopCfg.Add("Prime", Nothing)
        moLoopCfg.Add("PumpAsgn", Nothing)
        moLoopCfg.Add("PWMPeriod", Nothing)
        moLoopCfg.Add("PumpMode", Nothing)
        moLoopCfg.Add("Sensitivity", Nothing)
        moLoopCfg.Add("DecimalPlaces", Nothing)
        moLoopCfg.Add("SetpointLowLimit", Nothing)
        moLoopCfg.Add("SetpointHighLimit", Nothing)
        moLoopCfg.Add("Setpoint", Nothing)
        moLoopCfg.Add("Active", Nothing)
        moLoopCfg.Add("ABSLow", Nothing)
        moLoopCfg.Add("ABSHigh", Nothing)
        moLoopCfg.Add("ABSEnable", Nothing)
        moLoopCfg.Add("ABSAudible", Nothing)
        moLoopCfg.Add("DEVLow", Nothing)
        moLoopCfg.Add("DEVHigh", Nothing)
        moLoopCfg.Add("DEVEnable", Nothing)
        moLoopCfg.Add("DEVAudible", Nothing)
        moLoopCfg.Add("AlarmShutDnMask", Nothing)
        moLoopCfg.Add("ShutDown", Nothing)
        moLoopCfg.Add("AgitBoostStart", Nothing)
        moLoopCfg.Add("AgitBoostInc", Nothing)
        moLoopCfg.Add("SerialDriverFile", Nothing)
        moLoopCfg.Add("SerialDriverPort", Nothing)
        moLoopCfg.Add("SerialDriverParam", Nothing)
        moLoopCfg.Add("TotalFlow", Nothing)
        moLoopCfg.Add("FactoryPGain", Nothing)
        moLoopCfg.Add("FactoryDGain", Nothing)
        moLoopCfg.Add("FactoryIGain", Nothing)
        moLoopCfg.Add("FactoryNormConst", Nothing)
        moLoopCfg.Add("FactoryDeadBand", Nothing)
        moLoopCfg.Add("FactorySPHighLimit", Nothing)
        moLoopCfg.Add("FactorySPLowLimit", Nothing)
        moLoopCfg.Add("ProfileEnabled", Nothing)
        moLoopCfg.Add("SetpointProfile", Nothing)
        moLoopCfg.Add("CascadeProfile", Nothing)
        moLoopCfg.Add("NotifyEnabled", Nothing)
        moLoopCfg.Add("CalibratePump", Nothing)
        moLoopCfg.Add("LoopOnTime1", Nothing)
        moLoopCfg.Add("LoopOnTime1Enabled", Nothing)
        moLoopCfg.Add("LoopOnTime2", Nothing)
        moLoopCfg.Add("LoopOnTime2Enabled", Nothing)
        moLoopCfg.Add("LoopPMTime", Nothing)
        moLoopCfg.Add("CalTemp", Nothing)
        moLoopCfg.Add("EnableTempComp", Nothing)
        moLoopCfg.Add("CalibrationMode", Nothing)
    End Sub

    ''' <summary>
    ''' Parses every dictionary entry into its field. Numeric text goes through IsNumeric and then
    ''' CInt, CSng, CDbl or CLng; Boolean text is true only when it equals "TRUE" in any case.
    ''' Anything else takes the default shown in each Else. ControlMode, Setpoint and TotalFlow are
    ''' not read here; they arrive through RefreshControlMode, RefreshSetpoint and SetPumpTotalFlow.
    ''' </summary>
    Public Sub FillLoopProperties()
        '***************************************************************************************
        'Description:   Fills the loop properties from the values in the config dictionary.
        '***************************************************************************************
        Dim sValue As String

        'Initialize process variables with values from config.
        msName = CStr(moLoopCfg.Item("LoopName"))
        msAliasName = CStr(moLoopCfg.Item("AliasName"))
        ' The Object entry is converted to String. A Nothing entry fails IsNumeric and falls to
        ' LT_NONE.
        sValue = moLoopCfg.Item("LoopType")
        If IsNumeric(sValue) Then
            ' CInt rounds half to even, so "2.5" gives 2 and "3.6" gives 4. The Integer then
            ' converts implicitly to LpType.
            meLpType = CInt(sValue)
        Else
            meLpType = clsBF315Loop.LpType.LT_NONE
        End If

        msUnits = CStr(moLoopCfg.Item("Units"))
        sValue = moLoopCfg.Item("InputType")
        If IsNumeric(sValue) Then
            meInType = CInt(sValue)
        Else
            meInType = clsBF315Loop.InType.IT_NONE
        End If

        sValue = moLoopCfg.Item("InputModule")
        If IsNumeric(sValue) Then
            miInpModule = CInt(sValue)
        Else
            miInpModule = -1
        End If

        sValue = moLoopCfg.Item("InputDevice")
        If IsNumeric(sValue) Then
            miInpDev = CInt(sValue)
        Else
            miInpDev = -1
        End If

        sValue = moLoopCfg.Item("OutputTypeA")
        If IsNumeric(sValue) Then
            meOutTypeA = CInt(sValue)
        Else
            meOutTypeA = clsBF315Loop.OutType.OT_NONE
        End If

        sValue = moLoopCfg.Item("OutputTypeB")
        If IsNumeric(sValue) Then           'Try to Set OP = value in config, else
            meOutTypeB = CInt(sValue)
        Else
            meOutTypeB = clsBF315Loop.OutType.OT_NONE
        End If

        sValue = moLoopCfg.Item("AuxOutType")
        If IsNumeric(sValue) Then
            meAuxOutType = CInt(sValue)
        Else
            meAuxOutType = clsBF315Loop.OutType.OT_NONE
        End If

        sValue = moLoopCfg.Item("OutputAction")
        If IsNumeric(sValue) Then
            meOutAction = CInt(sValue)
        Else
            meOutAction = clsBF315Loop.Action.AC_DIRECT
        End If

        sValue = moLoopCfg.Item("AuxOutAction")
        If IsNumeric(sValue) Then
            meAuxAction = CInt(sValue)
        Else
            meAuxAction = clsBF315Loop.Action.AC_DIRECT
        End If

        sValue = moLoopCfg.Item("OutputModuleA")
        If IsNumeric(sValue) Then
            miOutAModule = CInt(sValue)
        Else
            miOutAModule = -1
        End If

        sValue = moLoopCfg.Item("OutputModuleB")
        If IsNumeric(sValue) Then
            miOutBModule = CInt(sValue)
        Else
            miOutBModule = -1
        End If

        sValue = moLoopCfg.Item("OutputADevice")
        If IsNumeric(sValue) Then
            miOutADev = CInt(sValue)
        Else
            miOutADev = -1
        End If

        sValue = moLoopCfg.Item("OutputBDevice")
        If IsNumeric(sValue) Then
            miOutBDev = CInt(sValue)
        Else
            miOutBDev = -1
        End If

        sValue = moLoopCfg.Item("AuxOutputModule")
        If IsNumeric(sValue) Then
            miAuxModule = CInt(sValue)
        Else
            miAuxModule = -1
        End If

        sValue = moLoopCfg.Item("AuxOutputDevice")
        If IsNumeric(sValue) Then
            miAuxOutDev = CInt(sValue)
        Else
            miAuxOutDev = -1
        End If

        sValue = moLoopCfg.Item("mAmp0To20")
        ' Only text equal to "true" in some case counts, so "1" or "yes" gives False.
        If UCase(sValue) = "TRUE" Then
            mbmAmp020 = True
        Else
            mbmAmp020 = False
        End If

        sValue = moLoopCfg.Item("OnModeScale")
        If IsNumeric(sValue) Then
            mfOnMdScale = CSng(sValue)
        Else
            mfOnMdScale = 10.0
        End If

        sValue = moLoopCfg.Item("OutputMult")
        If IsNumeric(sValue) Then
            mfOutputMult = CSng(sValue)
        Else
            mfOutputMult = 100.0
        End If

        sValue = moLoopCfg.Item("NormConst")
        If IsNumeric(sValue) Then
            mfNormConst = CSng(sValue)
        Else
            mfNormConst = 100.0
        End If

        sValue = moLoopCfg.Item("PGain")
        If IsNumeric(sValue) Then
            mfPGain = CSng(sValue)
        Else
            mfPGain = 0.0
        End If

        sValue = moLoopCfg.Item("IGain")
        If IsNumeric(sValue) Then
            mfIGain = CSng(sValue)
        Else
            mfIGain = 0.0
        End If

        sValue = moLoopCfg.Item("DGain")
        If IsNumeric(sValue) Then
            mfDGain = CSng(sValue)
        Else
            mfDGain = 0.0
        End If

        sValue = moLoopCfg.Item("DeadBand")
        If IsNumeric(sValue) Then
            mfDeadBand = CSng(sValue)
        Else
            mfDeadBand = 0.0
        End If

        sValue = moLoopCfg.Item("EnableCalibration")
        If UCase(sValue) = "TRUE" Then
            mbEnableCal = True
        Else
            mbEnableCal = False
        End If
        ' Skipped for five seconds after InputOffset is set, so a refill of the dictionary in that
        ' window does not replace the value just written. The same pattern guards ZeroStandard,
        ' CalSpanGain, DecimalPlaces, the setpoint limits and ShutDown below.
        If DateDiff(DateInterval.Second, mdCOffChgDate, Date.Now) > 5 Then      'Validate for special case when true value not received by CC.
            sValue = moLoopCfg.Item("InputOffset")
            If IsNumeric(sValue) Then
                miInputOffset = CInt(sValue)
            Else
                miInputOffset = 0
            End If
        End If

        If DateDiff(DateInterval.Second, mdCStdChgDate, Date.Now) > 5 Then      'Validate for special case when true value not received by CC.
            sValue = moLoopCfg.Item("ZeroStandard")
            If IsNumeric(sValue) Then
                mfCalZero = CSng(sValue)
            Else
                mfCalZero = 0.0
            End If
        End If

        If DateDiff(DateInterval.Second, mdCSpanChgDate, Date.Now) > 5 Then      'Validate for special case when true value not received by CC.
            sValue = moLoopCfg.Item("CalSpanGain")
            If IsNumeric(sValue) Then
                mfCalGain = CSng(sValue)
            Else
                mfCalGain = 0.0
            End If
        End If

        sValue = moLoopCfg.Item("CalFlowRate")
        If IsNumeric(sValue) Then
            mdPumpFlow = CDbl(sValue)
        Else
            mdPumpFlow = 0.0
        End If

        ' -1 marks a missing CascadeFrom entry.
        sValue = moLoopCfg.Item("CascadeFrom")
        If IsNumeric(sValue) Then               'Try to Set CI= value in config, else
            miCascadeFrom = CInt(sValue)
        Else
            miCascadeFrom = -1
        End If

        sValue = moLoopCfg.Item("CascadeLowLimit")
        If IsNumeric(sValue) Then
            mfCascLoLim = CSng(sValue)
        Else
            mfCascLoLim = 0.0
        End If

        sValue = moLoopCfg.Item("CascadeHighLimit")
        If IsNumeric(sValue) Then
            mfCascHiLim = CSng(sValue)
        Else

            mfCascHiLim = 0.0
        End If

        sValue = moLoopCfg.Item("CascadeOffset")
        If IsNumeric(sValue) Then
            mfCascOffset = CSng(sValue)
        Else
            mfCascOffset = 0.0
        End If

        sValue = moLoopCfg.Item("CascadeGain")
        If IsNumeric(sValue) Then
            mfCascGain = CSng(sValue)
        Else
            mfCascGain = 0.0
        End If

        sValue = moLoopCfg.Item("CascadeLinearity")
        If IsNumeric(sValue) Then
            mfCascLinearity = CSng(sValue)
        Else
            mfCascLinearity = 1.0
        End If

        sValue = moLoopCfg.Item("CascadeEnable")
        If UCase(sValue) = "TRUE" Then
            mbCascEnable = True
        Else
            mbCascEnable = False
        End If

        sValue = moLoopCfg.Item("FilterBand")
        If IsNumeric(sValue) Then
            mfFilterBand = CSng(sValue)
        Else
            mfFilterBand = 0.0
        End If

        sValue = moLoopCfg.Item("FilterGain")
        If IsNumeric(sValue) Then
            mfFilterGain = CSng(sValue)
        Else
            mfFilterGain = 1.0
        End If

        sValue = moLoopCfg.Item("Primary1")
        If UCase(sValue) = "TRUE" Then
            mbPrimary = True
        Else
            mbPrimary = False
        End If

        sValue = moLoopCfg.Item("Prime")
        If UCase(sValue) = "TRUE" Then
            mbPrime = True
        Else
            mbPrime = False
        End If

        sValue = moLoopCfg.Item("PumpAsgn")
        If IsNumeric(sValue) Then
            miPumpAss = CInt(sValue)
        Else
            miPumpAss = 0
        End If

        sValue = moLoopCfg.Item("PWMPeriod")
        If IsNumeric(sValue) Then
            miPWMPeriod = CInt(sValue)
        Else
            miPWMPeriod = 10000
        End If

        sValue = moLoopCfg.Item("PumpMode")
        If IsNumeric(sValue) Then
            mPumpMode = CInt(sValue)
        Else
            mPumpMode = 0
        End If

        sValue = moLoopCfg.Item("Sensitivity")
        If IsNumeric(sValue) Then
            mfSensitivity = CSng(sValue)
        Else
            mfSensitivity = 0.0
        End If

        If DateDiff(DateInterval.Second, mdNDPChgDate, Date.Now) > 5 Then      'Validate for special case when true value not received by CC.
            sValue = moLoopCfg.Item("DecimalPlaces")
            If IsNumeric(sValue) Then
                miDecPlaces = CInt(sValue)
            Else
                miDecPlaces = 1
            End If
        End If

        ' The limits are taken as parsed, without the cross-checks the setters apply, so a low
        ' limit above the high limit can come in here.
        If DateDiff(DateInterval.Second, mdSPLChgDate, Date.Now) > 5 Then      'Validate for special case when true value not received by CC.
            sValue = moLoopCfg.Item("SetpointLowLimit")
            If IsNumeric(sValue) Then
                mfSPLoLim = CSng(sValue)
            Else
                mfSPLoLim = 0.0
            End If
        End If

        If DateDiff(DateInterval.Second, mdSPHChgDate, Date.Now) > 5 Then      'Validate for special case when true value not received by CC.
            sValue = moLoopCfg.Item("SetpointHighLimit")
            If IsNumeric(sValue) Then
                mfSPHiLim = CSng(sValue)
            Else
                mfSPHiLim = 100.0
            End If
        End If

        sValue = moLoopCfg.Item("Active")
        If UCase(sValue) = "TRUE" Then
            mbActive = True
        Else
            mbActive = False
        End If

        sValue = moLoopCfg.Item("ABSLow")
        If IsNumeric(sValue) Then
            mdABSLoLim = CDbl(sValue)
        Else
            mdABSLoLim = 0
        End If

        sValue = moLoopCfg.Item("ABSHigh")
        If IsNumeric(sValue) Then
            mdABSHiLim = CDbl(sValue)
        Else
            mdABSHiLim = 0
        End If

        sValue = moLoopCfg.Item("ABSEnable")
        If UCase(sValue) = "TRUE" Then
            mbABSEnable = True
        Else
            mbABSEnable = False
        End If

        sValue = moLoopCfg.Item("ABSAudible")
        If UCase(sValue) = "TRUE" Then
            mbABSAudible = True
        Else
            mbABSAudible = False
        End If

        sValue = moLoopCfg.Item("DEVLow")
        If IsNumeric(sValue) Then
            mdDEVLoLim = CDbl(sValue)
        Else
            mdDEVLoLim = 0
        End If

        sValue = moLoopCfg.Item("DEVHigh")
        If IsNumeric(sValue) Then
            mdDEVHiLim = CDbl(sValue)
        Else
            mdDEVHiLim = 0
        End If

        sValue = moLoopCfg.Item("DEVEnable")
        If UCase(sValue) = "TRUE" Then
            mbDEVEnable = True
        Else
            mbDEVEnable = False
        End If

        sValue = moLoopCfg.Item("DEVAudible")
        If UCase(sValue) = "TRUE" Then
            mbDEVAudible = True
        Else
            mbDEVAudible = False
        End If

        sValue = moLoopCfg.Item("AlarmShutDnMask")
        If IsNumeric(sValue) Then
            miAlarmShutDnMask = CLng(sValue)
        Else
            miAlarmShutDnMask = 0
        End If

        ' Uses the same mdShtDnChgDate guard as RefreshShutdown, so both paths respect a recent
        ' SupvShutDown write.
        If DateDiff(DateInterval.Second, mdShtDnChgDate, Date.Now) > 5 Then     'Validate for special case when true value not received by CC.
            sValue = moLoopCfg.Item("ShutDown")
            If UCase(sValue) = "TRUE" Then
                mbSupvShutDn = True
            Else
                mbSupvShutDn = False
            End If
        End If

        sValue = moLoopCfg.Item("AgitBoostStart")
        If IsNumeric(sValue) Then
            mfAgitBoostStart = CSng(sValue)
        Else
            mfAgitBoostStart = 0.0
        End If

        sValue = moLoopCfg.Item("AgitBoostInc")
        If IsNumeric(sValue) Then
            mfAgitBoostInc = CSng(sValue)
        Else
            mfAgitBoostInc = 0.0
        End If

        ' The driver file and parameter are taken with CStr, with no default or validation.
        msSerialDriverFile = CStr(moLoopCfg.Item("SerialDriverFile"))
        sValue = moLoopCfg.Item("SerialDriverPort")
        If IsNumeric(sValue) Then
            miSerialDriverPort = CInt(sValue)
        Else
            miSerialDriverPort = 0
        End If
        msSerialDriverParam = CStr(moLoopCfg.Item("SerialDriverParam"))

        'Fill Tuning Parameter Variables
        sValue = moLoopCfg.Item("FactoryPGain")
        ' The factory tuning values default to 0 when missing, which also makes 0 the bound
        ' SPHighLimit starts from.
        If IsNumeric(sValue) Then
            mfFactoryPGain = CSng(sValue)
        Else
            mfFactoryPGain = 0.0
        End If

        sValue = moLoopCfg.Item("FactoryIGain")
        If IsNumeric(sValue) Then
            mfFactoryIGain = CSng(sValue)
        Else
            mfFactoryIGain = 0.0
        End If

        sValue = moLoopCfg.Item("FactoryDGain")
        If IsNumeric(sValue) Then
            mfFactoryDGain = CSng(sValue)
        Else
            mfFactoryDGain = 0.0
        End If

        sValue = moLoopCfg.Item("FactoryNormConst")
        If IsNumeric(sValue) Then
            mfFactoryNormConst = CSng(sValue)
        Else
            mfFactoryNormConst = 0.0
        End If

        sValue = moLoopCfg.Item("FactoryDeadBand")
        If IsNumeric(sValue) Then
            mfFactoryDeadBand = CSng(sValue)
        Else
            mfFactoryDeadBand = 0.0
        End If

        sValue = moLoopCfg.Item("FactorySPHighLimit")
        If IsNumeric(sValue) Then
            mfFactorySPHighLim = CSng(sValue)
        Else
            mfFactorySPHighLim = 0.0
        End If

        sValue = moLoopCfg.Item("FactorySPLowLimit")
        If IsNumeric(sValue) Then
            mfFactorySPLowLim = CSng(sValue)
        Else
            mfFactorySPLowLim = 0.0
        End If

        'Load Info used by UI
        sValue = moLoopCfg.Item("ProfileEnabled")
        If UCase(sValue) = "TRUE" Then
            mbProfileEnabled = True
        Else
            mbProfileEnabled = False
        End If

        ' SetpointProfile and CascadeProfile are copied as text with no parsing.
        msSetpointProfile = CStr(moLoopCfg.Item("SetpointProfile"))

        msCascadeProfile = CStr(moLoopCfg.Item("CascadeProfile"))

        sValue = moLoopCfg.Item("NotifyEnabled")
        If UCase(sValue) = "TRUE" Then
            mbNotifyEnabled = True
        Else
            mbNotifyEnabled = False
        End If

        sValue = moLoopCfg.Item("CalibratePump")
        If UCase(sValue) = "TRUE" Then
            mbCalPump = True
        Else
            mbCalPump = False
        End If

        sValue = moLoopCfg.Item("LoopOnTime1")
        If IsNumeric(sValue) Then
            mdLoopOnTime1 = CDbl(sValue)
        Else
            mdLoopOnTime1 = 0.0
        End If

        sValue = moLoopCfg.Item("LoopOnTime1Enabled")
        If UCase(sValue) = "TRUE" Then
            mdLoopOnTime1Enabled = True
        Else
            mdLoopOnTime1Enabled = False
        End If

        sValue = moLoopCfg.Item("LoopOnTime2")
        If IsNumeric(sValue) Then
            mdLoopOnTime2 = CDbl(sValue)
        Else
            mdLoopOnTime2 = 0.0
        End If

        sValue = moLoopCfg.Item("LoopOnTime2Enabled")
        If UCase(sValue) = "TRUE" Then
            mdLoopOnTime2Enabled = True
        Else
            mdLoopOnTime2Enabled = False
        End If

        sValue = moLoopCfg.Item("LoopPMTime")
        If IsNumeric(sValue) Then
            ' CType to Integer behaves like CInt, including half-to-even rounding.
            miLoopPMTime = CType(sValue, Integer)
        Else
            miLoopPMTime = 2000
        End If

        sValue = moLoopCfg.Item("EnableTempComp")
        If UCase(sValue) = "TRUE" Then
            mbEnableTempComp = True
        Else
            mbEnableTempComp = False
        End If

        sValue = moLoopCfg.Item("CalibrationMode")
        If IsNumeric(sValue) Then
            miCalibrationMode = CInt(sValue)
        Else
            miCalibrationMode = 0
        End If

        sValue = moLoopCfg.Item("CalTemp")
        If IsNumeric(sValue) Then
            ' CDbl is narrowed to Single on assignment to mfCalTemp.
            mfCalTemp = CDbl(sValue)
        Else
            mfCalTemp = 0.0
        End If

    End Sub

    ''' <summary>
    ''' Sets Sensitivity through its property, so the 0 to 100 clamp and the unit write both apply.
    ''' Any exception is shown to the user and logged instead of being passed up.
    ''' </summary>
    Public Sub ChangeSensitivity(ByVal fValue As Double)
        Try
            Dim ip As Integer = LpNumber
            ' Only loop numbers below 32, the range of LoopNumber, are changed; other numbers are
            ' ignored silently.
            If ip < 32 Then Sensitivity = fValue
        Catch ex As Exception
            ' The message box shows the message and stack trace. The event log entry is written to
            ' file only when PublicData.EvLogger exists, so a missing logger does not raise a
            ' second error.
            PublicData.MsgBox(ex.Message & vbCrLf & vbCrLf & ex.StackTrace _
                    , WinPopupMsg.MessageType.OK, "ERROR:Module1-ChgSensitivity")
            If PublicData.EvLogger IsNot Nothing Then PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR _
                                    , clsQUAVOVEXEventLogger.LogTargets.FILE, ex.Message & ex.StackTrace)
        End Try
    End Sub
End Class
