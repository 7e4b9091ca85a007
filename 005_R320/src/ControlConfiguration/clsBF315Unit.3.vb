' Exposes the unit's operator-configurable settings as properties and forwards each change
' outward. Most setters follow the same three steps in order. First they update the private
' backing field, then store a string copy under a config key in _controlConfig, then call
' WriteUnitCfgItem with that key and the raw typed value. This keeps the getter, the cached
' configuration and the outgoing write in step. Read-only properties only return fields this part
' never assigns. ChangeSetpoint writes a loop setpoint directly, and FillFactoryDefaults rebuilds
' moFactDef from the FACTORY_DEFAULTS group of the XML text returned by ReadConfigFile.
Imports R320
Imports System.Xml
Imports xmldanet
Imports System.IO

Namespace Global.R320
Partial Public Class clsBF315Unit : Implements IDisposable

#Region "UI Configurable Items"
    ''' <summary>
    ''' Read-only: returns msClientList as last stored; nothing here assigns it, so UI code cannot
    ''' change the client list through this property.
    ''' </summary>
    ReadOnly Property ClientConnectionList() As String
        Get
            Return msClientList
        End Get
    End Property
    ''' <summary>
    ''' Sends the client name unchanged under the "RefreshConnection" key; unlike the property
    ''' setters, no local field or _controlConfig entry is touched, so the change exists only in the
    ''' outgoing write.
    ''' </summary>
    Public Sub RefreshClient(ByVal ClientName As String)
        'When UI client change is detected by OIT use to push it
        'back out to vessel connection.
        WriteUnitCfgItem("RefreshConnection", ClientName)
    End Sub
    ''' <summary>
    ''' Uses the same "RefreshConnection" key as RefreshClient and marks a removal only by a leading
    ''' minus, so "Bench2" is sent as "-Bench2"; the two calls differ only by that first character.
    ''' </summary>
    Public Sub RemoveClient(ByVal ClientName As String)
        'When UI client goes offline use to push it
        'back out to vessel connection.
        WriteUnitCfgItem("RefreshConnection", "-" & ClientName)
    End Sub
    ''' <summary>
    ''' Pattern for the setters that follow: the field is assigned first, so the getter already
    ''' reflects the new value even if WriteUnitCfgItem later throws; _controlConfig keeps the
    ''' string form and WriteUnitCfgItem gets the typed Integer.
    ''' </summary>
    Public Property DLogSampleRate() As Integer
        Get
            Return miDLogSamp
        End Get
        Set(ByVal Value As Integer)
            miDLogSamp = Value
            ' The cached copy is stored as text via CStr, e.g. 500 becomes "500", while the call
            ' below passes the Integer itself.
            _controlConfig.Item("DLogSampleRate") = CStr(Value)
            WriteUnitCfgItem("DLogSampleRate", Value)
        End Set
    End Property
    Public Property UnitType() As Integer
        Get
            Return miUnitType
        End Get
        Set(ByVal Value As Integer)
            miUnitType = Value
            _controlConfig.Item("UnitType") = CStr(Value)
            WriteUnitCfgItem("UnitType", Value)
        End Set
    End Property
    ''' <summary>
    ''' Single values are cached with CStr, which formats with the current culture, so 2.5 may be
    ''' cached as "2,5" under a culture that uses a comma as decimal separator.
    ''' </summary>
    Public Property VesselSize() As Single
        Get
            Return mfVesselSize
        End Get
        Set(ByVal Value As Single)
            mfVesselSize = Value
            _controlConfig.Item("VesselSize") = CStr(Value)
            WriteUnitCfgItem("VesselSize", Value)
        End Set
    End Property
    Public Property VesselType() As String
        Get
            Return msVesselType
        End Get
        Set(ByVal Value As String)
            msVesselType = Value
            _controlConfig.Item("VesselType") = Value
            WriteUnitCfgItem("VesselType", Value)
        End Set
    End Property
    Public Property SpargeConfig() As String
        Get
            Return msSpargeConfig
        End Get
        Set(ByVal Value As String)
            msSpargeConfig = Value
            _controlConfig.Item("SpargeConfig") = Value
            WriteUnitCfgItem("SpargeConfig", Value)
        End Set
    End Property
    Public Property DriveMotor() As String
        Get
            Return msDriveMotor
        End Get
        Set(ByVal Value As String)
            msDriveMotor = Value
            _controlConfig.Item("DriveMotor") = Value
            WriteUnitCfgItem("DriveMotor", Value)
        End Set
    End Property
    Public Property DriveType() As String
        Get
            Return msDriveType
        End Get
        Set(ByVal Value As String)
            msDriveType = Value
            _controlConfig.Item("DriveType") = Value
            WriteUnitCfgItem("DriveType", Value)
        End Set
    End Property
    Public Property TempControl() As String
        Get
            Return msTempControl
        End Get
        Set(ByVal Value As String)
            msTempControl = Value
            _controlConfig.Item("TempControl") = Value
            WriteUnitCfgItem("TempControl", Value)
        End Set
    End Property
    Public Property TrendConfig() As String
        Get
            Return msTrendConfig
        End Get
        Set(ByVal Value As String)
            msTrendConfig = Value
            _controlConfig.Item("TrendConfig") = Value
            WriteUnitCfgItem("TrendConfig", Value)
        End Set
    End Property
    Public Property ReactorMode() As String
        Get
            Return msReactorMode
        End Get
        Set(ByVal Value As String)
            msReactorMode = Value
            _controlConfig.Item("ReactorMode") = Value
            WriteUnitCfgItem("ReactorMode", Value)
        End Set
    End Property
    ''' <summary>
    ''' Besides the usual three steps, this setter records when the active recipe was last changed.
    ''' </summary>
    Public Property ActiveRecipeFile() As String
        Get
            Return msActiveRecipeFile
        End Get
        Set(ByVal Value As String)
            ' The time is taken before the field is updated, and it is stamped even when the same
            ' file name is assigned again, since no comparison with the old value is made.
            mdActiveRcpChgDate = DateTime.Now
            msActiveRecipeFile = Value
            _controlConfig.Item("ActiveRecipeFile") = Value
            WriteUnitCfgItem("ActiveRecipeFile", Value)
        End Set
    End Property
    ''' <summary>
    ''' Read-only list held in msRecipeList; SaveRecipeFile, StoreRecipeFile and DeleteRecipeFile do
    ''' not update it.
    ''' </summary>
    ReadOnly Property RecipeList() As String
        Get
            Return msRecipeList
        End Get
    End Property
    ''' <summary>
    ''' Write-only: the name is kept in msSaveRecipeFile but there is no getter, so callers cannot
    ''' read back what was last requested.
    ''' </summary>
    WriteOnly Property SaveRecipeFile() As String
        Set(ByVal Value As String)
            msSaveRecipeFile = Value
            _controlConfig.Item("SaveRecipeFile") = Value
            WriteUnitCfgItem("SaveRecipeFile", Value)
        End Set
    End Property
    ''' <summary>
    ''' Property name and storage differ: the field is msStoredRecipeFile and the key is
    ''' "StoredRecipeFile", the same key StoreRecipeFile and DeleteRecipeFile write.
    ''' </summary>
    Public Property SelectedRecipeFile() As String
        Get
            Return msStoredRecipeFile
        End Get
        Set(ByVal Value As String)
            msStoredRecipeFile = Value
            _controlConfig.Item("StoredRecipeFile") = Value
            WriteUnitCfgItem("StoredRecipeFile", Value)
        End Set
    End Property
    ''' <summary>
    ''' Caches only Name locally and in _controlConfig, but sends Name and File joined by a pipe;
    ''' for Name "Batch7" and File "recipe text" the write carries "Batch7|recipe text", while
    ''' SelectedRecipeFile afterwards returns just "Batch7".
    ''' </summary>
    Public Sub StoreRecipeFile(ByVal Name As String, ByVal File As String)
        msStoredRecipeFile = Name
        _controlConfig.Item("StoredRecipeFile") = Name
        WriteUnitCfgItem("StoredRecipeFile", Name & "|" & File)
    End Sub
    ''' <summary>
    ''' Clears the selected recipe locally and in _controlConfig, then sends the name with the fixed
    ''' marker "&lt;Delete Recipe/&gt;" in place of file content, e.g. "Batch7|&lt;Delete
    ''' Recipe/&gt;", through the same key StoreRecipeFile uses.
    ''' </summary>
    Public Sub DeleteRecipeFile(ByVal Name As String)
        msStoredRecipeFile = ""
        _controlConfig.Item("StoredRecipeFile") = ""
        WriteUnitCfgItem("StoredRecipeFile", Name & "|<Delete Recipe/>")
    End Sub 
    ''' <summary>
    ''' Like ActiveRecipeFile, stamps mdGasModeChgDate before applying the new mode; OvlyMixMode
    ''' does the same with mdOvlyModeChgDate, and neither checks whether the mode actually changed.
    ''' </summary>
    Public Property GasMixMode() As Integer
        Get
            Return miGasMixMode
        End Get
        Set(ByVal Value As Integer)
            mdGasModeChgDate = DateTime.Now
            miGasMixMode = Value
            _controlConfig.Item("GasMixMode") = CStr(Value)
            WriteUnitCfgItem("GasMixMode", Value)
        End Set
    End Property
    Public Property OvlyMixMode() As Integer
        Get
            Return miOvlyMixMode
        End Get
        Set(ByVal Value As Integer)
            mdOvlyModeChgDate = DateTime.Now
            miOvlyMixMode = Value
            _controlConfig.Item("OvlyMixMode") = CStr(Value)
            WriteUnitCfgItem("OvlyMixMode", Value)
        End Set
    End Property
    Public Property GasMixPeriod() As Integer
        Get     'milliseconds per cycle
            Return miGasMixPer
        End Get
        Set(ByVal Value As Integer)
            miGasMixPer = Value
            _controlConfig.Item("GasMixPeriod") = CStr(Value)
            WriteUnitCfgItem("GasMixPeriod", Value)
        End Set
    End Property
    Public Property GasOvlyMixPeriod() As Integer
        Get     'milliseconds per cycle
            Return miGasOvlyMixPer
        End Get
        Set(ByVal Value As Integer)
            miGasOvlyMixPer = Value
            _controlConfig.Item("GasOvlyMixPeriod") = CStr(Value)
            WriteUnitCfgItem("GasOvlyMixPeriod", Value)
        End Set
    End Property
    ''' <summary>
    ''' Name and storage differ: MixTotalFlow is backed by mfMaxFlow and written under the key
    ''' "MaxMixFlow", so searching for the key will not find this property by name.
    ''' </summary>
    Public Property MixTotalFlow() As Single
        Get '(ml)
            Return mfMaxFlow
        End Get
        Set(ByVal Value As Single)
            mfMaxFlow = Value
            _controlConfig.Item("MaxMixFlow") = CStr(Value)
            WriteUnitCfgItem("MaxMixFlow", Value)
        End Set
    End Property
    Public Property MinMixFlow() As Single
        Get
            Return mfMinFlow
        End Get
        Set(ByVal Value As Single)
            mfMinFlow = Value
            _controlConfig.Item("MinMixFlow") = CStr(Value)
            WriteUnitCfgItem("MinMixFlow", Value)
        End Set
    End Property
    Public Property MinOvlyFlow() As Single
        Get
            Return mfMinOvly
        End Get
        Set(ByVal Value As Single)
            mfMinOvly = Value
            _controlConfig.Item("MinOvlyFlow") = CStr(Value)
            WriteUnitCfgItem("MinOvlyFlow", Value)
        End Set
    End Property
    Public Property MaxOvlyFlow() As Single
        Get
            Return mfMaxOvly
        End Get
        Set(ByVal Value As Single)
            mfMaxOvly = Value
            _controlConfig.Item("MaxOvlyFlow") = CStr(Value)
            WriteUnitCfgItem("MaxOvlyFlow", Value)
        End Set
    End Property
    ''' <summary>
    ''' Boolean settings are cached via CStr, giving "True" or "False", while WriteUnitCfgItem
    ''' receives the Boolean value.
    ''' </summary>
    Public Property OverlayMix() As Boolean
        Get
            Return mbOvlMix
        End Get
        Set(ByVal Value As Boolean)
            mbOvlMix = Value
            _controlConfig.Item("OverlayMix") = CStr(Value)
            WriteUnitCfgItem("OverlayMix", Value)
        End Set
    End Property
    ''' <summary>
    ''' Read-only view of OverlayTmfcEnabled; it has no config key of its own and is independent of
    ''' the OverlayMix setting above.
    ''' </summary>
    ReadOnly Property OverlayTMFC() As Boolean
        Get
            Return OverlayTmfcEnabled
        End Get
    End Property
    Public Property GasMixCycleTime() As Integer
        Get     'milliseconds
            Return miGasMixCycle
        End Get
        Set(ByVal Value As Integer)
            miGasMixCycle = Value
            _controlConfig.Item("GasMixCycleTime") = CStr(Value)
            WriteUnitCfgItem("GasMixCycleTime", Value)
        End Set
    End Property
    Public Property GasMixOffTime() As Integer
        Get     'milliseconds
            Return miGasMixOff
        End Get
        Set(ByVal Value As Integer)
            miGasMixOff = Value
            _controlConfig.Item("GasMixOffTime") = CStr(Value)
            WriteUnitCfgItem("GasMixOffTime", Value)
        End Set
    End Property
    ''' <summary>
    ''' The three Level flags have no setters; only the per-level masks, modes, audible, notify,
    ''' acknowledge and sensitivity settings below can be changed and pushed.
    ''' </summary>
    ReadOnly Property Level1() As Boolean
        Get
            Return mbLevel1
        End Get
    End Property
    ReadOnly Property Level2() As Boolean
        Get
            Return mbLevel2
        End Get
    End Property
    ReadOnly Property Level3() As Boolean
        Get
            Return mbLevel3
        End Get
    End Property
    ''' <summary>
    ''' Shutdown masks are 64-bit Long values cached as decimal text, e.g. 5 becomes "5"; each level
    ''' has its own key.
    ''' </summary>
    Public Property Level1ShutDnMask() As Long
        Get
            Return miLvl1SDMask
        End Get
        Set(ByVal Value As Long)
            miLvl1SDMask = Value
            _controlConfig.Item("Level1ShutDnMask") = CStr(Value)
            WriteUnitCfgItem("Level1ShutDnMask", Value)
        End Set
    End Property
    Public Property Level2ShutDnMask() As Long
        Get
            Return miLvl2SDMask
        End Get
        Set(ByVal Value As Long)
            miLvl2SDMask = Value
            _controlConfig.Item("Level2ShutDnMask") = CStr(Value)
            WriteUnitCfgItem("Level2ShutDnMask", Value)
        End Set
    End Property
    Public Property Level3ShutDnMask() As Long
        Get
            Return miLvl3SDMask
        End Get
        Set(ByVal Value As Long)
            miLvl3SDMask = Value
            _controlConfig.Item("Level3ShutDnMask") = CStr(Value)
            WriteUnitCfgItem("Level3ShutDnMask", Value)
        End Set
    End Property
    ''' <summary>
    ''' Alarm mode strings are passed through unchanged; no check of allowed values is made in these
    ''' setters.
    ''' </summary>
    Public Property Level1AlarmMode() As String
        Get
            Return Level1AlarmModeSetting
        End Get
        Set(ByVal Value As String)
            Level1AlarmModeSetting = Value
            _controlConfig.Item("Level1AlarmMode") = Value
            WriteUnitCfgItem("Level1AlarmMode", Value)
        End Set
    End Property
    Public Property Level2AlarmMode() As String
        Get
            Return Level2AlarmModeSetting
        End Get
        Set(ByVal Value As String)
            Level2AlarmModeSetting = Value
            _controlConfig.Item("Level2AlarmMode") = Value
            WriteUnitCfgItem("Level2AlarmMode", Value)
        End Set
    End Property
    Public Property Level3AlarmMode() As String
        Get
            Return Level3AlarmModeSetting
        End Get
        Set(ByVal Value As String)
            Level3AlarmModeSetting = Value
            _controlConfig.Item("Level3AlarmMode") = Value
            WriteUnitCfgItem("Level3AlarmMode", Value)
        End Set
    End Property
    Public Property Level1Audible() As Boolean
        Get
            Return Level1AudibleSetting
        End Get
        Set(ByVal Value As Boolean)
            Level1AudibleSetting = Value
            _controlConfig.Item("Level1Audible") = CStr(Value)
            WriteUnitCfgItem("Level1Audible", Value)
        End Set
    End Property
    Public Property Level2Audible() As Boolean
        Get
            Return Level2AudibleSetting
        End Get
        Set(ByVal Value As Boolean)
            Level2AudibleSetting = Value
            _controlConfig.Item("Level2Audible") = CStr(Value)
            WriteUnitCfgItem("Level2Audible", Value)
        End Set
    End Property
    Public Property Level3Audible() As Boolean
        Get
            Return Level3AudibleSetting
        End Get
        Set(ByVal Value As Boolean)
            Level3AudibleSetting = Value
            _controlConfig.Item("Level3Audible") = CStr(Value)
            WriteUnitCfgItem("Level3Audible", Value)
        End Set
    End Property
    Public Property Level1Notify() As Boolean
        Get
            Return mbLvl1Notify
        End Get
        Set(ByVal Value As Boolean)
            mbLvl1Notify = Value
            _controlConfig.Item("Level1Notify") = CStr(Value)
            WriteUnitCfgItem("Level1Notify", Value)
        End Set
    End Property
    Public Property Level2Notify() As Boolean
        Get
            Return mbLvl2Notify
        End Get
        Set(ByVal Value As Boolean)
            mbLvl2Notify = Value
            _controlConfig.Item("Level2Notify") = CStr(Value)
            WriteUnitCfgItem("Level2Notify", Value)
        End Set
    End Property
    Public Property Level3Notify() As Boolean
        Get
            Return mbLvl3Notify
        End Get
        Set(ByVal Value As Boolean)
            mbLvl3Notify = Value
            _controlConfig.Item("Level3Notify") = CStr(Value)
            WriteUnitCfgItem("Level3Notify", Value)
        End Set
    End Property
    ''' <summary>
    ''' Acknowledge flags follow the Boolean pattern, keyed "Level1AckAlarm" through
    ''' "Level3AckAlarm".
    ''' </summary>
    Public Property Level1AckAlarm() As Boolean
        Get
            Return Level1AckSetting
        End Get
        Set(ByVal Value As Boolean)
            Level1AckSetting = Value
            _controlConfig.Item("Level1AckAlarm") = CStr(Value)
            WriteUnitCfgItem("Level1AckAlarm", Value)
        End Set
    End Property
    Public Property Level2AckAlarm() As Boolean
        Get
            Return Level2AckSetting
        End Get
        Set(ByVal Value As Boolean)
            Level2AckSetting = Value
            _controlConfig.Item("Level2AckAlarm") = CStr(Value)
            WriteUnitCfgItem("Level2AckAlarm", Value)
        End Set
    End Property
    Public Property Level3AckAlarm() As Boolean
        Get
            Return Level3AckSetting
        End Get
        Set(ByVal Value As Boolean)
            Level3AckSetting = Value
            _controlConfig.Item("Level3AckAlarm") = CStr(Value)
            WriteUnitCfgItem("Level3AckAlarm", Value)
        End Set
    End Property
    ''' <summary>
    ''' Sensitivities are Single and cached through CStr, so the culture note on VesselSize applies
    ''' here too.
    ''' </summary>
    Public Property Level1Sensitivity() As Single
        Get
            Return mfLvl1Sens
        End Get
        Set(ByVal Value As Single)
            mfLvl1Sens = Value
            _controlConfig.Item("Level1Sensitivity") = CStr(Value)
            WriteUnitCfgItem("Level1Sensitivity", Value)
        End Set
    End Property
    Public Property Level2Sensitivity() As Single
        Get
            Return mfLvl2Sens
        End Get
        Set(ByVal Value As Single)
            mfLvl2Sens = Value
            _controlConfig.Item("Level2Sensitivity") = CStr(Value)
            WriteUnitCfgItem("Level2Sensitivity", Value)
        End Set
    End Property
    Public Property Level3Sensitivity() As Single
        Get
            Return mfLvl3Sens
        End Get
        Set(ByVal Value As Single)
            mfLvl3Sens = Value
            _controlConfig.Item("Level3Sensitivity") = CStr(Value)
            WriteUnitCfgItem("Level3Sensitivity", Value)
        End Set
    End Property
    ''' <summary>
    ''' High limit, low limit and low reset are set independently; no setter checks how
    ''' HeaterLowLimit, HeaterLowReset and HeaterHighLimit relate to one another.
    ''' </summary>
    Public Property HeaterHighLimit() As Single
        Get
            Return mfHeaterHighLimit
        End Get
        Set(ByVal value As Single)
            mfHeaterHighLimit = value
            _controlConfig.Item("HeaterHighLimit") = CStr(value)
            WriteUnitCfgItem("HeaterHighLimit", value)
        End Set
    End Property
    Public Property HeaterLowLimit() As Single
        Get
            Return mfHeaterLowLimit
        End Get
        Set(ByVal value As Single)
            mfHeaterLowLimit = value
            _controlConfig.Item("HeaterLowLimit") = CStr(value)
            WriteUnitCfgItem("HeaterLowLimit", value)
        End Set
    End Property
    Public Property HeaterLowReset() As Single
        Get
            Return mfHeaterLowReset
        End Get
        Set(ByVal value As Single)
            mfHeaterLowReset = value
            _controlConfig.Item("HeaterLowReset") = CStr(value)
            WriteUnitCfgItem("HeaterLowReset", value)
        End Set
    End Property
    ''' <summary>
    ''' Write-only trigger: the field always takes the value, but only True is cached and sent, so
    ''' setting False changes mbPurgeAlmLog alone and produces no outgoing write.
    ''' </summary>
    WriteOnly Property PurgeAlarmLog() As Boolean
        Set(ByVal value As Boolean)
            mbPurgeAlmLog = value
            If value = True Then
                _controlConfig.Item("PurgeAlarmLog") = value
                WriteUnitCfgItem("PurgeAlarmLog", value)
            End If
        End Set
    End Property
    Public Property TMFCType() As String
        Get
            Return msTMFCType
        End Get
        Set(ByVal Value As String)
            msTMFCType = Value
            _controlConfig.Item("TMFCType") = Value
            WriteUnitCfgItem("TMFCType", Value)
        End Set
    End Property
    ''' <summary>
    ''' These accessors only store and forward the lock flag; they do not block any of the other
    ''' setters here.
    ''' </summary>
    Public Property OITLocked() As Boolean
        Get
            Return mbOITLocked
        End Get
        Set(ByVal Value As Boolean)
            mbOITLocked = Value
            _controlConfig.Item("OITLocked") = CStr(Value)
            WriteUnitCfgItem("OITLocked", Value)
        End Set
    End Property
    ''' <summary>
    ''' Backed by ExhaustHeaterOn, while the key "ExhaustHtrOn" follows the property name rather
    ''' than the field.
    ''' </summary>
    Public Property ScaleOption() As Boolean
        Get
            Return mbScaleOption
        End Get
        Set(ByVal Value As Boolean)
            mbScaleOption = Value
            _controlConfig.Item("ScaleOption") = CStr(Value)
            WriteUnitCfgItem("ScaleOption", Value)
        End Set
    End Property
    Public Property ExhaustHtrOn() As Boolean
        Get
            Return ExhaustHeaterOn
        End Get
        Set(ByVal Value As Boolean)
            ExhaustHeaterOn = Value
            _controlConfig.Item("ExhaustHtrOn") = CStr(Value)
            WriteUnitCfgItem("ExhaustHtrOn", Value)
        End Set
    End Property
    ''' <summary>
    ''' Reboot is a one-way trigger: assigning True caches the literal "True" under the key "Reboot"
    ''' and sends it, while False only resets mbReboot and sends nothing.
    ''' </summary>
    Public Property RebootUnit() As Boolean
        Get
            Return mbReboot
        End Get
        Set(ByVal Value As Boolean)
            mbReboot = Value
            If mbReboot = True Then
                _controlConfig.Item("Reboot") = "True"
                WriteUnitCfgItem("Reboot", mbReboot)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only: mbAuxpHMod has no setter here and is never pushed outward.
    ''' </summary>
    ReadOnly Property AuxpHModule() As Boolean
        Get
            Return mbAuxpHMod
        End Get
    End Property
    Public Property RedoxMode() As Boolean
        Get
            Return mbRedoxMode
        End Get
        Set(ByVal Value As Boolean)
            mbRedoxMode = Value
            _controlConfig.Item("RedoxMode") = CStr(Value)
            WriteUnitCfgItem("RedoxMode", Value)
        End Set
    End Property
    Public Property OptopHSampleRate() As Integer
        Get
            Return miOptopHSamp
        End Get
        Set(ByVal Value As Integer)
            miOptopHSamp = Value
            _controlConfig.Item("OptopHSampleRate") = CStr(Value)
            WriteUnitCfgItem("OptopHSampleRate", Value)
        End Set
    End Property
    ''' <summary>
    ''' NumTMFCs, NumUserSerialPorts, TMFCRange and OvlyRange are read-only, only return their
    ''' fields, and have no config key here.
    ''' </summary>
    ReadOnly Property NumTMFCs() As Integer
        Get
            Return miNumTMFCs
        End Get
    End Property
    ReadOnly Property NumUserSerialPorts() As Integer
        Get
            Return miNumUserPorts
        End Get
    End Property
    ReadOnly Property TMFCRange() As Single
        Get     'ml
            Return mfTMFCRange
        End Get
    End Property
    ReadOnly Property OvlyRange() As Single
        Get     'ml
            Return mfOvlyRange
        End Get
    End Property
    ''' <summary>
    ''' Key differs from the property name: the overlay serial number is cached and sent as
    ''' "OvlySerialNum".
    ''' </summary>
    Public Property OvlyTMFCSerialNum() As String
        Get
            Return msOvlySN
        End Get
        Set(ByVal Value As String)
            msOvlySN = Value
            _controlConfig.Item("OvlySerialNum") = Value
            WriteUnitCfgItem("OvlySerialNum", Value)
        End Set
    End Property
    ''' <summary>
    ''' Each of the four TMFC serial numbers has its own field and key, "TMFC1SerialNum" through
    ''' "TMFC4SerialNum"; the count reported by NumTMFCs does not limit which of them can be set.
    ''' </summary>
    Public Property TMFC1SerialNum() As String
        Get
            Return Tmfc1SerialNumber
        End Get
        Set(ByVal Value As String)
            Tmfc1SerialNumber = Value
            _controlConfig.Item("TMFC1SerialNum") = Value
            WriteUnitCfgItem("TMFC1SerialNum", Value)
        End Set
    End Property
    Public Property TMFC2SerialNum() As String
        Get
            Return Tmfc2SerialNumber
        End Get
        Set(ByVal Value As String)
            Tmfc2SerialNumber = Value
            _controlConfig.Item("TMFC2SerialNum") = Value
            WriteUnitCfgItem("TMFC2SerialNum", Value)
        End Set
    End Property
    Public Property TMFC3SerialNum() As String
        Get
            Return Tmfc3SerialNumber
        End Get
        Set(ByVal Value As String)
            Tmfc3SerialNumber = Value
            _controlConfig.Item("TMFC3SerialNum") = Value
            WriteUnitCfgItem("TMFC3SerialNum", Value)
        End Set
    End Property
    Public Property TMFC4SerialNum() As String
        Get
            Return Tmfc4SerialNumber
        End Get
        Set(ByVal Value As String)
            Tmfc4SerialNumber = Value
            _controlConfig.Item("TMFC4SerialNum") = Value
            WriteUnitCfgItem("TMFC4SerialNum", Value)
        End Set
    End Property
    ''' <summary>
    ''' CO2Out, O2Out and N2Out are read-only Singles returned as held in their fields.
    ''' </summary>
    ReadOnly Property CO2Out() As Single
        Get
            Return mfCO2Out
        End Get
    End Property
    ReadOnly Property O2Out() As Single
        Get
            Return mfO2Out
        End Get
    End Property
    ReadOnly Property N2Out() As Single
        Get
            Return mfN2Out
        End Get
    End Property

#End Region
#Region "Connection Point Management"
    ''' <summary>
    ''' Changes a loop setpoint directly on moLoops rather than through WriteUnitCfgItem, so nothing
    ''' is cached in _controlConfig.
    ''' </summary>
    Public Sub ChangeSetpoint(ByVal LpIndex As Integer, ByVal NewVal As Single)
        ' The call does nothing when _server is Nothing or LpIndex is outside 0 to 31, e.g.
        ' LpIndex 32 or -1. Because And is used rather than AndAlso, all three conditions are
        ' evaluated every time; none has side effects.
        If Not _server Is Nothing And LpIndex >= 0 And LpIndex < 32 Then
            moLoops(LpIndex).SetPoint = NewVal
        End If
    End Sub
#End Region
#Region "Misc Methods"
    ''' <summary>
    ''' Rebuilds moFactDef from scratch with the key/value pairs found under the FACTORY_DEFAULTS
    ''' element of the configuration XML.
    ''' </summary>
    Private Sub FillFactoryDefaults()
        ' The whole configuration is read into one string first and then parsed from memory.
        Dim sConfigXml As String = ReadConfigFile()
        Dim oReader As XmlTextReader = Nothing
        Dim sCurrentGroup As String = ""
        Dim sKey As String
        Dim sValue As String

        ' A new dictionary replaces any earlier one, so defaults from a previous call do not
        ' survive a reload.
        moFactDef = New Dictionary(Of String, String)
        oReader = New XmlTextReader(New StringReader(sConfigXml))

        If oReader Is Nothing Then
        Else
            ' Setting XmlResolver to Nothing stops the reader from resolving external entities or
            ' DTD references in the configuration text.
            oReader.XmlResolver = Nothing
            ' Walks nodes in document order; only start elements are acted on and end tags are
            ' ignored, so sCurrentGroup keeps the last non-empty element name seen.
            Do While oReader.Read
                If oReader.IsStartElement Then
                    ' Self-closing elements are the entries; only those named "item" are read,
                    ' e.g. <item key="Rate" value="10"/>.
                    If oReader.IsEmptyElement Then
                        If oReader.Name = "item" Then
                            sKey = oReader.GetAttribute("key")
                            sValue = oReader.GetAttribute("value")
                            ' Items count only while the current group is FACTORY_DEFAULTS. A
                            ' missing key attribute gives Nothing, which VB compares equal to "",
                            ' so such items are skipped; a missing value attribute is stored as
                            ' Nothing.
                            If sCurrentGroup = "FACTORY_DEFAULTS" And sKey <> "" Then
                                ' Duplicate keys do not throw: the later item overwrites the
                                ' earlier, so items with key "Rate" and values "10" then "20"
                                ' leave "20".
                                If Not moFactDef.ContainsKey(sKey) Then
                                    moFactDef.Add(sKey, sValue)
                                Else
                                    moFactDef.Item(sKey) = sValue
                                End If
                            End If
                        End If
                    Else
                        ' Any element with content, including a non-empty element named item,
                        ' becomes the current group. Since end tags never reset it, an empty item
                        ' after </FACTORY_DEFAULTS> but before the next non-empty start element is
                        ' still taken as a default.
                        sCurrentGroup = oReader.Name
                    End If
                End If
            Loop
            ' Close runs once the loop has read the last node.
            oReader.Close()
        End If

    End Sub
#End Region
End Class
End Namespace
