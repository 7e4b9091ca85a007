Imports System.Threading
Imports System.Net
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Management
Imports Microsoft.Web.Administration

''' <summary>
''' Controller for one unit. It owns 15 hardware modules (0 to 14). For controller numbers 0 to 3 it
''' also owns 32 loops, the control timer, the control mutex, a Modbus TCP server and the alarm log.
''' Other controller numbers get only the modules and the dictionaries.
''' </summary>
Public Class clsB310Controller
    Implements IDisposable
    Public Event ControlConfigChanged()
    Public Sub SignalControlCfgChanged()
        RaiseEvent ControlConfigChanged()
    End Sub
    ' PROPERTY: IPAddressError - R/W Boolean indicating an error
    Public Property IPAddressError As Boolean
        Get
            Return mbIPAddrError
        End Get
        Set(value As Boolean)
            mbIPAddrError = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores the string first and then writes SetIPAddr.bat. The stored value is kept
    ''' even when ChangeServerIPAddress rejects a character and writes no file.
    ''' </summary>
    Public Property IPString As String
        Get
            Return msIPString
        End Get
        Set(value As String)
            msIPString = value
            ChangeServerIPAddress(value)
        End Set
    End Property
    ' PROPERTY: O2Linearity - R/W Float indicating O2 linearity
    Public Property O2Linearity As Single
        Get
            Return mfO2Linearity
        End Get
        Set(value As Single)
            mfO2Linearity = value
        End Set
    End Property
    Public Property HeaterHighLimit As Single
        Get
            Return mfHeaterHighLimit
        End Get
        Set(value As Single)
            mfHeaterHighLimit = value
        End Set
    End Property
    Public Property HeaterLowLimit As Single
        Get
            Return mfHeaterLowLimit
        End Get
        Set(value As Single)
            mfHeaterLowLimit = value
        End Set
    End Property
    Public Property HeaterLowReset As Single
        Get
            Return mfHeaterLowReset
        End Get
        Set(value As Single)
            mfHeaterLowReset = value
        End Set
    End Property
    ' PROPERTY: PowerUpDate - R/W Date holding last power up timestamp
    Public Property PowerUpDate As Date
        Get
            Return mdPowerUpDate
        End Get
        Set(value As Date)
            mdPowerUpDate = value
        End Set
    End Property
    ' PROPERTY: ModThreadCount - R/W integer training the number of responses
    '               processed by the modbus read thread
    Public Property ModThreadCount As Integer
        Get
            Return mModThreadCount
        End Get
        Set(value As Integer)
            mModThreadCount = value
        End Set
    End Property
    ' PROPERTY: OITLocked - R/W Boolean, True indicates OIT is locked.  False, unlocked
    Public Property OITLocked As Boolean
        Get
            Return mbOITLocked
        End Get
        Set(value As Boolean)
            mbOITLocked = value
        End Set
    End Property
    ' PROPERTY: UnitNumber - R/W Integer, user-defined unit number
    Public Property UnitNumber As Integer
        Get
            Return miUnitNumber
        End Get
        Set(value As Integer)
            miUnitNumber = value
        End Set
    End Property
    ' Property: HardwareChanged - R/W Boolean that indicates if hardware changed 
    Public Property HardwareChanged As Boolean
        Get
            Return mbHdwChanged
        End Get
        Set(value As Boolean)
            mbHdwChanged = value
        End Set
    End Property
    ' PROPERTY: OverlayTMFC - ReadOnly Boolean
    Public ReadOnly Property OverlayTMFC As Boolean
        Get
            ' Reading this property has a side effect. When loop 18's Active state differs from
            ' the last read, HardwareChanged is set and the new state is remembered.
            Dim bOvly As Boolean = Loops(18).Active
            If mbOvlTMFC <> bOvly Then
                mbHdwChanged = True
                mbOvlTMFC = bOvly
            End If
            Return bOvly
        End Get
    End Property
    ' PROPERTY: OverlayMix - R/W Boolean indicating if Conc loop is used for overlay
    Public Property OverlayMix As Boolean
        Get
            Return mbOvlyMix
        End Get
        Set(value As Boolean)
            mbOvlyMix = value
        End Set
    End Property
    ' PROPERTY: VesselSize - R/W Float indicating size of bioreactor
    Public Property VesselSize As Single
        Get
            Return mfVesselSize
        End Get
        Set(value As Single)
            mfVesselSize = value
        End Set
    End Property
    ' PROPERTY: VesselType - R/W String, autoclavable or single use
    Public Property VesselType As String
        Get
            Return msVesselType
        End Get
        Set(value As String)
            msVesselType = value
        End Set
    End Property
    ' PROPERTY: DriveType - R/W String, magnetic or direct drive ( used for agitation)
    Public Property DriveType As String
        Get
            Return msDriveType
        End Get
        Set(value As String)
            msDriveType = value
        End Set
    End Property
    Public Property DriveMotor As String
        Get
            Return msDriveMotor
        End Get
        Set(value As String)
            msDriveMotor = value
        End Set
    End Property
    ' PROPERTY: TempControl - R/W String, jacketed or self-contained (used for temp  control)
    Public Property TempControl As String
        Get
            Return msTempCtrl
        End Get
        Set(value As String)
            msTempCtrl = value
        End Set
    End Property
    ' PROPERTY: RedoxMode - R/W Boolean, Redox loop if True, DO2 if false
    Public Property RedoxMode As Boolean
        Get
            Return mbRedoxMode
        End Get
        Set(value As Boolean)
            mbRedoxMode = value
        End Set
    End Property
    ' PROPERTY: SpargeConfig - R/W String
    Public Property SpargeConfig As String
        Get
            Return msSpargeConfig
        End Get
        Set(value As String)
            msSpargeConfig = value
        End Set
    End Property
    ' PROPERTY: NumTMFCs - Integer indicating number of TMFCs in 
    ' gas overlay and/or mix
    Public ReadOnly Property NumTMFCs As Integer
        Get
            Dim iNumTMFCs As Integer = 0
            ' Only three patterns of TMFC modules 10 to 13 are counted: all four active gives 4,
            ' modules 10 to 12 active gives 3, and module 10 alone gives 1. Any other mix, such as
            ' 10 and 11 only, gives 0.
            If objHdwModule(10).Active And objHdwModule(11).Active And objHdwModule(12).Active And objHdwModule(13).Active Then
                iNumTMFCs = 4
            ElseIf objHdwModule(10).Active And objHdwModule(11).Active And objHdwModule(12).Active Then
                iNumTMFCs = 3
            ElseIf objHdwModule(10).Active And Not objHdwModule(11).Active And Not objHdwModule(12).Active And Not objHdwModule(13).Active Then
                iNumTMFCs = 1
            Else
                iNumTMFCs = 0
            End If
            ' Reading this property also writes the config. A changed count is stored as
            ' "NumTMFCs" in moCtrlCfg and sets HardwareChanged.
            If iNumTMFCs <> miNumTMFCs Then
                moCtrlCfg("NumTMFCs") = CStr(iNumTMFCs)
                miNumTMFCs = iNumTMFCs
                mbHdwChanged = True
            End If
            Return iNumTMFCs
        End Get
    End Property
    ' PROPERTY: UserSerialPorts - Read only integer indicating number of
    ' user enabled serial ports
    Public ReadOnly Property UserSerialPorts As Integer
        Get
            ' The ports are rescanned on every read, so the count follows ports added or removed
            ' since the last call.
            Return ScanSerialPorts()
        End Get
    End Property
    ' FUNCTION: ScanSerialPorts - Integer. Scans for serial ports under
    ' MyComputer. Returns number of serial ports (excluding on-board)
    Private Function ScanSerialPorts() As Integer
        ' Get the names of the user serial ports in this system (excluding onboard ports
        Dim iNumUser As Integer = 0
        Try
            For Each sPort As String In My.Computer.Ports.SerialPortNames
                Try
                    ' The first three characters of the name are dropped. For example "COM27"
                    ' gives "27", which is counted, and "COM3" gives "3", which is not. Names
                    ' shorter than three characters make Right throw, and the inner Catch skips
                    ' them.
                    Dim sPortNum As String = Right(sPort, Len(sPort) - 3)
                    If IsNumeric(sPortNum) Then
                        ' Only COM24 to COM31 count, so the result ranges from 0 to 8.
                        If CInt(sPortNum) >= 24 And CInt(sPortNum) <= 31 Then
                            iNumUser += 1
                        End If
                    End If
                Catch ex As Exception
                    ' This port isn't in the user numbering range
                End Try
            Next
        Catch ex As Exception
            ' Do Nothing - We are bust
        End Try
        Return iNumUser
    End Function
    ' PROPERTY: TMFCRange - R/W Float holding AFS TMFC range
    Public Property TMFCRange As Single
        Get
            Return mfTMFCRange
        End Get
        Set(value As Single)
            mfTMFCRange = value
        End Set
    End Property
    Public Property OvlyRange As Single
        Get
            Return mfOvlyRange
        End Get
        Set(value As Single)
            mfOvlyRange = value
        End Set
    End Property
    ' PROPERTY: TMFC1SerNum - String (R/W) holding serial number of Loop TMFC
    Public Property TMFC1SerNum As String
        Get
            Return msTMFC1SerNum
        End Get
        Set(value As String)
            msTMFC1SerNum = value
        End Set
    End Property
    Public Property TMFC2SerNum As String
        Get
            Return msTMFC2SerNum
        End Get
        Set(value As String)
            msTMFC2SerNum = value
        End Set
    End Property
    Public Property TMFC3SerNum As String
        Get
            Return msTMFC3SerNum
        End Get
        Set(value As String)
            msTMFC3SerNum = value
        End Set
    End Property
    Public Property TMFC4SerNum As String
        Get
            Return msTMFC4SerNum
        End Get
        Set(value As String)
            msTMFC4SerNum = value
        End Set
    End Property
    Public Property TMFCOSerNum As String
        Get
            Return msTMFCOSerNum
        End Get
        Set(value As String)
            msTMFCOSerNum = value
        End Set
    End Property
    ' PROPERTY: NumModules - ReadOnly Integer holding the number of allowed control modules
    Public ReadOnly Property NumModules As Integer
        Get
            Return miNumModules
        End Get
    End Property
    ' PROPERTY: HdwModules - ReadOnly array of hdw modules indexed 0 to NumModules-1
    ' Access CtrlModule property IsActive to determine if module is active or inactive
    ' Either way, hdw module is accessible as a read only object
    Default Public ReadOnly Property HdwModules(index As Integer) As clsB310HdwModule
        Get
            ' Valid indexes are 0 to 14. Any other index returns Nothing instead of throwing, so
            ' callers must check for Nothing.
            If index < 0 Or index > UBound(objHdwModule) Then
                Return Nothing
            Else
                Return objHdwModule(index)
            End If
        End Get
    End Property
    ' PROPERTY: Level1 - ReadOnly Boolean, True indicates bioreactor is full
    '   True indicates dry condition, False indicates wet
    Public ReadOnly Property Level1 As Boolean
        Get
            ' Returns False when module 2 is missing or inactive. In "AlarmDry" mode, ControlTimer
            ' reads that False as a dry probe and raises the alarm.
            If objHdwModule(2) IsNot Nothing Then
                If objHdwModule(2).Active = True Then
                    Return objHdwModule(2).DigitalIn(0)
                End If
            End If
            Return False
        End Get
    End Property
    ' PROPERTY: Level2 - ReadOnly Boolean, True indicates low water level
    '   True indicates dry condition, False indicates wet
    Public ReadOnly Property Level2 As Boolean
        Get
            If objHdwModule(2) IsNot Nothing Then
                If objHdwModule(2).Active = True Then
                    Return objHdwModule(2).DigitalIn(1)
                End If
            End If
            Return False
        End Get
    End Property
    ' PROPERTY: Level3 - ReadOnly Boolean, True indicates low water level
    '   True indicates dry condition, False indicates wet
    Public ReadOnly Property Level3 As Boolean
        Get
            If objHdwModule(2) IsNot Nothing Then
                If objHdwModule(2).Active = True Then
                    Return objHdwModule(2).DigitalIn(2)
                End If
            End If
            Return False
        End Get
    End Property
    ' PROPERTY: Level1AlarmMode - R/W String, specifies level 1 probe
    '   alarm (Off | AlarmDry |AlaramWet)
    Public Property Level1AlarmMode As String
        Get
            Return msLvl1AlmMode
        End Get
        Set(value As String)
            msLvl1AlmMode = value
        End Set
    End Property
    ' PROPERTY: Level2AlarmMode - R/W String, specifies level 2 probe
    '   alarm (Off | AlarmDry |AlaramWet)
    Public Property Level2AlarmMode As String
        Get
            Return msLvl2AlmMode
        End Get
        Set(value As String)
            msLvl2AlmMode = value
        End Set
    End Property
    ' PROPERTY: Level3AlarmMode - R/W String, specifies level 3 probe
    '   alarm (Off | AlarmDry |AlaramWet)
    Public Property Level3AlarmMode As String
        Get
            Return msLvl3AlmMode
        End Get
        Set(value As String)
            msLvl3AlmMode = value
        End Set
    End Property
    ' PROPERTY: LevelShutDnMask - long (R/W) holding mask bit selections that
    ' determine which loops are deactivated for a level 1 probe shutdown (bit 0=lp0)
    Public Property Level1ShutDnMask As Long
        Get
            Return miLvl1ShutDnMask
        End Get
        Set(value As Long)
            miLvl1ShutDnMask = value
        End Set
    End Property
    ' PROPERTY: LevelShutDnMask2 - long (R/W) holding mask bit selections that
    ' determine which loops are deactivated for a level 2 probe shutdown (bit 0=lp0)
    Public Property Level2ShutDnMask As Long
        Get
            Return miLvl2ShutDnMask
        End Get
        Set(value As Long)
            miLvl2ShutDnMask = value
        End Set
    End Property
    ' PROPERTY: LevelShutDnMask2 - long (R/W) holding mask bit selections that
    ' determine which loops are deactivated for a level 3 probe shutdown (bit 0=lp0)
    Public Property Level3ShutDnMask As Long
        Get
            Return miLvl3ShutDnMask
        End Get
        Set(value As Long)
            miLvl3ShutDnMask = value
        End Set
    End Property
    ' PROPERTY: LevelSensitivity - short (R/W) holding millimeters between guard and tip for input change
    Public Property Level1Sensitivity As Single
        Get
            ' Without module 2 the getter returns 0 and the setter drops the value.
            If objHdwModule(2) IsNot Nothing Then
                Return objHdwModule(2).ProbeSensitivity(0)
            Else
                Return 0
            End If
        End Get
        Set(value As Single)
            If objHdwModule(2) IsNot Nothing Then objHdwModule(2).ProbeSensitivity(0) = value
        End Set
    End Property
    ' PROPERTY: LevelSensitivity - short (R/W) holding millimeters between guard and tip for input change
    Public Property Level2Sensitivity As Single
        Get
            If objHdwModule(2) IsNot Nothing Then
                Return objHdwModule(2).ProbeSensitivity(1)
            Else
                Return 0
            End If
        End Get
        Set(value As Single)
            If objHdwModule(2) IsNot Nothing Then objHdwModule(2).ProbeSensitivity(1) = value
        End Set
    End Property
    ' PROPERTY: LevelSensitivity - short (R/W) holding millimeters between guard and tip for input change
    Public Property Level3Sensitivity As Single
        Get
            If objHdwModule(2) IsNot Nothing Then
                Return objHdwModule(2).ProbeSensitivity(2)
            Else
                Return 0
            End If
        End Get
        Set(value As Single)
            If objHdwModule(2) IsNot Nothing Then objHdwModule(2).ProbeSensitivity(2) = value
        End Set
    End Property
    ' PROPERTY: Level1AckAlarm - R/W Boolean, writing true to this property acknowledges alarm
    '   reading the property returns false if acknowledged, true if still in alarm
    Public Property Level1AckAlarm As Boolean
        Get
            ' ControlTimer sets the count to 300 on a new alarm and adds 1 per pass up to 300. At
            ' 300 this getter returns False, and ControlTimer treats False as not acknowledged and
            ' sounds the buzzer.
            If miLvl1RepostCount >= 300 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If value Then
                ' Acknowledging sets the count back to 0. The buzzer then stays quiet for 300
                ' control passes (300 s at the default 1000 ms interval) and sounds again if the
                ' condition is still present.
                miLvl1RepostCount = 0
                RecordAlarmAck(32)
            End If
        End Set
    End Property
    ' PROPERTY: Level2AckAlarm - R/W Boolean, writing true to this property acknowledges alarm
    '   reading the property returns false if acknowledged, true if still in alarm
    Public Property Level2AckAlarm As Boolean
        Get
            If miLvl2RepostCount >= 300 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If value Then
                miLvl2RepostCount = 0
                RecordAlarmAck(33)
            End If
        End Set
    End Property
    ' PROPERTY: Level3AckAlarm - R/W Boolean, writing true to this property acknowledges alarm
    '   reading the property returns false if acknowledged, true if still in alarm
    Public Property Level3AckAlarm As Boolean
        Get
            If miLvl3RepostCount >= 300 Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If value Then
                miLvl3RepostCount = 0
                RecordAlarmAck(34)
            End If
        End Set
    End Property
    ' PROPERTY: Level1Audible - R/W Boolean, True indicates audible alarm enabled
    Public Property Level1Audible As Boolean
        Get
            Return mbLvl1Aud
        End Get
        Set(value As Boolean)
            mbLvl1Aud = value
        End Set
    End Property
    ' PROPERTY: Level2Audible - R/W Boolean, True indicates audible alarm enabled
    Public Property Level2Audible As Boolean
        Get
            Return mbLvl2Aud
        End Get
        Set(value As Boolean)
            mbLvl2Aud = value
        End Set
    End Property
    ' PROPERTY: Level3Audible - R/W Boolean, True indicates audible alarm enabled
    Public Property Level3Audible As Boolean
        Get
            Return mbLvl3Aud
        End Get
        Set(value As Boolean)
            mbLvl3Aud = value
        End Set
    End Property
    ' PROPERTY: Level1Notify - R/W Boolean, True indicates notifications enabled
    Public Property Level1Notify As Boolean
        Get
            Return mbLvl1Notify
        End Get
        Set(value As Boolean)
            mbLvl1Notify = value
        End Set
    End Property
    ' PROPERTY: Level2Notify - R/W Boolean, True indicates notifications enabled
    Public Property Level2Notify As Boolean
        Get
            Return mbLvl2Notify
        End Get
        Set(value As Boolean)
            mbLvl2Notify = value
        End Set
    End Property
    ' PROPERTY: Level3Notify - R/W Boolean, True indicates notifications enabled
    Public Property Level3Notify As Boolean
        Get
            Return mbLvl3Notify
        End Get
        Set(value As Boolean)
            mbLvl3Notify = value
        End Set
    End Property
    ' PROPERTY: ScaleOpt - R/W Boolean, True if RCU controller has scale option
    Public Property ScaleOpt As Boolean
        Get
            Return mbScaleOpt
        End Get
        Set(value As Boolean)
            mbScaleOpt = value
        End Set
    End Property
    ' PROPERTY: MaintenanceMode - R/W Boolean, True if in Maintenance Mode 
    Public Property MaintenanceMode As Boolean
        Get
            Return mbMaintMode
        End Get
        Set(value As Boolean)
            mbMaintMode = value
        End Set
    End Property
    Public Property OverlayServiceOverride As Boolean
        Get
            Return mbOvlSvcOverride
        End Get
        Set(value As Boolean)
            mbOvlSvcOverride = value
        End Set
    End Property
    ' PROPERTY: ExhaustHtrOn - R/W Boolean indicating status of exhaust heater or gas overlay remote command
    Public Property ExHtrOn As Boolean
        Get
            Return mbExHtrOn
        End Get
        Set(value As Boolean)
            mbExHtrOn = value
            ' The write to module 4 happens at once. Channel 4 gets period 1000 with duty 1000
            ' (full on) or 0 (off). ControlTimer reassigns this property on every unpaused pass,
            ' so a value set elsewhere lasts only until the next pass.
            If objHdwModule(4) IsNot Nothing Then
                If mbExHtrOn Then
                    objHdwModule(4).SetSPWM(4, 1000, 1000)
                Else
                    objHdwModule(4).SetSPWM(4, 1000, 0)
                End If
            End If
        End Set
    End Property
    ' PROPERTY: ControllerNumber - read only integer holding controller number (0 to 3)
    Public ReadOnly Property ControllerNumber As Integer
        Get
            Return miControlNumber
        End Get
    End Property
    ' PROPERTY: Active - ReadOnly Boolean, RCU 300 is always active - always returns true
    Public ReadOnly Property Active As Boolean
        Get
            Return True
        End Get
    End Property
    ' PROPERTY: NumLoops - ReadOnly Integer, return number of allowed control loops
    Public ReadOnly Property NumLoops As Integer
        Get
            Return miNumLoops
        End Get
    End Property
    ' PROPERTY: Loops - ReadOnly array of loops  indexed 0 to NumLoops-1
    ' Access loop property Active to determine if loop is active or inactive
    ' Either way, loop is accessible as a read only object
    Public ReadOnly Property Loops(ByVal Index As Integer) As clsB310Loop
        Get
            ' Valid indexes are 0 to 31. Any other index returns Nothing.
            If Index < 0 Or Index > UBound(objLoop) Then
                Return Nothing
            Else
                Return objLoop(Index)
            End If
        End Get
    End Property
    ' Read only reference to the autocalibration control structure
    Friend ReadOnly Property AutoCalCtrl As clsAutoCalCtrl
        Get
            Return moAutoCalCtrl
        End Get
    End Property
    ' Read only property to propagate last calibration phase time to the loops
    Public ReadOnly Property AutoCalPhaseTime As Long
        Get
            Return moAutoCalCtrl.GetCalPhaseTime
        End Get
    End Property
    ' PROPERTY: pHOut - Read only float holding the output value for the pH 
    '   control loop.  Access property to get float.
    Public ReadOnly Property pHOut As Single
        Get
            Return mfPHOut
        End Get
    End Property
    ' PROPERTY: DOOut - Read only float holding the output value for the DO 
    '   control loop.  Access property to get float.
    Public ReadOnly Property DOOut As Single
        Get
            Return mfDOOut
        End Get
    End Property
    ' PROPERTY: RDOut - Read only float holding the output value for the Redox
    '   control loop.  Access property to get float.
    Public ReadOnly Property RDOut As Single
        Get
            Return mfRDOut
        End Get
    End Property
    ' PROPERTY: C2Out - Read only float holding the output value for the CO2 
    '   control loop. Access property to get float.
    Public ReadOnly Property C2Out As Single
        Get
            Return mfC2Out
        End Get
    End Property
    ' PROPERTY: O2ENOut - Read only float holding the output value for the O2
    '   enrichment control loop. Access property to get float.
    Public ReadOnly Property O2ENOut As Single
        Get
            Return mfO2ENOut
        End Get
    End Property
    ' PROPERTY: CO2Mult - Read only float holding the multiplier for CO2 
    '   composition.  Access property to get float.
    Public ReadOnly Property CO2Mult As Single
        Get
            Return mfCO2Mult
        End Get
    End Property
    ' PROPERTY: OvlCO2Max - Read only float holding the maximum flow rate for CO2 in
    ' an LPM.  This is an indirect control method for variable overlay flow
    Public ReadOnly Property OvlCO2Max As Single
        Get
            Return mfOvlCO2Max
        End Get
    End Property
    ' PROPERTY: AirOut - Read only float holding the output value for the Air 
    '   flow during a normal mix cycle.  Access property to get float.
    Public ReadOnly Property AirOut As Single
        Get
            Return mfAirOut
        End Get
    End Property
    ' PROPERTY: O2Out - Read only float holding the output value for the O2 
    '   flow during a normal mix cycle.  Access property to get float.
    Public ReadOnly Property O2Out As Single
        Get
            Return mfO2Out
        End Get
    End Property
    ' PROPERTY: N2Out - Read only float holding the output value for the N2 
    '   flow during a normal mix cycle.  Access property to get float.
    Public ReadOnly Property N2Out As Single
        Get
            Return mfN2Out
        End Get
    End Property
    ' PROPERTY: CO2Out - Read only float holding the output value for the CO2 
    '   flow during a normal mix cycle.  Access property to get float.
    Public ReadOnly Property CO2Out As Single
        Get
            Return mfCO2Out
        End Get
    End Property
    ' PROPERTY: OvlyAirOut - Read only float holding the output value for the Air 
    '   flow during an overlay mix cycle.  Access property to get float.
    Public ReadOnly Property OvlyAirOut As Single
        Get
            Return mfOvlyAirOut
        End Get
    End Property
    ' PROPERTY: OvlyO2Out - Read only float holding the output value for the O2 
    '   flow during an overlay mix cycle.  Access property to get float.
    Public ReadOnly Property OvlyO2Out As Single
        Get
            Return mfOvlyO2Out
        End Get
    End Property
    ' PROPERTY: OvlyN2Out - Read only float holding the output value for the N2 
    '   flow during an overlay mix cycle.  Access property to get float.
    Public ReadOnly Property OvlyN2Out As Single
        Get
            Return mfOvlyN2Out
        End Get
    End Property
    ' PROPERTY: OvlyCO2Out - Read only float holding the output value for the CO2 
    '   flow during an overlay mix cycle.  Access property to get float.
    Public ReadOnly Property OvlyCO2Out As Single
        Get
            Return mfOvlyCO2Out
        End Get
    End Property
    ' PROPERTY: GasMixPeriod - Integer (R/W) holding Gas Mix period in ms
    Public Property GasMixPeriod As Integer
        Get
            Return miGasMixPer
        End Get
        Set(value As Integer)
            miGasMixPer = value
        End Set
    End Property
    ' PROPERTY: GasOvlyMixPeriod - Integer (R/W) holding Gas Overlay Mix period in ms
    Public Property GasOvlyMixPeriod As Integer
        Get
            Return miGasOvlyMixPer
        End Get
        Set(value As Integer)
            miGasOvlyMixPer = value
        End Set
    End Property
    ' PROPERTY: MixMinFlow - Float (R/W), holds minimum flow allowed for mixing
    '   algorithm.  a duty cycle less than that which produces MinFlow flow is
    '   disabled
    Public Property MixMinFlow As Single
        Get
            Return mfMixMinFlow
        End Get
        Set(value As Single)
            mfMixMinFlow = value
        End Set
    End Property
    ' PROPERTY: MixTotalFlow - Float (R/W), holds maximum flow allowed for mixing
    Public Property MixTotalFlow As Single
        Get
            Return mfMixTotalFlow
        End Get
        Set(value As Single)
            mfMixTotalFlow = value
        End Set
    End Property
    ' PROPERTY: MinOvlyFlow - Float (R/W), holds minimum flow allowed for gas overlay
    Public Property MinOvlyFlow As Single
        Get
            Return mfMinOvlyFlow
        End Get
        Set(value As Single)
            mfMinOvlyFlow = value
        End Set
    End Property
    ' PROPERTY: MaxOvlyFlow - Float (R/W), holds maximum flow allowed for gas overlay
    Public Property MaxOvlyFlow As Single
        Get
            Return mfMaxOvlyFlow
        End Get
        Set(value As Single)
            mfMaxOvlyFlow = value
        End Set
    End Property
    ' PROPERTY: ControllerMode - String (R/W), holds operating mode for all
    ' cascaded loops 
    Public Property ControllerMode As String
        Get
            Return msControllerMode
        End Get
        Set(value As String)
            msControllerMode = value
        End Set
    End Property
    ' PROPERTY: GasMixMode - integer (R/W), holds gas mixing mode (1|4|5GasMix|N2Enrich)
    Public Property GasMixMode As Integer
        Get
            Return CInt(miGasMixMode)
        End Get
        Set(value As Integer)
            ' The integer is cast to GasMixMd without a range check, so values outside 0 to 5 are
            ' stored as they are.
            miGasMixMode = CType(value, GasMixMd)
        End Set
    End Property
    ' PROPERTY: GasOvlyMixMode - integer (R/W), holds gas  overlay mode (1|4|5GasMix|N2Enrich)
    Public Property OvlyMixMode As Integer
        Get
            Return CInt(miOvlyMixMode)
        End Get
        Set(value As Integer)
            miOvlyMixMode = CType(value, GasMixMd)
        End Set
    End Property
    ' PROPERTY: GasMixCycleTime - Integer (R/W), holds gas mix cycle time in s
    Public Property GasMixCycleTime As Integer
        Get
            Return miGasMixCycleTime
        End Get
        Set(value As Integer)
            miGasMixCycleTime = value
            ' Changing the cycle time restarts the cycle timer at the off time.
            ' ChangeCtrlConfigItem GMCYC does not do this.
            miGasMixTimer = miGasMixOffTime
        End Set
    End Property
    ' PROPERTY: GasMixOffTime - Integer (R/W), holds gas mix off time per cycle
    '   in seconds
    Public Property GasMixOffTime As Integer
        Get
            Return miGasMixOffTime
        End Get
        Set(value As Integer)
            miGasMixOffTime = value
            ' Changing the off time also restarts the cycle timer at the new off time.
            miGasMixTimer = miGasMixOffTime
        End Set
    End Property
    ' PROPERTY: TrendTimePeriod - Integer (R/W), holds trend screen refresh 
    '   rate in s
    Public Property TrendTimePeriod As Integer
        Get
            Return miTrendPer
        End Get
        Set(value As Integer)
            miTrendPer = value
        End Set
    End Property
    ' PROPERTY: PauseControlThread - Boolean (R/W), true will halt the control algorithms
    Public Property PauseControlThread As Boolean
        Get
            Return mbPauseControlThread
        End Get
        Set(value As Boolean)
            mbPauseControlThread = value
        End Set
    End Property
    ' PROPERTY: OperatingMode = Integer (R/W), holds operating mode for the bioreactor
    Public Property OperatingMode As Integer
        Get
            Return miOperMode
        End Get
        Set(value As Integer)
            miOperMode = value
        End Set
    End Property
    ' PROPERTY: UnitType - ReadOnly Integer.  Holds the unit hardware type.  -1 for unused, 0 for RCU100, 1 for I/O 1000
    Public ReadOnly Property UnitType As Integer
        Get
            Return miUnitType
        End Get
    End Property
    ' Friend SUB for associated control unit to set the unit type
    Friend Sub SetUnitType(UType As Integer)
        miUnitType = UType
    End Sub
    ' PROPERTY: UnitName - Integer (R/W), holds user defined string for
    ' the bioreactor
    Public Property UnitName As String
        Get
            Return msUnitName
        End Get
        Set(value As String)
            msUnitName = value
        End Set
    End Property
    ' PROPERTY: SWVersion - Read/Write String, Holds current installed code version
    Public Property SWVersion As String
        Get
            Return msMainVersion
        End Get
        Set(value As String)
            msMainVersion = value
        End Set
    End Property
    ' PROPERTY: EFTStartDate - Read Only DateTime  The start of the EFT
    Public ReadOnly Property EFTStartDate As Date
        Get
            Return mdEFTStartTime
        End Get
    End Property
    ' Property: AutoCal100Mode - R/W String 
    Public Property AutoCal100Mode As String
        Get
            Return msAutoCal100Mode
        End Get
        Set(value As String)
            msAutoCal100Mode = value
        End Set
    End Property
    Public Property AutoCalZeroMode As String
        Get
            Return msAutoCalZeroMode
        End Get
        Set(value As String)
            msAutoCalZeroMode = value
        End Set
    End Property
    Public Property AutoCalFactor As Single
        Get
            Return mfAutoCalFactor
        End Get
        Set(value As Single)
            mfAutoCalFactor = value
        End Set
    End Property
    Public Property AutoCalAgitSP As Single
        Get
            Return mfAutoCalAgitSP
        End Get
        Set(value As Single)
            mfAutoCalAgitSP = value
        End Set
    End Property
    Public Property AutoCalFlowSP As Single
        Get
            Return mfAutoCalFlowSP
        End Get
        Set(value As Single)
            mfAutoCalFlowSP = value
        End Set
    End Property
    Public Property AutoCalTempSP As Single
        Get
            Return mfAutoCalTempSP
        End Get
        Set(value As Single)
            mfAutoCalTempSP = value
        End Set
    End Property
    Public Property AutoCalLpNum As Integer
        Get
            Return miAutoCalLpNum
        End Get
        Set(value As Integer)
            miAutoCalLpNum = value
        End Set
    End Property
    Public Property AutoCalState As Integer
        Get
            Return miAutoCalState
        End Get
        Set(value As Integer)
            miAutoCalState = value
        End Set
    End Property
    Public Property AutoCalPolMins As Integer
        Get
            Return miAutoCalPolMins
        End Get
        Set(value As Integer)
            miAutoCalPolMins = value
        End Set
    End Property
    Public Property AutoCalAllStable As Integer
        Get
            Return miAutoCalAllStable
        End Get
        Set(value As Integer)
            miAutoCalAllStable = value
        End Set
    End Property
    Public Property OptoDOPhi0Cor(DevNum As Integer) As Single
        Get
            ' Only devices 0 to 3 exist. Other numbers read as 0 and writes to them are ignored.
            If (DevNum >= 0) And (DevNum < 4) Then Return mfOptoDOPhi0Cor(DevNum) Else Return 0
        End Get
        Set(value As Single)
            If (DevNum >= 0) And (DevNum < 4) Then mfOptoDOPhi0Cor(DevNum) = value
        End Set
    End Property
    Public Property OptoDOPhi0Ref(DevNum As Integer) As Single
        Get
            If (DevNum >= 0) And (DevNum < 4) Then Return mfOptoDOPhi0Ref(DevNum) Else Return 0
        End Get
        Set(value As Single)
            If (DevNum >= 0) And (DevNum < 4) Then mfOptoDOPhi0Ref(DevNum) = value
        End Set
    End Property

    ' FUNCTION: SetEFTStart - Public Sub, saves the current time as 
    ' the start of the EFT
    Public Sub SetEFTStart(EFTStart As Date)
        mdEFTStartTime = EFTStart
    End Sub
    ' PROPERTY: EFT - Real, measures the time since SetEFTStart was called
    Public ReadOnly Property EFT As Single
        Get
            If mbRunBatch = True Then
                ' Whole elapsed seconds are converted to hours. For example 5400 s gives 1.5.
                ' Returns 0 whenever no batch is running.
                Return DateDiff(DateInterval.Second, mdEFTStartTime, DateTime.Now) / 3600.0F
            Else
                Return 0
            End If
        End Get
    End Property
    ' PROPERTY: RunBatch - Boolean, True if batch has been started
    Public Property RunBatch As Boolean
        Get
            Return mbRunBatch
        End Get
        Set(value As Boolean)
            mbRunBatch = value
        End Set
    End Property
    ' PROPERTY: EMailServer - String (read/write)
    Public Property EMailServer As String
        Get
            Return mseMailServer
        End Get
        Set(value As String)
            mseMailServer = value
        End Set
    End Property
    ' PROPERTY: EMailUser - String (read/write)
    Public Property EMailUser As String
        Get
            Return mseMailUser
        End Get
        Set(value As String)
            mseMailUser = value
        End Set
    End Property
    ' PROPERTY: EMailPassword - String (read/write)
    Public Property EMailPassword As String
        Get
            Return mseMailPW
        End Get
        Set(value As String)
            mseMailPW = value
        End Set
    End Property
    ' PROPERTY: EMailSender - String (read/write)
    Public Property EMailSender As String
        Get
            Return mseMailSender
        End Get
        Set(value As String)
            mseMailSender = value
        End Set
    End Property
    ' PROPERTY: EMailToList - String (read/write)
    Public Property EMailToList As String
        Get
            Return mseMailToList
        End Get
        Set(value As String)
            mseMailToList = value
        End Set
    End Property
    ' PROPERTY: SMSToList - String (read/write)
    Public Property SMSToList As String
        Get
            Return msSMSToList
        End Get
        Set(value As String)
            msSMSToList = value
        End Set
    End Property
    ' PROPERTY: EMailServerPort - integer (read/write)
    Public Property EMailServerPort As Integer
        Get
            Return mieMailPort
        End Get
        Set(value As Integer)
            mieMailPort = value
        End Set
    End Property
    ' PROPERTY: EMailSecureLogon - boolean (read/write)
    Public Property EMailSecureLogon As Boolean
        Get
            Return mbeMailSecure
        End Get
        Set(value As Boolean)
            mbeMailSecure = value
        End Set
    End Property
    ' PROPERTY: CycleMixTimer - read only integer that holds the time 
    ' since the last cycle was started
    Public ReadOnly Property CycleMixTimer As Integer
        Get
            Return miGasMixTimer
        End Get
    End Property
    ' PROPERTY: SeqCtrlr - Generic object holding seq controller for user
    Public Property SeqCtrlr As Object
        Get
            Return moSeqCtrlr
        End Get
        Set(value As Object)
            moSeqCtrlr = value
        End Set
    End Property
    Public ReadOnly Property CO2SPHiLim As Single
        Get
            Dim Lim As Single = 0
            For Index = 0 To 31
                ' Uses the lowest-numbered LT_GAS loop whose output device A is 3. Returns 0 when
                ' there is no such loop.
                If objLoop(Index).LoopType = clsB310Loop.LpType.LT_GAS And objLoop(Index).OutputADevice = 3 Then
                    Lim = objLoop(Index).SPHighLimit
                    Exit For
                End If
            Next
            Return Lim
        End Get
    End Property
    Public ReadOnly Property O2SPHiLim As Single
        Get
            Dim Lim As Single = 0
            For Index = 0 To 31
                ' Uses the lowest-numbered LT_GAS loop whose output device A is 1. Returns 0 when
                ' there is none.
                If objLoop(Index).LoopType = clsB310Loop.LpType.LT_GAS And objLoop(Index).OutputADevice = 1 Then
                    Lim = objLoop(Index).SPHighLimit
                    Exit For
                End If
            Next
            Return Lim
        End Get
    End Property
    Public ReadOnly Property N2SPHiLim As Single
        Get
            Dim Lim As Single = 0
            For Index = 0 To 31
                ' Uses the lowest-numbered LT_GAS loop whose output device A is 2. Returns 0 when
                ' there is none.
                If objLoop(Index).LoopType = clsB310Loop.LpType.LT_GAS And objLoop(Index).OutputADevice = 2 Then
                    Lim = objLoop(Index).SPHighLimit
                    Exit For
                End If
            Next
            Return Lim
        End Get
    End Property

    Public ReadOnly Property ControlBus As clsB310ControlBus
        Get
            Return moCtrlBus
        End Get
    End Property
    Public Property AlarmFlag As Boolean
        Get
            Return mbAlarmFlag
        End Get
        Set(value As Boolean)
            mbAlarmFlag = value
        End Set
    End Property
    Public Property UnitRunTime As DateTime
        Get
            Return mdRunTime
        End Get
        Set(value As DateTime)
            mdRunTime = value
        End Set
    End Property
    Public Property EWFVolSize As Double
        Get
            Return mdEWFSize
        End Get
        Set(value As Double)
            mdEWFSize = value
        End Set
    End Property
    Public Property UnitPMTime As Integer
        Get
            Return miUnitPMTime
        End Get
        Set(value As Integer)
            miUnitPMTime = value
        End Set
    End Property
    Public Property UserPMTime1 As Integer
        Get
            Return miUserPMTime1
        End Get
        Set(value As Integer)
            miUserPMTime1 = value
        End Set
    End Property
    Public Property UserPMTime2 As Integer
        Get
            Return miUserPMTime2
        End Get
        Set(value As Integer)
            miUserPMTime2 = value
        End Set
    End Property
    Public Property PrevMaintNotifyEnabled As Boolean
        Get
            Return mbPMNotify
        End Get
        Set(value As Boolean)
            mbPMNotify = value
        End Set
    End Property
    Public Property UnitFactDefault As Integer
        Get
            Return miUnitFactDefault
        End Get
        Set(value As Integer)
            miUnitFactDefault = value
        End Set
    End Property
    Private Class StateObject
        Public Value As Integer
        Public TmrRef As Threading.Timer
        Public TimerOn As Boolean

        Public Sub New()
            Value = 0
            TmrRef = Nothing
            TimerOn = False
        End Sub
    End Class
    ''' <summary>
    ''' Recycles DefaultAppPool and then kills a w3wp process. Any failure in either step is
    ''' swallowed, so the caller gets no indication of success.
    ''' </summary>
    Public Sub ResetIIS()
        ' recycle the default IIS application pool and stop the IIS worker process
        Try
            Dim iis As New Microsoft.Web.Administration.ServerManager()
            Dim oAppPool As Microsoft.Web.Administration.ApplicationPool
            oAppPool = iis.ApplicationPools("DefaultAppPool")
            If Not oAppPool Is Nothing Then
                ' A v2.0 managed runtime is only logged. The pool is recycled either way.
                If oAppPool.ManagedRuntimeVersion = "v2.0" Then
                    If Not ActivityLog.Logger Is Nothing Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "cls310controller IIS version 2.0 found")
                    End If
                End If
                oAppPool.Recycle()
            End If
            iis.Dispose()
        Catch ex As Exception
        End Try
        Try
            ' Only the first w3wp process returned is killed. Any others keep running.
            Dim myProcesses() As Process = Process.GetProcessesByName("w3wp")
            If myProcesses.GetLength(0) > 0 Then
                myProcesses(0).Kill()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ' FUNCTION: New - Construct with associated control number
    Friend Sub New(ControlNum As Integer, CtrlBus As clsB310ControlBus)
        ' Any exception is logged and the object is left partly built, for example without loops
        ' or timer. Callers get no exception.
        Try
            moCtrlBus = CtrlBus
            moStateObj = New StateObject
            moCtrlCfg = New Dictionary(Of String, String)
            moFactDef = New Dictionary(Of String, String)
            moClientConn = New Dictionary(Of String, Integer)
            moConnMutex = New Mutex
            ' The controller starts paused. Until PauseControlThread is cleared, each timer
            ' callback only ages the client connections.
            mbPauseControlThread = True
            ' This only records the interval. The timer stays stopped until ControlTimerInterval
            ' is set.
            mControlInterval = 1000
            miControlNumber = ControlNum
            mbActive = False
            mbAudAlarm = False
            miNumLoops = 0
            miNumModules = 14
            miGasMixPer = 20000
            miCO2Duty = 0
            miN2Duty = 0
            miO2Duty = 0
            miAirDuty = 0
            msUnitName = "Name"
            miUnitType = -1
            miOperMode = 0
            miTrendPer = 60
            mfVesselSize = 5.0
            msActRecipeFile = ""
            msSavRecipeFile = ""
            msSpargeConfig = "DISCOVER"
            mbHtrHighSD = False
            mbHtrLowSD = False
            For index As Integer = 0 To 3
                mfOptoDOPhi0Cor(index) = 0
                mfOptoDOPhi0Ref(index) = 0
            Next
            ' Creates all 15 modules (0 to 14), matching the objHdwModule(14) declaration.
            For index As Integer = 0 To 14
                objHdwModule(index) = New clsB310HdwModule(index, Me)
            Next
            For index As Integer = 0 To 14
                mbHdwModuleActive(index) = False
            Next
            ' Controller numbers of 4 or more get no loops, mutex, timer, Modbus server or alarm
            ' log. Members that use these will find them Nothing.
            If miControlNumber < 4 Then
                For index As Integer = 0 To 31
                    If objLoop(index) Is Nothing Then
                        objLoop(index) = New clsB310Loop(index, Me)
                    End If
                Next
                miNumLoops = 32
                mCtrlMutex = New Mutex
                Dim tmrCBack As New TimerCallback(AddressOf ControlTimer)
                ' The timer is created stopped (Infinite due time and period). The
                ' ControlTimerInterval setter is what starts it.
                objControlTmr = New Threading.Timer(tmrCBack, moStateObj, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                moStateObj.TmrRef = objControlTmr
                ' 502 is the standard Modbus TCP port.
                moTCPModbus = New clsTCPModbus(Me, 502)
                moAlmLog = New clsAlarmLog(moCtrlBus.ActiveDir & "AlarmLog.xml", moCtrlBus.ActiveDir, Me)
                ' A missing or unreadable alarm log file is logged as an empty log, and
                ' construction continues.
                Try
                    moAlmLog.ReadFromFile()
                Catch ex As Exception
                    If Not ActivityLog.Logger Is Nothing Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Alarm Log is empty")
                    End If
                End Try
            End If
            mbControlFlag = False
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub
    ' Reset the heater error condition
    Friend Sub ResetHtrHighTemp()
        ' In the shown code this is the only place the heater high shutdown latch is cleared.
        ' ControlTimer only ever sets it.
        mbHtrHighSD = False
    End Sub

    Private Sub ChangeServerIPAddress(NewIP As String)
        Dim sETHAdapt As String = ""
        Dim IPinterface As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        If IPinterface.Length < 0 Or IPinterface Is Nothing Then
            Return
        End If
        ' Every Ethernet adapter overwrites the name, so the last one enumerated is used. With no
        ' Ethernet adapter, the command gets an empty quoted name.
        For Each adapter As System.Net.NetworkInformation.NetworkInterface In IPinterface
            If adapter.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Ethernet Then
                Dim properties As System.Net.NetworkInformation.IPInterfaceProperties = adapter.GetIPProperties
                sETHAdapt = adapter.Name
            End If
        Next
        Dim cmd As String
        ' "DHCP" is matched in any letter case.
        If UCase(NewIP) = "DHCP" Then
            cmd = "netsh interface ip set address """ & sETHAdapt & """ dhcp >> " & moCtrlBus.ActiveDir & "TCPinfo.txt"
        Else
            ' Fields separated by "|" become netsh arguments separated by spaces. For example
            ' "a|b|c" becomes "a b c".
            cmd = Replace(NewIP, "|", " ")
            ' only address characters may be passed on to the command line
            If cmd IsNot Nothing Then
                For Each ch As Char In cmd
                    ' One character outside letters, digits, ".", ":", space, "/" and "=" aborts
                    ' the change. No file is written, so any earlier SetIPAddr.bat stays as it
                    ' was.
                    If Not (Char.IsLetterOrDigit(ch) Or ch = "."c Or ch = ":"c Or ch = " "c Or ch = "/"c Or ch = "="c) Then
                        Return
                    End If
                Next
            End If
            cmd = "netsh interface ip set address """ & sETHAdapt & """ static " & cmd & " >> " & moCtrlBus.ActiveDir & "TCPinfo.txt"
        End If
        ' The batch file is overwritten each time and only written here, not run. When it runs,
        ' netsh output is appended to TCPinfo.txt.
        Dim cmdFile As New IO.StreamWriter(moCtrlBus.ActiveDir & "SetIPAddr.bat", False)
        cmdFile.WriteLine(cmd)
        cmdFile.Flush()
        cmdFile.Close()
    End Sub
    ' PROPERTY: HeaterHighSD - boolean (read only)
    Public ReadOnly Property HeaterHighSD As Boolean
        Get
            Return mbHtrHighSD
        End Get
    End Property
    ' PROPERTY: HeaterLowSD - boolean (read only)
    Public ReadOnly Property HeaterLowSD As Boolean
        Get
            Return mbHtrLowSD
        End Get
    End Property
    ' FUNCTION: Dispose - Friend Sub, Cleans up allocated resources
    ' for this and all objects created by this object.  Shuts down mod
    ' threads and freezes the control and seq threads.  Call prior to Nothinging
    ' a Control object
    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        ' do not change this code. Put cleanup code in Dispose below
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ' FUNCTION: Dispose - protected Overrloads Sub Overrides
    ' Checks for resources to be cleaned up, cleans them up
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If objControlTmr IsNot Nothing Then
                ' The timer is stopped before it is disposed so that no new callback starts.
                ' Timer.Dispose() does not wait for a callback already running.
                objControlTmr.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                objControlTmr.Dispose()
                objControlTmr = Nothing
            End If
            SetActive(False)
            For Index = 0 To 31
                If objLoop(Index) IsNot Nothing Then
                    objLoop(Index).Dispose()
                    objLoop(Index) = Nothing
                End If
            Next
            ' probably not necessary, but just to be complete, we'll
            ' dispose the hardware modules too. 
            For index = 0 To 7
                If objHdwModule IsNot Nothing Then
                    objHdwModule(index).Dispose()
                    objHdwModule(index) = Nothing
                End If
            Next
            mCtrlMutex = Nothing
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If

        End Try
    End Sub
    ' FUNCTION: WriteConfigBlock - Writes 250 byte block to 128Kb EEPROM
    ' MUST BE CALLED ONLY WHEN MUTEX, mCtrlMutex, IS OWNED
    Public Function WriteConfigBlock(BlockNum As Integer, Data() As Byte) As Boolean
        ' Blocks 0 to 62 are accepted, which is 63 blocks of 250 bytes, 15,750 bytes in all. Any
        ' other number returns False without touching the bus.
        If BlockNum < 0 Or BlockNum > 62 Then Return False
        If moCtrlBus IsNot Nothing Then
            Return moCtrlBus.WriteConfig(miControlNumber, BlockNum, Data)
        Else
            Return False
        End If
    End Function
    ' Property: ConnectionList is a readonly string property of connected clients separated by semicolon.
    Public ReadOnly Property ConnectionList As String
        Get
            ' Every name is followed by ";", so two clients give "A;B;" and no clients give "".
            If moClientConn IsNot Nothing And moConnMutex IsNot Nothing Then
                Dim sList As String = ""
                moConnMutex.WaitOne()
                ' The Catch swallows everything, so ReleaseMutex is always reached.
                Try
                    For Each sName As String In moClientConn.Keys
                        sList &= sName & ";"
                    Next
                Catch
                    ' Nothin'
                End Try
                moConnMutex.ReleaseMutex()
                Return sList
            Else
                Return ""
            End If
        End Get
    End Property
    ' Sub: RefreshConnection tears down or establishes the named connection. This is used by the commserver to alert
    ' this controller to clients either connecting or disconnecting.
    Public Sub RefreshConnection(Conn As String)
        If moClientConn IsNot Nothing And moConnMutex IsNot Nothing Then
            Dim sName As String = Conn
            moConnMutex.WaitOne()
            Try
                ' A leading "-" removes the named client; removing an unknown name does nothing.
                ' Any other name is added or refreshed with a 120-tick lifetime.
                If Left(sName, 1) = "-" Then
                    sName = Right(sName, Len(sName) - 1)
                    If moClientConn.ContainsKey(sName) Then moClientConn.Remove(sName)
                Else
                    If moClientConn.ContainsKey(sName) Then
                        ' ConnTick subtracts 1 per control tick. At the default 1000 ms interval,
                        ' a client that stops refreshing is dropped after about 120 s.
                        moClientConn(sName) = 120
                    Else
                        moClientConn.Add(sName, 120)
                    End If
                End If
            Catch
                ' Nothin'
            End Try
            moConnMutex.ReleaseMutex()
        End If
    End Sub
    ' Private Sub: ConnTick is called by the ControlTick to update the connection list.
    Private Sub ConnTick()
        If moClientConn IsNot Nothing And moConnMutex IsNot Nothing Then
            moConnMutex.WaitOne()
            Try
                Dim Timeout As String = ""
                ' Each counter is decremented until the first one that reaches 0. The loop stops
                ' there, so at most one client is removed per tick, and entries after it are not
                ' decremented on that tick.
                For index As Integer = 0 To moClientConn.Count - 1
                    Dim Val As Integer = moClientConn.Values(index)
                    If Val > 0 Then Val -= 1
                    moClientConn(moClientConn.Keys(index)) = Val
                    If Val = 0 Then
                        Timeout = moClientConn.Keys(index)
                        Exit For
                    End If
                Next
                If Timeout <> "" Then
                    If moClientConn.ContainsKey(Timeout) Then
                        moClientConn.Remove(Timeout)
                    End If
                End If
            Catch
                ' Nothing here - we don't care
            End Try
            moConnMutex.ReleaseMutex()
        End If
    End Sub
    ' FUNCTION: ReadConfigBlock - Returns 250 byte block from 128Kb EEPROM
    ' MUST BE CALLED ONLY WHEN MUTEX, mCtrlMutex, IS OWNED
    Public Function ReadConfigBlock(BlockNum As Integer) As Byte()
        If BlockNum < 0 Or BlockNum > 62 Then Return Nothing
        If moCtrlBus IsNot Nothing Then
            Return moCtrlBus.ReadConfig(miControlNumber, BlockNum)
        Else
            Return Nothing
        End If
    End Function
    ' FUNCTION: SetActive - Friend Sub which is called to activate or deactivate
    ' the controller
    Friend Sub SetActive(Active As Boolean)

    End Sub
    ' Sub: ControlTimer - Private Sub that is called from the timer when the control
    ' thread is run.  Dispatches the pre-control functions for level detection, 
    ' temp correction
    ' control functions for each channel, and post-control functions for 4-20mA
    ' control.  
    Private mbContTmrFlag As Boolean
    Private mCtrlMutex As Mutex
    ' the moClientConnection is a shared dictionary of client connections that
    ' is used to determine if another instance of RCU 300 control is running
    Private moClientConn As Generic.Dictionary(Of String, Integer)
    Private moConnMutex As Mutex

    Private moAutoCalCtrl As clsAutoCalCtrl = Nothing


    ''' <summary>
    ''' Order of one pass: age the connections, honour pause, create autocal, guard re-entry,
    ''' advance the mix timer, run autocal, check the heater latches, then take mCtrlMutex. Under
    ''' the mutex it runs the loops, the exhaust heater, analog zeroing, the gas PWM outputs, the
    ''' alarms, the buzzer and the loop shutdowns.
    ''' </summary>
    Private Sub ControlTimer(State As Object)
        mControlPassCount += 1
        ' this line keeps the count from wrapping.  
        If mControlPassCount > 3600 Then mControlPassCount = 0
        ' ConnTick runs before the pause and re-entry checks, so connection counters age on every
        ' timer callback, including paused or overlapping ones.
        ConnTick()
        If mbPauseControlThread Then Return  ' don't run the control functions while paused
        Dim bMutexHeld As Boolean = False
        Try
            Dim fHtrTemp As Single
            Dim iIndex As Integer
            ' autocal is created on the first unpaused pass. A saved state strictly between
            ' CAL_IDLE and CAL_DONE restarts at CAL_POLARIZE, while idle, done and error states
            ' are kept.
            If moAutoCalCtrl Is Nothing Then
                If AutoCalState > clsB310Controller.CalState.CAL_IDLE And AutoCalState < clsB310Controller.CalState.CAL_DONE Then
                    AutoCalState = clsB310Controller.CalState.CAL_POLARIZE
                End If
                moAutoCalCtrl = New clsAutoCalCtrl(Me)
            End If
            ' System.Threading.Timer can start a callback while the previous one is still running.
            ' This flag makes the overlapping pass beep and return without doing control work.
            If mbControlFlag = True Then
                ' Control function is not reentrant. If called again when active, return
                Beep()
                Return
            End If
            mbControlFlag = True
            ' If we are in batch or cycle mode, reset the cycleMixTimer when it reaches instruction time
            If msControllerMode <> "Fermentation" Then
                ' Whole seconds are added using integer division. For example 1000 ms adds 1 and
                ' 2500 ms adds 2, but an interval under 1000 ms adds 0, so the timer never
                ' advances.
                miGasMixTimer += mControlInterval \ 1000
                If miGasMixTimer >= miGasMixCycleTime Then miGasMixTimer = 0
            Else
                ' In Fermentation mode the cycle timer is held at the off time instead of cycling.
                miGasMixTimer = miGasMixOffTime
            End If
            ' Run the autocalibration 
            If moAutoCalCtrl IsNot Nothing Then moAutoCalCtrl.RunAutoCal()
            ' if heater high shutdown is already set, leave set
            fHtrTemp = objHdwModule(0).RawInput(3) / 10.0F
            ' The raw input is in tenths of a degree, so 372 reads as 37.2. Once set, the high
            ' shutdown latch stays set until ResetHtrHighTemp.
            If fHtrTemp >= HeaterHighLimit Then mbHtrHighSD = True
            ' If heater low shutdown is not set, check for temperature less than lower limit
            If fHtrTemp >= HeaterLowLimit Then
                mbHtrLowSD = True  ' shutdown heater at high limit
            ElseIf fHtrTemp <= HeaterLowReset Then
                mbHtrLowSD = False  ' allow heater if it is less than low limit
            End If
            ' mCtrlMutex is held through the loop pass and the alarm handling, including any
            ' e-mail send. Both the normal path and the Catch path release it.
            mCtrlMutex.WaitOne()
            bMutexHeld = True
            ' Begin on-line control. First we must parse the control mode and set the controller
            ' ControlMode/TestMode properties. Then the associated write special command must
            ' be sent to the communication buffer so that it is ready to send to the controller.
            Try
                ' Sparge duties are zeroed before the loop pass, so a duty no loop sets again this
                ' pass is written as 0. Overlay duties are not reset and keep their last values.
                miAirDuty = 0
                miO2Duty = 0
                miN2Duty = 0
                miCO2Duty = 0
                mbLoopActive = False
                ' A single Try wraps the whole pass, so an exception in one loop's RunControl
                ' skips every later loop for this tick.
                For Index = 0 To 31
                    If Loops(Index).Active Then
                        mbLoopActive = True
                        If Not ActivityLog.Logger Is Nothing Then
                            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Running control function for loop " & Index & ".")
                        End If
                        Loops(Index).RunControl()
                        ' Sleep(0) gives up the rest of the time slice between loops so other
                        ' ready threads can run.
                        System.Threading.Thread.Sleep(0)
                        If Not ActivityLog.Logger Is Nothing Then
                            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Running control complete for lop " & Index & ".")
                        End If
                    End If
                Next
            Catch ex As Exception
                If Not ActivityLog.Logger Is Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try

            'If msVesselType = "Single-Use" Then Set True if any DGTMFCFWD loops are on
            If msVesselType = "Single-Use" Then
                Dim bState As Boolean = False
                For Index As Integer = 0 To 31
                    If Loops(Index).OutputTypeA = clsB310Loop.OutType.OT_DTMFC And Loops(Index).ControlMode <> clsB310Loop.ContMode.CM_OFF Then
                        bState = True
                        Exit For
                    End If
                Next
                If bState Then
                    ExHtrOn = True
                Else
                    ExHtrOn = False
                End If
            Else
                ExHtrOn = False
            End If
            ' set all analog outputs assigned to loops that are disabled to 0
            Try
                ' Each analog channel 0 to 3 on module 5 is zeroed unless one of loops 24 to 31
                ' names it as output A or B. Whether that loop is Active is not checked.
                For Index = 0 To 3
                    Dim bFound As Boolean = False
                    For Index2 As Integer = 24 To 31
                        If Loops(Index2).OutputModuleA = 5 And Loops(Index2).OutputADevice = Index Then
                            bFound = True
                            Exit For
                        End If
                        If Loops(Index2).OutputModuleB = 5 And Loops(Index2).OutputBDevice = Index Then
                            bFound = True
                            Exit For
                        End If
                    Next
                    If bFound = False Then
                        objHdwModule(5).SetAnalogOut(Index, 0)
                    End If
                Next Index
            Catch ex As Exception
            End Try

            Try
                If Not ActivityLog.Logger Is Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Updating GasMix Outputs")
                End If
                ' When no loop is active, no new duties are sent to module 3. Sparge channels 0 to
                ' 3 (air, O2, N2, CO2 in that order) are written only for the "1TMFC" sparge
                ' config.
                If objHdwModule(3) IsNot Nothing And mbLoopActive Then
                    If msSpargeConfig = "1TMFC" Then
                        objHdwModule(3).SetSPWM(3, miGasMixPer, miCO2Duty)
                        objHdwModule(3).SetSPWM(2, miGasMixPer, miN2Duty)
                        objHdwModule(3).SetSPWM(1, miGasMixPer, miO2Duty)
                        objHdwModule(3).SetSPWM(0, miGasMixPer, miAirDuty)
                    End If
                    ' Overlay channels 4 to 7 are written on every pass that reaches here,
                    ' whatever the sparge config.
                    objHdwModule(3).SetSPWM(7, miGasOvlyMixPer, miCO2OvlyDuty)
                    objHdwModule(3).SetSPWM(6, miGasOvlyMixPer, miN2OvlyDuty)
                    objHdwModule(3).SetSPWM(5, miGasOvlyMixPer, miO2OvlyDuty)
                    objHdwModule(3).SetSPWM(4, miGasOvlyMixPer, miAirOvlyDuty)
                End If
                If Not ActivityLog.Logger Is Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Updating GasMix Outputs Complete")
                End If
            Catch ex As Exception
                If Not ActivityLog.Logger Is Nothing Then
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                End If
            End Try

            Dim bShutDnAud As Boolean = False
            Dim lLoopShutDnMask As Long = 0
            ' CDate("12:00:00 AM") is midnight of 1/1/0001. So any power-up date set after
            ' construction logs a single power alarm under number 40. The alarm is marked normal
            ' at once and the date is reset, so it fires only once.
            If Date.Compare(mdPowerUpDate, CDate("12:00:00 AM")) > 0 Then
                moAlmLog.CheckForNewAlarm(40, clsB310Loop.AlarmSource.AL_PWR, 0)
                moAlmLog.SetAlarmNormal(40)
                mdPowerUpDate = CDate("12:00:00 AM")
            End If
            ' Alarm numbers 0 to 31 are the loops, 32 to 34 are the level probes, and 40 is
            ' power-up. Inactive loops are skipped entirely, so their alarms are neither raised
            ' nor cleared here.
            For iIndex = 0 To 31
                If Loops(iIndex).Active Then
                    If Loops(iIndex).AlarmStatus <> clsB310Loop.AlarmSource.AL_NONE Then
                        Dim bNewAlarm As Boolean = moAlmLog.CheckForNewAlarm(iIndex, Loops(iIndex).AlarmStatus, Loops(iIndex).CurrValue)
                        ' A loop's shutdown bits are added on every pass while it is in alarm,
                        ' acknowledged or not.
                        lLoopShutDnMask = lLoopShutDnMask Or Loops(iIndex).AlarmShutDnMask
                        ' E-mail goes out only on the pass where the alarm log reports a new
                        ' alarm, not on every pass in alarm.
                        If bNewAlarm And Loops(iIndex).NotifyEnabled Then
                            HandleEMailAlarm(Loops(iIndex).AlarmStatus, Loops(iIndex).AliasName, Loops(iIndex).CurrValue, DateAndTime.Now)
                        End If
                        ' The buzzer needs a new or unacknowledged alarm, plus the Audible flag
                        ' that matches the alarm class: ABS for absolute alarms, DEV for deviation
                        ' alarms.
                        If bNewAlarm Or Not Loops(iIndex).AckAlarm Then
                            If Loops(iIndex).ABSAudible And (Loops(iIndex).AlarmStatus And (clsB310Loop.AlarmSource.AL_ABSHI Or clsB310Loop.AlarmSource.AL_ABSLO)) <> 0 Then
                                bShutDnAud = True
                            End If
                            If Loops(iIndex).DEVAudible And (Loops(iIndex).AlarmStatus And (clsB310Loop.AlarmSource.AL_DEVHI Or clsB310Loop.AlarmSource.AL_DEVLO)) <> 0 Then
                                bShutDnAud = True
                            End If
                        End If
                    Else
                        moAlmLog.SetAlarmNormal(iIndex)
                    End If
                End If
            Next
            ' For each probe level input, either check for a new alarm and if true, send alarm notifications
            ' if there is no new alarm, then increment the counter for audible alarm and check to see if
            ' the notification should be reposted. If unchecked, clear the counter for audible reset
            If msLvl1AlmMode = "AlarmWet" And Level1 Then
                ' The mode strings must match exactly: "AlarmWet", "AlarmDry" or "Off". Any other
                ' value behaves like no alarm condition.
                Dim bNewLvlAlarm As Boolean = moAlmLog.CheckForNewAlarm(32, clsB310Loop.AlarmSource.AL_LVLWET, 1)
                If bNewLvlAlarm Then
                    ' repost an alarm
                    miLvl1RepostCount = 300
                    If mbLvl1Notify Then HandleEMailAlarm(clsB310Loop.AlarmSource.AL_LVLWET, "Level1", "Wet", DateAndTime.Now)
                End If
                ' The probe's shutdown mask applies on every pass while the condition lasts, even
                ' after acknowledgement.
                lLoopShutDnMask = lLoopShutDnMask Or miLvl1ShutDnMask
                If miLvl1RepostCount < 300 Then miLvl1RepostCount += 1
                ' check for audible alarm
                If (bNewLvlAlarm Or Not Level1AckAlarm) AndAlso mbLvl1Aud Then
                    bShutDnAud = True
                End If
            ElseIf msLvl1AlmMode = "AlarmDry" And Not Level1 Then
                Dim bNewLvlAlarm As Boolean = moAlmLog.CheckForNewAlarm(32, clsB310Loop.AlarmSource.AL_LVLDRY, 0)
                If bNewLvlAlarm Then
                    ' repost an alarm
                    miLvl1RepostCount = 300
                    If mbLvl1Notify Then HandleEMailAlarm(clsB310Loop.AlarmSource.AL_LVLDRY, "Level1", "Dry", DateAndTime.Now)
                End If
                lLoopShutDnMask = lLoopShutDnMask Or miLvl1ShutDnMask
                If miLvl1RepostCount < 300 Then miLvl1RepostCount += 1
                ' check for audible alarm
                If (bNewLvlAlarm Or Not Level1AckAlarm) AndAlso mbLvl1Aud Then
                    bShutDnAud = True
                End If
            Else
                ' The alarm is cleared when the mode is not met. The repost count is reset only
                ' when the mode is "Off".
                moAlmLog.SetAlarmNormal(32)
            End If
            If msLvl1AlmMode = "Off" Then
                miLvl1RepostCount = 0
            End If

            If msLvl2AlmMode = "AlarmWet" And Level2 Then
                Dim bNewLvlAlarm As Boolean = moAlmLog.CheckForNewAlarm(33, clsB310Loop.AlarmSource.AL_LVLWET, 1)
                If bNewLvlAlarm Then
                    ' repost an alarm
                    miLvl2RepostCount = 300
                    If mbLvl2Notify Then HandleEMailAlarm(clsB310Loop.AlarmSource.AL_LVLWET, "Level2", "Wet", DateAndTime.Now)
                End If
                lLoopShutDnMask = lLoopShutDnMask Or miLvl2ShutDnMask
                If miLvl2RepostCount < 300 Then miLvl2RepostCount += 1
                ' check for audible alarm
                If (bNewLvlAlarm Or Not Level2AckAlarm) AndAlso mbLvl2Aud Then
                    bShutDnAud = True
                End If
            ElseIf msLvl2AlmMode = "AlarmDry" And Not Level2 Then
                Dim bNewLvlAlarm As Boolean = moAlmLog.CheckForNewAlarm(33, clsB310Loop.AlarmSource.AL_LVLDRY, 0)
                If bNewLvlAlarm Then
                    ' repost an alarm
                    miLvl2RepostCount = 300
                    If mbLvl2Notify Then HandleEMailAlarm(clsB310Loop.AlarmSource.AL_LVLDRY, "Level2", "Dry", DateAndTime.Now)
                End If
                lLoopShutDnMask = lLoopShutDnMask Or miLvl2ShutDnMask
                If miLvl2RepostCount < 300 Then miLvl2RepostCount += 1
                ' check for audible alarm
                If (bNewLvlAlarm Or Not Level2AckAlarm) AndAlso mbLvl2Aud Then
                    bShutDnAud = True
                End If
            Else
                moAlmLog.SetAlarmNormal(33)
            End If
            If msLvl2AlmMode = "Off" Then
                miLvl2RepostCount = 0
            End If

            If msLvl3AlmMode = "AlarmWet" And Level3 Then
                Dim bNewLvlAlarm As Boolean = moAlmLog.CheckForNewAlarm(34, clsB310Loop.AlarmSource.AL_LVLWET, 1)
                If bNewLvlAlarm Then
                    ' repost an alarm
                    miLvl3RepostCount = 300
                    If mbLvl3Notify Then HandleEMailAlarm(clsB310Loop.AlarmSource.AL_LVLWET, "Level3", "Wet", DateAndTime.Now)
                End If
                lLoopShutDnMask = lLoopShutDnMask Or miLvl3ShutDnMask
                If miLvl3RepostCount < 300 Then miLvl3RepostCount += 1
                ' check for audible alarm
                If (bNewLvlAlarm Or Not Level3AckAlarm) AndAlso mbLvl3Aud Then
                    bShutDnAud = True
                End If
            ElseIf msLvl3AlmMode = "AlarmDry" And Not Level3 Then
                Dim bNewLvlAlarm As Boolean = moAlmLog.CheckForNewAlarm(34, clsB310Loop.AlarmSource.AL_LVLDRY, 0)
                If bNewLvlAlarm Then
                    ' repost an alarm
                    miLvl3RepostCount = 300
                    If mbLvl3Notify Then HandleEMailAlarm(clsB310Loop.AlarmSource.AL_LVLDRY, "Level3", "Dry", DateAndTime.Now)
                End If
                lLoopShutDnMask = lLoopShutDnMask Or miLvl3ShutDnMask
                If miLvl3RepostCount < 300 Then miLvl3RepostCount += 1
                ' check for audible alarm
                If (bNewLvlAlarm Or Not Level3AckAlarm) AndAlso mbLvl3Aud Then
                    bShutDnAud = True
                End If
            Else
                moAlmLog.SetAlarmNormal(34)
            End If
            If msLvl3AlmMode = "Off" Then
                miLvl3RepostCount = 0
            End If

            ' Do not activate the buzzer for 60 seconds after start up to prevent nuisance alarms
            If DateDiff(DateInterval.Second, moCtrlBus.StartUpTime, DateAndTime.Now) < 60 Then
                bShutDnAud = False
            End If
            ' Set or reset all shutdown outputs.  The ADAM output is inverted
            If objHdwModule(4) IsNot Nothing Then
                If bShutDnAud Then
                    ' Buzzer on channel 12 of module 4, period 2000 with duty 2000 (full) or 0.
                    objHdwModule(4).SetSPWM(12, 2000, 2000)
                Else
                    objHdwModule(4).SetSPWM(12, 2000, 0)
                End If
            End If

            ' Bit n of the combined mask shuts down loop n. For example &H5 shuts down loops 0 and
            ' 2. Every loop is rewritten on each pass, so a shutdown lifts as soon as no alarm
            ' supplies its bit.
            Dim lMask As Long = &H1
            For iIndex = 0 To 31
                If (lLoopShutDnMask And lMask) <> 0 Then
                    Loops(iIndex).AlmShutDown = True
                Else
                    Loops(iIndex).AlmShutDown = False
                End If
                ' The mask doubles up to bit 31 (&H80000000), which still fits in a Long.
                lMask = lMask * 2
            Next
            mCtrlMutex.ReleaseMutex()
            mbControlFlag = False
        Catch ex As Exception
            ' do nothing - fault will occur the next time around
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End If
            ' The mutex is released, if this pass took it, and the re-entry flag cleared here too,
            ' so the next tick can run.
            If bMutexHeld Then mCtrlMutex.ReleaseMutex()
            mbControlFlag = False
        End Try
    End Sub
    ''' <summary>
    ''' Called from ControlTimer while mCtrlMutex is held. Every failure is logged and swallowed, so
    ''' a failed notice never stops the control pass.
    ''' </summary>
    Private Sub HandleEMailAlarm(AlmType As clsB310Loop.AlarmSource, Name As String, Value As String, TimeStamp As Date)
        Dim ErrMsg As String
        Try
            ' do not create a mail message if the mail server is not configured.
            If mseMailSender = "" Or (mseMailToList = "" And msSMSToList = "") Or mseMailServer = "" Or mseMailUser = "" Or mseMailPW = "" Then Exit Sub
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "HandleEMailAlm" & ex.ToString & " " & ex.StackTrace)
            End If
            Exit Sub
        End Try
        ' A status of 0 means no alarm, so nothing is sent.
        If AlmType = clsB310Loop.AlarmSource.AL_NONE Then Exit Sub  ' don't send message for no alarms
        Try
            ' The status is matched by equality. A status with more than one alarm bit set goes
            ' out as "Unknown Alarm".
            If AlmType = clsB310Loop.AlarmSource.AL_ABSHI Then
                ErrMsg = "Absolute High Alarm"
            ElseIf AlmType = clsB310Loop.AlarmSource.AL_ABSLO Then
                ErrMsg = "Absolute Low Alarm"
            ElseIf AlmType = clsB310Loop.AlarmSource.AL_DEVHI Then
                ErrMsg = "Deviation High Alarm"
            ElseIf AlmType = clsB310Loop.AlarmSource.AL_DEVLO Then
                ErrMsg = "Deviation Low Alarm"
            ElseIf AlmType = clsB310Loop.AlarmSource.AL_CMFAIL Then
                ErrMsg = "Module Communications Failure Alarm"
            ElseIf AlmType = clsB310Loop.AlarmSource.AL_INFAIL Then
                ErrMsg = "Input Module Failure Alarm"
            ElseIf AlmType = clsB310Loop.AlarmSource.AL_OUTFAIL Then
                ErrMsg = "Output Module Failure Alarm"
            ElseIf AlmType = clsB310Loop.AlarmSource.AL_LVLWET Then
                ErrMsg = "Level Probe Wet Alarm"
            ElseIf AlmType = clsB310Loop.AlarmSource.AL_LVLDRY Then
                ErrMsg = "Level Probe Dry Alarm"
            Else
                ErrMsg = "Unknown Alarm"
            End If
            ErrMsg &= vbCrLf & "Parameter Name: " & Name
            ErrMsg &= vbCrLf & "Parameter Value: " & Value
            ErrMsg &= vbCrLf & "Time of Alarm: " & TimeStamp
            ErrMsg &= vbCrLf & vbCrLf & "Do not respond to this message."
            Dim MailMSg As New MailMessage
            Dim SenderAddress As MailAddress = New MailAddress(mseMailSender, "R320 EMail Alarm")
            MailMSg.From = SenderAddress
            ' Both lists are comma separated. Entries are trimmed and blanks skipped, and SMS
            ' addresses go into the same To collection. One malformed address throws, and then
            ' nothing is sent.
            If mseMailToList <> "" Then
                Dim arAddr As String() = Split(mseMailToList, ",")
                For index As Integer = 0 To arAddr.Length - 1
                    arAddr(index) = Trim(arAddr(index))
                    If arAddr(index) <> "" Then
                        MailMSg.To.Add(arAddr(index))
                    End If
                Next
            End If
            ' If SMS to list is non-nulll, add recipients to message
            If msSMSToList <> "" Then
                ' Split using "," as a delimitor into array of addresses 
                Dim arAddr As String() = Split(msSMSToList, ",")
                ' For each address, if not blank, add to the message recipient collection
                For index As Integer = 0 To arAddr.Length - 1
                    ' Trim blanks off beginning of end if address
                    arAddr(index) = Trim(arAddr(index))
                    If arAddr(index) <> "" Then
                        MailMSg.To.Add(arAddr(index))
                    End If
                Next
            End If
            MailMSg.Subject = "R320 EMail Alarm"
            MailMSg.Body = ErrMsg
            Dim mailPW As String = ""
            If mseMailPW <> "" Then
                For pos As Integer = 1 To Len(mseMailPW)
                    ' Each character code is reduced by DOCasc (&H80 = 128). For example Chr(193)
                    ' becomes "A". Changing DOCasc changes how every stored password is read.
                    mailPW = mailPW & Chr(Asc(Mid(mseMailPW, pos)) - clsB310Controller.DOCasc)
                Next
            End If
            Dim User As NetworkCredential = New NetworkCredential(mseMailUser, mailPW)
            Dim strServer As String = mseMailServer
            Dim SMTPServer As SmtpClient
            ' Port 0 leaves SmtpClient on its default port.
            If mieMailPort <> 0 Then
                SMTPServer = New SmtpClient(strServer, mieMailPort)
            Else
                SMTPServer = New SmtpClient(strServer)
            End If
            SMTPServer.Credentials = User
            ' Set SMTP to use SSL?
            If mbeMailSecure Then SMTPServer.EnableSsl = True
            ' Send is synchronous. It blocks the control pass, with mCtrlMutex held, until the
            ' server answers or SmtpClient's Timeout expires (100 s by default).
            SMTPServer.Send(MailMSg)
        Catch ex As Exception
            If Not ActivityLog.Logger Is Nothing Then
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "HandleEMailAlarm" & ex.ToString & " " & ex.StackTrace)
            End If
        End Try
    End Sub

    Friend Sub RecordAlarmAck(LpNum As Integer)
        moAlmLog.AcknowledgeAlarm(LpNum)
    End Sub


    Private Sub TestHdwModules()
        For index As Integer = 0 To 14
            ' Module 9 is skipped, so its flag keeps whatever it last held (False from the
            ' constructor).
            If index <> 9 Then
                If objHdwModule(index).Active Then
                    mbHdwModuleActive(index) = True
                Else
                    mbHdwModuleActive(index) = False
                End If
            End If
        Next index
    End Sub
    Friend Sub SetCO2Duty(Duty As Integer)
        miCO2Duty = Duty
    End Sub
    Friend Sub SetCO2OvlyDuty(Duty As Integer)
        miCO2OvlyDuty = Duty
    End Sub
    Friend Sub SetN2OvlyDuty(Duty As Integer)
        miN2OvlyDuty = Duty
    End Sub
    Friend Sub SetN2Duty(Duty As Integer)
        miN2Duty = Duty
    End Sub
    Friend Sub SetO2Duty(Duty As Integer)
        miO2Duty = Duty
    End Sub
    Friend Sub SetO2OvlyDuty(Duty As Integer)
        miO2OvlyDuty = Duty
    End Sub
    Friend Sub SetAirDuty(Duty As Integer)
        miAirDuty = Duty
    End Sub
    Friend Sub SetAirOvlyDuty(Duty As Integer)
        miAirOvlyDuty = Duty
    End Sub
    Friend Sub SetpHOut(Value As Single)
        mfPHOut = Value
    End Sub
    Friend Sub SetDOOut(Value As Single)
        mfDOOut = Value
    End Sub
    Friend Sub SetRDOut(Value As Single)
        mfRDOut = Value
    End Sub
    Friend Sub SetC2Out(Value As Single)
        mfC2Out = Value
    End Sub
    Friend Sub SetCO2Mult(Value As Single)
        mfCO2Mult = Value
    End Sub
    Friend Sub SetOvlCO2Max(Value As Single)
        mfOvlCO2Max = Value
    End Sub
    Friend Sub SetOvlTMFC(State As Boolean)
        ' Ignored while OverlayServiceOverride is set or loop 18 is inactive.
        If (Not mbOvlSvcOverride) AndAlso (objLoop(18).Active) Then
            If State Then
                objLoop(18).ControlMode = clsB310Loop.ContMode.CM_ON
            Else
                objLoop(18).ControlMode = clsB310Loop.ContMode.CM_OFF
            End If
        End If
    End Sub
    Friend Sub SetAirOut(Value As Single)
        mfAirOut = Value
    End Sub
    Friend Sub SetO2Out(Value As Single)
        mfO2Out = Value
    End Sub
    Friend Sub SetN2Out(Value As Single)
        mfN2Out = Value
    End Sub
    Friend Sub SetCO2Out(Value As Single)
        mfCO2Out = Value
    End Sub
    Friend Sub SetOvlyAirOut(Value As Single)
        mfOvlyAirOut = Value
    End Sub
    Friend Sub SetOvlyO2Out(Value As Single)
        mfOvlyO2Out = Value
    End Sub
    Friend Sub SetOvlyN2Out(Value As Single)
        mfOvlyN2Out = Value
    End Sub
    Friend Sub SetOvlyCO2Out(Value As Single)
        mfOvlyCO2Out = Value
    End Sub

    ' SUB: ChangeCtrlConfigItem - Public Property used to change the any of the Control items. Not for loop items
    Public Sub ChangeCtrlConfigItem(Item As ItemType, Value As Object)
        ' Each item updates its field and mirrors it into moCtrlCfg as text. CStr uses the current
        ' culture. A failed CInt, CSng, CBool or CDate throws before that item's field changes.
        ' Item values not listed are ignored.
        If Item = ItemType.VSIZE Then
            mfVesselSize = CSng(Value)
            moCtrlCfg("VesselSize") = CStr(mfVesselSize)
        ElseIf Item = ItemType.UNITNUM Then
            miUnitNumber = CInt(Value)
            moCtrlCfg("UnitNumber") = CStr(miUnitNumber)
        ElseIf Item = ItemType.FMODE Then
            msControllerMode = CStr(Value)
            moCtrlCfg("ReactorMode") = msControllerMode
        ElseIf Item = ItemType.ARCP Then
            msActRecipeFile = CStr(Value)
            moCtrlCfg("ActiveRecipeFile") = msActRecipeFile
        ElseIf Item = ItemType.SRCP Then
            msSavRecipeFile = CStr(Value)
            moCtrlCfg("SaveRecipeFile") = msSavRecipeFile
        ElseIf Item = ItemType.GMIX Then
            ' The integer goes into GasMixMd without a range check and is saved as its number, as
            ' in GasMixMode's setter.
            miGasMixMode = CInt(Value)
            moCtrlCfg("GasMixMode") = CStr(miGasMixMode)
        ElseIf Item = ItemType.OMIX Then
            miOvlyMixMode = CInt(Value)
            moCtrlCfg("OvlyMixMode") = CStr(miOvlyMixMode)
        ElseIf Item = ItemType.MXFLW Then
            mfMixTotalFlow = CSng(Value)
            moCtrlCfg("MaxMixFlow") = CStr(mfMixTotalFlow)
        ElseIf Item = ItemType.MNFLW Then
            mfMixMinFlow = CSng(Value)
            moCtrlCfg("MinMixFlow") = CStr(mfMixMinFlow)
        ElseIf Item = ItemType.MXOVL Then
            mfMaxOvlyFlow = CSng(Value)
            moCtrlCfg("MaxOvlyFlow") = CStr(mfMaxOvlyFlow)
        ElseIf Item = ItemType.MNOVL Then
            mfMinOvlyFlow = CSng(Value)
            moCtrlCfg("MinOvlyFlow") = CStr(mfMinOvlyFlow)
        ElseIf Item = ItemType.OVLMX Then
            mbOvlyMix = CBool(Value)
            If mbOvlyMix Then
                moCtrlCfg("OverlayMix") = "True"
            Else
                moCtrlCfg("OverlayMix") = "False"
            End If
        ElseIf Item = ItemType.GMXP Then
            miGasMixPer = CInt(Value)
            moCtrlCfg("GasMixPeriod") = CStr(miGasMixPer)
        ElseIf Item = ItemType.OVMXP Then
            miGasOvlyMixPer = CInt(Value)
            moCtrlCfg("GasOvlyMixPeriod") = CStr(miGasOvlyMixPer)
        ElseIf Item = ItemType.GMCYC Then
            ' Unlike the GasMixCycleTime and GasMixOffTime properties, GMCYC and GMOFF write the
            ' fields directly and leave miGasMixTimer as it is.
            miGasMixCycleTime = CInt(Value)
            moCtrlCfg("GasMixCycleTime") = CStr(miGasMixCycleTime)
        ElseIf Item = ItemType.GMOFF Then
            miGasMixOffTime = CInt(Value)
            moCtrlCfg("GasMixOffTime") = CStr(miGasMixOffTime)
        ElseIf Item = ItemType.TMFCTP Then
            moCtrlBus.TMFCType = CStr(Value)
            moCtrlCfg("TMFCType") = moCtrlBus.TMFCType
        ElseIf Item = ItemType.TMFC1SN Then
            msTMFC1SerNum = CStr(Value)
            moCtrlCfg("TMFC1SerialNum") = msTMFC1SerNum
        ElseIf Item = ItemType.TMFC2SN Then
            msTMFC2SerNum = CStr(Value)
            moCtrlCfg("TMFC2SerialNum") = msTMFC2SerNum
        ElseIf Item = ItemType.TMFC3SN Then
            msTMFC3SerNum = CStr(Value)
            moCtrlCfg("TMFC3SerialNum") = msTMFC3SerNum
        ElseIf Item = ItemType.TMFC4SN Then
            msTMFC4SerNum = CStr(Value)
            moCtrlCfg("TMFC4SerialNum") = msTMFC4SerNum
        ElseIf Item = ItemType.TMFCOSN Then
            msTMFCOSerNum = CStr(Value)
            moCtrlCfg("OvlySerialNum") = msTMFCOSerNum
        ElseIf Item = ItemType.SCALE Then
            mbScaleOpt = CBool(Value)
            If mbScaleOpt Then
                moCtrlCfg("ScaleOption") = "True"
            Else
                moCtrlCfg("ScaleOption") = "False"
            End If
        ElseIf Item = ItemType.OITLK Then
            mbOITLocked = CBool(Value)
            If mbOITLocked = True Then
                moCtrlCfg("OITLocked") = "True"
            Else
                moCtrlCfg("OITLocked") = "False"
            End If
        ElseIf Item = ItemType.EXHTR Then
            ' Going through ExHtrOn drives module 4 at once. The next unpaused control pass
            ' reassigns it from the vessel type.
            ExHtrOn = CBool(Value)
            If mbExHtrOn Then
                moCtrlCfg("ExhaustHtrOn") = "True"
            Else
                moCtrlCfg("ExhaustHtrOn") = "False"
            End If
        ElseIf Item = ItemType.PSMP Then
            ' The value is written to register 3 of module 8 before the config is recorded. If
            ' that write throws, moCtrlCfg keeps the old rate.
            HdwModules(8).WriteOptopHRegister(3, CInt(Value))
            moCtrlCfg("OptopHSampleRate") = CStr(CInt(Value))
        ElseIf Item = ItemType.AUPHMD Then
            mbRedoxMode = CBool(Value)
            If mbRedoxMode Then
                moCtrlCfg("RedoxMode") = "True"
            Else
                moCtrlCfg("RedoxMode") = "False"
            End If
        ElseIf Item = ItemType.DLOGINT Then
            moCtrlCfg("DatalogSampleRate") = CStr(CLng(Value))
        ElseIf Item = ItemType.VTYPE Then
            msVesselType = CStr(Value)
            moCtrlCfg("VesselType") = msVesselType
        ElseIf Item = ItemType.DTYPE Then
            msDriveType = CStr(Value)
            moCtrlCfg("DriveType") = msDriveType
        ElseIf Item = ItemType.MOTOR Then
            msDriveMotor = CStr(Value)
            moCtrlCfg("DriveMotor") = msDriveMotor
        ElseIf Item = ItemType.SPARGE Then
            msSpargeConfig = CStr(Value)
        ElseIf Item = ItemType.TCTL Then
            msTempCtrl = CStr(Value)
            moCtrlCfg("TempControl") = msTempCtrl
        ElseIf Item = ItemType.BATRUN Then
            ' Starting a batch that is already running leaves the EFT start time alone, so
            ' repeated start requests do not reset EFT.
            If CBool(Value) = True Then
                If mbRunBatch = False Then
                    mbRunBatch = True
                    moCtrlCfg("RunBatch") = "True"
                    mdEFTStartTime = DateTime.Now
                    moCtrlCfg("EFTStartTime") = CStr(mdEFTStartTime)
                End If
            Else
                ' Stopping keeps mdEFTStartTime. EFT reads 0 only because RunBatch is False.
                mbRunBatch = False
                moCtrlCfg("RunBatch") = "False"
            End If
        ElseIf Item = ItemType.EMSVR Then
            mseMailServer = CStr(Value)
            moCtrlCfg("EMailServer") = mseMailServer
        ElseIf Item = ItemType.EMUSER Then
            mseMailUser = CStr(Value)
            moCtrlCfg("EMailUser") = mseMailUser
        ElseIf Item = ItemType.EMPW Then
            ' Stored as given. HandleEMailAlarm subtracts DOCasc from every character, so this
            ' item expects each character already raised by DOCasc.
            mseMailPW = CStr(Value)
            moCtrlCfg("EMailPassword") = mseMailPW
        ElseIf Item = ItemType.EMLST Then
            mseMailToList = CStr(Value)
            moCtrlCfg("EMailToList") = mseMailToList
        ElseIf Item = ItemType.EMSNDR Then
            mseMailSender = CStr(Value)
            moCtrlCfg("EMailSender") = mseMailSender
        ElseIf Item = ItemType.SMSLST Then
            msSMSToList = CStr(Value)
            moCtrlCfg("SMSToList") = msSMSToList
        ElseIf Item = ItemType.EMPORT Then
            mieMailPort = CInt(Value)
            moCtrlCfg("EMailServerPort") = CStr(mieMailPort)
        ElseIf Item = ItemType.EMSEC Then
            mbeMailSecure = CBool(Value)
            If mbeMailSecure = True Then
                moCtrlCfg("EMailSecureLogon") = "True"
            Else
                moCtrlCfg("EMailSecureLogon") = "False"
            End If
        ElseIf Item = ItemType.LVL1MD Then
            msLvl1AlmMode = CStr(Value)
            moCtrlCfg("Level1AlarmMode") = msLvl1AlmMode
        ElseIf Item = ItemType.LVL2MD Then
            msLvl2AlmMode = CStr(Value)
            moCtrlCfg("Level2AlarmMode") = msLvl2AlmMode
        ElseIf Item = ItemType.LVL3MD Then
            msLvl3AlmMode = CStr(Value)
            moCtrlCfg("Level3AlarmMode") = msLvl3AlmMode
        ElseIf Item = ItemType.LVL1SD Then
            miLvl1ShutDnMask = CLng(Value)
            moCtrlCfg("Level1ShutDnMask") = CStr(miLvl1ShutDnMask)
        ElseIf Item = ItemType.LVL2SD Then
            miLvl2ShutDnMask = CLng(Value)
            moCtrlCfg("Level2ShutDnMask") = CStr(miLvl2ShutDnMask)
        ElseIf Item = ItemType.LVL3SD Then
            miLvl3ShutDnMask = CLng(Value)
            moCtrlCfg("Level3ShutDnMask") = CStr(miLvl3ShutDnMask)
        ElseIf Item = ItemType.LVL1AUD Then
            mbLvl1Aud = CBool(Value)
            moCtrlCfg("Level1Audible") = CStr(mbLvl1Aud)
        ElseIf Item = ItemType.LVL2AUD Then
            mbLvl2Aud = CBool(Value)
            moCtrlCfg("Level2Audible") = CStr(mbLvl2Aud)
        ElseIf Item = ItemType.LVL3AUD Then
            mbLvl3Aud = CBool(Value)
            moCtrlCfg("Level3Audible") = CStr(mbLvl3Aud)
        ElseIf Item = ItemType.LVL1NFY Then
            mbLvl1Notify = CBool(Value)
            moCtrlCfg("Level1Notify") = CStr(mbLvl1Notify)
        ElseIf Item = ItemType.LVL2NFY Then
            mbLvl2Notify = CBool(Value)
            moCtrlCfg("Level2Notify") = CStr(mbLvl2Notify)
        ElseIf Item = ItemType.LVL3NFY Then
            mbLvl3Notify = CBool(Value)
            moCtrlCfg("Level3Notify") = CStr(mbLvl3Notify)
        ElseIf Item = ItemType.LVL1SENS Then
            Level1Sensitivity = CSng(Value)
            moCtrlCfg("Level1Sensitivity") = CStr(Level1Sensitivity)
        ElseIf Item = ItemType.LVL2SENS Then
            Level2Sensitivity = CSng(Value)
            moCtrlCfg("Level2Sensitivity") = CStr(Level2Sensitivity)
        ElseIf Item = ItemType.LVL3SENS Then
            Level3Sensitivity = CSng(Value)
            moCtrlCfg("Level3Sensitivity") = CStr(Level3Sensitivity)
        ElseIf Item = ItemType.LVL1ACK Then
            ' The acknowledge items ignore Value; any value acknowledges.
            Level1AckAlarm = True
        ElseIf Item = ItemType.LVL2ACK Then
            Level2AckAlarm = True
        ElseIf Item = ItemType.LVL3ACK Then
            Level3AckAlarm = True
        ElseIf Item = ItemType.HTRHL Then
            HeaterHighLimit = CSng(Value)
            moCtrlCfg("HeaterHighLimit") = CStr(HeaterHighLimit)
        ElseIf Item = ItemType.HTRLL Then
            HeaterLowLimit = CSng(Value)
            moCtrlCfg("HeaterLowLimit") = CStr(HeaterLowLimit)
        ElseIf Item = ItemType.HTRRST Then
            HeaterLowReset = CSng(Value)
            moCtrlCfg("HeaterLowReset") = CStr(HeaterLowReset)
        ElseIf Item = ItemType.IPADDR Then
            ' Goes through IPString, which writes SetIPAddr.bat. The address is not recorded in
            ' moCtrlCfg.
            IPString = CStr(Value)
        ElseIf Item = ItemType.UNITRT Then
            UnitRunTime = CDate(Value)
            ' From here down, the caller's value is saved with CStr(Value) rather than the
            ' converted field. For example a Value of "1.50" is saved as "1.50".
            moCtrlCfg("UnitRunTime") = CStr(Value)
        ElseIf Item = ItemType.AC100MD Then
            AutoCal100Mode = CStr(Value)
            moCtrlCfg("AutoCal100Mode") = CStr(Value)
        ElseIf Item = ItemType.ACZEROMD Then
            AutoCalZeroMode = CStr(Value)
            moCtrlCfg("AutoCalZeroMode") = CStr(Value)
        ElseIf Item = ItemType.ACAGITSP Then
            AutoCalAgitSP = CSng(Value)
            moCtrlCfg("AutoCalAgitSP") = CStr(Value)
        ElseIf Item = ItemType.ACFLOWSP Then
            AutoCalFlowSP = CSng(Value)
            moCtrlCfg("AutoCalFlowSP") = CStr(Value)
        ElseIf Item = ItemType.ACTEMPSP Then
            AutoCalTempSP = CSng(Value)
            moCtrlCfg("AutoCalTempSP") = CStr(Value)
        ElseIf Item = ItemType.ACFACTOR Then
            AutoCalFactor = CSng(Value)
            moCtrlCfg("AutoCalFactor") = CStr(Value)
        ElseIf Item = ItemType.ACLPNUM Then
            AutoCalLpNum = CInt(Value)
            moCtrlCfg("AutoCalLpNum") = CStr(Value)
        ElseIf Item = ItemType.ACPOLMINS Then
            AutoCalPolMins = CInt(Value)
            moCtrlCfg("AutoCalPolMins") = CStr(Value)
        ElseIf Item = ItemType.ACSTATE Then
            AutoCalState = CInt(Value)
            moCtrlCfg("AutoCalState") = CStr(Value)
        ElseIf Item = ItemType.UNITFACTDEFAULT Then
            UnitFactDefault = CInt(Value)
            moCtrlCfg("UnitFactDefault") = CStr(Value)
        ElseIf Item = ItemType.UNITPMTIME Then
            UnitPMTime = CInt(Value)
            moCtrlCfg("UnitPMTime") = CStr(Value)
        ElseIf Item = ItemType.USERPMTIME1 Then
            UserPMTime1 = CInt(Value)
            moCtrlCfg("UserPMTime1") = CStr(Value)
        ElseIf Item = ItemType.USERPMTIME2 Then
            UserPMTime2 = CInt(Value)
            moCtrlCfg("UserPMTime2") = CStr(Value)
        ElseIf Item = ItemType.PMNOTIFY Then
            PrevMaintNotifyEnabled = CBool(Value)
            If PrevMaintNotifyEnabled = True Then
                moCtrlCfg("EnablePMNotify") = "True"
            Else
                moCtrlCfg("EnablePMNotify") = "False"
            End If
        End If
    End Sub
    ' PROPERTY: ControThreadRate - Read/Write Integer
    Public Property ControlTimerInterval As Integer
        Get
            Return mControlInterval
        End Get
        Set(value As Integer)
            ' mCtrlMutex and the timer exist only for controller numbers 0 to 3. Taking the mutex
            ' keeps the period from changing in the middle of a control pass.
            mCtrlMutex.WaitOne()
            mControlInterval = value
            ' Due time and period both become value. Setting 1000 gives the first pass after 1 s
            ' and one pass per second after that. This setter is what starts the timer created
            ' stopped in New.
            If objControlTmr IsNot Nothing Then objControlTmr.Change(value, value)
            mCtrlMutex.ReleaseMutex()
        End Set
    End Property
    ' PROPERTY: ControlPassCount - ReadOnly Integer
    Public ReadOnly Property ControlPassCount As Long
        Get
            Return mControlPassCount
        End Get
    End Property
    ' PROPERTY: ModMsgCount - ReadOnly Integer
    Public ReadOnly Property ModMsgCount As Long
        Get
            Return mModMsgCount
        End Get
    End Property
    ' PROPERTY: AFSMsgCount - ReadOnly Integer
    Public ReadOnly Property AFSMsgCount As Long
        Get
            Return mAFSMsgCount
        End Get
    End Property

    ' PROPERTY: ControlThreadStat - ReadOnly Boolean indicating control  thread
    ' is running.
    Public ReadOnly Property ControlThreadStat As Boolean
        Get
            Return mbControlFlag
        End Get
    End Property
    ' PROPERTY: ProcModStat - ReadOnly Boolean indicating control  thread
    ' is running.
    Public ReadOnly Property ProcModStat As Boolean
        Get
            Return mProcModMsg
        End Get
    End Property
    ' PROPERTY: ProcAFSStat - ReadOnly Boolean indicating control  thread
    ' is running.
    Public ReadOnly Property ProcAFSStat As Boolean
        Get
            Return mProcAFSMsg
        End Get
    End Property
    ' PROPERTY: CtrlConfig - ReadOnly dictionary holding the control configuration items
    Public ReadOnly Property CtrlConfig As Generic.Dictionary(Of String, String)
        Get
            Return moCtrlCfg
        End Get
    End Property
    ' PROPERTY: FactoryDefaults - ReadOnly dictionary holding the factory default items
    Public ReadOnly Property FactoryDefaults As Generic.Dictionary(Of String, String)
        Get
            Return moFactDef
        End Get
    End Property
    ' PROPERTY: AlarmLog - ReadOnly String holding the contents of the alarm log file
    Public ReadOnly Property AlarmLog As String
        Get
            ' The file is read from disk on every access. If the file is missing, the StreamReader
            ' exception reaches the caller.
            Dim oReader As New IO.StreamReader(moCtrlBus.ActiveDir & "AlarmLog.xml")
            Dim sLog As String = oReader.ReadToEnd()
            oReader.Close()
            Return sLog
        End Get
    End Property
    ' SUB: PurgeAlarms - Clears the alarm log
    Public Sub PurgeAlarms()
        ' Controllers numbered 4 or above have no alarm log, so this does nothing for them.
        If moAlmLog IsNot Nothing Then
            moAlmLog.Purge()
        End If
    End Sub
    ' FUNCTION: GetDefault - Returns the factory default for an item of a loop type.
    ' Factory default keys are built as Item-Loop-Vessel-Drive-Temp-Size-Range[-Mode],
    ' XX matches any value
    Public Function GetDefault(Item As String, LoopType As clsB310Loop.LpType, LpNum As Integer) As String
        Dim sMode As String
        Dim sLoop As String
        Dim sVessel As String
        Dim sDrive As String
        Dim sTemp As String
        Dim sSize As String
        Dim sRange As String
        Dim iPos As Integer
        Dim sRest As String
        Dim sField As String
        Dim bFound As Boolean
        Dim sValue As String
        ' Keys look like Item-Loop-Vessel-Drive-Temp-Size-Range or
        ' Item-Loop-Vessel-Drive-Temp-Size-Range-Mode. For example "PG-PH-AC-DIR-JKT-7.5-LOW-FM".
        ' Mode is "FM" for Fermentation in any letter case, and "CC" otherwise.
        If UCase(msControllerMode) = "FERMENTATION" Then
            sMode = "FM"
        Else
            sMode = "CC"
        End If
        Select Case LoopType
            Case clsB310Loop.LpType.LT_AGIT
                sLoop = "AGIT"
            Case clsB310Loop.LpType.LT_TEMP
                sLoop = "TEMP"
            Case clsB310Loop.LpType.LT_PH, clsB310Loop.LpType.LT_DGPH
                sLoop = "PH"
            Case clsB310Loop.LpType.LT_SSPH
                sLoop = "SSPH"
            Case clsB310Loop.LpType.LT_DO, clsB310Loop.LpType.LT_SSDO, clsB310Loop.LpType.LT_DGDO
                sLoop = "DO"
            Case clsB310Loop.LpType.LT_DGC2
                sLoop = "CO2"
            Case clsB310Loop.LpType.LT_GAS
                sLoop = "GAS"
            Case clsB310Loop.LpType.LT_GASOVLY
                sLoop = "OVLGAS"
            Case clsB310Loop.LpType.LT_FS_PUMP
                sLoop = "FSPUMP"
            Case clsB310Loop.LpType.LT_VSPUMP
                sLoop = "VSPUMP"
            Case clsB310Loop.LpType.LT_FOAM
                sLoop = "FOAM"
            Case clsB310Loop.LpType.LT_LEVEL
                sLoop = "LEVEL"
            Case clsB310Loop.LpType.LT_ANALOG
                ' An analog loop at number 18 is the overlay TMFC. Every other analog loop uses
                ' the "TMFC" keys.
                If LpNum = 18 Then
                    sLoop = "OVLTMFC"
                Else
                    sLoop = "TMFC"
                End If
            Case clsB310Loop.LpType.LT_MTSCALE
                sLoop = "MTS"
            Case clsB310Loop.LpType.LT_PRESSURE
                sLoop = "PRESS"
            Case clsB310Loop.LpType.LT_REDOX, clsB310Loop.LpType.LT_DGRX
                sLoop = "REDOX"
            Case clsB310Loop.LpType.LT_SERIAL
                sLoop = "SERIAL"
            Case clsB310Loop.LpType.LT_AUXANALOG
                sLoop = "AUXANALOG"
            Case Else
                sLoop = "NA"
        End Select
        ' Any vessel type other than exactly "Autoclavable", including Nothing, matches "SU" keys.
        ' In the same way, any drive type other than "Direct" matches "MAG".
        If msVesselType = "Autoclavable" Then
            sVessel = "AC"
        Else
            sVessel = "SU"
        End If
        If msDriveType = "Direct" Then
            sDrive = "DIR"
        Else
            sDrive = "MAG"
        End If
        ' Any other TempControl leaves sTemp unset, so only an "XX" temperature field can match.
        If msTempCtrl = "Jacketed" Then
            sTemp = "JKT"
        ElseIf msTempCtrl = "SS Dish" Then
            sTemp = "SSD"
        ElseIf msTempCtrl = "Heat Blanket" Then
            sTemp = "HB"
        End If
        ' Several sizes map to other key sizes. For example 1 uses the 2.5 keys, 3 uses 5, 5 uses
        ' 7.5, 10 uses 14 and 50 uses 60. Any size not listed uses 50.
        If mfVesselSize = 1.5 Then
            sSize = "1.5"
        ElseIf mfVesselSize = 2.5 Or mfVesselSize = 1 Then
            sSize = "2.5"
        ElseIf mfVesselSize = 3 Then
            sSize = "5"
        ElseIf mfVesselSize = 3.5 Then
            sSize = "3.5"
        ElseIf mfVesselSize = 4 Then
            sSize = "4"
        ElseIf mfVesselSize = 7.5 Or mfVesselSize = 5 Then
            sSize = "7.5"
        ElseIf mfVesselSize = 14 Or mfVesselSize = 10 Then
            sSize = "14"
        ElseIf mfVesselSize = 10.5 Then
            sSize = "10.5"
        ElseIf mfVesselSize = 12 Then
            sSize = "12"
        ElseIf mfVesselSize = 50 Then
            sSize = "60"
        Else
            sSize = "50"
        End If
        ' A TMFC range above 2 selects "HIGH" keys. The default range of 0 selects "LOW".
        If mfTMFCRange > 2 Then
            sRange = "HIGH"
        Else
            sRange = "LOW"
        End If
        bFound = False
        sValue = ""
        ' The first key the enumeration yields that matches wins. Each field must be non-empty,
        ' because iPos > 1 is required. "XX" matches any vessel, drive, temperature, size, range
        ' or mode.
        For Each sKey As String In moFactDef.Keys
            iPos = InStr(sKey, "-")
            If iPos > 1 Then
                sField = Left(sKey, iPos - 1)
                sRest = Right(sKey, Len(sKey) - iPos)
                If sField = Item Then
                    iPos = InStr(sRest, "-")
                    If iPos > 1 Then
                        sField = Left(sRest, iPos - 1)
                        sRest = Right(sRest, Len(sRest) - iPos)
                        If sField = sLoop Then
                            iPos = InStr(sRest, "-")
                            If iPos > 1 Then
                                sField = Left(sRest, iPos - 1)
                                sRest = Right(sRest, Len(sRest) - iPos)
                                If sField = sVessel Or sField = "XX" Then
                                    iPos = InStr(sRest, "-")
                                    If iPos > 1 Then
                                        sField = Left(sRest, iPos - 1)
                                        sRest = Right(sRest, Len(sRest) - iPos)
                                        If sField = sDrive Or sField = "XX" Then
                                            iPos = InStr(sRest, "-")
                                            If iPos > 1 Then
                                                sField = Left(sRest, iPos - 1)
                                                sRest = Right(sRest, Len(sRest) - iPos)
                                                If sField = sTemp Or sField = "XX" Then
                                                    iPos = InStr(sRest, "-")
                                                    If iPos > 1 Then
                                                        sField = Left(sRest, iPos - 1)
                                                        sRest = Right(sRest, Len(sRest) - iPos)
                                                        If sField = sSize Or sField = "XX" Then
                                                            iPos = InStr(sRest, "-")
                                                            If iPos > 1 Then
                                                                sField = Left(sRest, iPos - 1)
                                                                sRest = Right(sRest, Len(sRest) - iPos)
                                                                If sField = sRange Or sField = "XX" Then
                                                                    sField = sRest
                                                                    ' The mode field is everything after the seventh
                                                                    ' "-". A key with extra dashes there never matches.
                                                                    If sField = sMode Or sField = "XX" Then
                                                                        bFound = True
                                                                        sValue = moFactDef(sKey)
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            Else
                                                                ' A seven-field key has no mode field and matches
                                                                ' either mode.
                                                                sField = sRest
                                                                If sField = sRange Or sField = "XX" Then
                                                                    bFound = True
                                                                    sValue = moFactDef(sKey)
                                                                    Exit For
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        If bFound Then
            ' the TMFC high setpoint limit can not exceed the TMFC range
            If sLoop = "TMFC" And Item = "SH" AndAlso CSng(sValue) > mfTMFCRange Then
                sValue = CStr(mfTMFCRange)
            End If
            Return sValue
        ElseIf Item = "PG" Or Item = "IG" Or Item = "DG" Or Item = "DB" Then
            Return "0"
        ElseIf Item = "NC" Then
            Return "100"
        ElseIf Item = "SL" Then
            Return "0"
        ElseIf Item = "SH" Then
            If sLoop = "FSPUMP" Or sLoop = "VSPUMP" Or sLoop = "AUXANALOG" Then
                Return "10000"
            Else
                Return "100"
            End If
        Else
            Return "0"
        End If
    End Function
    ' CONSTANTS: ItemTypes as used in the IDealo project
    Public Enum ItemType As Short
        ''' <summary>
        ''' Callers pass these numbers as Item. ChangeCtrlConfigItem acts on only some of them and
        ''' silently ignores the rest.
        ''' </summary>
        PV = 1
        SP = 2
        OU = 3
        MD = 4
        UN = 5
        NM = 6
        RW = 7
        TF = 8
        AL = 9
        AK = 10
        AN = 11
        LT = 12
        PVS = 13
        FPG = 14
        FIG = 15
        FDG = 16
        FNC = 17
        FDB = 18
        FSL = 19
        FSH = 20
        SWVER = 21
        CTRLNM = 22
        UNITNUM = 23
        CFGFILE = 24
        ALARMLOG = 25
        HDWMODNAME = 26
        HDWPRBINFO = 27  ' returns p-pointer ID, sensitivity, error, serial number
        HDWPRBCAL = 28
        HDWMODINFO = 29
        HDWMODTYPE = 30
        HDWMODACT = 31
        HDWMODGOOD = 32
        HDWMODERR = 33
        HDWMODTMFC = 34
        HDWDEV1OUT = 35
        ''' <summary>
        ''' Values 36 to 49 and 52 to 65 have no name here, and nothing else in this enum uses them.
        ''' </summary>
        HDWDEV16OUT = 50
        HDWDEV1OVR = 51
        HDWDEV16OVR = 66
        HDWTMFCMODEL = 67
        HDWTMFCID = 68
        HDWTMFCTURNDN = 69
        HDWTMFCCALP = 70
        HDWPRECAL = 71
        EWFSIZE = 75
        DLOGSTART = 78
        DLOGEND = 79
        DLOGINT = 80
        DLOGRDINT = 81
        UTYPE = 82
        FMODE = 83
        VSIZE = 84
        GMIX = 85
        REBOOT = 86
        MXFLW = 87
        MNFLW = 88
        OVLMX = 89
        OVTMFC = 90
        GMCYC = 91
        GMOFF = 92
        TMFCTP = 93
        OITLK = 94
        SCALE = 95
        EXHTR = 96
        AUXPH = 97
        AUPHMD = 98
        PSMP = 99
        NMTMFC = 100
        VTYPE = 101
        DTYPE = 102
        TCTL = 103
        GMXP = 104
        OVMXP = 105
        TMFCRG = 106
        OVLYRG = 107
        TMFC1SN = 108
        TMFC2SN = 109
        TMFC3SN = 110
        TMFC4SN = 111
        TMFCOSN = 112
        ARCP = 113
        SRCP = 114
        RLST = 115
        STRCP = 116
        OMIX = 117
        EFTSTTIME = 118
        BATRUN = 119
        IPADDR = 120
        SVRTIME = 121
        EFT = 122
        EMSVR = 123
        EMUSER = 124
        EMPW = 125
        EMPORT = 126
        EMSEC = 127
        EMSNDR = 128
        EMLST = 129
        SMSLST = 130
        LVL1 = 131
        LVL2 = 132
        LVL3 = 133
        LVL1MD = 134
        LVL2MD = 135
        LVL3MD = 136
        LVL1SD = 137
        LVL2SD = 138
        LVL3SD = 139
        LVL1ACK = 140
        LVL2ACK = 141
        LVL3ACK = 142
        LVL1AUD = 143
        LVL2AUD = 144
        LVL3AUD = 145
        PRGALM = 146
        HDWRAWIN1 = 147   ' returns voltage from i/o 1000 input 1
        ''' <summary>
        ''' Values 148 to 153 have no name here, and nothing else in this enum uses them.
        ''' </summary>
        HDWRAWIN8 = 154   ' returns voltage from i/o 1000 input 8
        MOTOR = 155
        SPARGE = 156
        LVL1SENS = 157
        LVL2SENS = 158
        LVL3SENS = 159
        MXOVL = 160  ' max overlay flow
        MNOVL = 161  ' min overlay flow
        UPORT = 162  ' unused serial ports
        CLIST = 163  ' connection list
        CREF = 164   ' connection refresh (closes connection if <0, updates connection timer if >0
        HTRHL = 165 ' heater high limit
        HTRLL = 166 ' heater low limit
        HTRRST = 167    ' heater low limit reset
        LVL1NFY = 168   ' notify via email level 1
        LVL2NFY = 169   ' notify via email level 2
        LVL3NFY = 170   ' notify via email level 3
        TRNDCFG = 171   ' trend chart config name 
        RSTFACT = 172   ' Reset pid params
        UNITRT = 173    ' Logged operating time
        ACZEROMD = 174  ' Autocalibration zero mode
        AC100MD = 175   ' Autocalibration 100% mode
        ACFACTOR = 176  ' Autocalibration factor
        ACSTATE = 177   ' Autocalibration State
        ACPOLMINS = 178 ' Autocalibration Polarization time
        ACLPNUM = 179   ' Autocalibration lp number
        ' analytical sensor calibration items
        SNSCALSTART = 76 ' Analytical sensor calibration start
        SNSCALDATE = 180
        SNSCALPAR0 = 181
        SNSCALPAR1 = 182
        SNSCALPAR2 = 183
        SNSCALPAR3 = 184
        SNSCALPAR4 = 185
        SNSCALPAR5 = 186
        SNSCALPAR6 = 187
        SNSCALPAR7 = 188
        SNSCALPAR8 = 189
        SNSCALPAR9 = 190
        SNSCALPAR10 = 191
        SNSCALPAR11 = 192
        SNSCALPAR12 = 193
        SNSCALPAR13 = 194
        SNSCALPAR14 = 195
        SNSCALCOMMIT = 196
        ACAGITSP = 197 ' Autocalibration agitator SP
        ACFLOWSP = 198 ' Autocalibration total gas sp flow
        ACTEMPSP = 199 ' Autocalibration temp sp
        UNITPMTIME = 200 ' time for 12 other PMs in cycles
        USERPMTIME1 = 201 ' time for user one PMs in cycles
        USERPMTIME2 = 202 ' time for user two PMs in cycles
        PMNOTIFY = 203 ' Whether or not an email should be sent out when cycles has reached PMTime
        SERDRVSTAT = 204 ' Serial drivers update
        CLIENTSWVER = 205 ' Client that sends swversion
        ACTIME = 206 'Autocalibration time
        ACSTAB = 207 'Autocalibration stable
        HEALTH = 208 'Control loop health ping
        UNITFACTDEFAULT = 209 ' FactDefault for a unit
        CFG = 300        ' control configuration set.
        ' Data item for datalog and trend screen.  Access necessitates a pointer to the
        ' associated loop
        DLOGPV = 1000
        DLOGSP = 1001
    End Enum
    ' CONSTANTS: Cascade state variables
    Public Const DOCasc As Int32 = &H80
    Public Const PHCasc As Int32 = &H81
    Public Const RDCasc As Int32 = &H82
    Public Const C2Casc As Int32 = &H83

    ''' <summary>
    ''' The values are implicit: GMOff = 0 through Gas4 = 5. They are stored as numbers in
    ''' moCtrlCfg, so reordering changes what saved configs mean.
    ''' </summary>
    Public Enum GasMixMd
        GMOff
        Gas3
        N2Enrh
        O2Enrh
        GMOn
        Gas4
    End Enum

    ' Gas mixing modes as the sparge and overlay mix code names them; the numbers are those of
    ' GasMixMode / OvlyMixMode (GasMixMd), which clsTCPModbus sets to 4 when a gas loop is switched.
    Public Enum OvlyMixModes
        MM_MIX_OFF = 0
        MM_MIX_PH_CASC_TO_PID = 1
        MM_MIX_NH3_NON_CASC = 2
        MM_MIX_O2_ENRICH = 3
        MM_MIX_QUAVOVEX_LINK = 4
        MM_MIX_PH_CASC_TO_PID_N2 = 5
    End Enum

    ' Loop numbers of the sparge solenoid gas loops (LoopNumber GASFLOW2 to GASFLOW4).
    Public Enum SolLpCnst
        SC_O2 = 15
        SC_N2 = 16
        SC_CO2 = 17
    End Enum

    ' Loop numbers of the overlay gas loops (LoopNumber OVLYGAS1 to OVLYGAS4).
    Public Enum GasLpCnst
        GC_AIR = 19
        GC_O2 = 20
        GC_N2 = 21
        GC_CO2 = 22
    End Enum

    ' Hardware module index that takes the optical pH calibration buffer (module type 8).
    Public Enum AnalogLpCnst
        AC_ANALOG = 8
    End Enum

    ' SendCal flag index of the optical pH calibration.
    Public Enum AnalogLp_Cal_Type
        pH = 0
    End Enum


    ' CONSTANTS: CalStates as used in the IDealo project
    Public Enum CalState
        ''' <summary>
        ''' ControlTimer treats values strictly between CAL_IDLE and CAL_DONE as in progress and
        ''' restarts them at CAL_POLARIZE. The phases must stay numbered 1 to 6, and the error codes
        ''' must stay outside that range.
        ''' </summary>
        CAL_IDLE = &H0
        CAL_POLARIZE = &H1
        CAL_STABLE = &H2
        CAL_ZEROWAIT = &H3
        CAL_ZERO = &H4
        CAL_100WAIT = &H5
        CAL_100 = &H6
        CAL_DONE = &H7

        CAL_ERR_TEMP = &H8
        CAL_ERR_POL = &H9
        CAL_ERR_SZERO = &HA 'failed to stabilize at zero
        CAL_ERR_ZERO = &HB
        CAL_ERR_S100 = &HC 'failed to stabilize at 100
        CAL_ERR_100 = &HD
        CAL_ERR_PRB = &H100000
    End Enum

    '   PRIVATE VARIABLES
    ' MODULE VARIABLES
    Private moCtrlBus As clsB310ControlBus
    Private moSeqCtrlr As Object = Nothing
    Private moTCPModbus As clsTCPModbus

    Private miControlNumber As Integer
    Private mbActive As Boolean
    Private mbAudAlarm As Boolean
    Private miNumModules As Integer
    Private miNumLoops As Integer
    Private mbOvlyTMFC As Boolean
    Private mbOvlyMix As Boolean
    Private mbOvlSvcOverride As Boolean = False
    ' CONTAINED OBJECT VARIABLES
    Private objLoop(31) As clsB310Loop
    ''' <summary>
    ''' objHdwModule(14) holds 15 modules (0 to 14), and objLoop(31) above it holds 32 loops (0 to
    ''' 31).
    ''' </summary>
    Private objHdwModule(14) As clsB310HdwModule
    Private objControlTmr As Threading.Timer
    ' Module data items
    Private mfPHOut As Single
    Private mfDOOut As Single
    Private mfRDOut As Single
    Private mfC2Out As Single
    Private mfO2ENOut As Single
    Private mfO2ENOvlyOut As Single
    Private mfAirOut As Single
    Private mfO2Out As Single
    Private mfN2Out As Single
    Private mfCO2Out As Single
    Private mfOvlyAirOut As Single
    Private mfOvlyO2Out As Single
    Private mfOvlyN2Out As Single
    Private mfOvlyCO2Out As Single
    Private mfCO2Mult As Single
    Private miGasMixPer As Integer
    Private miCO2Duty As Integer
    Private miN2Duty As Integer
    Private miO2Duty As Integer
    Private miAirDuty As Integer
    Private miGasOvlyMixPer As Integer
    Private miCO2OvlyDuty As Integer
    Private miN2OvlyDuty As Integer
    Private miO2OvlyDuty As Integer
    Private miAirOvlyDuty As Integer
    Private mfOvlCO2Max As Single
    Private miTrendPer As Integer
    Private miOperMode As Integer
    Private msUnitName As String
    Private miUnitType As Integer = -1
    Private msMainVersion As String
    Private mbControlFlag As Boolean
    Private mbLoopActive As Boolean
    ' the moStateObj holds state information to the Control Timer function
    Private moStateObj As StateObject
    Private mfMixTotalFlow As Single
    Private mfMixMinFlow As Single
    Private mfMinOvlyFlow As Single
    Private mfMaxOvlyFlow As Single
    Private miGasMixMode As GasMixMd
    Private miOvlyMixMode As GasMixMd
    Private miGasMixCycleTime As Integer
    Private miGasMixOffTime As Integer
    Private miGasMixTimer As Integer
    Private msControllerMode As String
    Private mbOITLocked As Boolean = False
    Private mbVesselLight As Boolean = False
    Private mbPauseControlThread As Boolean
    ''' <summary>
    ''' ControlTimer wraps this to 0 after 3600, so it reads 0 to 3600.
    ''' </summary>
    Private mControlPassCount As Long = 0
    Private mControlInterval As Integer = 1000
    Private mModMsgCount As Long = 0
    Private mAFSMsgCount As Long = 0
    Private mScadaPriority As String
    Private mProcModMsg As Boolean
    Private mProcAFSMsg As Boolean
    Private mModThreadCount As Integer
    ' Configuration data items
    Private mbExHtrOn As Boolean = False
    Private mbMaintMode As Boolean = False
    Private miUnitNumber As Integer = 0
    ' Hardware module items
    Private mbHdwModuleActive(14) As Boolean
    Private mfVesselSize As Single
    Private msVesselType As String
    Private msDriveType As String
    Private msDriveMotor As String
    Private msTempCtrl As String
    Private msActRecipeFile As String
    Private msSavRecipeFile As String
    Private mbScaleOpt As Boolean = False
    Private mbRedoxMode As Boolean = False
    Private moCtrlCfg As Generic.Dictionary(Of String, String)
    ' moFactDef - holds values that are factory (TMFC type) dependent
    Private moFactDef As Generic.Dictionary(Of String, String)
    Private moAlmLog As clsAlarmLog
    Private mfTMFCRange As Single = 0.0
    Private mfOvlyRange As Single = 0.0
    Private mbOvlTMFC As Boolean = False
    ''' <summary>
    ''' Starts at 1. The first NumTMFCs read that finds another count records it and sets
    ''' HardwareChanged.
    ''' </summary>
    Private miNumTMFCs As Integer = 1
    Private mbHdwChanged As Boolean = False
    Private msTMFC1SerNum As String
    Private msTMFC2SerNum As String
    Private msTMFC3SerNum As String
    Private msTMFC4SerNum As String
    Private msTMFCOSerNum As String
    Private mdEFTStartTime As Date
    Private mbRunBatch As Boolean
    Private mseMailServer As String
    Private mseMailUser As String
    Private mseMailPW As String
    Private mieMailPort As Integer
    Private mbeMailSecure As Boolean
    Private mseMailSender As String
    Private mseMailToList As String
    Private msSMSToList As String
    Private msLvl1AlmMode As String
    Private msLvl2AlmMode As String
    Private msLvl3AlmMode As String
    Private miLvl1ShutDnMask As Long
    Private miLvl2ShutDnMask As Long
    Private miLvl3ShutDnMask As Long
    ''' <summary>
    ''' The repost counters run from 0 to 300. At 300 the matching LevelNAckAlarm getter reads
    ''' False.
    ''' </summary>
    Private miLvl1RepostCount As Integer
    Private miLvl2RepostCount As Integer
    Private miLvl3RepostCount As Integer
    Private mbLvl1Aud As Boolean
    Private mbLvl2Aud As Boolean
    Private mbLvl3Aud As Boolean
    Private mbLvl1Notify As Boolean
    Private mbLvl2Notify As Boolean
    Private mbLvl3Notify As Boolean
    Private msSpargeConfig As String
    Private mbAlarmFlag As Boolean = False
    Private mdPowerUpDate As Date
    Private mfHeaterHighLimit As Single
    Private mfHeaterLowLimit As Single
    Private mfHeaterLowReset As Single
    Private mbHtrHighSD As Boolean
    Private mbHtrLowSD As Boolean
    Private mfO2Linearity As Single
    Private msIPString As String
    Private mbIPAddrError As Boolean = False
    Private mdRunTime As DateTime
    Private mdEWFSize As Double
    Private msAutoCal100Mode As String
    Private msAutoCalZeroMode As String
    Private miAutoCalState As Integer
    Private miAutoCalLpNum As Integer
    Private miAutoCalPolMins As Integer
    Private mfAutoCalFactor As Single
    Private mfAutoCalAgitSP As Single
    Private mfAutoCalFlowSP As Single
    Private mfAutoCalTempSP As Single
    Private miAutoCalAllStable As Integer = 0
    ' items for current entries
    Private mfOptoDOPhi0Cor(3) As Single
    Private mfOptoDOPhi0Ref(3) As Single
    ' Loop maintenance settings
    Private miUnitPMTime As Integer
    Private miUserPMTime1 As Integer
    Private miUserPMTime2 As Integer
    Private mbPMNotify As Boolean
    Private miUnitFactDefault As Integer
End Class
