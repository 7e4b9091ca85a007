' Holds the settings and live state of one control loop of a multi-loop controller and exposes
' them as properties. Most setters update a private field and then copy the stored value into the
' moLoopCfg dictionary under a fixed string key, so the dictionary tracks the fields. Setters for
' values the loop's processing also reads take mMutex around the field write. Several setters
' clamp input to fixed bounds, or to factory defaults from moController.GetDefault, before storing
' it. ControlMode links loops: switching a pH, DO, redox or C2 loop into a non-OFF mode makes it
' the only Primary of its family among controller loops 0 to 31.
Imports System.Math
Imports System.Threading
Partial Public Class clsB310Loop
    Implements IDisposable


    ''' <summary>
    ''' Gives callers the dictionary that the persisting setters in this class write to. Keys are
    ''' names such as "Setpoint", "ControlMode" and "Primary1", and enum values are stored as
    ''' integers.
    ''' </summary>
    Public ReadOnly Property LoopConfig() As clsLpCfgDictionary 'B310Loop interface
        Get
            Return moLoopCfg
        End Get
    End Property
    ''' <summary>
    ''' The getter reads only mbActive, so a value changed directly in the dictionary is not
    ''' reflected here until the setter runs again.
    ''' </summary>
    Public Property Active() As Boolean
        Get
            Return mbActive
        End Get
        Set(ByVal Value As Boolean)
            mbActive = Value
            moLoopCfg.Item("Active") = Value
        End Set
    End Property

    ''' <summary>
    ''' Written after the matching field in each persisting setter; enum-typed settings go in
    ''' through CInt and come back out as integers.
    ''' </summary>
    Private moLoopCfg As clsLpCfgDictionary
    Private mbActive As Boolean
    ''' <summary>
    ''' The SetPrimary routines set this flag on one loop and clear it on every other loop of the
    ''' same family.
    ''' </summary>
    Private mbPrimary As Boolean 'True for one of certain loop types
    Private mbEnableCal As Boolean
    Private msName As String
    Private msUnits As String
    Private meContMode As ContMode
    Private miLpNumber As Integer
    Private meLpType As LpType
    ''' <summary>
    ''' CurrValue returns mfFilterValue, not this field.
    ''' </summary>
    Private mfCurrVal As Single
    ''' <summary>
    ''' The SetPoint setter keeps this between mfSPLoLim and mfSPHiLim, except that 0 is stored as
    ''' given.
    ''' </summary>
    Private mfSetPt As Single
    Private mfOutPcnt As Single
    Private mfIntegral As Single
    Private mfSPErr As Single
    Private mfNormErr As Single
    Private mfDerivative As Single
    Private mfPVSlope As Single
    Private mbPBandFlag As Boolean
    ''' <summary>
    ''' SPHighLimit caps this at the factory "SH" default for the current loop type and number.
    ''' </summary>
    Private mfSPHiLim As Single
    ''' <summary>
    ''' SPLowLimit floors this at the factory "SL" default for the current loop type and number.
    ''' </summary>
    Private mfSPLoLim As Single
    Private mfPGain As Single
    Private mfIGain As Single
    Private mfDGain As Single
    Private mfDeadBand As Single
    ''' <summary>
    ''' The NormConst setter never stores less than 0.000001.
    ''' </summary>
    Private mfNormConst As Single
    ''' <summary>
    ''' The OutputMult setter keeps this within 0 to 100.
    ''' </summary>
    Private mfOutputMult As Single
    ''' <summary>
    ''' For most loop types the OnModeScale setter replaces values at or below 0.001 with 1; some
    ''' types store any value.
    ''' </summary>
    Private mfOnMdScale As Single
    Private miCalibrationMode As Integer
    Private mfTransOutA As Single 'Percent of output * 0.01 when transferring
    Private mfTransOutB As Single 'Percent of output * 0.01 when transferring
    Private mfAgitBoostStart As Single
    Private mfAgitBoostInc As Single
    ''' <summary>
    ''' Capped at 30000 for pump loop types. For gas and gas overlay loops it is also pushed to the
    ''' controller's mix period.
    ''' </summary>
    Private miPWMPeriod As Integer
    Private meOutAction As Action
    Private meInType As InType
    Private meOutTypeA As OutType
    Private meOutTypeB As OutType
    Private meAuxAction As Action
    Private meAuxOutType As OutType
    Private miInpModule As Integer
    Private miOutAModule As Integer
    Private miOutBModule As Integer
    Private miAuxModule As Integer
    Private miInpDev As Integer
    Private miOutADev As Integer
    Private miOutBDev As Integer
    Private miAuxOutDev As Integer
    Private miCascadeFrom As Integer
    Private mfCascOffset As Single
    Private mfCascGain As Single
    Private mfCascLoLim As Single
    Private mfCascHiLim As Single
    Private mfCascLinearity As Single
    Private mbmAmp020 As Boolean 'True for 0 to 20 mAmp output (Only valid on Out A)
    Private miInputOffset As Integer
    Private mfCalZero As Single
    Private mfCalGain As Single
    Private miRawInput As Integer 'Used in RunMain (0 - 4095)
    Private mfSensitivity As Single 'Used for DO transmitter (%/V)
    Private miYIndex As Integer
    Private miDerCnt As Integer
    Private mfYSum As Double
    Private mfXYSum As Double
    Private miPVSYIndex As Integer               'Index into Y data array: 0 - 29
    Private miPVSCnt As Integer                  'counting up to 30 history values: 0 - 30
    Private mfPVSYSum As Double                  'sum of Y values, for speeding calculations
    Private mfPVSXYSum As Double                 'sum of Y * x, for speeding calculations
    Private moController As clsB310Controller
    ''' <summary>
    ''' System.Threading.Mutex is owned by a thread: it must be released by the thread that took it,
    ''' and that thread may take it again. Each WaitOne in this class is paired with ReleaseMutex in
    ''' the same accessor.
    ''' </summary>
    Private mMutex As Mutex
    Private mdDispHiLim As Double                 'display high limit for pressure
    Private mdDispLoLim As Double                 ' display low limit for pressure
    Private miDecPlaces As Integer               'Decimal places to display
    Private mbCascEnable As Boolean              'enable cascade in PID
    Private miDispNum As Integer               'csd display panel number
    Private miPumpAss As Integer               'pump assigned to this loop (valid for pump loops)
    Private mdPumpFlow As Double                  'pump flow, volume per time (valid for pump loops)
    Private mdPumpTot As Double                 'cumulative flow (valid for pump loops)
    Private miTrendColor As Integer              'color of trend curve
    Private mdTrendLoLim As Double
    Private mdTrendHiLim As Double
    Private mdABSLoLim As Double                'absolute low alarm limit
    Private mdABSHiLim As Double
    Private mbABSEnable As Boolean              'enable absolute alarm limits
    Private mbABSAudible As Boolean
    Private mdDEVLoLim As Double
    Private mdDEVHiLim As Double
    Private mbDEVEnable As Boolean
    Private mbDEVAudible As Boolean
    Private mbPrime As Boolean
    Private mPumpMode As Integer                 'current pump mode
    Private mfFilterBand As Single               'filter band in percent, data within this band will not extend convergence time
    Private mfFilterGain As Single                'percent
    ''' <summary>
    ''' CurrValue reads this under the mutex, so callers get the filtered value rather than
    ''' mfCurrVal.
    ''' </summary>
    Private mfFilterValue As Single              'current value of statistical filter
    Private msSerConfigFile As String            'Serial communication config file name
    Private miSerDevicePort As Integer           'Com port number
    Private msSerDeviceParam As String           'Shadow of Serial port parameters
    Private moSerDriver As clsSerialDevice       'Serial communication object
    Private miTempPrimeDelay As Integer          'Counter to delay prime
    ''' <summary>
    ''' AlmShutDown and RemoteShutdown keep this equal to their OR. It is the only shutdown flag
    ''' persisted, under "ShutDown".
    ''' </summary>
    Private mbSupvShutDn As Boolean              'True if loop currently shutdown
    Private mbAlmShutDn As Boolean               'True if shutdown by alarm
    Private mbRemoteShutDn As Boolean            'True if shutdown by remote status
    Private miAlarmShutDnMask As Long            'Mask indicating which alarms result in shutdown
    Private miAlmStatus As Integer                'Current alarm source
    Private miRawAlmStat As Integer
    Private msAliasName As String                'Fully qualified path to profile root for loop
    Private mbProfileEnabled As Boolean          'True if configured to load profile
    Private msSetpointProfile As String          'Setpoint profile name
    Private msCascadeProfile As String           'Cascade profile name
    Private mbNotifyEnabled As Boolean           'True if loop is alarm notify point
    Private mbCalPump As Boolean
    Private mbCalOn As Boolean
    Private mbCalOnLow As Boolean
    Private mdCalStart As DateTime
    Private mdOnTime1 As Double
    Private mdOnTime2 As Double
    Private mbOnTime1En As Boolean
    Private mbOnTime2En As Boolean
    Private miPMTime As Integer              'Seconds
    Private mfResumeSP As Single
    Private mfCalTemp As Single
    Private mbEnableTempComp As Boolean
    Private miHealth As Integer

    ''' <summary>
    ''' The cast has no range check, so an integer with no matching AlarmSource member is returned
    ''' as that numeric value.
    ''' </summary>
    Public ReadOnly Property AlarmStatus() As AlarmSource
        Get
            Return CType(miAlmStatus, AlarmSource)
        End Get
    End Property

    ''' <summary>
    ''' The getter returns True while miAlmRepostCount is below 300 and False from 300 on: 299 gives
    ''' True and 300 gives False.
    ''' </summary>
    Public Property AckAlarm() As Boolean
        Get
            If miAlmRepostCount >= 300 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Writing True resets the repost counter to 0 and asks the controller to record an
            ' acknowledgement for this loop number. Writing False changes nothing.
            If Value Then
                miAlmRepostCount = 0
                moController.RecordAlarmAck(miLpNumber)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only in the field; unlike most settings it is not written to moLoopCfg.
    ''' </summary>
    Public Property AlarmShutDnMask() As Long
        Get
            Return miAlarmShutDnMask
        End Get
        Set(ByVal Value As Long)
            miAlarmShutDnMask = Value
        End Set
    End Property

    ''' <summary>
    ''' The dictionary key is "Primary1", not "Primary", so code that reads the setting back must
    ''' use that key. The setter takes no mutex, and the SetPrimary routines call it on other loops.
    ''' </summary>
    Public Property Primary() As Boolean
        Get
            Return mbPrimary
        End Get
        Set(ByVal Value As Boolean)
            mbPrimary = Value
            moLoopCfg.Item("Primary1") = Value
        End Set
    End Property

    Public Property Prime() As Boolean
        Get
            Return mbPrime
        End Get
        Set(ByVal Value As Boolean)
            mbPrime = Value
            moLoopCfg.Item("Prime") = Value
        End Set
    End Property

    Public Property CalibratePump() As Boolean
        Get
            Return mbCalPump
        End Get
        Set(ByVal Value As Boolean)
            mbCalPump = Value
            moLoopCfg.Item("CalibratePump") = Value
        End Set
    End Property

    Public Property EnableCalibration() As Boolean
        Get
            Return mbEnableCal
        End Get
        Set(ByVal Value As Boolean)
            mbEnableCal = Value
            moLoopCfg.Item("EnableCalibration") = Value
        End Set
    End Property

    Public Property EnableTempComp() As Boolean
        Get
            Return mbEnableTempComp
        End Get
        Set(ByVal Value As Boolean)
            mbEnableTempComp = Value
            moLoopCfg.Item("EnableTempComp") = Value
        End Set
    End Property

    Public Property CalTemp() As Single
        Get
            Return mfCalTemp
        End Get
        Set(ByVal Value As Single)
            mfCalTemp = Value
            moLoopCfg.Item("CalTemp") = Value
        End Set
    End Property

    ''' <summary>
    ''' Written without the mutex, unlike the cascade gain, offset and limit setters further down.
    ''' </summary>
    Public Property CascadeEnable() As Boolean
        Get
            Return mbCascEnable
        End Get
        Set(ByVal Value As Boolean)
            mbCascEnable = Value
            moLoopCfg.Item("CascadeEnable") = Value
        End Set
    End Property

    Public Property ABSEnable() As Boolean
        Get
            Return mbABSEnable
        End Get
        Set(ByVal Value As Boolean)
            mbABSEnable = Value
            moLoopCfg.Item("ABSEnable") = Value
        End Set
    End Property

    Public Property ABSAudible() As Boolean
        Get
            Return mbABSAudible
        End Get
        Set(ByVal Value As Boolean)
            mbABSAudible = Value
            moLoopCfg.Item("ABSAudible") = Value
        End Set
    End Property

    Public Property DEVEnable() As Boolean
        Get
            Return mbDEVEnable
        End Get
        Set(ByVal Value As Boolean)
            mbDEVEnable = Value
            moLoopCfg.Item("DEVEnable") = Value
        End Set
    End Property

    Public Property DEVAudible() As Boolean
        Get
            Return mbDEVAudible
        End Get
        Set(ByVal Value As Boolean)
            mbDEVAudible = Value
            moLoopCfg.Item("DEVAudible") = Value
        End Set
    End Property

    ''' <summary>
    ''' The loop's index. ControlMode and OutputMult compare it with fixed loop numbers, and the
    ''' SetPrimary routines compare it with indexes into moController.Loops.
    ''' </summary>
    Public ReadOnly Property LpNumber() As Integer
        Get
            Return miLpNumber
        End Get
    End Property

    ''' <summary>
    ''' The persisted key is "LoopName".
    ''' </summary>
    Public Property LpName() As String
        Get
            Return msName
        End Get
        Set(ByVal Value As String)
            msName = Value
            moLoopCfg.Item("LoopName") = Value
        End Set
    End Property

    Public Property AliasName() As String
        Get
            Return msAliasName
        End Get
        Set(ByVal Value As String)
            msAliasName = Value
            moLoopCfg.Item("AliasName") = Value
        End Set
    End Property

    Public Property Units() As String
        Get
            Return msUnits
        End Get
        Set(ByVal Value As String)
            msUnits = Value
            moLoopCfg.Item("Units") = Value
        End Set
    End Property

    ''' <summary>
    ''' The new type is stored under the mutex and persisted as an integer. Limits and scales
    ''' already clamped under the old type are not checked again, and the Factory properties return
    ''' defaults for the new type at once, because they pass LoopType to GetDefault.
    ''' </summary>
    Public Property LoopType() As LpType
        Get
            Return meLpType
        End Get
        Set(ByVal Value As LpType)
            mMutex.WaitOne()
            meLpType = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("LoopType") = CInt(Value)
        End Set
    End Property

    ''' <summary>
    ''' Loops 13 and 18 report CM_MIX when they are not OFF and the next loop (14 or 19) is in
    ''' CM_MIX. For example, loop 13 in any non-OFF mode with loop 14 in CM_MIX reads as CM_MIX,
    ''' while loop 13 in OFF reads as OFF. The stored meContMode is not changed.
    ''' </summary>
    Public Property ControlMode() As ContMode
        Get
            If miLpNumber = 13 And meContMode <> ContMode.CM_OFF Then
                If moController.Loops(14).ControlMode = ContMode.CM_MIX Then
                    Return ContMode.CM_MIX
                Else
                    Return meContMode
                End If
            ElseIf miLpNumber = 18 And meContMode <> ContMode.CM_OFF Then
                If moController.Loops(19).ControlMode = ContMode.CM_MIX Then
                    Return ContMode.CM_MIX
                Else
                    Return meContMode
                End If
            Else
                Return meContMode
            End If
        End Get
        Set(ByVal Value As ContMode)
            ' Loop 0 refuses to leave OFF for any other mode while its output percent is non-zero.
            ' For example, with mode OFF and mfOutPcnt at 12, writing a non-OFF value leaves the
            ' mode OFF and the dictionary untouched; with mfOutPcnt at 0 the change is stored.
            ' Writes to OFF, writes between non-OFF modes, and all writes to other loops are
            ' stored directly.
            mMutex.WaitOne()
            If miLpNumber = 0 Then
                If Not (Value <> ContMode.CM_OFF And meContMode = ContMode.CM_OFF And Not (mfOutPcnt = 0)) Then
                    meContMode = Value
                    moLoopCfg.Item("ControlMode") = CInt(Value)
                End If
            Else
                meContMode = Value
                moLoopCfg.Item("ControlMode") = CInt(Value)
            End If
            mMutex.ReleaseMutex()
            ' Promotion tests the stored meContMode after the mutex is released. A refused loop-0
            ' change therefore promotes nothing, and switching to OFF leaves the Primary flags as
            ' they were. Every non-OFF write runs the promotion again, even one that repeats the
            ' current mode.
            If meContMode <> ContMode.CM_OFF And (meLpType = LpType.LT_DGPH Or meLpType = LpType.LT_PH Or meLpType = LpType.LT_SSPH) Then
                SetPrimarypH()
            End If
            If meContMode <> ContMode.CM_OFF And (meLpType = LpType.LT_DGDO Or meLpType = LpType.LT_DO Or meLpType = LpType.LT_SSDO) Then
                SetPrimaryDO()
            End If
            If meContMode <> ContMode.CM_OFF And (meLpType = LpType.LT_DGRX Or meLpType = LpType.LT_REDOX) Then
                SetPrimaryRX()
            End If
            If meContMode <> ContMode.CM_OFF And meLpType = LpType.LT_DGC2 Then
                SetPrimaryC2()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Walks loops 0 to 31 and clears Primary on every other pH-family loop (DGPH, PH, SSPH),
    ''' whatever that loop's mode. It then sets this loop's Primary, which also writes "Primary1".
    ''' moController.Loops must hold an entry for each index from 0 to 31.
    ''' </summary>
    Private Sub SetPrimarypH()
        Dim i As Integer
        For i = 0 To 31
            Dim eType As LpType = moController.Loops(i).LoopType
            If Not (i = miLpNumber) And (eType = LpType.LT_DGPH Or eType = LpType.LT_PH Or eType = LpType.LT_SSPH) Then
                moController.Loops(i).Primary = False
            End If
        Next
        Primary = True
    End Sub

    ''' <summary>
    ''' Same scheme as SetPrimarypH, for the DO family: DGDO, DO and SSDO.
    ''' </summary>
    Private Sub SetPrimaryDO()
        Dim i As Integer
        For i = 0 To 31
            Dim eType As LpType = moController.Loops(i).LoopType
            If Not (i = miLpNumber) And (eType = LpType.LT_DGDO Or eType = LpType.LT_DO Or eType = LpType.LT_SSDO) Then
                moController.Loops(i).Primary = False
            End If
        Next
        Primary = True
    End Sub

    ''' <summary>
    ''' Same scheme, for the redox family: DGRX and REDOX.
    ''' </summary>
    Private Sub SetPrimaryRX()
        Dim i As Integer
        For i = 0 To 31
            Dim eType As LpType = moController.Loops(i).LoopType
            If Not (i = miLpNumber) And (eType = LpType.LT_DGRX Or eType = LpType.LT_REDOX) Then
                moController.Loops(i).Primary = False
            End If
        Next
        Primary = True
    End Sub

    ''' <summary>
    ''' Same scheme, where only LT_DGC2 loops count as one family.
    ''' </summary>
    Private Sub SetPrimaryC2()
        Dim i As Integer
        For i = 0 To 31
            Dim eType As LpType = moController.Loops(i).LoopType
            If Not (i = miLpNumber) And eType = LpType.LT_DGC2 Then
                moController.Loops(i).Primary = False
            End If
        Next
        Primary = True
    End Sub

    ''' <summary>
    ''' Returns the filtered value, copied under the mutex so a reader does not see it while a
    ''' holder of the lock is changing it.
    ''' </summary>
    Public ReadOnly Property CurrValue() As Single
        Get
            mMutex.WaitOne()
            Dim fValue As Single = mfFilterValue
            mMutex.ReleaseMutex()
            Return fValue
        End Get
    End Property

    ''' <summary>
    ''' Read without the mutex, unlike CurrValue and SetPoint.
    ''' </summary>
    Public ReadOnly Property PVSlope() As Single
        Get
            Return mfPVSlope
        End Get
    End Property

    ''' <summary>
    ''' Writing this directly bypasses the alarm and remote flags. The next write to AlmShutDown or
    ''' RemoteShutdown sets it again from those flags.
    ''' </summary>
    Public Property SupvShutDown() As Boolean
        Get
            Return mbSupvShutDn
        End Get
        Set(ByVal Value As Boolean)
            mbSupvShutDn = Value
            moLoopCfg.Item("ShutDown") = Value
        End Set
    End Property

    ''' <summary>
    ''' For example: set AlmShutDown True and SupvShutDown becomes True. Then set RemoteShutdown
    ''' True. Clearing AlmShutDown now leaves SupvShutDown True, because RemoteShutdown is still
    ''' set, and clearing RemoteShutdown afterwards makes it False. mbAlmShutDn itself is not
    ''' persisted.
    ''' </summary>
    Public Property AlmShutDown() As Boolean
        Get
            Return mbAlmShutDn
        End Get
        Set(ByVal Value As Boolean)
            mbAlmShutDn = Value
            If Value Then
                SupvShutDown = True
            ElseIf Not RemoteShutdown Then
                SupvShutDown = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Works the same way as AlmShutDown, with the two flags swapped.
    ''' </summary>
    Public Property RemoteShutdown() As Boolean
        Get
            Return mbRemoteShutDn
        End Get
        Set(ByVal Value As Boolean)
            mbRemoteShutDn = Value
            If Value Then
                SupvShutDown = True
            ElseIf Not AlmShutDown Then
                SupvShutDown = False
            End If
        End Set
    End Property

    Public Property SetPoint() As Single
        Get
            mMutex.WaitOne()
            Dim fValue As Single = mfSetPt
            mMutex.ReleaseMutex()
            Return fValue
        End Get
        Set(ByVal Value As Single)
            ' With limits 2 to 10: writing 12 stores 10, writing 1 stores 2, writing 5 stores 5,
            ' and writing 0 stores 0 even though 0 is below the low limit. The dictionary receives
            ' the stored value after the mutex is released.
            mMutex.WaitOne()
            If Value = 0 Then
                mfSetPt = 0
            ElseIf Value > mfSPHiLim Then
                mfSetPt = mfSPHiLim
            ElseIf Value < mfSPLoLim Then
                mfSetPt = mfSPLoLim
            Else
                mfSetPt = Value
            End If
            mMutex.ReleaseMutex()
            moLoopCfg.Item("Setpoint") = mfSetPt
        End Set
    End Property

    Public ReadOnly Property OutPercent() As Single
        Get
            mMutex.WaitOne()
            Dim fValue As Single = mfOutPcnt
            mMutex.ReleaseMutex()
            Return fValue
        End Get
    End Property

    ''' <summary>
    ''' The value cannot exceed the factory "SH" default for the current type and loop number. For
    ''' example, with a default of 14, writing 20 stores and persists 14. A setpoint already stored
    ''' above the new limit is left as it was.
    ''' </summary>
    Public Property SPHighLimit() As Single
        Get
            Return mfSPHiLim
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            If Value > CSng(moController.GetDefault("SH", LoopType, miLpNumber)) Then
                Value = CSng(moController.GetDefault("SH", LoopType, miLpNumber))
            End If
            mfSPHiLim = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("SetpointHighLimit") = Value
        End Set
    End Property

    ''' <summary>
    ''' Converts whatever GetDefault returns to Single. If the default is not numeric, CSng throws.
    ''' </summary>
    Public ReadOnly Property FactorySPHighLim() As Single
        Get
            Return CSng(moController.GetDefault("SH", LoopType, miLpNumber))
        End Get
    End Property

    ''' <summary>
    ''' The mirror of SPHighLimit. Values below the factory "SL" default are raised to it, and the
    ''' raised value is persisted.
    ''' </summary>
    Public Property SPLowLimit() As Single
        Get
            Return mfSPLoLim
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            If Value < CSng(moController.GetDefault("SL", LoopType, miLpNumber)) Then
                Value = CSng(moController.GetDefault("SL", LoopType, miLpNumber))
            End If
            mfSPLoLim = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("SetpointLowLimit") = Value
        End Set
    End Property

    Public ReadOnly Property FactorySPLowLim() As Single
        Get
            Return CSng(moController.GetDefault("SL", LoopType, miLpNumber))
        End Get
    End Property

    ''' <summary>
    ''' The gains are stored as given, with no range check. The matching Factory properties supply
    ''' the defaults for a reset.
    ''' </summary>
    Public Property PGain() As Single
        Get
            Return mfPGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfPGain = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("PGain") = Value
        End Set
    End Property

    Public ReadOnly Property FactoryPGain() As Single
        Get
            Return CSng(moController.GetDefault("PG", LoopType, miLpNumber))
        End Get
    End Property

    Public Property IGain() As Single
        Get
            Return mfIGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfIGain = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("IGain") = Value
        End Set
    End Property

    Public ReadOnly Property FactoryIGain() As Single
        Get
            Return CSng(moController.GetDefault("IG", LoopType, miLpNumber))
        End Get
    End Property

    Public ReadOnly Property Integral() As Single
        Get
            mMutex.WaitOne()
            Dim fValue As Single = mfIntegral
            mMutex.ReleaseMutex()
            Return fValue
        End Get
    End Property

    Public Property DGain() As Single
        Get
            Return mfDGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfDGain = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("DGain") = Value
        End Set
    End Property

    Public ReadOnly Property FactoryDGain() As Single
        Get
            Return CSng(moController.GetDefault("DG", LoopType, miLpNumber))
        End Get
    End Property

    Public Property DeadBand() As Single
        Get
            Return mfDeadBand
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfDeadBand = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("DeadBand") = Value
        End Set
    End Property

    Public ReadOnly Property FactoryDeadBand() As Single
        Get
            Return CSng(moController.GetDefault("DB", LoopType, miLpNumber))
        End Get
    End Property

    ''' <summary>
    ''' The value is floored at 0.000001: writing 0 or -3 stores and persists 0.000001.
    ''' </summary>
    Public Property NormConst() As Single
        Get
            Return mfNormConst
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            If Value < 0.000001 Then
                mfNormConst = 0.000001F
            Else
                mfNormConst = Value
            End If
            mMutex.ReleaseMutex()
            moLoopCfg.Item("NormConst") = mfNormConst
        End Set
    End Property

    Public ReadOnly Property FactoryNormConst() As Single
        Get
            Return CSng(moController.GetDefault("NC", LoopType, miLpNumber))
        End Get
    End Property

    ''' <summary>
    ''' Stored as given. How the band is used is described on mfFilterBand.
    ''' </summary>
    Public Property FilterBand() As Single
        Get
            Return mfFilterBand
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfFilterBand = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("FilterBand") = Value
        End Set
    End Property

    Public Property FilterGain() As Single
        Get
            Return mfFilterGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfFilterGain = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("FilterGain") = Value
        End Set
    End Property

    ''' <summary>
    ''' The value is clamped to 0 to 100: 150 becomes 100 and -5 becomes 0. Unlike the other
    ''' setters, this one writes to the dictionary and calls the controller while it still holds the
    ''' mutex. Loop 17 forwards the value to SetCO2Mult and loop 22 to SetOvlCO2Max; other loops
    ''' forward nothing.
    ''' </summary>
    Public Property OutputMult() As Single
        Get
            Return mfOutputMult
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            If Value > 100 Then
                mfOutputMult = 100
            ElseIf Value < 0 Then
                mfOutputMult = 0
            Else
                mfOutputMult = Value
            End If
            moLoopCfg.Item("OutputMult") = mfOutputMult
            If miLpNumber = 17 Then
                moController.SetCO2Mult(mfOutputMult)
            ElseIf miLpNumber = 22 Then
                moController.SetOvlCO2Max(mfOutputMult)
            End If
            mMutex.ReleaseMutex()
        End Set
    End Property

    ''' <summary>
    ''' SSPH, TEMP, DO, DGDO, SSDO and VSPUMP loops store any value, including 0 or negative values.
    ''' Other types turn values at or below 0.001 into 1, so 0 becomes 1 and 0.5 stays 0.5.
    ''' </summary>
    Public Property OnModeScale() As Single
        Get
            Return mfOnMdScale
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            If meLpType = LpType.LT_SSPH Or meLpType = LpType.LT_TEMP Or meLpType = LpType.LT_DO Or meLpType = LpType.LT_DGDO Or meLpType = LpType.LT_SSDO Or meLpType = LpType.LT_VSPUMP Then
                mfOnMdScale = Value
            ElseIf Value <= 0.001 Then
                mfOnMdScale = 1
            Else
                mfOnMdScale = Value
            End If
            mMutex.ReleaseMutex()
            moLoopCfg.Item("OnModeScale") = mfOnMdScale
        End Set
    End Property

    ''' <summary>
    ''' Stored without validation; the allowed mode numbers are not checked here.
    ''' </summary>
    Public Property CalibrationMode() As Integer
        Get
            Return miCalibrationMode
        End Get
        Set(ByVal Value As Integer)
            mMutex.WaitOne()
            miCalibrationMode = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("CalibrationMode") = Value
        End Set
    End Property

    ''' <summary>
    ''' SSPH, SSDO, TEMP, DO and DGDO loops store any value. Other types clamp to 0 to 40, so 55
    ''' becomes 40 and -2 becomes 0.
    ''' </summary>
    Public Property AgitBoostStart() As Single
        Get
            Return mfAgitBoostStart
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            If meLpType = LpType.LT_SSPH Or meLpType = LpType.LT_SSDO Or meLpType = LpType.LT_TEMP Or meLpType = LpType.LT_DO Or meLpType = LpType.LT_DGDO Then
                mfAgitBoostStart = Value
            ElseIf Value > 40 Then
                mfAgitBoostStart = 40
            ElseIf Value < 0 Then
                mfAgitBoostStart = 0
            Else
                mfAgitBoostStart = Value
            End If
            mMutex.ReleaseMutex()
            moLoopCfg.Item("AgitBoostStart") = mfAgitBoostStart
        End Set
    End Property

    ''' <summary>
    ''' The exempt types differ from AgitBoostStart: VSPUMP is exempt here and TEMP is not. A TEMP
    ''' loop therefore clamps to 0 to 5, so writing 7 stores 5.
    ''' </summary>
    Public Property AgitBoostInc() As Single
        Get
            Return mfAgitBoostInc
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            If meLpType = LpType.LT_SSPH Or meLpType = LpType.LT_SSDO Or meLpType = LpType.LT_DO Or meLpType = LpType.LT_DGDO Or meLpType = LpType.LT_VSPUMP Then
                mfAgitBoostInc = Value
            ElseIf Value > 5 Then
                mfAgitBoostInc = 5
            ElseIf Value < 0 Then
                mfAgitBoostInc = 0
            Else
                mfAgitBoostInc = Value
            End If
            mMutex.ReleaseMutex()
            moLoopCfg.Item("AgitBoostInc") = mfAgitBoostInc
        End Set
    End Property

    Public Property mAmp0To20() As Boolean
        Get
            Return mbmAmp020
        End Get
        Set(ByVal Value As Boolean)
            mMutex.WaitOne()
            mbmAmp020 = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("mAmp0To20") = Value
        End Set
    End Property

    ''' <summary>
    ''' Gas loops pass the raw value to the controller's GasMixPeriod and gas overlay loops to
    ''' GasOvlyMixPeriod, without a cap. FS_PUMP and VSPUMP loops cap at 30000, so 45000 is stored
    ''' and persisted as 30000. Other types store the value as given.
    ''' </summary>
    Public Property PWMPeriod() As Integer
        Get
            Return miPWMPeriod
        End Get
        Set(ByVal Value As Integer)
            mMutex.WaitOne()
            miPWMPeriod = Value
            If meLpType = LpType.LT_GAS Then
                moController.GasMixPeriod = Value
            ElseIf meLpType = LpType.LT_GASOVLY Then
                moController.GasOvlyMixPeriod = Value
            ElseIf meLpType = LpType.LT_FS_PUMP Or meLpType = LpType.LT_VSPUMP Then
                If miPWMPeriod > 30000 Then
                    miPWMPeriod = 30000
                End If
            End If
            mMutex.ReleaseMutex()
            moLoopCfg.Item("PWMPeriod") = miPWMPeriod
        End Set
    End Property

    ''' <summary>
    ''' These getters return the I/O type, module and device numbers without locking or translation.
    ''' </summary>
    Public ReadOnly Property InputType() As InType
        Get
            Return meInType
        End Get
    End Property

    Public ReadOnly Property OutputTypeA() As OutType
        Get
            Return meOutTypeA
        End Get
    End Property

    Public ReadOnly Property OutputTypeB() As OutType
        Get
            Return meOutTypeB
        End Get
    End Property

    Public ReadOnly Property AuxOutType() As OutType
        Get
            Return meAuxOutType
        End Get
    End Property

    Public ReadOnly Property InputModule() As Integer
        Get
            Return miInpModule
        End Get
    End Property

    Public ReadOnly Property OutputModuleA() As Integer
        Get
            Return miOutAModule
        End Get
    End Property

    Public ReadOnly Property OutputModuleB() As Integer
        Get
            Return miOutBModule
        End Get
    End Property

    Public ReadOnly Property AuxOutputModule() As Integer
        Get
            Return miAuxModule
        End Get
    End Property

    Public ReadOnly Property InputDevice() As Integer
        Get
            Return miInpDev
        End Get
    End Property

    Public ReadOnly Property OutputADevice() As Integer
        Get
            Return miOutADev
        End Get
    End Property

    Public ReadOnly Property OutputBDevice() As Integer
        Get
            Return miOutBDev
        End Get
    End Property

    Public ReadOnly Property AuxOutputDevice() As Integer
        Get
            Return miAuxOutDev
        End Get
    End Property

    ''' <summary>
    ''' Persisted as an integer through CInt, like the other enum-typed settings.
    ''' </summary>
    Public Property OutputAction() As Action
        Get
            Return meOutAction
        End Get
        Set(ByVal Value As Action)
            mMutex.WaitOne()
            meOutAction = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("OutputAction") = CInt(Value)
        End Set
    End Property

    Public Property AuxOutAction() As Action
        Get
            Return meAuxAction
        End Get
        Set(ByVal Value As Action)
            mMutex.WaitOne()
            meAuxAction = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("AuxOutAction") = CInt(Value)
        End Set
    End Property

    ''' <summary>
    ''' Stored and persisted without any range check on the loop number it names.
    ''' </summary>
    Public Property CascadeFrom() As Integer
        Get
            Return miCascadeFrom
        End Get
        Set(ByVal Value As Integer)
            mMutex.WaitOne()
            miCascadeFrom = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("CascadeFrom") = Value
        End Set
    End Property

    Public Property CascadeOffset() As Single
        Get
            Return mfCascOffset
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascOffset = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("CascadeOffset") = Value
        End Set
    End Property

    Public Property CascadeGain() As Single
        Get
            Return mfCascGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascGain = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("CascadeGain") = Value
        End Set
    End Property

    Public Property CascadeLoLim() As Single
        Get
            Return mfCascLoLim
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascLoLim = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("CascadeLowLimit") = Value
        End Set
    End Property

    Public Property CascadeHiLim() As Single
        Get
            Return mfCascHiLim
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascHiLim = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("CascadeHighLimit") = Value
        End Set
    End Property

    Public Property CascadeLinearity() As Single
        Get
            Return mfCascLinearity
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCascLinearity = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("CascadeLinearity") = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored under the mutex as an integer offset, with no range check.
    ''' </summary>
    Public Property InputOffset() As Integer
        Get
            Return miInputOffset
        End Get
        Set(ByVal Value As Integer)
            mMutex.WaitOne()
            miInputOffset = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("InputOffset") = Value
        End Set
    End Property

    ''' <summary>
    ''' Persisted, but written without the mutex.
    ''' </summary>
    Public Property DecimalPlaces() As Integer
        Get
            Return miDecPlaces
        End Get
        Set(ByVal Value As Integer)
            miDecPlaces = Value
            moLoopCfg.Item("DecimalPlaces") = Value
        End Set
    End Property

    ''' <summary>
    ''' Not written to moLoopCfg, so a change lasts only as long as this object.
    ''' </summary>
    Public Property DisplayNumber() As Integer
        Get
            Return miDispNum
        End Get
        Set(ByVal Value As Integer)
            miDispNum = Value
        End Set
    End Property

    ''' <summary>
    ''' Like DisplayNumber, held only in the field and not persisted.
    ''' </summary>
    Public Property TrendColor() As Integer
        Get
            Return miTrendColor
        End Get
        Set(ByVal Value As Integer)
            miTrendColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Persisted as an integer. The getter casts the stored integer back to PumpAsgn without a
    ''' range check.
    ''' </summary>
    Public Property PumpAssign() As PumpAsgn
        Get
            Return CType(miPumpAss, PumpAsgn)
        End Get
        Set(ByVal Value As PumpAsgn)
            miPumpAss = CInt(Value)
            moLoopCfg.Item("PumpAsgn") = CInt(Value)
        End Set
    End Property

    ''' <summary>
    ''' Persisted as given, without the mutex or validation.
    ''' </summary>
    Public Property PumpMode() As Integer
        Get
            Return mPumpMode
        End Get
        Set(ByVal Value As Integer)
            mPumpMode = Value
            moLoopCfg.Item("PumpMode") = Value
        End Set
    End Property

    ''' <summary>
    ''' The field mfCalZero is persisted under the key "ZeroStandard".
    ''' </summary>
    Public Property ZeroStandard() As Single
        Get
            Return mfCalZero
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCalZero = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("ZeroStandard") = Value
        End Set
    End Property

    ''' <summary>
    ''' The field mfCalGain is persisted under the key "CalSpanGain".
    ''' </summary>
    Public Property CalSpanGain() As Single
        Get
            Return mfCalGain
        End Get
        Set(ByVal Value As Single)
            mMutex.WaitOne()
            mfCalGain = Value
            mMutex.ReleaseMutex()
            moLoopCfg.Item("CalSpanGain") = Value
        End Set
    End Property

    ''' <summary>
    ''' The display limits are held only in memory and never written to moLoopCfg.
    ''' </summary>
    Public Property DisplayHighLimit() As Double
        Get
            Return mdDispHiLim
        End Get
        Set(ByVal Value As Double)
            mdDispHiLim = Value
        End Set
    End Property

    Public Property DisplayLowLimit() As Double
        Get
            Return mdDispLoLim
        End Get
        Set(ByVal Value As Double)
            mdDispLoLim = Value
        End Set
    End Property

    ''' <summary>
    ''' The trend limits are also held only in memory, and the setters do not check that the low
    ''' limit is below the high limit.
    ''' </summary>
    Public Property TrendHighLimit() As Double
        Get
            Return mdTrendHiLim
        End Get
        Set(ByVal Value As Double)
            mdTrendHiLim = Value
        End Set
    End Property

    Public Property TrendLowLimit() As Double
        Get
            Return mdTrendLoLim
        End Get
        Set(ByVal Value As Double)
            mdTrendLoLim = Value
        End Set
    End Property

End Class
