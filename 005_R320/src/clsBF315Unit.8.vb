' Part of the BF315 unit class: it looks up a loop parameter's factory default in a keyed table by
' matching the unit's configuration, links the GasFlo loop to cascade from the DO loop, and shuts
' down background work. mbStopGrpWrite is shared by two paths. The background worker's DoWork
' clears it before running OPCUpdateThread, and Dispose sets it before it waits on the retry
' thread, cancels the worker and disposes the server. When OPCUpdateThread returns, DoWork
' disposes and clears DataWorker itself, so Dispose has to allow for that field becoming Nothing
' at any moment. The enumerations name gas-mix modes, item codes, and module, loop, input and
' probe ids.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Threading
Imports System.IO

Partial Public Class clsBF315Unit
    Implements IDisposable

    ''' <summary>
    ''' Signature for connection-state notifications: a group number and whether that group is now
    ''' connected.
    ''' </summary>
    Public Delegate Sub ConnectedChangedEventHandler(ByVal GroupNumber As Integer, ByVal Connected As Boolean)

    ''' <summary>
    ''' Builds a seven- or eight-part lookup code from the unit's mode, vessel, drive, heating, size
    ''' and TMFC range, and returns the first moFactDef value whose key fits that code. Item is
    ''' compared against the key's first segment, for example "SH" or "PG". If no key fits, a fixed
    ''' fallback is returned instead.
    ''' </summary>
    Private Function GetFactoryDefault(ByVal Item As String, ByVal LoopType As clsBF315Loop.LpType, ByVal LpNum As Integer) As String
        Dim sRes As String
        Dim sCtrlType As String
        Dim sLoopType As String
        Dim sLoopSize As String
        Dim sVessType As String
        Dim sDriveType As String
        Dim sHeatType As String

        Dim sTMFCRng As String

        ' UCase makes the mode test case-insensitive, so "fermentation" also gives FM. Any other
        ' text, including empty, gives CC. This code is checked against the optional last key
        ' segment.
        If UCase(msReactorMode) = "FERMENTATION" Then
            sCtrlType = "FM"
        Else
            sCtrlType = "CC"
        End If
        ' Several loop types share one table code: PH and DGPH give PH, and the three DO variants
        ' give DO. Unlisted types give "NA", which matches only keys that spell NA out, because
        ' this segment has no XX wildcard.
        Select Case LoopType

            Case clsBF315Loop.LpType.LT_AGIT
                sLoopType = "AGIT"
            Case clsBF315Loop.LpType.LT_TEMP
                sLoopType = "TEMP"
            Case clsBF315Loop.LpType.LT_PH, clsBF315Loop.LpType.LT_DGPH
                sLoopType = "PH"
            Case clsBF315Loop.LpType.LT_SSPH
                sLoopType = "SSPH"
            Case clsBF315Loop.LpType.LT_DO, clsBF315Loop.LpType.LT_SSDO, clsBF315Loop.LpType.LT_DGDO
                sLoopType = "DO"
            Case clsBF315Loop.LpType.LT_DGC2
                sLoopType = "CO2"
            Case clsBF315Loop.LpType.LT_GAS
                sLoopType = "GAS"
            Case clsBF315Loop.LpType.LT_GASOVLY
                sLoopType = "OVLGAS"
            Case clsBF315Loop.LpType.LT_FS_PUMP
                sLoopType = "FSPUMP"
            Case clsBF315Loop.LpType.LT_VSPUMP
                sLoopType = "VSPUMP"
            Case clsBF315Loop.LpType.LT_FOAM
                sLoopType = "FOAM"
            Case clsBF315Loop.LpType.LT_LEVEL
                sLoopType = "LEVEL"
            Case clsBF315Loop.LpType.LT_ANALOG
                ' Analog loop 18 is the overlay TMFC. Every other analog loop is a plain TMFC, and
                ' only the plain TMFC code gets the setpoint clamp after the lookup.
                If LpNum = 18 Then
                    sLoopType = "OVLTMFC"
                Else
                    sLoopType = "TMFC"
                End If
            Case clsBF315Loop.LpType.LT_MTSCALE
                sLoopType = "MTS"
            Case clsBF315Loop.LpType.LT_PRESSURE
                sLoopType = "PRESS"
            Case clsBF315Loop.LpType.LT_REDOX, clsBF315Loop.LpType.LT_DGRX
                sLoopType = "REDOX"
            Case clsBF315Loop.LpType.LT_SERIAL
                sLoopType = "SERIAL"
            Case clsBF315Loop.LpType.LT_AUXANALOG
                sLoopType = "AUXANALOG"
            Case Else
                sLoopType = "NA"
        End Select
        ' Any vessel type other than exactly "Autoclavable", including empty, is treated as SU.
        ' Likewise any drive type other than "Direct" is treated as MAG.
        If msVesselType = "Autoclavable" Then
            sVessType = "AC"
        Else
            sVessType = "SU"
        End If

        If msDriveType = "Direct" Then
            sDriveType = "DIR"
        Else
            sDriveType = "MAG"
        End If

        ' For any other heating text, sHeatType stays Nothing. A parsed segment is never empty, so
        ' only an XX heat segment can then match.
        If msTempControl = "Jacketed" Then
            sHeatType = "JKT"
        ElseIf msTempControl = "SS Dish" Then
            sHeatType = "SSD"
        ElseIf msTempControl = "Heat Blanket" Then
            sHeatType = "HB"
        End If

        ' This is an exact match on the Single size, and several sizes share another size's
        ' defaults. For example, 1 uses "2.5", 3 uses "5", 5 uses "7.5", 10 uses "14" and 50 uses
        ' "60". Any unlisted size, such as 20, falls to "50".
        Select Case mfVesselSize
            Case 1.5
                sLoopSize = "1.5"
            Case 2.5
                sLoopSize = "2.5"
            Case 1
                sLoopSize = "2.5"
            Case 3
                sLoopSize = "5"
            Case 3.5
                sLoopSize = "3.5"
            Case 4
                sLoopSize = "4"
            Case 7.5
                sLoopSize = "7.5"
            Case 5
                sLoopSize = "7.5"
            Case 14
                sLoopSize = "14"
            Case 10
                sLoopSize = "14"
            Case 10.5
                sLoopSize = "10.5"
            Case 12
                sLoopSize = "12"
            Case 3.75
                sLoopSize = "3.75"
            Case 50
                sLoopSize = "60"
            Case Else
                sLoopSize = "50"
        End Select
        ' The comparison is strict: a range of exactly 2 counts as LOW, and 2.5 counts as HIGH.
        If mfTMFCRange > 2 Then
            sTMFCRng = "HIGH"
        Else
            sTMFCRng = "LOW"
        End If
        Dim nDelim As Integer
        Dim sKeyRest As String
        Dim sKeyItem As String
        Dim bDefFound As Boolean = False
        Dim sDefFact As String = ""

        'Lookup Factory default value:
        ' Item-LoopType-VesselType-DriveType-HeatType-LoopSize-TMFCRange[-CtrlType]
        For Each K In moFactDef.Keys
            ' Each key is taken apart one hyphen-separated segment at a time. InStr gives the
            ' 1-based position of the hyphen, or 0 if there is none, so nDelim > 1 rejects keys
            ' with an empty segment or too few separators. Example: Item "SH" on a TMFC loop with
            ' range 3 in fermentation mode matches "SH-TMFC-XX-XX-XX-XX-HIGH-FM". Item and loop
            ' type must match exactly. Every later segment may also be XX.
            nDelim = InStr(K, "-")
            If nDelim > 1 Then
                sKeyItem = Left(K, nDelim - 1)
                sKeyRest = Right(K, Len(K) - nDelim)
                If sKeyItem = Item Then
                    nDelim = InStr(sKeyRest, "-")
                    If nDelim > 1 Then
                        sKeyItem = Left(sKeyRest, nDelim - 1)
                        sKeyRest = Right(sKeyRest, Len(sKeyRest) - nDelim)
                        If sKeyItem = sLoopType Then
                            nDelim = InStr(sKeyRest, "-")
                            If nDelim > 1 Then
                                sKeyItem = Left(sKeyRest, nDelim - 1)
                                sKeyRest = Right(sKeyRest, Len(sKeyRest) - nDelim)
                                If sKeyItem = sVessType Or sKeyItem = "XX" Then
                                    nDelim = InStr(sKeyRest, "-")
                                    If nDelim > 1 Then
                                        sKeyItem = Left(sKeyRest, nDelim - 1)
                                        sKeyRest = Right(sKeyRest, Len(sKeyRest) - nDelim)
                                        If sKeyItem = sDriveType Or sKeyItem = "XX" Then
                                            nDelim = InStr(sKeyRest, "-")
                                            If nDelim > 1 Then
                                                sKeyItem = Left(sKeyRest, nDelim - 1)
                                                sKeyRest = Right(sKeyRest, Len(sKeyRest) - nDelim)
                                                If sKeyItem = sHeatType Or sKeyItem = "XX" Then
                                                    nDelim = InStr(sKeyRest, "-")
                                                    If nDelim > 1 Then
                                                        sKeyItem = Left(sKeyRest, nDelim - 1)
                                                        sKeyRest = Right(sKeyRest, Len(sKeyRest) - nDelim)
                                                        If sKeyItem = sLoopSize Or sKeyItem = "XX" Then
                                                            nDelim = InStr(sKeyRest, "-")
                                                            If nDelim > 1 Then
                                                                sKeyItem = Left(sKeyRest, nDelim - 1)
                                                                sKeyRest = Right(sKeyRest, Len(sKeyRest) - nDelim)
                                                                If sKeyItem = sTMFCRng Or sKeyItem = "XX" Then
                                                                    ' Whatever follows the TMFC range segment is
                                                                    ' compared whole as the control type, so a key with
                                                                    ' more than eight segments cannot match here.
                                                                    sKeyItem = sKeyRest
                                                                    If sKeyItem = sCtrlType Or sKeyItem = "XX" Then
                                                                        bDefFound = True
                                                                        ' The first fitting key ends the search. When both a
                                                                        ' specific key and an XX key fit, the collection's
                                                                        ' enumeration order decides which value is used.
                                                                        sDefFact = moFactDef.Item(K)
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            Else
                                                                ' A key that ends at the TMFC range segment carries
                                                                ' no control type, so it fits both fermentation and
                                                                ' cell-culture mode.
                                                                sKeyItem = sKeyRest
                                                                If sKeyItem = sTMFCRng Or sKeyItem = "XX" Then
                                                                    bDefFound = True
                                                                    sDefFact = moFactDef.Item(K)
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
        If bDefFound Then
            ' CSng throws if the table value is not numeric. Example: a table default of "5" with
            ' mfTMFCRange 2 is returned as "2"; a default of "1.5" is returned unchanged.
            If sLoopType = "TMFC" And Item = "SH" Then
                'Factory Default Setpoint is maximum allowable value
                If CSng(sDefFact) > mfTMFCRange Then
                    sDefFact = CStr(mfTMFCRange)
                End If
            End If
            sRes = sDefFact
        Else
            ' Fallback when no key fits: the gains and deadband get 0, NC gets 100, and the
            ' setpoint limits get 0 to 100. Pumps and the auxiliary analog loop get an upper limit
            ' of 10000 instead. Any other item gets "0".
            If Item = "PG" Or Item = "IG" Or Item = "DG" Or Item = "DB" Then
                sRes = "0"
            ElseIf Item = "NC" Then
                sRes = "100"
            ElseIf Item = "SL" Then
                sRes = "0"
            ElseIf Item = "SH" Then
                If sLoopType = "FSPUMP" Or sLoopType = "VSPUMP" Or sLoopType = "AUXANALOG" Then
                    sRes = "10000"
                Else
                    sRes = "100"
                End If
            Else
                sRes = "0"
            End If
        End If
        Return sRes
    End Function

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue is set even on the finalizer path, so a second call does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                ' The stop flag is set first, which signals the group-write loop before the
                ' threads are waited on or cancelled.
                mbStopGrpWrite = True
                If moRetryConnectThread IsNot Nothing Then
                    ' Waits at most two seconds. The reference is dropped whether or not the
                    ' thread has finished.
                    moRetryConnectThread.Join(2000)
                    moRetryConnectThread = Nothing
                End If
                ' The field is read once into a local because DoWork sets DataWorker to Nothing on
                ' its own thread, which could happen between the null test and the call.
                Dim oWorker As BackgroundWorker = DataWorker
                If oWorker IsNot Nothing Then
                    ' CancelAsync only requests cancellation and returns immediately. It does not
                    ' wait for DoWork to end.
                    oWorker.CancelAsync()
                End If
                If _server IsNot Nothing Then
                    _server.Dispose()
                    _server = Nothing
                End If
                mbConnected = False
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Searches loop slots 0 to 31 for the first loop named "GasFlo" and the first plain LT_DO
    ''' loop; SSDO and DGDO loops are not matched. If either is missing, nothing changes. Otherwise
    ''' the GasFlo loop takes the DO loop as its cascade source, with MinFlo to MaxFlo limits and
    ''' linearity 1.
    ''' </summary>
    Public Sub ConfigureGasFloCascade(ByVal MaxFlo As Single, ByVal MinFlo As Single)
        Dim nGFL As Integer = -1
        Dim nDOL As Integer = -1
        For i As Integer = 0 To 31
            If Loops(i).LpName = "GasFlo" Then
                nGFL = i
                Exit For
            End If
        Next
        For i As Integer = 0 To 31
            If Loops(i).LoopType = clsBF315Loop.LpType.LT_DO Then
                nDOL = i
                Exit For
            End If
        Next
        If nDOL >= 0 And nGFL >= 0 Then
            Loops(nGFL).CascadeFrom = nDOL
            Loops(nGFL).CascadeLoLim = MinFlo
            Loops(nGFL).CascadeHiLim = MaxFlo
            Loops(nGFL).CascadeLinearity = 1
            ' The cascade is switched on only in three-gas mode. In any other mode, CascadeEnable
            ' keeps whatever value it already had.
            If Me.GasMixMode = clsBF315Unit.GasMixMd.ThreeGas Then
                Loops(nGFL).CascadeEnable = True
            End If
        End If
    End Sub

    Private Sub moBkgndWrkr_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DataWorker.DoWork
        ' The flag is cleared here because Dispose sets it, which would otherwise stop a restarted
        ' update loop at once.
        mbStopGrpWrite = False
        ' This blocks the worker thread until OPCUpdateThread returns. After that the worker
        ' releases itself, so a later Dispose finds DataWorker already Nothing.
        OPCUpdateThread()
        If Me.DataWorker IsNot Nothing Then
            Me.DataWorker.Dispose()
            Me.DataWorker = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Members take the default values 0 to 5 in declaration order.
    ''' </summary>
    Public Enum GasMixMd
        GMOff
        ThreeGas
        NitrogenEnriched
        OxygenEnriched
        [On]
        FourGas
    End Enum

    ''' <summary>
    ''' Numeric item codes. Stored as Short, so any added code must stay within that type's range.
    ''' </summary>
    Public Enum ItemType As Short
        ProcessValue = 1
        Setpoint = 2
        Output = 3
        Mode = 4
        UnitState = 5
        Name = 6
        ReadWrite = 7
        TempFlag = 8
        AlarmLevel = 9
        AlarmAck = 10
        Analog = 11
        LoopTag = 12
        ProcessValueScaled = 13
        FactoryPressureGas = 14
        FactoryInletGas = 15
        FactoryDriveGas = 16
        FactoryNcValue = 17
        FactoryDeadband = 18
        FactorySetLow = 19
        FactorySetHigh = 20
        SWVER = 21
        ControllerName = 22
        UNITNUM = 23
        CFGFILE = 24
        ALARMLOG = 25
        HardwareModuleName = 26
        HardwareProbeInfo = 27
        HardwareProbeCal = 28
        HDWMODINFO = 29
        HardwareModuleType = 30
        HDWMODACT = 31
        HardwareModuleGood = 32
        HDWMODERR = 33
        HardwareModuleTmfc = 34
        ''' <summary>
        ''' Together with HDWDEV16OUT, this bounds a span of 16 code values from 35 to 50. Device
        ''' overrides span 51 to 66 in the same way, and raw inputs span 147 to 154.
        ''' </summary>
        HDWDEV1OUT = 35
        HDWDEV16OUT = 50
        HardwareDevice1Override = 51
        HardwareDevice16Override = 66
        HardwareTmfcModel = 67
        HardwareTmfcId = 68
        HardwareTmfcTurnDown = 69
        HardwareTmfcCalPoint = 70
        HDWPRECAL = 71
        DLOGSTART = 78
        DLOGEND = 79
        DLOGINT = 80
        DLOGRDINT = 81
        UTYPE = 82
        FMODE = 83
        VSIZE = 84
        GMIX = 85
        REBOOT = 86
        MaxFlow = 87
        MinFlow = 88
        OverlayMax = 89
        OverlayTmfc = 90
        GasMixCycle = 91
        GMOFF = 92
        TmfcType = 93
        OitLock = 94
        SCALE = 95
        EXHTR = 96
        AUXPH = 97
        AuxPhMode = 98
        ProbeSample = 99
        NominalTmfc = 100
        VTYPE = 101
        DTYPE = 102
        TempControlItem = 103
        GasMixMax = 104
        OverlayMixMax = 105
        TmfcRange = 106
        OverlayRange = 107
        TmfcSerial1 = 108
        TmfcSerial2 = 109
        TmfcSerial3 = 110
        TmfcSerial4 = 111
        OverlaySerial = 112
        ARCP = 113
        StoredRecipe = 114
        RecipeList2 = 115
        StoreRecipe = 116
        OMIX = 117
        EFTSTTIME = 118
        BATRUN = 119
        IPADDR = 120
        SVRTIME = 121
        Eft = 122
        EmailServer = 123
        EMUSER = 124
        EMPW = 125
        EMPORT = 126
        EMSEC = 127
        EMSNDR = 128
        EMLST = 129
        SmsList = 130
        Level12 = 131
        Level22 = 132
        Level32 = 133
        Level1Mode = 134
        Level2Mode = 135
        Level3Mode = 136
        Level1ShutDown = 137
        Level2ShutDown = 138
        Level3ShutDown = 139
        Level1Ack = 140
        Level2Ack = 141
        Level3Ack = 142
        Level1Audible2 = 143
        Level2Audible2 = 144
        Level3Audible2 = 145
        PRGALM = 146
        HDWRAWIN1 = 147
        HDWRAWIN8 = 154
        MOTOR = 155
        SPARGE = 156
        LVL1SENS = 157
        LVL2SENS = 158
        LVL3SENS = 159
        MaxOverlay = 160
        MinOverlay = 161
        UPORT = 162
        CLIST = 163
        CREF = 164
        HeaterHighLimit2 = 165
        HeaterLowLimit2 = 166
        HeaterReset = 167
        Level1Notify2 = 168
        Level2Notify2 = 169
        Level3Notify2 = 170
        TrendConfig2 = 171
        RSTFACT = 172
        UNITRT = 173
        ACZEROMD = 174
        AutoCal100Mode2 = 175
        ACFACTOR = 176
        ACSTATE = 177
        ACPOLMINS = 178
        AutoCalLpNum2 = 179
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
        ACAGITSP = 197
        ACFLOWSP = 198
        ACTEMPSP = 199
        UNITPMTIME = 200
        USERPMTIME1 = 201
        USERPMTIME2 = 202
        PMNOTIFY = 203
        SERDRVSTAT = 204
        CLIENTSWVER = 205
        ACTIME = 206
        ACSTAB = 207
        HEALTH = 208
        UNITFACTDEFAULT = 209
        ''' <summary>
        ''' Config and the datalog codes sit apart from the 1-to-209 block.
        ''' </summary>
        Config = 300
        DatalogProcessValue = 1000
        DLOGSP = 1001
    End Enum

    ''' <summary>
    ''' Hardware module numbers the maintenance screens pass to HdwModActive and HdwModInfo.
    ''' </summary>
    Public Enum HdwModuleId
        MU_VA = 6
        M_BL_OPTpH = 8
    End Enum

    ''' <summary>
    ''' Module 0 as the diagnostics read it: its active flag for the MPU temperature check, its info for the
    ''' firmware version.
    ''' </summary>
    Public Enum eHwMod
        hwMpuTemp = 0
        hwCPU = 0
    End Enum

    ''' <summary>
    ''' First arguments of the probe calls (LPS_1 and LPS_9 are the modules that carry probes) and
    ''' Loops() indices (LPS_2 to LPS_5 are the sensor loops, LPS_VOL the volume loop).
    ''' </summary>
    Public Enum LoopId
        LPS_1 = 1
        LPS_2 = 2
        LPS_3 = 3
        LPS_4 = 4
        LPS_5 = 5
        LPS_9 = 9
        LPS_VOL = 12
    End Enum

    ''' <summary>
    ''' Input (probe channel) numbers of a module for the probe calls.
    ''' </summary>
    Public Enum LoopInputNum
        IN_0 = 0
        IN_1 = 1
        IN_2 = 2
        IN_3 = 3
        IN_4 = 4
        IN_5 = 5
        IN_6 = 6
        IN_7 = 7
    End Enum

    ''' <summary>
    ''' Probe template ids that ProbeTemplateID returns.
    ''' </summary>
    Public Enum PrbTmpl
        pTmpl_ISM_pH = 1
        pTmpl_ISM_RDO = 3
        pTmpl_ISM_pCO2 = 9
        pTmpl_OPTO_DO = 31
    End Enum
End Class
