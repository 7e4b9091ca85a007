''' <summary>
''' Runs two serial buses. objRS232 carries CRC-checked request/reply frames, which CommThread sends
''' through GetModInfo, GetInputs, SetOutputs and DoModbusFunction. objRSTMFC carries preamble
''' frames with an XOR checksum, which TMFCCommThread sends through RefreshTMFCData and
''' DoTMFCFunction. Replies are decoded into the clsB310HdwModule objects of objController and
''' objNewHardware, and their Active flags decide what is polled next. WriteConfig and ReadConfig
''' stop CommThread through mbCommPauseReq and mbCommPauseAck before they use the port. The
''' constructor opens the first bus, a changed TMFCType opens the second, and Dispose stops both
''' threads before closing the ports.
''' </summary>
Public Class clsB310ControlBus
    Implements IDisposable
    Private Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Integer)

    Private mbTestMode As Boolean = False           'Debug flag - When set, only communicates with

    Private miTestHdwMod As Integer                 ' the module specified by miTestHdwMod

    Private msSBCType As String
    Private msActiveDir As String
    ''' <summary>
    ''' Written only by the Baudrate setter, which stores 19200 or 38400 and nothing else. It stays
    ''' 0 until one of those two values is passed.
    ''' </summary>
    Private miBaudRate As Integer
    ''' <summary>
    ''' The CommPort setter keeps this between 1 and 99, turning anything outside that range into
    ''' 99. OpenComm builds the port name as "COM" followed by this number.
    ''' </summary>
    Private miCommPort As Integer
    ''' <summary>
    ''' Expected reply length of the current request on objRS232. It is set before each read so the
    ''' reply check can find the two trailing CRC bytes at miBytesToRead - 2 and miBytesToRead - 1.
    ''' </summary>
    Private miBytesToRead As Integer
    ''' <summary>
    ''' Set by OpenComm, and by CommThread when miLoopCnt reaches 5. The next pass then runs
    ''' GetModInfo and clears the flag.
    ''' </summary>
    Private mbScanFlag As Boolean
    ''' <summary>
    ''' True from AssignDigitalTMFC until TMFCCommThread has called SetModuleUnitID. While it is
    ''' set, further AssignDigitalTMFC calls are ignored, and the flow-controller polling loops stop
    ''' early when no pause is requested.
    ''' </summary>
    Private mbReConfig As Boolean
    Private miOldNum As Integer
    Private miNewNum As Integer
    Private miReCfgModNum As Integer

    Private mabBlockBuff() As Byte

    ''' <summary>
    ''' Pause handshake. WriteConfig and ReadConfig set mbCommPauseReq and spin until CommThread
    ''' answers by setting mbCommPauseAck on its next pass, so only one thread drives objRS232 and
    ''' mabRcvBuff at a time. Both flags are cleared again when those functions return.
    ''' </summary>
    Private mbCommPauseReq As Boolean
    Private mbCommPauseAck As Boolean

    Private mbDotNetCommDly As Boolean = True                       'Flag passed from main to control bus that 
    '   indicates .Net library delay code has been implemented in the main program.

    Private miCommDelay As Integer = 100            'Read and write timeout in milliseconds used on the TMFC serial port.

    ''' <summary>
    ''' Receive buffer for objRS232, shared by DoModbusFunction, WriteConfig and ReadConfig. Its
    ''' fixed 256 bytes cover the longest reply length set in this class, 105 bytes.
    ''' </summary>
    Private mabRcvBuff(255) As Byte
    ''' <summary>
    ''' Receive buffer for every objRSTMFC exchange. Replies are realigned in place so the 255, 255,
    ''' 6 header sits at index 0 before any field offset is read.
    ''' </summary>
    Private mabTMFCRcvBuff(255) As Byte

    Private objRS232 As IO.Ports.SerialPort
    Private objRSTMFC As clsSerialPort
    ''' <summary>
    ''' Controller built with index 0. Its modules are the ones polled on the main bus, and its
    ''' ControlConfigChanged event is passed on as ControlBusConfigChanged.
    ''' </summary>
    Private WithEvents objController As clsB310Controller
    ''' <summary>
    ''' Controller built with index 8. GetModInfo probes its module 8 under control number 8, and
    ''' the configuration steps mark its modules 10 and 14 inactive after readdressing a unit.
    ''' </summary>
    Private objNewHardware As clsB310Controller
    Private Class StateObject
        Public Value As Integer = 0
        Public TmrRef As System.Threading.Timer = Nothing
        Public TimerOn As Boolean = False
    End Class
    Private moStateObj As StateObject

    ''' <summary>
    ''' Lookup tables filled by InitializeCRCTables and read by CalcCRC16, one entry for each
    ''' possible index byte 0 to 255.
    ''' </summary>
    Private HiCRC(255), LoCRC(255) As Byte

    ''' <summary>
    ''' moCommThrd runs CommThread on objRS232, and moTMFCCommThrd runs TMFCCommThread on objRSTMFC.
    ''' Both are started only by OpenComm and OpenTMFCComm and are set back to Nothing once joined.
    ''' </summary>
    Private moCommThrd, moTMFCCommThrd As System.Threading.Thread       'Thread to handle modbus comm polling
    Private mbQUAVOVEXCommFlag As Boolean = False
    Private mbTMFCCommFlag As Boolean = False
    ''' <summary>
    ''' Loop flags for the two threads. Setting one makes that thread leave after its current pass,
    ''' and the longer request loops also test them between requests so they stop sooner.
    ''' </summary>
    Private StopThrd, StopTMFCThrd As Boolean
    ''' <summary>
    ''' Counts of good input reads and output writes, raised in DoModbusFunction and DoTMFCFunction
    ''' and reset to 0 once they pass their wrap limit.
    ''' </summary>
    Private miGoodGetInp As Integer
    Private miGoodSetOut As Integer
    Private miCtrlBusRefreshTime As Integer
    Private miCtrlThreadRate As Integer
    ''' <summary>
    ''' Passes of CommThread since the last GetModInfo scan. OpenComm seeds it with 60 so the first
    ''' pass scans, and a value of 5 makes the next scan due.
    ''' </summary>
    Private miLoopCnt As Integer
    ''' <summary>
    ''' Passes of TMFCCommThread. It goes back to 0 after exceeding 60, and RefreshTMFCData reads
    ''' unit temperatures only on a pass where it is 0.
    ''' </summary>
    Private miTMFCLoopCnt As Integer

    ''' <summary>
    ''' Created by Initializenotifyicon and hidden by Dispose before the threads are stopped.
    ''' </summary>
    Private mNotifyIcon As NotifyIcon         'Tray icon object
    Private mMenuItems(0) As MenuItem           'Right click menu item array for tray icon
    Private msVersion As String = "B315CTRL Rev A.00.0001"
    Private mbMultiStation As Boolean = True
    Private mbPreSensSampleRate As Boolean = False
    Private mbPresSensInToggle As Boolean = True            'Flag used by the presure sensor module to read pressure data every other get inputs cycle
    Private mbOptoDOToggle(3) As Boolean                    'Flag used by the optical DO module to read direct I/O data every other get inputs cycle
    ''' <summary>
    ''' Consecutive failures for each channel of the ModType 9 module, each capped at 3 by
    ''' ModbusError. A channel's count is cleared by DoModbusFunction after a good function 0 reply
    ''' on that channel.
    ''' </summary>
    Private miOptoDOErrs(3) As Integer
    ''' <summary>
    ''' Set from objRS232.IsOpen after a successful Open in OpenComm. Status reports Active or
    ''' Inactive from it.
    ''' </summary>
    Private mbPortOpenSuccess As Boolean = False
    Private msTMFCType As String = ""
    ''' <summary>
    ''' Port name for the flow-controller bus, built as "COM" plus the constructor's iTMFCPort, so
    ''' the default 2 gives COM2.
    ''' </summary>
    Private TMFCPort As String
    Private Const MTScalePort As String = "COM3"
    ''' <summary>
    ''' Module index and target unit number saved by AssignDigitalTMFC, for TMFCCommThread to act on
    ''' while mbReConfig is set.
    ''' </summary>
    Private miTMFCCfgModNum As Integer = 0
    Private miTMFCUnitNum As Integer = 0
    ''' <summary>
    ''' Set at the end of the constructor. RefreshTMFCData sends no flow-controller outputs until
    ''' more than 60 seconds have passed since then.
    ''' </summary>
    Private mdStartUpTime As DateTime

    Public Event ControlBusConfigChanged()
    ''' <summary>
    ''' Passes the controller's configuration-change event on to whoever listens to this bus object.
    ''' </summary>
    Private Sub objController_ControlConfigChanged() Handles objController.ControlConfigChanged
        RaiseEvent ControlBusConfigChanged()
    End Sub

    Public ReadOnly Property SBCType() As String
        Get
            SBCType = msSBCType
        End Get
    End Property
    Public ReadOnly Property ActiveDir() As String
        Get
            ActiveDir = msActiveDir
        End Get
    End Property
    Public ReadOnly Property StartUpTime() As DateTime
        Get
            StartUpTime = mdStartUpTime
        End Get
    End Property
    Public Property TestHdwMod() As Integer
        Get
            TestHdwMod = miTestHdwMod
        End Get
        Set(ByVal value As Integer)
            miTestHdwMod = value
        End Set
    End Property
    Public Property TMFCType() As String
        Get
            TMFCType = msTMFCType
        End Get
        Set(ByVal value As String)
            ' Reopens the flow-controller port only when the type actually changes, so setting the
            ' same value again does not restart TMFCCommThread.
            If value <> msTMFCType Then
                msTMFCType = value
                OpenTMFCComm(msTMFCType)
            End If
        End Set
    End Property
    Public Property Baudrate() As Integer
        Get
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus-BaudRate-Get")
            Baudrate = miBaudRate
        End Get
        Set(ByVal value As Integer)
            Dim errex As Exception
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus BuadRate-Set")
            Try
                ' Any rate other than 19200 or 38400 is ignored, and the previous value stays in
                ' miBaudRate.
                If value = 19200 Or value = 38400 Then miBaudRate = value
                ' Once the port object exists, the polling thread is told to stop and waited on
                ' for up to one second before the port is closed, and then OpenComm reopens the
                ' port and starts a new thread. During construction objRS232 is still Nothing, so
                ' the setter only stores the value.
                If Not objRS232 Is Nothing Then
                    If objRS232.IsOpen Then
                        StopThrd = True
                        If moCommThrd IsNot Nothing Then moCommThrd.Join(1000)
                        moCommThrd = Nothing
                        objRS232.Close()
                    End If
                    OpenComm()
                End If
            Catch ex As Exception
                errex = ex
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, errex.ToString & " " & errex.StackTrace)
            End Try
        End Set
    End Property
    Public Property CommPort() As Integer
        Get
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - CommPort-Get")
            CommPort = miCommPort
        End Get
        Set(ByVal value As Integer)
            Dim errex As Exception
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus- CommPort - Set")
            Try
                ' Out-of-range numbers become 99. For example, 0 gives 99, 150 gives 99, and 3
                ' stays 3.
                If value < 1 Then value = 99
                If value > 99 Then value = 99
                miCommPort = value
                ' Same restart sequence as in Baudrate: stop and join the polling thread, close
                ' the port, then call OpenComm with the new port name.
                If Not objRS232 Is Nothing Then
                    If objRS232.IsOpen Then
                        StopThrd = True
                        If moCommThrd IsNot Nothing Then moCommThrd.Join(1000)
                        moCommThrd = Nothing
                        objRS232.Close()
                    End If
                    OpenComm()
                End If
            Catch ex As Exception
                errex = ex
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, errex.ToString & " " & errex.StackTrace)
            End Try
        End Set
    End Property
    Public ReadOnly Property Status() As String
        Get
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - Status - Get")
            ' Turns Active once an open in OpenComm has succeeded. The getter also writes a log
            ' line on each read.
            If mbPortOpenSuccess Then
                Status = "Active"
            Else
                Status = "Inactive"
            End If
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Version = msVersion
        End Get
    End Property

    Public ReadOnly Property Controller() As clsB310Controller
        Get
            Controller = objController
        End Get
    End Property
    Public ReadOnly Property NewHardware() As clsB310Controller
        Get
            NewHardware = objNewHardware
        End Get
    End Property

    ''' <summary>
    ''' Lets outside code use the same pause handshake as WriteConfig. Set it True, then read it
    ''' until it returns True, which CommThread reports after idling on its next pass. Set it False
    ''' to resume, and CommThread clears the acknowledgement on its following pass.
    ''' </summary>
    Public Property PauseBusCommThread() As Boolean
        Get
            PauseBusCommThread = mbCommPauseAck
        End Get
        Set(ByVal value As Boolean)
            mbCommPauseReq = value
        End Set
    End Property

    Public Property DotNetCommDly() As Boolean
        Get
            DotNetCommDly = mbDotNetCommDly
        End Get
        Set(ByVal value As Boolean)
            mbDotNetCommDly = value
        End Set
    End Property

    ''' <summary>
    ''' Every flow-controller exchange sets both timeouts from this value again, so a new value
    ''' takes effect on the next request.
    ''' </summary>
    Public Property CommReadDelay() As Integer
        Get
            CommReadDelay = miCommDelay
        End Get
        Set(ByVal value As Integer)
            miCommDelay = value
        End Set
    End Property

    Public ReadOnly Property GoodGetInpCount() As Integer
        Get
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus - GoodGetInputCount")
            GoodGetInpCount = miGoodGetInp
        End Get
    End Property
    Public ReadOnly Property GoodSetOutCount() As Integer
        Get
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus - GoodSetOutputCount")
            GoodSetOutCount = miGoodSetOut
        End Get
    End Property
    ''' <summary>
    ''' Builds the bus in a fixed order. The CRC tables come first because polling uses them as soon
    ''' as it starts. The CommPort and Baudrate setters only store their values here, since objRS232
    ''' does not exist yet. Next come the port and both controller objects, and only then OpenComm,
    ''' which needs objController to mark modules inactive if the port fails. The flow-controller
    ''' port is not opened here. Any exception is logged, and the object is left partly built.
    ''' </summary>
    Public Sub New(ByVal iCommPort As Integer, ByVal iBaudRate As Integer, ByVal ActivePath As String, _
                       Optional ByVal SBCType As String = "", Optional ByVal TestMode As Boolean = False, _
                       Optional ByVal iTMFCPort As Integer = 2)
        Dim ind As Integer
        Dim Err As Exception

        Try
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - New")
            msSBCType = SBCType
            msActiveDir = ActivePath
            mbTestMode = TestMode

            InitializeCRCTables()
            miGoodGetInp = 0
            miGoodSetOut = 0
            miCtrlBusRefreshTime = 1000
            miCtrlThreadRate = 1000

            moStateObj = New StateObject()

            mbReConfig = False

            mbCommPauseReq = False
            mbCommPauseAck = False

            ' Every ModType 9 channel starts on the setup-and-calibration request (toggle True)
            ' with no recorded errors.
            For ind = 0 To 3
                mbOptoDOToggle(ind) = True
                miOptoDOErrs(ind) = 0
            Next ind

            Me.CommPort = iCommPort
            Me.Baudrate = iBaudRate
            TMFCPort = "COM" & iTMFCPort

            objRS232 = New IO.Ports.SerialPort
            objRSTMFC = New clsSerialPort
            ' Both controllers receive this object, and their module entries are what
            ' DoModbusFunction and DoTMFCFunction fill in.
            objController = New clsB310Controller(0, Me)
            objController.ControlTimerInterval = 1000

            ' Index 8 matches the bus number that SetModuleUnitID and TMFCCommThread use when a
            ' unit is moved to or from this controller's modules.
            objNewHardware = New clsB310Controller(8, Me)

            OpenComm()

            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Leaving clsControlBus - New")
            ' The start-up time is taken only after the port is open. It is the reference for the
            ' 60-second hold on flow-controller outputs.
            mdStartUpTime = DateTime.Now
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try
    End Sub
    ' Public methods.

    ' Implement IDisposable. 
    ' Do not make this method virtual. 
    ' A derived class should not be able to override this method.
    Public Sub Dispose() Implements IDisposable.Dispose
        If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - Dispose")
        Dispose(True)
        GC.SuppressFinalize(Me)
        If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Leaving clsControlBus - Dispose")
    End Sub

    ' Protected implementation of Dispose pattern. 
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Dim Err As Exception
        ' Tears down in dependency order. It hides the tray icon and raises both stop flags
        ' together so neither thread starts another pass. It then waits up to one second for each
        ' thread, closes both ports and disposes objController. The disposing argument is not
        ' read, so the same steps run for any caller. A failure part-way is logged, and the later
        ' steps are then skipped.
        Try
            If Not (mNotifyIcon Is Nothing) Then
                mNotifyIcon.Visible = False
                mNotifyIcon = Nothing
            End If

            StopThrd = True
            StopTMFCThrd = True
            If moCommThrd IsNot Nothing Then moCommThrd.Join(1000)
            moCommThrd = Nothing

            If moTMFCCommThrd IsNot Nothing Then moTMFCCommThrd.Join(1000)
            moTMFCCommThrd = Nothing
            If Not (objRS232 Is Nothing) Then
                objRS232.Close()
                objRS232 = Nothing
            End If
            If Not (objRSTMFC Is Nothing) Then
                objRSTMFC.Close()
                objRSTMFC = Nothing
            End If
            If Not (objController Is Nothing) Then
                objController.Dispose()
                objController = Nothing
            End If
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Accepted only when no reconfiguration is pending, and further calls are ignored while
    ''' mbReConfig is set. Setting mbReConfig also stops the per-cycle loops in RefreshTMFCData
    ''' until the flow-controller thread has made the move. NewNum 8 marks the module inactive in
    ''' objController, NewNum 0 the new TMFC in objNewHardware.
    ''' </summary>
    Public Sub AssignDigitalTMFC(ByVal NewNum As Integer, ByVal ModNum As Integer)
        ' The saved numbers are read by TMFCCommThread on another thread. The mbReConfig test is
        ' what keeps a second request from overwriting them before the first move is made.
        If Not mbReConfig Then
            miTMFCUnitNum = NewNum
            miTMFCCfgModNum = ModNum
            mbReConfig = True
            ' The unit's entry is marked inactive at once, so the input and output loops, which
            ' test Active, stop addressing it before TMFCCommThread moves it.
            If NewNum = 8 Then        'The tmfc is going to be moved to the control hardware
                objController.HdwModules(ModNum).SetActive(False)
            Else
                If NewNum = 0 Then
                    NewHardware.HdwModules(10).SetActive(False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets callers wait until a requested move is done. It turns False once TMFCCommThread has run
    ''' SetModuleUnitID, whether or not the move succeeded.
    ''' </summary>
    Public ReadOnly Property ReConfigBusy() As Boolean
        Get
            ReConfigBusy = mbReConfig
        End Get
    End Property

    ''' <summary>
    ''' Writes one 64-byte configuration block to a unit on objRS232 and reports whether the unit
    ''' acknowledged it. The frame is unit, 17, block, 64, then the 64 data bytes and two CRC bytes
    ''' over the first 68, for 70 bytes in all. The expected reply is 5 bytes: its unit and function
    ''' bytes must echo the request, and its last two bytes must match CalcCRC16 over its first
    ''' three. Data must hold at least 64 bytes.
    ''' </summary>
    Friend Function WriteConfig(ByVal Unit As Integer, ByVal Block As Integer, ByVal Data() As Byte) As Boolean
        Dim abCmdBuff(69) As Byte
        Dim bUnit As Byte
        Dim abCalcCRC(1) As Byte
        Dim Ind As Integer
        Dim WriteGood As Boolean = False
        Dim ReadGood As Boolean = False
        Dim Err As Exception

        ' Claims the port from CommThread. The spin ends only after CommThread sees the request on
        ' a later pass, so a poll exchange already running finishes first and the two never share
        ' mabRcvBuff.
        mbCommPauseReq = True

        Do Until mbCommPauseAck
        Loop

        Try
            ' Unit must fit in a byte, because it is stored as the first frame byte and compared
            ' with the first reply byte.
            bUnit = Unit
            abCmdBuff(0) = bUnit
            abCmdBuff(1) = 17
            abCmdBuff(2) = Block
            abCmdBuff(3) = 64

            For ind = 0 To 63
                abCmdBuff(ind + 4) = Data(ind)
            Next ind
            CalcCRC16(abCmdBuff, 68, abCalcCRC)
            abCmdBuff(68) = abCalcCRC(0)
            abCmdBuff(69) = abCalcCRC(1)
            miBytesToRead = 5

            Try
                ' This exchange uses 100 ms timeouts. Several of the failure paths below put them
                ' back to 50 ms.
                objRS232.WriteTimeout = 100
                ' Stale bytes are dropped first so the 5-byte read starts with this reply.
                objRS232.DiscardInBuffer()
                objRS232.Write(abCmdBuff, 0, 70)
                WriteGood = True
            Catch ex As Exception
                Err = ex
                'Do nothing - WriteGood flag is already false
                WriteGood = False
            End Try

            If Not WriteGood Then
                objRS232.WriteTimeout = 50
                ' Both pause flags are cleared on this and every other exit. That lets CommThread
                ' resume, and makes the next WriteConfig or ReadConfig wait for a fresh
                ' acknowledgement instead of finding a stale True.
                mbCommPauseReq = False
                mbCommPauseAck = False
                WriteConfig = False
                Exit Function
            End If

            Try
                objRS232.ReadTimeout = 100
                objRS232.Read(mabRcvBuff, 0, miBytesToRead)
                ReadGood = True
            Catch ex As Exception
                Err = ex
                'Do nothing - ReadGood flag is already false
                ReadGood = False
            End Try

            If Not ReadGood Then
                objRS232.ReadTimeout = 50
                mbCommPauseReq = False
                mbCommPauseAck = False
                WriteConfig = False
                Exit Function
            End If

            If UBound(mabRcvBuff) < 1 Then
                objRS232.ReadTimeout = 50
                objRS232.WriteTimeout = 50
                mbCommPauseReq = False
                mbCommPauseAck = False
                WriteConfig = False
                Exit Function
            End If

            If mabRcvBuff(0) <> bUnit Then       'The device that responded was not the device that was transmitted to.
                objRS232.ReadTimeout = 50
                objRS232.WriteTimeout = 50
                mbCommPauseReq = False
                mbCommPauseAck = False
                WriteConfig = False
                Exit Function
            End If

            If mabRcvBuff(1) <> 17 Then
                objRS232.ReadTimeout = 50
                objRS232.WriteTimeout = 50
                mbCommPauseReq = False
                mbCommPauseAck = False
                WriteConfig = False
                Exit Function
            End If

            ' The reply CRC is computed over its first miBytesToRead - 2 = 3 bytes and compared
            ' with its last two.
            CalcCRC16(mabRcvBuff, miBytesToRead - 2, abCalcCRC)

            If mabRcvBuff(miBytesToRead - 2) <> abCalcCRC(0) Or mabRcvBuff(miBytesToRead - 1) <> abCalcCRC(1) Then
                mbCommPauseReq = False
                mbCommPauseAck = False
                WriteConfig = False
                Exit Function
            End If

            mbCommPauseReq = False
            mbCommPauseAck = False
            WriteConfig = True
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
            objRS232.ReadTimeout = 50
            objRS232.WriteTimeout = 50
            mbCommPauseReq = False
            mbCommPauseAck = False
            WriteConfig = True   'Don't want to enter a constant loop of writes and error writes. 
        End Try

    End Function

    ''' <summary>
    ''' Reads one 64-byte configuration block from a unit and returns it, or Nothing on any failure.
    ''' The request is unit, 16, block and two CRC bytes. The reply must be 70 bytes: unit and 16
    ''' echoed, two more header bytes, the 64 data bytes at offsets 4 to 67, and a CRC over the
    ''' first 68 at offsets 68 and 69. It uses the same pause handshake as WriteConfig and clears
    ''' both flags on every exit.
    ''' </summary>
    Friend Function ReadConfig(ByVal Unit As Integer, ByVal Block As Integer) As Byte()
        Dim abCmdBuff(4) As Byte
        Dim abRet() As Byte
        Dim bUnit As Byte
        Dim abCalcCRC(1) As Byte
        Dim Ind As Integer
        Dim WriteGood As Boolean = False
        Dim ReadGood As Boolean = False
        Dim Err As Exception

        mbCommPauseReq = True

        Do Until mbCommPauseAck
        Loop

        Try
            bUnit = Unit
            abCmdBuff(0) = bUnit
            abCmdBuff(1) = 16
            abCmdBuff(2) = Block
            CalcCRC16(abCmdBuff, 3, abCalcCRC)
            abCmdBuff(3) = abCalcCRC(0)
            abCmdBuff(4) = abCalcCRC(1)
            miBytesToRead = 70

            Try
                ' Write timeout is 50 ms here and read timeout 100 ms. The failure paths in this
                ' function leave both timeouts as they are.
                objRS232.WriteTimeout = 50
                objRS232.DiscardInBuffer()
                objRS232.Write(abCmdBuff, 0, 5)
                WriteGood = True
            Catch ex As Exception
                Err = ex
                'WriteGood already false 
                WriteGood = False
            End Try

            If Not WriteGood Then
                mbCommPauseReq = False
                mbCommPauseAck = False
                ReadConfig = Nothing
                Exit Function
            End If

            Try
                objRS232.ReadTimeout = 100
                objRS232.Read(mabRcvBuff, 0, miBytesToRead)
                ReadGood = True
            Catch ex As Exception
                Err = ex
                'Read Good already False
                ReadGood = False
            End Try

            If Not ReadGood Then
                mbCommPauseReq = False
                mbCommPauseAck = False
                ReadConfig = Nothing
                Exit Function
            End If

            If UBound(mabRcvBuff) < 1 Then
                mbCommPauseReq = False
                mbCommPauseAck = False
                ReadConfig = Nothing
                Exit Function
            End If

            If mabRcvBuff(0) <> bUnit Then       'The device that responded was not the device that was transmitted to.
                mbCommPauseReq = False
                mbCommPauseAck = False
                ReadConfig = Nothing
                Exit Function
            End If

            If mabRcvBuff(1) <> 16 Then
                mbCommPauseReq = False
                mbCommPauseAck = False
                ReadConfig = Nothing
                Exit Function
            End If

            If UBound(mabRcvBuff) < miBytesToRead - 1 Then
                mbCommPauseReq = False
                mbCommPauseAck = False
                ReadConfig = Nothing
                Exit Function
            End If

            CalcCRC16(mabRcvBuff, miBytesToRead - 2, abCalcCRC)

            If mabRcvBuff(miBytesToRead - 2) <> abCalcCRC(0) Or mabRcvBuff(miBytesToRead - 1) <> abCalcCRC(1) Then
                mbCommPauseReq = False
                mbCommPauseAck = False
                ReadConfig = Nothing
                Exit Function
            End If

            ' Bytes 4 to 67 are copied into a new 64-byte array, so the caller never holds the
            ' shared mabRcvBuff that the next poll overwrites.
            ReDim abRet(63)
            For ind = 0 To 63
                abRet(ind) = mabRcvBuff(ind + 4)
            Next ind
            mbCommPauseReq = False
            mbCommPauseAck = False

            ReadConfig = abRet
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
            mbCommPauseReq = False
            mbCommPauseAck = False
            ReadConfig = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens objRS232 at the stored port and rate with 8 data bits, no parity and one stop bit, and
    ''' on success starts CommThread unless test mode is on. If the port is not open afterwards,
    ''' objController and its entries 0 to 9 are marked inactive so no module shows as live on a
    ''' closed bus. Nothing happens while objRS232 is Nothing, which is the case when the
    ''' constructor runs the property setters.
    ''' </summary>
    Private Sub OpenComm()
        Dim Ind As Integer
        Dim Err As Exception

        If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - OpenComm")

        If objRS232 IsNot Nothing Then
            Try
                objRS232.PortName = "COM" & miCommPort
                objRS232.BaudRate = miBaudRate
                objRS232.DataBits = 8
                objRS232.StopBits = IO.Ports.StopBits.One
                objRS232.Parity = IO.Ports.Parity.None
                objRS232.ReadBufferSize = 256
                objRS232.WriteBufferSize = 256
                objRS232.Open()
                mbPortOpenSuccess = objRS232.IsOpen
            Catch ex As Exception
                Err = ex
                objRS232.Close()
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString() & " " & Err.StackTrace)
            End Try

            Try
                If objRS232.IsOpen Then
                    ' StopThrd is cleared before the thread starts, because a Baudrate or CommPort
                    ' change left it True. miLoopCnt is seeded with 60, at least 5, so
                    ' CommThread's first pass runs GetModInfo.
                    StopThrd = False
                    mbScanFlag = True
                    miLoopCnt = 60
                    If mbTestMode = False Then
                        moCommThrd = New System.Threading.Thread(AddressOf CommThread)
                        moCommThrd.Start()
                    End If
                Else        'Mark all connected modbus modules as INACTIVE
                    objController.SetActive(False)
                    For Ind = 0 To 9
                        If objController(Ind) IsNot Nothing Then objController(Ind).SetActive(False)
                    Next Ind
                End If
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Leaving clsControlBus - OpenComm")
            Catch ex As Exception
                Err = ex
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus.OpenComm " & Err.ToString & " " & Err.StackTrace)
            End Try
        End If

        GC.Collect()
    End Sub


    ''' <summary>
    ''' Restarts the flow-controller bus for the given type. It stops TMFCCommThread, waits for it,
    ''' closes the port and reopens it with the settings tied to the type string. Only the two type
    ''' strings tested below open the port. Any other value leaves it closed and marks controller
    ''' modules 10 to 14 inactive. When the port opens, the timeouts become 50 ms, miTMFCLoopCnt is
    ''' reset so the first pass reads temperatures, and a new TMFCCommThread starts.
    ''' </summary>
    Private Sub OpenTMFCComm(ByVal TMFCType As String)
        Dim Ind As Integer
        Dim Err As Exception
        If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - OpenTMFCComm")

        If objRSTMFC IsNot Nothing Then

            StopTMFCThrd = True
            ' Join has no time limit, so this call blocks until the running pass of TMFCCommThread
            ' ends, and a configuration step in that pass holds it for several 5-second waits.
            If moTMFCCommThrd IsNot Nothing Then moTMFCCommThrd.Join()
            moTMFCCommThrd = Nothing
            If objRSTMFC.IsOpen Then objRSTMFC.Close()

            Try
                ' First recognised type: 9600 baud, 8 data bits, no parity, one stop bit, no
                ' handshake.
                If TMFCType = "Burkert" Then
                    objRSTMFC.PortName = TMFCPort
                    objRSTMFC.BaudRate = 9600
                    objRSTMFC.Parity = IO.Ports.Parity.None
                    objRSTMFC.DataBits = 8
                    objRSTMFC.StopBits = IO.Ports.StopBits.One
                    objRSTMFC.ReadBufferSize = 128
                    objRSTMFC.WriteBufferSize = 128
                    objRSTMFC.Handshake = IO.Ports.Handshake.None
                    objRSTMFC.Open()
                ElseIf TMFCType = "Brooks" Then
                    objRSTMFC.PortName = TMFCPort
                    objRSTMFC.BaudRate = 19200
                    objRSTMFC.Parity = IO.Ports.Parity.Odd
                    objRSTMFC.DataBits = 8
                    objRSTMFC.StopBits = IO.Ports.StopBits.One
                    objRSTMFC.ReadBufferSize = 128
                    objRSTMFC.WriteBufferSize = 128
                    objRSTMFC.Open()
                End If

            Catch ex As Exception
                Err = ex
                objRSTMFC.Close()
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString() & " " & Err.StackTrace)
            End Try

            Try
                If objRSTMFC.IsOpen Then
                    StopTMFCThrd = False
                    objRSTMFC.ReadTimeout = 50
                    objRSTMFC.WriteTimeout = 50
                    miTMFCLoopCnt = 0
                    moTMFCCommThrd = New System.Threading.Thread(AddressOf TMFCCommThread)
                    moTMFCCommThrd.Start()
                Else        'Mark all connected tmfc modules as INACTIVE
                    For Ind = 10 To 14
                        If objController.HdwModules(Ind) IsNot Nothing Then objController.HdwModules(Ind).SetActive(False)
                    Next Ind
                End If
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Leaving clsControlBus - OpenComm")
            Catch ex As Exception
                Err = ex
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "OpenTMFCComm " & Err.ToString & " " & Err.StackTrace)
            End Try
        End If

        GC.Collect()
    End Sub
    ''' <summary>
    ''' Creates the tray icon with a tooltip built from Status, CommPort and Baudrate, such as
    ''' "Active, Com3, 19200 baud.". Each of those getters also writes a log line.
    ''' </summary>
    Private Sub Initializenotifyicon()
        Dim Err As Exception

        Try
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Entering clsControlBus - InitNotifyIcon")
            mNotifyIcon = New NotifyIcon()
            mNotifyIcon.Text = Status & ", Com" & CommPort & ", " & Baudrate & " baud."

            'Enable the icon to be visible. 
            mNotifyIcon.Visible = True
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Leaving clsControlBus - InitNotifyIcon")
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Table-driven CRC over the first Len bytes of bArray, returned in bResult as two bytes in
    ''' send order, high register first. Each byte forms an index, the high register XOR the byte.
    ''' The new high register is the old low register XOR HiCRC at that index, and the new low
    ''' register is LoCRC at that index. For the single byte 0, the index is 255 XOR 0 = 255, giving
    ''' high 255 XOR 64 = 191 (BF) and low 64 (40).
    ''' </summary>
    Private Sub CalcCRC16(ByVal bArray() As Byte, ByVal Len As Integer, ByRef bResult() As Byte)
        Dim Err As Exception
        Dim bhiResult As Byte
        Dim bloResult As Byte
        Dim uiIndex As Integer
        Dim uiTemp As Integer

        Try
            bhiResult = &HFF      'high CRC byte initialized
            bloResult = &HFF      'low CRC byte initialized

            ' Input shorter than Len gives 0, 0 instead of reading past the end of the array.
            If UBound(bArray) < Len - 1 Then
                bResult(0) = 0
                bResult(1) = 0
                Exit Sub
            End If

            For uiIndex = 0 To Len - 1
                uiTemp = (bhiResult Xor bArray(uiIndex))      'calculate the CRC
                bhiResult = (bloResult Xor HiCRC(uiTemp))
                bloResult = LoCRC(uiTemp)
            Next uiIndex
            ' ReDim on the ByRef argument gives the caller a new two-byte array, so the caller's
            ' array size does not matter.
            ReDim bResult(1)
            bResult(0) = bhiResult
            bResult(1) = bloResult
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Fills HiCRC and LoCRC with fixed values. CalcCRC16 needs both complete, so the constructor
    ''' calls this before the port is opened.
    ''' </summary>
    Private Sub InitializeCRCTables()
        Dim Err As Exception

        Try
            '* Table of CRC values for high-order byte 
            HiCRC(0) = &H0
            HiCRC(1) = &HC1
            HiCRC(2) = &H81
            HiCRC(3) = &H40
            HiCRC(4) = &H1
            HiCRC(5) = &HC0
            HiCRC(6) = &H80
            HiCRC(7) = &H41
            HiCRC(8) = &H1
            HiCRC(9) = &HC0
            HiCRC(10) = &H80
            HiCRC(11) = &H41
            HiCRC(12) = &H0
            HiCRC(13) = &HC1
            HiCRC(14) = &H81
            HiCRC(15) = &H40
            HiCRC(16) = &H1
            HiCRC(17) = &HC0
            HiCRC(18) = &H80
            HiCRC(19) = &H41
            HiCRC(20) = &H0
            HiCRC(21) = &HC1
            HiCRC(22) = &H81
            HiCRC(23) = &H40
            HiCRC(24) = &H0
            HiCRC(25) = &HC1
            HiCRC(26) = &H81
            HiCRC(27) = &H40
            HiCRC(28) = &H1
            HiCRC(29) = &HC0
            HiCRC(30) = &H80
            HiCRC(31) = &H41
            HiCRC(32) = &H1
            HiCRC(33) = &HC0
            HiCRC(34) = &H80
            HiCRC(35) = &H41
            HiCRC(36) = &H0
            HiCRC(37) = &HC1
            HiCRC(38) = &H81
            HiCRC(39) = &H40
            HiCRC(40) = &H0
            HiCRC(41) = &HC1
            HiCRC(42) = &H81
            HiCRC(43) = &H40
            HiCRC(44) = &H1
            HiCRC(45) = &HC0
            HiCRC(46) = &H80
            HiCRC(47) = &H41
            HiCRC(48) = &H0
            HiCRC(49) = &HC1
            HiCRC(50) = &H81
            HiCRC(51) = &H40
            HiCRC(52) = &H1
            HiCRC(53) = &HC0
            HiCRC(54) = &H80
            HiCRC(55) = &H41
            HiCRC(56) = &H1
            HiCRC(57) = &HC0
            HiCRC(58) = &H80
            HiCRC(59) = &H41
            HiCRC(60) = &H0
            HiCRC(61) = &HC1
            HiCRC(62) = &H81
            HiCRC(63) = &H40
            HiCRC(64) = &H1
            HiCRC(65) = &HC0
            HiCRC(66) = &H80
            HiCRC(67) = &H41
            HiCRC(68) = &H0
            HiCRC(69) = &HC1
            HiCRC(70) = &H81
            HiCRC(71) = &H40
            HiCRC(72) = &H0
            HiCRC(73) = &HC1
            HiCRC(74) = &H81
            HiCRC(75) = &H40
            HiCRC(76) = &H1
            HiCRC(77) = &HC0
            HiCRC(78) = &H80
            HiCRC(79) = &H41
            HiCRC(80) = &H0
            HiCRC(81) = &HC1
            HiCRC(82) = &H81
            HiCRC(83) = &H40
            HiCRC(84) = &H1
            HiCRC(85) = &HC0
            HiCRC(86) = &H80
            HiCRC(87) = &H41
            HiCRC(88) = &H1
            HiCRC(89) = &HC0
            HiCRC(90) = &H80
            HiCRC(91) = &H41
            HiCRC(92) = &H0
            HiCRC(93) = &HC1
            HiCRC(94) = &H81
            HiCRC(95) = &H40
            HiCRC(96) = &H0
            HiCRC(97) = &HC1
            HiCRC(98) = &H81
            HiCRC(99) = &H40
            HiCRC(100) = &H1
            HiCRC(101) = &HC0
            HiCRC(102) = &H80
            HiCRC(103) = &H41
            HiCRC(104) = &H1
            HiCRC(105) = &HC0
            HiCRC(106) = &H80
            HiCRC(107) = &H41
            HiCRC(108) = &H0
            HiCRC(109) = &HC1
            HiCRC(110) = &H81
            HiCRC(111) = &H40
            HiCRC(112) = &H1
            HiCRC(113) = &HC0
            HiCRC(114) = &H80
            HiCRC(115) = &H41
            HiCRC(116) = &H0
            HiCRC(117) = &HC1
            HiCRC(118) = &H81
            HiCRC(119) = &H40
            HiCRC(120) = &H0
            HiCRC(121) = &HC1
            HiCRC(122) = &H81
            HiCRC(123) = &H40
            HiCRC(124) = &H1
            HiCRC(125) = &HC0
            HiCRC(126) = &H80
            HiCRC(127) = &H41
            HiCRC(128) = &H1
            HiCRC(129) = &HC0
            HiCRC(130) = &H80
            HiCRC(131) = &H41
            HiCRC(132) = &H0
            HiCRC(133) = &HC1
            HiCRC(134) = &H81
            HiCRC(135) = &H40
            HiCRC(136) = &H0
            HiCRC(137) = &HC1
            HiCRC(138) = &H81
            HiCRC(139) = &H40
            HiCRC(140) = &H1
            HiCRC(141) = &HC0
            HiCRC(142) = &H80
            HiCRC(143) = &H41
            HiCRC(144) = &H0
            HiCRC(145) = &HC1
            HiCRC(146) = &H81
            HiCRC(147) = &H40
            HiCRC(148) = &H1
            HiCRC(149) = &HC0
            HiCRC(150) = &H80
            HiCRC(151) = &H41
            HiCRC(152) = &H1
            HiCRC(153) = &HC0
            HiCRC(154) = &H80
            HiCRC(155) = &H41
            HiCRC(156) = &H0
            HiCRC(157) = &HC1
            HiCRC(158) = &H81
            HiCRC(159) = &H40
            HiCRC(160) = &H0
            HiCRC(161) = &HC1
            HiCRC(162) = &H81
            HiCRC(163) = &H40
            HiCRC(164) = &H1
            HiCRC(165) = &HC0
            HiCRC(166) = &H80
            HiCRC(167) = &H41
            HiCRC(168) = &H1
            HiCRC(169) = &HC0
            HiCRC(170) = &H80
            HiCRC(171) = &H41
            HiCRC(172) = &H0
            HiCRC(173) = &HC1
            HiCRC(174) = &H81
            HiCRC(175) = &H40
            HiCRC(176) = &H1
            HiCRC(177) = &HC0
            HiCRC(178) = &H80
            HiCRC(179) = &H41
            HiCRC(180) = &H0
            HiCRC(181) = &HC1
            HiCRC(182) = &H81
            HiCRC(183) = &H40
            HiCRC(184) = &H0
            HiCRC(185) = &HC1
            HiCRC(186) = &H81
            HiCRC(187) = &H40
            HiCRC(188) = &H1
            HiCRC(189) = &HC0
            HiCRC(190) = &H80
            HiCRC(191) = &H41
            HiCRC(192) = &H0
            HiCRC(193) = &HC1
            HiCRC(194) = &H81
            HiCRC(195) = &H40
            HiCRC(196) = &H1
            HiCRC(197) = &HC0
            HiCRC(198) = &H80
            HiCRC(199) = &H41
            HiCRC(200) = &H1
            HiCRC(201) = &HC0
            HiCRC(202) = &H80
            HiCRC(203) = &H41
            HiCRC(204) = &H0
            HiCRC(205) = &HC1
            HiCRC(206) = &H81
            HiCRC(207) = &H40
            HiCRC(208) = &H1
            HiCRC(209) = &HC0
            HiCRC(210) = &H80
            HiCRC(211) = &H41
            HiCRC(212) = &H0
            HiCRC(213) = &HC1
            HiCRC(214) = &H81
            HiCRC(215) = &H40
            HiCRC(216) = &H0
            HiCRC(217) = &HC1
            HiCRC(218) = &H81
            HiCRC(219) = &H40
            HiCRC(220) = &H1
            HiCRC(221) = &HC0
            HiCRC(222) = &H80
            HiCRC(223) = &H41
            HiCRC(224) = &H1
            HiCRC(225) = &HC0
            HiCRC(226) = &H80
            HiCRC(227) = &H41
            HiCRC(228) = &H0
            HiCRC(229) = &HC1
            HiCRC(230) = &H81
            HiCRC(231) = &H40
            HiCRC(232) = &H0
            HiCRC(233) = &HC1
            HiCRC(234) = &H81
            HiCRC(235) = &H40
            HiCRC(236) = &H1
            HiCRC(237) = &HC0
            HiCRC(238) = &H80
            HiCRC(239) = &H41
            HiCRC(240) = &H0
            HiCRC(241) = &HC1
            HiCRC(242) = &H81
            HiCRC(243) = &H40
            HiCRC(244) = &H1
            HiCRC(245) = &HC0
            HiCRC(246) = &H80
            HiCRC(247) = &H41
            HiCRC(248) = &H1
            HiCRC(249) = &HC0
            HiCRC(250) = &H80
            HiCRC(251) = &H41
            HiCRC(252) = &H0
            HiCRC(253) = &HC1
            HiCRC(254) = &H81
            HiCRC(255) = &H40

            '* Table of CRC values for low-order byte 
            LoCRC(0) = &H0
            LoCRC(1) = &HC0
            LoCRC(2) = &HC1
            LoCRC(3) = &H1
            LoCRC(4) = &HC3
            LoCRC(5) = &H3
            LoCRC(6) = &H2
            LoCRC(7) = &HC2
            LoCRC(8) = &HC6
            LoCRC(9) = &H6
            LoCRC(10) = &H7
            LoCRC(11) = &HC7
            LoCRC(12) = &H5
            LoCRC(13) = &HC5
            LoCRC(14) = &HC4
            LoCRC(15) = &H4
            LoCRC(16) = &HCC
            LoCRC(17) = &HC
            LoCRC(18) = &HD
            LoCRC(19) = &HCD
            LoCRC(20) = &HF
            LoCRC(21) = &HCF
            LoCRC(22) = &HCE
            LoCRC(23) = &HE
            LoCRC(24) = &HA
            LoCRC(25) = &HCA
            LoCRC(26) = &HCB
            LoCRC(27) = &HB
            LoCRC(28) = &HC9
            LoCRC(29) = &H9
            LoCRC(30) = &H8
            LoCRC(31) = &HC8
            LoCRC(32) = &HD8
            LoCRC(33) = &H18
            LoCRC(34) = &H19
            LoCRC(35) = &HD9
            LoCRC(36) = &H1B
            LoCRC(37) = &HDB
            LoCRC(38) = &HDA
            LoCRC(39) = &H1A
            LoCRC(40) = &H1E
            LoCRC(41) = &HDE
            LoCRC(42) = &HDF
            LoCRC(43) = &H1F
            LoCRC(44) = &HDD
            LoCRC(45) = &H1D
            LoCRC(46) = &H1C
            LoCRC(47) = &HDC
            LoCRC(48) = &H14
            LoCRC(49) = &HD4
            LoCRC(50) = &HD5
            LoCRC(51) = &H15
            LoCRC(52) = &HD7
            LoCRC(53) = &H17
            LoCRC(54) = &H16
            LoCRC(55) = &HD6
            LoCRC(56) = &HD2
            LoCRC(57) = &H12
            LoCRC(58) = &H13
            LoCRC(59) = &HD3
            LoCRC(60) = &H11
            LoCRC(61) = &HD1
            LoCRC(62) = &HD0
            LoCRC(63) = &H10
            LoCRC(64) = &HF0
            LoCRC(65) = &H30
            LoCRC(66) = &H31
            LoCRC(67) = &HF1
            LoCRC(68) = &H33
            LoCRC(69) = &HF3
            LoCRC(70) = &HF2
            LoCRC(71) = &H32
            LoCRC(72) = &H36
            LoCRC(73) = &HF6
            LoCRC(74) = &HF7
            LoCRC(75) = &H37
            LoCRC(76) = &HF5
            LoCRC(77) = &H35
            LoCRC(78) = &H34
            LoCRC(79) = &HF4
            LoCRC(80) = &H3C
            LoCRC(81) = &HFC
            LoCRC(82) = &HFD
            LoCRC(83) = &H3D
            LoCRC(84) = &HFF
            LoCRC(85) = &H3F
            LoCRC(86) = &H3E
            LoCRC(87) = &HFE
            LoCRC(88) = &HFA
            LoCRC(89) = &H3A
            LoCRC(90) = &H3B
            LoCRC(91) = &HFB
            LoCRC(92) = &H39
            LoCRC(93) = &HF9
            LoCRC(94) = &HF8
            LoCRC(95) = &H38
            LoCRC(96) = &H28
            LoCRC(97) = &HE8
            LoCRC(98) = &HE9
            LoCRC(99) = &H29
            LoCRC(100) = &HEB
            LoCRC(101) = &H2B
            LoCRC(102) = &H2A
            LoCRC(103) = &HEA
            LoCRC(104) = &HEE
            LoCRC(105) = &H2E
            LoCRC(106) = &H2F
            LoCRC(107) = &HEF
            LoCRC(108) = &H2D
            LoCRC(109) = &HED
            LoCRC(110) = &HEC
            LoCRC(111) = &H2C
            LoCRC(112) = &HE4
            LoCRC(113) = &H24
            LoCRC(114) = &H25
            LoCRC(115) = &HE5
            LoCRC(116) = &H27
            LoCRC(117) = &HE7
            LoCRC(118) = &HE6
            LoCRC(119) = &H26
            LoCRC(120) = &H22
            LoCRC(121) = &HE2
            LoCRC(122) = &HE3
            LoCRC(123) = &H23
            LoCRC(124) = &HE1
            LoCRC(125) = &H21
            LoCRC(126) = &H20
            LoCRC(127) = &HE0
            LoCRC(128) = &HA0
            LoCRC(129) = &H60
            LoCRC(130) = &H61
            LoCRC(131) = &HA1
            LoCRC(132) = &H63
            LoCRC(133) = &HA3
            LoCRC(134) = &HA2
            LoCRC(135) = &H62
            LoCRC(136) = &H66
            LoCRC(137) = &HA6
            LoCRC(138) = &HA7
            LoCRC(139) = &H67
            LoCRC(140) = &HA5
            LoCRC(141) = &H65
            LoCRC(142) = &H64
            LoCRC(143) = &HA4
            LoCRC(144) = &H6C
            LoCRC(145) = &HAC
            LoCRC(146) = &HAD
            LoCRC(147) = &H6D
            LoCRC(148) = &HAF
            LoCRC(149) = &H6F
            LoCRC(150) = &H6E
            LoCRC(151) = &HAE
            LoCRC(152) = &HAA
            LoCRC(153) = &H6A
            LoCRC(154) = &H6B
            LoCRC(155) = &HAB
            LoCRC(156) = &H69
            LoCRC(157) = &HA9
            LoCRC(158) = &HA8
            LoCRC(159) = &H68
            LoCRC(160) = &H78
            LoCRC(161) = &HB8
            LoCRC(162) = &HB9
            LoCRC(163) = &H79
            LoCRC(164) = &HBB
            LoCRC(165) = &H7B
            LoCRC(166) = &H7A
            LoCRC(167) = &HBA
            LoCRC(168) = &HBE
            LoCRC(169) = &H7E
            LoCRC(170) = &H7F
            LoCRC(171) = &HBF
            LoCRC(172) = &H7D
            LoCRC(173) = &HBD
            LoCRC(174) = &HBC
            LoCRC(175) = &H7C
            LoCRC(176) = &HB4
            LoCRC(177) = &H74
            LoCRC(178) = &H75
            LoCRC(179) = &HB5
            LoCRC(180) = &H77
            LoCRC(181) = &HB7
            LoCRC(182) = &HB6
            LoCRC(183) = &H76
            LoCRC(184) = &H72
            LoCRC(185) = &HB2
            LoCRC(186) = &HB3
            LoCRC(187) = &H73
            LoCRC(188) = &HB1
            LoCRC(189) = &H71
            LoCRC(190) = &H70
            LoCRC(191) = &HB0
            LoCRC(192) = &H50
            LoCRC(193) = &H90
            LoCRC(194) = &H91
            LoCRC(195) = &H51
            LoCRC(196) = &H93
            LoCRC(197) = &H53
            LoCRC(198) = &H52
            LoCRC(199) = &H92
            LoCRC(200) = &H96
            LoCRC(201) = &H56
            LoCRC(202) = &H57
            LoCRC(203) = &H97
            LoCRC(204) = &H55
            LoCRC(205) = &H95
            LoCRC(206) = &H94
            LoCRC(207) = &H54
            LoCRC(208) = &H9C
            LoCRC(209) = &H5C
            LoCRC(210) = &H5D
            LoCRC(211) = &H9D
            LoCRC(212) = &H5F
            LoCRC(213) = &H9F
            LoCRC(214) = &H9E
            LoCRC(215) = &H5E
            LoCRC(216) = &H5A
            LoCRC(217) = &H9A
            LoCRC(218) = &H9B
            LoCRC(219) = &H5B
            LoCRC(220) = &H99
            LoCRC(221) = &H59
            LoCRC(222) = &H58
            LoCRC(223) = &H98
            LoCRC(224) = &H88
            LoCRC(225) = &H48
            LoCRC(226) = &H49
            LoCRC(227) = &H89
            LoCRC(228) = &H4B
            LoCRC(229) = &H8B
            LoCRC(230) = &H8A
            LoCRC(231) = &H4A
            LoCRC(232) = &H4E
            LoCRC(233) = &H8E
            LoCRC(234) = &H8F
            LoCRC(235) = &H4F
            LoCRC(236) = &H8D
            LoCRC(237) = &H4D
            LoCRC(238) = &H4C
            LoCRC(239) = &H8C
            LoCRC(240) = &H44
            LoCRC(241) = &H84
            LoCRC(242) = &H85
            LoCRC(243) = &H45
            LoCRC(244) = &H87
            LoCRC(245) = &H47
            LoCRC(246) = &H46
            LoCRC(247) = &H86
            LoCRC(248) = &H82
            LoCRC(249) = &H42
            LoCRC(250) = &H43
            LoCRC(251) = &H83
            LoCRC(252) = &H41
            LoCRC(253) = &H81
            LoCRC(254) = &H80
            LoCRC(255) = &H40
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Poll loop for objRS232, with a 50 ms sleep after each pass. It runs GetModInfo on the first
    ''' pass and every fifth pass after that, then GetInputs and SetOutputs on each pass. Trace with
    ''' miLoopCnt seeded at 60: pass 1 scans and leaves the count at 1, passes 2 to 5 see 1 to 4,
    ''' and pass 6 sees 5 and scans again. While mbCommPauseReq is set, a pass does no bus work and
    ''' only sets mbCommPauseAck.
    ''' </summary>
    Private Sub CommThread()
        Dim Err As Exception

        Do While Not StopThrd
            Try
                If Not mbCommPauseReq Then
                    ' Clearing the acknowledgement as soon as the request is gone means a stale
                    ' True cannot let a later WriteConfig or ReadConfig skip its wait.
                    mbCommPauseAck = False
                    If miLoopCnt >= 5 Then
                        mbScanFlag = True
                    End If
                    If mbScanFlag Then
                        miLoopCnt = 0
                        ' The request flag is checked again before each step, so a pause that
                        ' arrives mid-pass stops further steps of that pass.
                        If Not mbCommPauseReq Then GetModInfo()
                        mbScanFlag = False
                    End If
                    If Not mbCommPauseReq Then GetInputs()
                    If Not mbCommPauseReq Then SetOutputs()
                    miLoopCnt = miLoopCnt + 1
                Else
                    mbCommPauseAck = True
                End If
            Catch ex As Exception
                Err = ex
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
            End Try
            System.GC.Collect()
            System.Threading.Thread.Sleep(50)
        Loop

    End Sub

    ''' <summary>
    ''' Flow-controller loop. SpargeConfig works as a command and status word shared with the rest
    ''' of the program. A CCFGn, SCFGn or CCFGOVL value runs one addressing step and overwrites
    ''' SpargeConfig with a PASS or FAIL result. Otherwise a move asked for by AssignDigitalTMFC is
    ''' made here. Any other value runs normal discovery and polling through RefreshTMFCData.
    ''' </summary>
    Private Sub TMFCCommThread()
        ' Runs with its own stop flag, so OpenTMFCComm can restart it without touching CommThread.
        Dim Err As Exception
        Dim Ind As Integer
        Dim Tmpstr As String

        Do While Not StopTMFCThrd

            Try

                ' While a pause is requested, this thread sends nothing either, so WriteConfig and
                ' ReadConfig also keep the flow-controller bus quiet. Like CommThread, it clears
                ' mbCommPauseAck when no pause is requested.
                If Not mbCommPauseReq Then
                    mbCommPauseAck = False

                    ' Each CCFGn step sets a SetSPWM pattern on modules 3 and 4, waits 5 s, then
                    ' searches addresses 0 to 31 for a unit that answers. If none is found, the
                    ' result is FAIL. A unit found at 0 gives PASS. A unit found elsewhere is
                    ' readdressed to 0 with function 32 and sent function 33 at 0, and PASS or
                    ' FAIL depends on whether address 0 then answers. The four CCFG branches
                    ' differ only in the pattern.
                    If objController.SpargeConfig = "CCFG1" Then
                        objController.HdwModules(4).SetSPWM(13, 1000, 1000)
                        objController.HdwModules(3).SetSPWM(1, 0, 0)
                        objController.HdwModules(3).SetSPWM(2, 0, 0)
                        objController.HdwModules(3).SetSPWM(3, 0, 0)
                        objController.HdwModules(3).SetSPWM(0, 0, 0)
                        objController.HdwModules(4).SetSPWM(14, 1000, 0)
                        ' Each configuration step waits 5 s after changing the SetSPWM lines
                        ' before talking to any unit, and waits 500 ms between the readdress,
                        ' state and check frames.
                        System.Threading.Thread.Sleep(5000)
                        Ind = FindRespondingTMFC(-1)
                        If Ind = -1 Then
                            objController.SpargeConfig = "CCFG1FAIL"
                        Else
                            If Ind = 0 Then
                                objController.SpargeConfig = "CCFG1PASS"
                            Else
                                ' Example: a unit found at address 9 gets DoTMFCFunction(32, 0, 9,
                                ' ...), a frame sent to address 9 that carries the new address 0.
                                DoTMFCFunction(32, 0, Ind, objController.HdwModules(10), objRSTMFC)
                                System.Threading.Thread.Sleep(500)
                                DoTMFCFunction(33, 0, 0, objController.HdwModules(10), objRSTMFC)
                                ' The objNewHardware entry is marked inactive once the unit has
                                ' been moved to address 0.
                                objNewHardware.HdwModules(10).SetActive(False)
                                System.Threading.Thread.Sleep(500)
                                If IsTMFCResponding(0, objRSTMFC) Then
                                    objController.SpargeConfig = "CCFG1PASS"
                                Else
                                    objController.SpargeConfig = "CCFG1FAIL"
                                End If
                            End If
                        End If
                    ElseIf objController.SpargeConfig = "SCFG1" Then
                        ' Each SCFGn step moves the unit at address 0 to address n + 3 without
                        ' searching first: SCFG1 to 4, SCFG2 to 5, SCFG3 to 6, SCFG4 to 7. It
                        ' reports PASS only if the new address answers.
                        objController.HdwModules(4).SetSPWM(13, 1000, 1000)
                        objController.HdwModules(3).SetSPWM(1, 0, 0)
                        objController.HdwModules(3).SetSPWM(2, 0, 0)
                        objController.HdwModules(3).SetSPWM(3, 0, 0)
                        objController.HdwModules(3).SetSPWM(0, 0, 0)
                        objController.HdwModules(4).SetSPWM(14, 1000, 0)
                        System.Threading.Thread.Sleep(5000)
                        ' DoTMFCFunction(32, 4, 0, ...) sends to address 0 and carries 4 as the
                        ' new address. The following function 33 goes to the new address.
                        DoTMFCFunction(32, 4, 0, objController.HdwModules(10), objRSTMFC)
                        System.Threading.Thread.Sleep(500)
                        DoTMFCFunction(33, 4, 0, objController.HdwModules(10), objRSTMFC)
                        objNewHardware.HdwModules(10).SetActive(False)
                        System.Threading.Thread.Sleep(500)
                        If IsTMFCResponding(4, objRSTMFC) Then
                            objController.SpargeConfig = "SCFG1PASS"
                        Else
                            objController.SpargeConfig = "SCFG1FAIL"
                        End If
                    ElseIf objController.SpargeConfig = "CCFG2" Then
                        objController.HdwModules(3).SetSPWM(3, 0, 2000)
                        objController.HdwModules(3).SetSPWM(2, 0, 0)
                        objController.HdwModules(3).SetSPWM(1, 0, 0)
                        objController.HdwModules(4).SetSPWM(13, 1000, 0)
                        objController.HdwModules(3).SetSPWM(0, 0, 0)
                        objController.HdwModules(4).SetSPWM(14, 1000, 0)
                        System.Threading.Thread.Sleep(5000)
                        Ind = FindRespondingTMFC(-1)
                        If Ind = -1 Then
                            objController.SpargeConfig = "CCFG2FAIL"
                        Else
                            If Ind = 0 Then
                                objController.SpargeConfig = "CCFG2PASS"
                            Else
                                DoTMFCFunction(32, 0, Ind, objController.HdwModules(10), objRSTMFC)
                                System.Threading.Thread.Sleep(500)
                                DoTMFCFunction(33, 0, 0, objController.HdwModules(10), objRSTMFC)
                                objNewHardware.HdwModules(10).SetActive(False)
                                System.Threading.Thread.Sleep(500)
                                If IsTMFCResponding(0, objRSTMFC) Then
                                    objController.SpargeConfig = "CCFG2PASS"
                                Else
                                    objController.SpargeConfig = "CCFG2FAIL"
                                End If
                            End If
                        End If
                    ElseIf objController.SpargeConfig = "SCFG2" Then
                        objController.HdwModules(3).SetSPWM(3, 0, 2000)
                        objController.HdwModules(3).SetSPWM(2, 0, 0)
                        objController.HdwModules(3).SetSPWM(1, 0, 0)
                        objController.HdwModules(4).SetSPWM(13, 1000, 0)
                        objController.HdwModules(3).SetSPWM(0, 0, 0)
                        objController.HdwModules(4).SetSPWM(14, 1000, 0)
                        System.Threading.Thread.Sleep(5000)
                        DoTMFCFunction(32, 5, 0, objController.HdwModules(10), objRSTMFC)
                        System.Threading.Thread.Sleep(500)
                        DoTMFCFunction(33, 5, 0, objController.HdwModules(10), objRSTMFC)
                        objNewHardware.HdwModules(10).SetActive(False)
                        System.Threading.Thread.Sleep(500)
                        If IsTMFCResponding(5, objRSTMFC) Then
                            objController.SpargeConfig = "SCFG2PASS"
                        Else
                            objController.SpargeConfig = "SCFG2FAIL"
                        End If
                    ElseIf objController.SpargeConfig = "CCFG3" Then
                        objController.HdwModules(3).SetSPWM(3, 0, 0)
                        objController.HdwModules(3).SetSPWM(2, 0, 2000)
                        objController.HdwModules(3).SetSPWM(1, 0, 0)
                        objController.HdwModules(4).SetSPWM(13, 1000, 0)
                        objController.HdwModules(3).SetSPWM(0, 0, 0)
                        objController.HdwModules(4).SetSPWM(14, 1000, 0)
                        System.Threading.Thread.Sleep(5000)
                        Ind = FindRespondingTMFC(-1)
                        If Ind = -1 Then
                            objController.SpargeConfig = "CCFG3FAIL"
                        Else
                            If Ind = 0 Then
                                objController.SpargeConfig = "CCFG3PASS"
                            Else
                                DoTMFCFunction(32, 0, Ind, objController.HdwModules(10), objRSTMFC)
                                System.Threading.Thread.Sleep(500)
                                DoTMFCFunction(33, 0, 0, objController.HdwModules(10), objRSTMFC)
                                objNewHardware.HdwModules(10).SetActive(False)
                                System.Threading.Thread.Sleep(500)
                                If IsTMFCResponding(0, objRSTMFC) Then
                                    objController.SpargeConfig = "CCFG3PASS"
                                Else
                                    objController.SpargeConfig = "CCFG3FAIL"
                                End If
                            End If
                        End If
                    ElseIf objController.SpargeConfig = "SCFG3" Then
                        objController.HdwModules(3).SetSPWM(3, 0, 0)
                        objController.HdwModules(3).SetSPWM(2, 0, 2000)
                        objController.HdwModules(3).SetSPWM(1, 0, 0)
                        objController.HdwModules(4).SetSPWM(13, 1000, 0)
                        objController.HdwModules(3).SetSPWM(0, 0, 0)
                        objController.HdwModules(4).SetSPWM(14, 1000, 0)
                        System.Threading.Thread.Sleep(5000)
                        DoTMFCFunction(32, 6, 0, objController.HdwModules(10), objRSTMFC)
                        System.Threading.Thread.Sleep(500)
                        DoTMFCFunction(33, 6, 0, objController.HdwModules(10), objRSTMFC)
                        objNewHardware.HdwModules(10).SetActive(False)
                        System.Threading.Thread.Sleep(500)
                        If IsTMFCResponding(6, objRSTMFC) Then
                            objController.SpargeConfig = "SCFG3PASS"
                        Else
                            objController.SpargeConfig = "SCFG3FAIL"
                        End If
                    ElseIf objController.SpargeConfig = "CCFG4" Then
                        objController.HdwModules(3).SetSPWM(3, 0, 0)
                        objController.HdwModules(3).SetSPWM(2, 0, 0)
                        objController.HdwModules(3).SetSPWM(1, 0, 2000)
                        objController.HdwModules(4).SetSPWM(13, 1000, 0)
                        objController.HdwModules(3).SetSPWM(0, 0, 0)
                        objController.HdwModules(4).SetSPWM(14, 1000, 0)
                        System.Threading.Thread.Sleep(5000)
                        Ind = FindRespondingTMFC(-1)
                        If Ind = -1 Then
                            objController.SpargeConfig = "CCFG4FAIL"
                        Else
                            If Ind = 0 Then
                                objController.SpargeConfig = "CCFG4PASS"
                            Else
                                DoTMFCFunction(32, 0, Ind, objController.HdwModules(10), objRSTMFC)
                                System.Threading.Thread.Sleep(500)
                                DoTMFCFunction(33, 0, 0, objController.HdwModules(10), objRSTMFC)
                                objNewHardware.HdwModules(10).SetActive(False)
                                System.Threading.Thread.Sleep(500)
                                If IsTMFCResponding(0, objRSTMFC) Then
                                    objController.SpargeConfig = "CCFG4PASS"
                                Else
                                    objController.SpargeConfig = "CCFG4FAIL"
                                End If
                            End If
                        End If
                    ElseIf objController.SpargeConfig = "SCFG4" Then
                        objController.HdwModules(3).SetSPWM(3, 0, 0)
                        objController.HdwModules(3).SetSPWM(2, 0, 0)
                        objController.HdwModules(3).SetSPWM(1, 0, 2000)
                        objController.HdwModules(4).SetSPWM(13, 1000, 0)
                        objController.HdwModules(3).SetSPWM(0, 0, 0)
                        objController.HdwModules(4).SetSPWM(14, 1000, 0)
                        System.Threading.Thread.Sleep(5000)
                        DoTMFCFunction(32, 7, 0, objController.HdwModules(10), objRSTMFC)
                        System.Threading.Thread.Sleep(500)
                        DoTMFCFunction(33, 7, 0, objController.HdwModules(10), objRSTMFC)
                        objNewHardware.HdwModules(10).SetActive(False)
                        System.Threading.Thread.Sleep(500)
                        If IsTMFCResponding(7, objRSTMFC) Then
                            objController.SpargeConfig = "SCFG4PASS"
                        Else
                            objController.SpargeConfig = "SCFG4FAIL"
                        End If
                    ElseIf objController.SpargeConfig = "CCFGOVL" Then
                        ' Same search as the CCFGn steps, but the target address is 8 and module
                        ' 14 is used. Results are written as CCFGOPASS or CCFGOFAIL.
                        objController.HdwModules(4).SetSPWM(14, 1000, 1000)
                        objController.HdwModules(3).SetSPWM(1, 0, 0)
                        objController.HdwModules(3).SetSPWM(2, 0, 0)
                        objController.HdwModules(3).SetSPWM(3, 0, 0)
                        objController.HdwModules(4).SetSPWM(13, 1000, 0)
                        objController.HdwModules(3).SetSPWM(0, 0, 0)
                        System.Threading.Thread.Sleep(5000)
                        Ind = FindRespondingTMFC(-1)
                        If Ind = 8 Then
                            objController.SpargeConfig = "CCFGOPASS"
                        Else
                            If Ind <> -1 Then
                                DoTMFCFunction(32, 8, Ind, objController.HdwModules(14), objRSTMFC)
                                System.Threading.Thread.Sleep(500)
                                DoTMFCFunction(33, 8, 0, objController.HdwModules(14), objRSTMFC)
                                objNewHardware.HdwModules(14).SetActive(False)
                                System.Threading.Thread.Sleep(500)
                                If IsTMFCResponding(8, objRSTMFC) Then
                                    objController.SpargeConfig = "CCFGOPASS"
                                Else
                                    objController.SpargeConfig = "CCFGOFAIL"
                                End If
                            Else
                                objController.SpargeConfig = "CCFGOFAIL"
                            End If
                        End If
                    ElseIf mbReConfig Then
                        ' Completes a move asked for by AssignDigitalTMFC. A target of 8 moves the
                        ' unit from its controller-0 entry to bus number 8, and any other target
                        ' moves it from its bus-8 entry. mbReConfig is then cleared whatever the
                        ' outcome, which lets AssignDigitalTMFC accept the next request.
                        If miTMFCUnitNum = 8 Then
                            SetModuleUnitID(miTMFCCfgModNum, 0, miTMFCUnitNum)
                        Else
                            SetModuleUnitID(miTMFCCfgModNum, 8, miTMFCUnitNum)
                        End If
                        mbReConfig = False
                    End If

                    ' Results keep the CCFG or SCFG prefix (for example CCFG1PASS), so after any
                    ' configuration step RefreshTMFCData stays off until SpargeConfig is set to
                    ' some other value. The comparison ignores case.
                    Tmpstr = UCase(Left(objController.SpargeConfig, 4))
                    If Tmpstr <> "CCFG" And Tmpstr <> "SCFG" Then
                        RefreshTMFCData()
                    End If

                Else
                    ' Only the bus poll thread acknowledges a pause. This thread just holds off.
                End If
                ' Counts passes, including paused ones, for the temperature reads. After passing
                ' 60 it goes back to 0, and the next pass reads temperatures.
                miTMFCLoopCnt = miTMFCLoopCnt + 1
                If miTMFCLoopCnt > 60 Then miTMFCLoopCnt = 0
            Catch ex As Exception
                Err = ex
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
            End Try
            System.GC.Collect()
            System.Threading.Thread.Sleep(50)
        Loop

    End Sub

    ''' <summary>
    ''' Reads module identification on objRS232 with function 0. In test mode it reads one module.
    ''' Otherwise it reads controller modules 0 to 5 and 8, then channels 0 to 3 of module 9, and
    ''' finally module 8 of objNewHardware under control number 8. Between requests it returns early
    ''' on StopThrd or a pause request, so a waiting WriteConfig or ReadConfig is not held for the
    ''' whole scan. Each request is followed by a 10 ms sleep.
    ''' </summary>
    Public Sub GetModInfo()
        Dim Ind As Integer
        Dim Err As Exception
        Dim objHdw As clsB310HdwModule
        Try
            If mbTestMode Then
                objHdw = objController.HdwModules(miTestHdwMod)       'get info from a specific module
                DoModbusFunction(0, 0, objHdw)
            Else
                ' Module entries 6 and 7 get no info request in this scan. Entries 10 to 14 belong
                ' to the flow-controller bus.
                For Ind = 0 To 5
                    If StopThrd Or mbCommPauseReq Then Exit Sub
                    objHdw = objController.HdwModules(Ind)
                    DoModbusFunction(0, 0, objHdw)
                    System.Threading.Thread.Sleep(10)
                Next Ind
                If StopThrd Or mbCommPauseReq Then Exit Sub
                objHdw = objController.HdwModules(8)
                DoModbusFunction(0, 0, objHdw)
                System.Threading.Thread.Sleep(10)
                objHdw = objController.HdwModules(9)
                For Ind = 0 To 3
                    If StopThrd Or mbCommPauseReq Then Exit Sub
                    ' Module 9 is addressed once per channel. The control number becomes the low
                    ' part of the unit byte, so channels 0 to 3 give four different unit IDs.
                    DoModbusFunction(0, Ind, objHdw)
                    System.Threading.Thread.Sleep(10)
                Next Ind


                If StopThrd Then Exit Sub


                objHdw = objNewHardware.HdwModules(8)
                ' Control number 8 gives unit byte ModType * 16 + 8, the same module type under
                ' bus number 8.
                DoModbusFunction(0, 8, objHdw)
                System.Threading.Thread.Sleep(10)
                objHdw = objNewHardware.HdwModules(8)
                ' SetModuleUnitID sends the change from the objNewHardware entry and then marks
                ' that entry inactive. The unit is next seen through the controller-0 entry, which
                ' later scans still query whether or not it is active.
                If objHdw.ModInfo <> "No info available" And objController.HdwModules(8).ModInfo = "No info available" Then
                    'The module answered on the new hardware but not on the old one, so it
                    'moved from one control bus to the other.
                    System.Threading.Thread.Sleep(100)
                    SetModuleUnitID(8, 8, 0)   'Change the attached control bus to 0 instead of 8.
                End If
            End If
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Polls inputs with function 1 on active modules 0 to 5 and 8 that have inputs, and on each
    ''' channel of module 9 whose ISMProbeTemplateID is 31. Inactive modules are skipped here but
    ''' still get function 0 from GetModInfo, and a good reply there marks them active again, after
    ''' which they rejoin this loop.
    ''' </summary>
    Public Sub GetInputs()
        Dim Ind As Integer
        Dim Err As Exception
        Dim objHdw As clsB310HdwModule
        Try
            If mbTestMode Then
                objHdw = objController.HdwModules(miTestHdwMod)       'get info from a specific module
                DoModbusFunction(1, 0, objHdw)
                Exit Sub
            End If

            For Ind = 0 To 5
                ' Leaves when StopThrd is set and no pause is pending. CommThread has already
                ' checked the pause flag before calling.
                If StopThrd And Not mbCommPauseReq Then Exit Sub
                objHdw = objController.HdwModules(Ind)
                If objHdw.Active And objHdw.HasInputs Then
                    DoModbusFunction(1, 0, objHdw)
                    System.Threading.Thread.Sleep(10)
                End If
            Next Ind

            If StopThrd And Not mbCommPauseReq Then Exit Sub
            objHdw = objController.HdwModules(8)
            If objHdw.Active And objHdw.HasInputs Then
                DoModbusFunction(1, 0, objHdw)
                System.Threading.Thread.Sleep(10)
            End If

            objHdw = objController.HdwModules(9)
            For Ind = 0 To 3        'Updates requests for calibration of D.O. modules and their turn on times
                If objHdw.Active And objHdw.ISMProbeTemplateID(Ind) = 31 Then
                    DoModbusFunction(1, Ind, objHdw)
                    System.Threading.Thread.Sleep(10)
                End If
            Next Ind

        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Writes outputs with function 2, or register requests with function 6, to active modules.
    ''' ModType 1 modules are written only while Outputs(1) is 255. DoModbusFunction resets that
    ''' byte to 0 after an acknowledged write, so each such request is sent once. Other types among
    ''' modules 0 to 5 are written on every pass. Module 8 gets a pending calibration (SendCal(0))
    ''' or else a pending register write, and module 9 channels only while their SendCal flag is
    ''' set.
    ''' </summary>
    Public Sub SetOutputs()
        Dim Ind As Integer
        Dim Err As Exception
        Dim objHdw As clsB310HdwModule
        Dim aiWriteReg() As Integer
        Try
            If mbTestMode Then
                objHdw = objController.HdwModules(miTestHdwMod)       'get info from a specific module
                If objHdw.ModType = 1 Then
                    If objHdw.Outputs(1) = 255 Then DoModbusFunction(2, 0, objHdw)
                Else
                    DoModbusFunction(2, 0, objHdw)
                End If
                Exit Sub
            End If

            For Ind = 0 To 5
                If StopThrd And Not mbCommPauseReq Then Exit Sub
                objHdw = objController.HdwModules(Ind)
                If objHdw.Active And objHdw.HasOutputs And Ind < 8 Then
                    If objHdw.ModType = 1 Then
                        If objHdw.Outputs(1) = 255 Then DoModbusFunction(2, 0, objHdw)
                    Else
                        DoModbusFunction(2, 0, objHdw)
                    End If
                    System.Threading.Thread.Sleep(10)
                End If
            Next Ind

            objHdw = objController.HdwModules(8)
            If objHdw.Active And objHdw.SendCal(0) Then    'verify pressure zero
                System.Threading.Thread.Sleep(100)
                DoModbusFunction(2, 0, objHdw)
                System.Threading.Thread.Sleep(20)
            Else
                If objHdw.Active Then
                    aiWriteReg = objHdw.GetWriteRegRequest()    'verify setup
                    If aiWriteReg IsNot Nothing Then
                        System.Threading.Thread.Sleep(100)
                        DoModbusFunction(6, 0, objHdw, aiWriteReg)
                    End If
                    System.Threading.Thread.Sleep(20)
                End If
            End If

            objHdw = objController.HdwModules(9)
            For Ind = 0 To 3
                If objHdw.Active And objHdw.ISMProbeTemplateID(Ind) = 31 And objHdw.SendCal(Ind) Then
                    DoModbusFunction(2, Ind, objHdw)

                    System.Threading.Thread.Sleep(20)
                End If

            Next Ind

        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' One flow-controller pass in four parts. When SpargeConfig is DISCOVER, it probes addresses 4
    ''' to 8, activates modules 10 to 14 for those that answer, reads range and firmware, and
    ''' replaces DISCOVER with a count or FAULT. It then reads inputs from active units, sends
    ''' outputs only once more than 60 s have passed since start-up, and reads temperatures when
    ''' miTMFCLoopCnt is 0. Module index and address differ by 6: ChanNum = TMFChw - 10 + 4, so
    ''' module 12 is address 6.
    ''' </summary>
    Private Sub RefreshTMFCData()
        Dim TMFChw, ChanNum As Integer
        Dim Ind As Integer
        Dim TmpStr As String
        Dim bBuff() As Byte
        Dim iVal As Integer
        Dim Err As Exception
        Dim objHdw As clsB310HdwModule
        Dim objTMFC As IO.Ports.SerialPort
        TmpStr = ""
        objTMFC = objRSTMFC

        Try

            If objController.SpargeConfig = "DISCOVER" Then
                objController.HdwModules(3).SetSPWM(1, 0, 2000)     'Setup for discovery of sparge tmfcs
                objController.HdwModules(3).SetSPWM(2, 0, 2000)
                objController.HdwModules(3).SetSPWM(3, 0, 2000)
                objController.HdwModules(4).SetSPWM(13, 1000, 1000)
                objController.HdwModules(4).SetSPWM(14, 1000, 1000)
                System.Threading.Thread.Sleep(5000)
                objHdw = objController.HdwModules(10)
                ' Address 4 answers for module 10. Only modules 10 and 14 also have their range
                ' read.
                If IsTMFCResponding(4, objTMFC) Then      'tmfc 1
                    objHdw.SetActive(True)
                    Ind = 0

                    Dim range As Single = 0
                    Dim quant As Single = 0
                    Dim rawrange As Single = 0
                    ' Retries while either parameter is still 0, because GetTMFCParam returns 0 on
                    ' any failure. It makes at most three tries.
                    While Ind < 3 And (range = 0 Or quant = 0)

                        range = GetTMFCParam(4, objTMFC, 0)
                        quant = GetTMFCParam(4, objTMFC, 1)
                        ' The range is the product of parameters 0 and 1, divided by 1000 once the
                        ' product reaches 1000. For example, 2.5 and 200 give 500, while 50 and
                        ' 100 give 5000 / 1000 = 5. A zero product leaves TMFCRange unchanged.
                        If range * quant < 1000 Then
                            rawrange = range * quant
                        Else
                            rawrange = range * quant / 1000
                        End If
                        If rawrange <> 0 Then objController.TMFCRange = Math.Round(rawrange)
                        Ind += 1
                    End While
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Sprg TMFC Range read in " & Ind & " tries. Range = " & objController.TMFCRange)


                    Ind = 0
                    ' Up to three firmware reads. Success sets Ind to 3 to end the loop and stores
                    ' the four revision bytes as inputs with selector 3.
                    While (Ind < 3)
                        bBuff = GetTMFCFWRev(4, objTMFC, objHdw)
                        If bBuff IsNot Nothing Then
                            Ind = 3
                            objHdw.SetInputs(bBuff, 3)
                        Else
                            Ind = Ind + 1
                        End If
                    End While
                Else
                    objHdw.SetActive(False)
                End If


                objHdw = objController.HdwModules(11)
                If IsTMFCResponding(5, objTMFC) Then      'tmfc 2
                    objHdw.SetActive(True)
                    Ind = 0

                    While (Ind < 3)
                        bBuff = GetTMFCFWRev(5, objTMFC, objHdw)
                        If bBuff IsNot Nothing Then
                            Ind = 3
                            objHdw.SetInputs(bBuff, 3)
                        Else
                            Ind = Ind + 1
                        End If
                    End While
                Else
                    objHdw.SetActive(False)
                End If
                objHdw = objController.HdwModules(12)
                If IsTMFCResponding(6, objTMFC) Then      'tmfc 3
                    objHdw.SetActive(True)
                    Ind = 0

                    While (Ind < 3)
                        bBuff = GetTMFCFWRev(6, objTMFC, objHdw)
                        If bBuff IsNot Nothing Then
                            Ind = 3
                            objHdw.SetInputs(bBuff, 3)
                        Else
                            Ind = Ind + 1
                        End If
                    End While
                Else
                    objHdw.SetActive(False)
                End If
                objHdw = objController.HdwModules(13)
                If IsTMFCResponding(7, objTMFC) Then      'tmfc 4
                    objHdw.SetActive(True)
                    Ind = 0

                    While (Ind < 3)
                        bBuff = GetTMFCFWRev(7, objTMFC, objHdw)
                        If bBuff IsNot Nothing Then
                            Ind = 3
                            objHdw.SetInputs(bBuff, 3)
                        Else
                            Ind = Ind + 1
                        End If
                    End While
                Else
                    objHdw.SetActive(False)
                End If

                objController.HdwModules(3).SetSPWM(1, 0, 0)        'Removed ISSP PWM signals and 28V before the Ovly TMF is polled.
                objController.HdwModules(3).SetSPWM(2, 0, 0)        'This is because the ISSP PWM signals can confuse the Ovly tmfc
                objController.HdwModules(3).SetSPWM(3, 0, 0)
                objController.HdwModules(4).SetSPWM(13, 1000, 0)
                System.Threading.Thread.Sleep(1000)

                objHdw = objController.HdwModules(14)                             'tmfc5
                ' Address 8 (module 14) is probed only after the SetSPWM lines on modules 3 and 4
                ' have been reset and 1 s has passed.
                If IsTMFCResponding(8, objTMFC) Then

                    objHdw.SetActive(True)
                    Ind = 0
                    Dim range As Single = 0
                    Dim quant As Single = 0
                    Dim rawrange As Single = 0

                    While Ind < 3 And (range = 0 Or quant = 0)

                        range = GetTMFCParam(8, objTMFC, 0)
                        quant = GetTMFCParam(8, objTMFC, 1)
                        If range * quant < 1000 Then
                            rawrange = range * quant
                        Else
                            rawrange = range * quant / 1000
                        End If
                        ' Same range rule and retry limit as for module 10, stored in OvlyRange
                        ' instead.
                        If rawrange <> 0 Then objController.OvlyRange = Math.Round(rawrange)
                        Ind += 1
                    End While
                    ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.CRITICAL, clsQUAVOVEXEventLogger.LogTargets.FILE, "Ovly TMFC Range read in " & Ind & " tries. Range = " & objController.OvlyRange)

                    Ind = 0
                    While (Ind < 3)
                        bBuff = GetTMFCFWRev(8, objTMFC, objHdw)
                        If bBuff IsNot Nothing Then
                            Ind = 3
                            objHdw.SetInputs(bBuff, 3)
                        Else
                            Ind = Ind + 1
                        End If
                    End While

                Else
                    objHdw.SetActive(False)
                End If

                ' The count advances only along the chain 10, 11, 12, 13: each later module moves
                ' TmpStr on only if all earlier ones were active. Active 10 and 12 with 11 missing
                ' stays 1TMFC. Active 10 and 11 alone gives 2TMFC, which is written as FAULT, as
                ' is any case without module 10. Each active unit also has its SetSPWM line
                ' switched on.
                If objController.HdwModules(10).Active Then
                    objController.HdwModules(4).SetSPWM(13, 1000, 1000)
                    TmpStr = "1TMFC"
                End If
                If objController.HdwModules(11).Active Then
                    objController.HdwModules(3).SetSPWM(3, 0, 2000)
                    If TmpStr = "1TMFC" Then
                        TmpStr = "2TMFC"
                    End If
                End If
                If objController.HdwModules(12).Active Then
                    objController.HdwModules(3).SetSPWM(2, 0, 2000)
                    If TmpStr = "2TMFC" Then
                        TmpStr = "3TMFC"
                    End If
                End If
                If objController.HdwModules(13).Active Then
                    objController.HdwModules(3).SetSPWM(1, 0, 2000)
                    If TmpStr = "3TMFC" Then
                        TmpStr = "4TMFC"
                    End If
                End If

                If TmpStr = "1TMFC" Or TmpStr = "3TMFC" Or TmpStr = "4TMFC" Then
                    objController.SpargeConfig = TmpStr
                Else
                    objController.SpargeConfig = "FAULT"
                End If

                If Not objController.HdwModules(14).Active Then objController.HdwModules(4).SetSPWM(14, 1000, 0) 'Added Ovly sig to 28V after Ovly TMFC is polled.
            End If

        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "RefreshTMFCData " & Err.ToString & " " & Err.StackTrace)
        End Try

        Try
            For TMFChw = 10 To 14
                ' And binds tighter than Or, so the loop stops on either stop flag, or on a
                ' pending reconfiguration while no pause is requested.
                If StopThrd Or StopTMFCThrd Or mbReConfig And Not mbCommPauseReq Then Exit For
                ChanNum = TMFChw - 10 + 4               'Translate the hardware array subscript to the Address of the tmfc controller
                objHdw = objController.HdwModules(TMFChw)
                ' Inputs are read only from units that discovery or an earlier good reply marked
                ' active.
                If objHdw.Active And objHdw.HasInputs Then
                    DoTMFCFunction(1, ChanNum, 0, objHdw, objTMFC)
                    System.Threading.Thread.Sleep(20)
                End If
            Next TMFChw
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try

        Try
            ' DateDiff counts whole seconds from mdStartUpTime, so outputs start on the first pass
            ' more than 60 s after the constructor finished.
            If DateDiff(DateInterval.Second, mdStartUpTime, DateTime.Now) > 60 Then
                'Pause sending valve commands until we have had time to see if any other tmfcs hook up
                For TMFChw = 10 To 14
                    If StopThrd Or StopTMFCThrd Or mbReConfig And Not mbCommPauseReq Then Exit For
                    ChanNum = TMFChw - 10 + 4               'Translate the hardware array subscript to the Address of the tmfc controller
                    objHdw = objController.HdwModules(TMFChw)
                    If objHdw.Active And objHdw.HasOutputs Then
                        DoTMFCFunction(2, ChanNum, 0, objHdw, objTMFC)
                        System.Threading.Thread.Sleep(20)
                    End If
                Next TMFChw
            End If
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try

        If miTMFCLoopCnt = 0 Then       ' Only read the tmfc temperatures once every sixty polling cycles
            Try
                For TMFChw = 10 To 14
                    If StopThrd Or StopTMFCThrd Or mbReConfig And Not mbCommPauseReq Then Exit For
                    ChanNum = TMFChw - 10 + 4               'Translate the hardware array subscript to the Address of the tmfc controller
                    objHdw = objController.HdwModules(TMFChw)
                    If objHdw.Active Then
                        ' Example: a temperature value of 468.3 gives CInt(468.3 / 4.683) = 100,
                        ' stored as low byte 100 and high byte 0. A value of 1405 gives 300,
                        ' stored as 44 and 1. A failed read returns 0 and stores 0.
                        iVal = CInt(GetTMFCParam(ChanNum, objTMFC, 2) / 4.683)  'Translate deg C to 0-1024 scale
                        Dim inputbytes(3) As Byte
                        inputbytes(0) = CByte(iVal Mod 256)
                        inputbytes(1) = CByte(iVal \ 256)
                        objHdw.SetInputs(inputbytes, 1)
                        ' The same two bytes are also stored with selector 2, but only when the
                        ' module's RawInput(4) is below the new value.
                        If objHdw.RawInput(4) < iVal Then
                            inputbytes(0) = CByte(iVal Mod 256)
                            inputbytes(1) = CByte(iVal \ 256)
                            objHdw.SetInputs(inputbytes, 2)
                        End If
                    End If
                Next TMFChw
            Catch ex As Exception

            End Try
        End If

    End Sub


    ''' <summary>
    ''' Asks the unit at Addr for identification (function byte 128). It returns the four bytes at
    ''' offsets 23 to 26 of the realigned reply, or Nothing on any failure. Along the way it stores
    ''' in objHdw the model from bytes 8 and 9 and the device ID from bytes 11 to 14, both low byte
    ''' first. It sets turn-down 100 and calibration pressure 10, then overrides them from
    ''' TMFCData.txt when a row matches the device ID.
    ''' </summary>
    Private Function GetTMFCFWRev(ByVal Addr As Integer, ByVal objComm As clsSerialPort, ByVal objHdw As clsB310HdwModule) As Byte()
        Dim bRet(3) As Byte
        Dim bTxBuf(7) As Byte
        Dim Err As Exception
        Dim Ind, BytesToRead As Integer
        Dim iTmp As Integer
        Dim lTmp As Long

        BytesToRead = 40

        bTxBuf(0) = &HFF        'Preamble bytes
        bTxBuf(1) = &HFF
        bTxBuf(2) = &HFF
        bTxBuf(3) = 2           'Function identifier. Note it already reserves bit 7 as the flag, so we can add the network address to the function number.
        bTxBuf(4) = Addr + &H80 'Network Address, with calibration flag set
        bTxBuf(5) = &H80        'Direction bit is high
        bTxBuf(6) = 0           'Length of data part. Note the network uses two bytes for data length. High byte must be 0
        ' The XOR covers bytes 3 to 6 only, leaving out the preamble. For address 4 it is 2 XOR
        ' 132 XOR 128 XOR 0 = 6.
        bTxBuf(7) = bTxBuf(3) Xor bTxBuf(4) Xor bTxBuf(5) Xor bTxBuf(6)     'XOR checksum


        Try
            objComm.DiscardInBuffer()       'remove any garbage that might be in the input buffer
            objComm.ReadTimeout = miCommDelay           'Set timeout low - the tmfc responds well before this lapses in a good connection
            objComm.WriteTimeout = miCommDelay
            objComm.WriteBuf(bTxBuf, 0, 8)
            ' The 100 ms pause comes between the request and the 40-byte read, so the read starts
            ' after the unit has had time to send.
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCFWRev Address:" & Addr & " - " & Err.ToString)
            Return Nothing
        End Try

        Ind = 0
        objComm.DiscardOutBuffer()

        Try
            Ind = objComm.Read(mabTMFCRcvBuff, 0, BytesToRead)
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCFWRev Address:" & Addr & " - " & Err.ToString)
            Return Nothing
        End Try

        Ind = 0
        Try
            ' Looks for the 255, 255, 6 header at offsets 0 to 9. A miss leaves Ind at 11 after
            ' the loop, and a header at offset 10 also fails the Ind < 10 test below.
            For Ind = 0 To 10               'First lets scan for the header from the device
                If mabTMFCRcvBuff(Ind) = 255 And mabTMFCRcvBuff(Ind + 1) = 255 And mabTMFCRcvBuff(Ind + 2) = 6 Then Exit For
            Next Ind
        Catch ex As Exception
            Ind = 10
            'Do nothing
        End Try

        Try

            If Ind < 10 Then            'We found the start of the valid response.

                ' When the header starts late, Ind more bytes are read and the buffer is shifted
                ' left by Ind so the header sits at index 0. All fixed offsets used afterwards are
                ' counted from the header. The extra bytes go right after the shifted reply.
                If Ind > 0 Then         'We found the header somewhere past the beginning of the buffer.

                    ' Example: with the header at 3 and BytesToRead 40, three more bytes are read
                    ' into bytMove, bytes 3 onward move down to 0, and the three new bytes land at
                    ' 37, 38 and 39, right after the 37 shifted reply bytes.
                    Dim bytMove(59) As Byte
                    Dim bytCount As Integer
                    Dim iDataLen As Integer = BytesToRead - Ind
                    bytCount = 0
                    Try
                        BytesToRead = objComm.Read(bytMove, 0, Ind)
                    Catch ex As Exception
                        Err = ex
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCFWRev Incomplete Resp Address:" & Addr & " - " & Err.ToString)
                        Return Nothing
                    End Try
                    ' A short second read ends the call rather than decode a frame with a gap in
                    ' it.
                    If BytesToRead < Ind Then
                        Return Nothing
                    End If

                    For Index As Integer = Ind To UBound(mabTMFCRcvBuff)
                        mabTMFCRcvBuff((Index - Ind)) = mabTMFCRcvBuff(Index)
                    Next

                    bytCount = 0


                    For Index As Integer = iDataLen To iDataLen + Ind - 1
                        mabTMFCRcvBuff(Index) = bytMove(bytCount)
                        bytCount += 1
                    Next
                End If
            Else
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCFWRev Incomplete Resp2. Address:" & Addr)
                Return Nothing
            End If

            For Ind = 0 To 3        'We have a good response - decode it to see what the tmfc values are.
                bRet(Ind) = mabTMFCRcvBuff(Ind + 23)    'First get the software revision.
            Next Ind

            ' Example: bytes 8 and 9 of 16 and 1 give model 1 * 256 + 16 = 272, and bytes 11 to 14
            ' of 1, 2, 0, 0 give device ID 2 * 256 + 1 = 513.
            iTmp = mabTMFCRcvBuff(9) * 256 + mabTMFCRcvBuff(8)
            lTmp = mabTMFCRcvBuff(14)

            lTmp = (lTmp * 256) + mabTMFCRcvBuff(13)
            lTmp = (lTmp * 256) + mabTMFCRcvBuff(12)
            lTmp = (lTmp * 256) + mabTMFCRcvBuff(11)

            objHdw.SetTMFCDeviceID(lTmp)
            objHdw.SetTMFCModel(iTmp)
            objHdw.SetTMFCTurnDown(100)
            objHdw.SetTMFCCalPress(10)

            'see if there is anything specific for this unit in the TMFC data file
            If System.IO.File.Exists(msActiveDir & "TMFCData.txt") Then
                Dim reader As IO.StreamReader
                ' msActiveDir is joined directly to the file name, so it must end with a path
                ' separator for the file to be found.
                reader = New IO.StreamReader(msActiveDir & "TMFCData.txt")
                Dim line As String
                Dim turndown As String
                Dim idxpos As Integer
                line = reader.ReadLine      'first line is the header. just skip it
                Dim tmfcSNum As String
                Dim cal As String
                While reader.EndOfStream = False
                    tmfcSNum = ""
                    turndown = ""
                    cal = ""
                    line = reader.ReadLine
                    ' Each later row is serial,turndown,cal. For example, 513,50,12 sets turn-down
                    ' 50 and calibration pressure 12 on the unit with device ID 513. A row with no
                    ' comma, or with an empty serial, is skipped. The first row whose serial
                    ' matches ends the search, even when its other fields are missing or not
                    ' numeric.
                    idxpos = InStr(line, ",")
                    If idxpos > 1 Then
                        tmfcSNum = Left(line, idxpos - 1)
                        line = Right(line, Len(line) - idxpos)
                        idxpos = InStr(line, ",")
                        If idxpos > 1 Then
                            turndown = Left(line, idxpos - 1)
                            cal = Right(line, Len(line) - idxpos)
                        End If
                        If IsNumeric(tmfcSNum) Then
                            If CLng(tmfcSNum) = lTmp Then
                                If IsNumeric(turndown) Then objHdw.SetTMFCTurnDown(turndown)
                                If Not IsNumeric(cal) Then Exit While
                                objHdw.SetTMFCCalPress(cal)
                                Exit While
                            End If
                        End If
                    End If
                End While
                reader.Close()
            End If


        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCFWRev Address:" & Addr & " - " & Err.ToString)
            Return Nothing
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Reads one named parameter from the unit at Addr in two exchanges and returns it as a Single,
    ''' or 0 on any failure. The first frame (function 153) carries the 16-character name, and its
    ''' reply must have 51 at offset 5; offset 8 of that reply gives an ID. The second frame
    ''' (function 130) asks for that ID, and the type byte at offset 5 of its reply chooses how the
    ''' value is decoded. Param 0 and 1 give the two factors of RefreshTMFCData's range, 2 gives the
    ''' temperature, and any other value returns 0 at once.
    ''' </summary>
    Private Function GetTMFCParam(ByVal Addr As Integer, ByVal objComm As clsSerialPort, ByVal Param As Integer) As Single
        Dim bTxBuf(24) As Byte
        Dim Err As Exception
        Dim Ind, BytesToRead As Integer
        Dim Value As Single = 0

        BytesToRead = 60
        Dim ParameterName As String

        ' Each name is exactly 16 characters, padded with spaces where needed, because the frame
        ' loop copies characters 1 to 16.
        If Param = 0 Then
            ParameterName = "Nenndurchfluss_1"
        ElseIf Param = 1 Then
            ParameterName = "QFaktor       _1"
        ElseIf Param = 2 Then       'temperature
            ParameterName = "TEMP_MESS       "
        Else
            Return 0
        End If

        System.Threading.Thread.Sleep(200)

        bTxBuf(0) = &HFF        'Preamble bytes
        bTxBuf(1) = &HFF
        bTxBuf(2) = &HFF
        bTxBuf(3) = 2           'Function identifier. Note it already reserves bit 7 as the flag, so we can add the network address to the function number.
        bTxBuf(4) = Addr + &H80 'Network Address, with calibration flag set
        bTxBuf(5) = &H99        'Function 153
        bTxBuf(6) = 17         'Len of frame 
        bTxBuf(7) = 0           'String len
        ' The checksum starts with bytes 3 to 7 and then takes in each of the 16 name bytes, so
        ' bTxBuf(24) covers bytes 3 to 23.
        Dim crcout As Byte = bTxBuf(3) Xor bTxBuf(4) Xor bTxBuf(5) Xor bTxBuf(6) Xor bTxBuf(7)     'XOR checksum

        For ind = 1 To 16 'add the param name to the request
            bTxBuf(7 + ind) = Asc(Mid(ParameterName, ind, 1))
            crcout = crcout Xor bTxBuf(7 + ind)
        Next
        bTxBuf(24) = crcout
        Try
            objComm.DiscardInBuffer()       'remove any garbage that might be in the input buffer
            objComm.ReadTimeout = miCommDelay                'Set timeout low - the tmfc responds well before this lapses in a good connection
            objComm.WriteTimeout = miCommDelay
            objComm.WriteBuf(bTxBuf, 0, 25)
            System.Threading.Thread.Sleep(200)
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParam Address:" & Addr & " - " & Err.ToString)
            Return 0
        End Try

        Try
            Ind = objComm.Read(mabTMFCRcvBuff, 0, BytesToRead)
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParam No Resp. Address:" & Addr & " - " & Err.ToString)
            Return 0
        End Try

        objComm.DiscardOutBuffer()
        Ind = 0
        Try
            ' Same header search and realignment as GetTMFCFWRev, after a first read of up to 60
            ' bytes.
            For Ind = 0 To 10               'First lets scan for the header from the device
                If mabTMFCRcvBuff(Ind) = 255 And mabTMFCRcvBuff(Ind + 1) = 255 And mabTMFCRcvBuff(Ind + 2) = 6 Then Exit For
            Next Ind
        Catch ex As Exception
            Ind = 10
            'Do nothing
        End Try

        'If the header is not at the start of the buffer, read the missing bytes and shift the response
        Try
            If Ind < 10 Then            'We found the start of the valid response.

                If Ind > 0 Then         'We found the header somewhere past the beginning of the buffer.

                    Dim bytMove(59) As Byte
                    Dim bytCount As Integer
                    Dim iDataLen As Integer = BytesToRead - Ind
                    bytCount = 0
                    Try
                        BytesToRead = objComm.Read(bytMove, 0, Ind)
                    Catch ex As Exception
                        Err = ex
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParam Incomplete Resp. Address:" & Addr & " - " & Err.ToString)
                        Return 0
                    End Try
                    If BytesToRead < Ind Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParam Incomplete Resp2. Address:" & Addr)
                        Return 0
                    End If


                    For Index As Integer = Ind To UBound(mabTMFCRcvBuff)
                        mabTMFCRcvBuff((Index - Ind)) = mabTMFCRcvBuff(Index)
                    Next
                    bytCount = 0


                    For Index As Integer = iDataLen To iDataLen + Ind - 1
                        mabTMFCRcvBuff(Index) = bytMove(bytCount)
                        bytCount += 1
                    Next
                End If
            Else
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParam Incomplete Resp3. Address:" & Addr)
                Return 0
            End If
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParam Address:" & Addr & " - " & Err.ToString)
            Return 0
        End Try

        Ind = mabTMFCRcvBuff(5)
        If Ind <> &H33 Then
            Return 0
        End If

        Dim paramvarlen As Integer
        ' Offset 8 of the first reply is the parameter's ID, sent back unchanged as byte 8 of the
        ' second request.
        paramvarlen = mabTMFCRcvBuff(8)
        System.Threading.Thread.Sleep(200)
        bTxBuf = New Byte(10) {}
        bTxBuf(0) = &HFF        'Preamble bytes
        bTxBuf(1) = &HFF
        bTxBuf(2) = &HFF
        bTxBuf(3) = 2           'Function identifier. Note it already reserves bit 7 as the flag, so we can add the network address to the function number.
        bTxBuf(4) = Addr + &H80 'Network Address, with calibration flag set
        bTxBuf(5) = &H82        'Function 130
        bTxBuf(6) = 3                                                           'Len of frame
        bTxBuf(7) = &H33                                                        'Function 51
        bTxBuf(8) = paramvarlen                                           'Param id number
        bTxBuf(9) = 0
        ' The checksum covers bytes 3 to 9, again leaving out the preamble.
        crcout = bTxBuf(3) Xor bTxBuf(4) Xor bTxBuf(5) Xor bTxBuf(6) Xor bTxBuf(7) Xor bTxBuf(8) Xor bTxBuf(9)
        bTxBuf(10) = crcout

        Try
            objComm.DiscardInBuffer()       'remove any garbage that might be in the input buffer
            objComm.ReadTimeout = miCommDelay
            objComm.WriteTimeout = miCommDelay
            objComm.WriteBuf(bTxBuf, 0, 11)
            System.Threading.Thread.Sleep(200)
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParamB - " & Err.ToString)
            Return 0
        End Try

        Try
            ' The second reply is read as 16 bytes, enough to reach the value bytes at offsets 11
            ' to 14 and the byte after them.
            BytesToRead = 16
            Ind = objComm.Read(mabTMFCRcvBuff, 0, BytesToRead)
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParamB No Resp. - " & Err.ToString)
            Return 0
        End Try
        objComm.DiscardOutBuffer()

        Try
            Ind = 0
            For Ind = 0 To 10               'First lets scan for the header from the device
                If mabTMFCRcvBuff(Ind) = 255 And mabTMFCRcvBuff(Ind + 1) = 255 And mabTMFCRcvBuff(Ind + 2) = 6 Then Exit For
            Next Ind
        Catch ex As Exception
            Ind = 10
            'Do nothing
        End Try

        'If the header is not at the start of the buffer, read the missing bytes and shift the response
        Try
            If Ind < 10 Then            'We found the start of the valid response.
                If Ind > 0 Then         'We found the header somewhere past the beginning of the buffer.
                    Dim bytMove(59) As Byte
                    Dim bytCount As Integer
                    Dim iDataLen As Integer = BytesToRead - Ind
                    bytCount = 0
                    Try
                        BytesToRead = objComm.Read(bytMove, 0, Ind)
                    Catch ex As Exception
                        Err = ex
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParamB Incomplete Resp. - " & Err.ToString)
                        Return 0
                    End Try
                    If BytesToRead < Ind Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParamB Incomplete Resp2. - ")
                        Return 0
                    End If

                    For Index As Integer = Ind To UBound(mabTMFCRcvBuff)
                        mabTMFCRcvBuff((Index - Ind)) = mabTMFCRcvBuff(Index)
                    Next
                    bytCount = 0

                    For Index As Integer = iDataLen To iDataLen + Ind - 1
                        mabTMFCRcvBuff(Index) = bytMove(bytCount)
                        bytCount += 1
                    Next
                End If
            Else
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParamB Incomplete Resp3. - ")
                Return 0
            End If
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in GetTMFCParamB - " & Err.ToString)
            Return 0
        End Try
        'now we check the response for a return value
        Ind = mabTMFCRcvBuff(5)
        ' Type 9 is four bytes from offset 11, converted by BitConverter.ToSingle in the machine's
        ' byte order. Type 7 is a 16-bit value with its low byte at 11, so bytes 44 and 1 give
        ' 300. Any other type gives 0.
        If Ind = 9 Then    'type 9 returns a single precision (4 bytes) floating value 
            Value = BitConverter.ToSingle(mabTMFCRcvBuff, 11)
        ElseIf Ind = 7 Then 'type 7 returns a unsigned integer value (ie: Temperature, Pressure)
            Value = mabTMFCRcvBuff(12) * 256 + mabTMFCRcvBuff(11)
        Else
            Value = 0
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Moves a unit between bus number 0 (objController entries) and bus number 8 (objNewHardware
    ''' entries). OldNum picks which controller's entry is used, and any other OldNum does nothing.
    ''' Module indexes 0, 1, 5 to 8 and those above 14 get a function 32 frame with the new number
    ''' folded in. Indexes 10 to 14 are flow controllers readdressed on objRSTMFC, and 2, 3, 4 and 9
    ''' get no frame. The entry is then marked inactive so a later scan finds the unit under its new
    ''' number.
    ''' </summary>
    Private Sub SetModuleUnitID(ByVal ModNum As Integer, ByVal OldNum As Integer, ByVal NewNum As Integer)
        Dim objHdw As clsB310HdwModule
        Dim objTMFC As IO.Ports.SerialPort

        Try
            If StopThrd Then Exit Sub
            If OldNum = 0 Then
                objHdw = objController.HdwModules(ModNum)
            ElseIf OldNum = 8 Then
                objHdw = objNewHardware.HdwModules(ModNum)
            Else
                objHdw = Nothing
            End If
            If objHdw Is Nothing Then Exit Sub

            If ModNum < 2 Or (ModNum > 4 And ModNum < 9) Or ModNum > 14 Then
                ' Example: OldNum 8 and NewNum 0 give ControlNum 8, so the frame goes to unit
                ' ModType * 16 + 8 with function 32. OldNum 0 and NewNum 8 give 2048, so the frame
                ' goes to unit ModType * 16 + 0 with function 32 + 8 = 40. InLineDelay then
                ' busy-waits 6 ms.
                DoModbusFunction(32, OldNum + (256 * NewNum), objHdw)
                InLineDelay(6)
            ElseIf ModNum >= 10 And ModNum <= 14 Then       'Configure TMFC unit
                Try
                    objTMFC = objRSTMFC
                    If NewNum = 8 Then      'We are moving the tmfc from the single board to the modbus board.
                        ' Moving to bus number 8: the unit at address ModNum - 6 is readdressed to
                        ' 0 and then sent function 33 at 0. For module 12 that is address 6 to 0.
                        DoTMFCFunction(32, 0, ModNum - 10 + 4, objHdw, objTMFC)
                        System.Threading.Thread.Sleep(200)
                        DoTMFCFunction(33, 0, NewNum, objHdw, objTMFC)
                        System.Threading.Thread.Sleep(200)
                    ElseIf NewNum = 0 And OldNum = 8 Then   'We are moving the tmfc from the modbus hardware to the single board.
                        ' Moving back: the unit at 0 is readdressed to ModNum - 6 (address 6 for
                        ' module 12), and function 33 goes to the new address.
                        DoTMFCFunction(32, ModNum - 10 + 4, 0, objHdw, objTMFC)
                        System.Threading.Thread.Sleep(200)
                        DoTMFCFunction(33, ModNum - 10 + 4, NewNum, objHdw, objTMFC)
                        System.Threading.Thread.Sleep(200)
                    End If
                Catch ex As Exception
                    Dim Err As Exception
                    Err = ex
                    If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
                End Try
            End If
            objHdw.SetActive(False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Packs the last eight characters of SN into six bytes. Each character keeps its low six bits
    ''' (Asc AND 63), and the eight 6-bit groups are laid end to end with the first character in the
    ''' highest bits. SN needs at least eight characters. Example: ABCDEFGH gives groups 1 to 8 and
    ''' the bytes 4, 32, 196, 20, 97, 200.
    ''' </summary>
    Private Function ConvertSNToTagArray(ByVal SN As String) As Byte()
        Dim Tag(5) As Byte
        Dim RawTag(7) As Byte
        Dim Tmp As String
        Dim ind As Integer

        Tmp = Right(SN, 8)

        For ind = 0 To 7
            RawTag(ind) = Asc(Mid(Tmp, ind + 1, 1)) And &H3F
        Next ind
        Tag(0) = CByte(RawTag(0) * 4 + RawTag(1) \ 16)  ' RRRRRRTT
        Tag(1) = CByte((RawTag(1) And 15) * 16 + RawTag(2) \ 4)    'TTTTMMMM
        Tag(2) = CByte((RawTag(2) And 3) * 64 + RawTag(3))    'MMSSSSSS
        Tag(3) = CByte(RawTag(4) * 4 + RawTag(5) \ 16)  ' RRRRRRTT
        Tag(4) = CByte((RawTag(5) And 15) * 16 + RawTag(6) \ 4)    'TTTTMMMM
        Tag(5) = CByte((RawTag(6) And 3) * 64 + RawTag(7))
        Return Tag
    End Function

    ''' <summary>
    ''' Sends a 20-byte request holding a six-byte tag on objRSTMFC and returns five bytes from the
    ''' reply, or Nothing. The request is five 255 preamble bytes, then function 130, address byte
    ''' 128, a zero byte, three zero password bytes, the values 11 and 6, and the six tag bytes. It
    ''' is closed by the XOR of bytes 5 to 18. The reply is accepted only after checks on its
    ''' checksum, length and two type bytes.
    ''' </summary>
    Private Function RetrieveUniqueIDFromTag(ByVal Tag() As Byte) As Byte()
        Dim Ret(4) As Byte
        Dim CRC As Byte
        Dim Bytearr(19), RetArr() As Byte
        Dim Ind, BytesRead As Integer

        For ind = 0 To 4
            Ret(ind) = 0
        Next ind
        CRC = 0
        ReDim Bytearr(19)
        ReDim RetArr(79)
        Bytearr(0) = &HFF
        Bytearr(1) = &HFF
        Bytearr(2) = &HFF
        Bytearr(3) = &HFF
        Bytearr(4) = &HFF
        Bytearr(5) = &H82       'Function 130
        CRC = CRC Xor Bytearr(5)
        Bytearr(6) = &H80       'Address 0
        CRC = CRC Xor Bytearr(6)
        Bytearr(7) = 0          '
        CRC = CRC Xor Bytearr(7)
        Bytearr(8) = 0          'No password
        CRC = CRC Xor Bytearr(8)
        Bytearr(9) = 0          'No password
        CRC = CRC Xor Bytearr(9)
        Bytearr(10) = 0          'No password
        CRC = CRC Xor Bytearr(10)
        Bytearr(11) = 11          'tag type - 6 character tag
        CRC = CRC Xor Bytearr(11)
        Bytearr(12) = 6          'Tag length 
        CRC = CRC Xor Bytearr(12)
        Bytearr(13) = Tag(0)          'ls byte of the Tag
        CRC = CRC Xor Bytearr(13)
        Bytearr(14) = Tag(1)
        CRC = CRC Xor Bytearr(14)
        Bytearr(15) = Tag(2)
        CRC = CRC Xor Bytearr(15)
        Bytearr(16) = Tag(3)
        CRC = CRC Xor Bytearr(16)
        Bytearr(17) = Tag(4)
        CRC = CRC Xor Bytearr(17)
        Bytearr(18) = Tag(5)          'ms byte of the Tag
        CRC = CRC Xor Bytearr(18)
        Bytearr(19) = CRC
        If Not objRSTMFC Is Nothing Then
            Try
                objRSTMFC.DiscardInBuffer()
                objRSTMFC.WriteBuf(Bytearr, 0, 20)
                objRSTMFC.ReadTimeout = 100
                BytesRead = objRSTMFC.Read(RetArr, 0, 80)
                If BytesRead > 0 Then ReDim Preserve RetArr(BytesRead - 1)
            Catch ex As Exception
                RetArr = Nothing
            End Try
        End If

        If Not RetArr Is Nothing And BytesRead > 0 Then
            If RetArr(0) = 255 Then         'We probably found the response header.  
                ' Skips the run of leading 255 bytes. startsearch is the first byte after them,
                ' and every later offset is counted from it.
                Dim startsearch As Integer = 1
                While RetArr(startsearch) = 255
                    startsearch += 1
                End While
                Dim start As Integer = startsearch
                CRC = 0
                ' The XOR from startsearch up to the second-last byte must equal the last byte,
                ' and the reply must end exactly at startsearch + 22, which makes 23 bytes after
                ' the preamble.
                While start < UBound(RetArr)
                    CRC = CRC Xor RetArr(start)
                    start += 1
                End While
                If RetArr(start) <> CRC Then Return Nothing
                If UBound(RetArr) <> startsearch + 22 Then Return Nothing
                If Not (RetArr(startsearch + 6) = 11 And RetArr(startsearch + 7) = 14) Then Return Nothing   'type 11=16 bit unsigned, 14 = cmd response
                ' Returns offsets 11 and 12, with the high bit forced on the first, then offsets
                ' 19 to 21.
                Ret(0) = RetArr(startsearch + 11) Or &H80
                Ret(1) = RetArr(startsearch + 12)
                Ret(2) = RetArr(startsearch + 19)
                Ret(3) = RetArr(startsearch + 20)
                Ret(4) = RetArr(startsearch + 21)
                Return Ret
            Else
                Return Nothing
            End If
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds, sends and checks one request on objRS232 and stores the decoded reply in objHdw. The
    ''' frame starts with the unit byte ModType * 16 + (ControlNum mod 256) and the function code,
    ''' and ends in CalcCRC16 bytes. The reply must fill miBytesToRead bytes, echo the unit and
    ''' function, and pass the same CRC. Failures go to ModbusError. A good reply raises GoodCount,
    ''' clears the retry count and marks objHdw active. Function 0 reads info, 1 inputs, 2 outputs,
    ''' 6 a register write, and 32 changes a unit number.
    ''' </summary>
    Private Sub DoModbusFunction(ByVal FunctionNum As Integer, ByVal ControlNum As Integer, ByVal objHdw As clsB310HdwModule, Optional ByVal ReqArr() As Integer = Nothing)
        Dim Ind As Integer
        Dim bDataLen, bUnitId As Byte
        Dim bytTxBuff() As Byte
        Dim bytCalcCRC(1) As Byte
        Dim Err As Exception

        Try
            If objHdw Is Nothing Then Exit Sub
            ' Example: ModType 9 and channel 2 give 9 * 16 + 2 = 146.
            bUnitId = objHdw.ModType * 16 + CByte(ControlNum Mod 256)

            ' For function 1, ModType 8 alternates between codes 3 and 4. mbPresSensInToggle is
            ' one flag for every ModType 8 module and flips only after a good reply, so a failed
            ' request is repeated on the next pass.
            If objHdw.ModType = 8 And FunctionNum = 1 Then    'Presure sensor module -
                ReDim bytTxBuff(3)

                bytTxBuff(0) = bUnitId

                If Not mbPresSensInToggle Then
                    bytTxBuff(1) = 4        '&H04
                Else
                    bytTxBuff(1) = 3        '&H03
                End If
                CalcCRC16(bytTxBuff, 2, bytCalcCRC)
                bytTxBuff(2) = bytCalcCRC(0)
                bytTxBuff(3) = bytCalcCRC(1)

            ElseIf objHdw.ModType = 9 And FunctionNum = 1 Then      'Optical DO modules are polled alternately in two different ways.
                ReDim bytTxBuff(3)
                bytTxBuff(0) = bUnitId

                ' Each channel's toggle also flips only after a good reply, so a failed request
                ' for that channel is repeated on the next pass.
                If Not mbOptoDOToggle(ControlNum) Then
                    bytTxBuff(1) = 1                                ' Request inputs
                Else
                    bytTxBuff(1) = 3                                ' Request setup and cal data
                End If
                CalcCRC16(bytTxBuff, 2, bytCalcCRC)
                bytTxBuff(2) = bytCalcCRC(0)
                bytTxBuff(3) = bytCalcCRC(1)

            ElseIf FunctionNum = 0 Or FunctionNum = 1 Or FunctionNum = 32 Then
                ReDim bytTxBuff(3)
                bytTxBuff(0) = bUnitId
                ' For function 32, the high byte of ControlNum is added to the function code to
                ' carry the new number. ControlNum 2048 gives 32 + 8 = 40, and the reply is later
                ' checked against 40.
                If FunctionNum = 32 Then FunctionNum = ControlNum \ 256 + FunctionNum
                bytTxBuff(1) = FunctionNum
                CalcCRC16(bytTxBuff, 2, bytCalcCRC)
                bytTxBuff(2) = bytCalcCRC(0)
                bytTxBuff(3) = bytCalcCRC(1)
            ElseIf FunctionNum = 2 Then
                If objHdw.ModType = 9 Then
                    If objHdw.SendCal(ControlNum) Then          'Optical D.O. modules generally have low activity except for when a channel is calibrating.
                        bDataLen = 54                           'In this case, pulse request to set output and to send calibration factors.
                        ReDim bytTxBuff(bDataLen + 4)
                        bytTxBuff(0) = bUnitId
                        bytTxBuff(1) = 2
                        bytTxBuff(2) = bDataLen
                        For Ind = 0 To bDataLen - 1
                            bytTxBuff(Ind + 3) = objHdw.mabOptoDOCalReq(ControlNum, Ind)
                        Next Ind
                        CalcCRC16(bytTxBuff, bDataLen + 3, bytCalcCRC)
                        bytTxBuff(bDataLen + 3) = bytCalcCRC(0)
                        bytTxBuff(bDataLen + 4) = bytCalcCRC(1)
                    Else    'nothing to do at the moment
                    End If
                Else
                    ' The frame is unit, 2, length, the output bytes, then a CRC over all but the
                    ' last two bytes. Four output bytes give a 9-byte frame with the CRC over the
                    ' first 7.
                    bDataLen = UBound(objHdw.Outputs) + 1
                    ReDim bytTxBuff(bDataLen + 4)
                    bytTxBuff(0) = bUnitId
                    bytTxBuff(1) = 2
                    bytTxBuff(2) = bDataLen
                    For Ind = 0 To bDataLen - 1
                        bytTxBuff(Ind + 3) = objHdw.Outputs(Ind)
                    Next Ind
                    CalcCRC16(bytTxBuff, bDataLen + 3, bytCalcCRC)
                    bytTxBuff(bDataLen + 3) = bytCalcCRC(0)
                    bytTxBuff(bDataLen + 4) = bytCalcCRC(1)
                End If
            ElseIf FunctionNum = 6 Then
                If objHdw.ModType = 8 Then
                    ' Example: ReqArr values 5 and 300 give bytes 5, 44 and 1 after the function
                    ' code, with the 16-bit value sent low byte first.
                    ReDim bytTxBuff(6)
                    bytTxBuff(0) = bUnitId
                    bytTxBuff(1) = 6
                    bytTxBuff(2) = ReqArr(0)
                    bytTxBuff(3) = ReqArr(1) Mod 256
                    bytTxBuff(4) = ReqArr(1) \ 256
                    CalcCRC16(bytTxBuff, 5, bytCalcCRC)
                    bytTxBuff(5) = bytCalcCRC(0)
                    bytTxBuff(6) = bytCalcCRC(1)
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            ' Function 0 reply lengths by module type: ModType 1 is 73 bytes (3 header, 20 info,
            ' 48 probe info, 2 CRC), ModType 8 is 21 (16 info), ModType 9 is 105, and other types
            ' are 25 (20 info).
            If FunctionNum = 0 Then
                If objHdw.ModType = 1 Then
                    miBytesToRead = 73
                ElseIf objHdw.ModType = 9 Then
                    miBytesToRead = 105
                ElseIf objHdw.ModType = 8 Then
                    miBytesToRead = 21
                Else
                    miBytesToRead = 25
                End If
            ElseIf FunctionNum = 1 Then
                If objHdw.ModType = 8 Then  'Pres sensor modules alternate between reading the inputs
                    ' Code 3 replies are 48 bytes, 43 register bytes plus header and CRC. Code 4
                    ' replies are the input length plus 5.
                    If mbPresSensInToggle Then             '& then the master pressure data with calibration settings.
                        miBytesToRead = 48
                    Else
                        miBytesToRead = UBound(objHdw.Inputs) + 1 + 5   '5 = 3 bytes response header + 2 bytes CRC
                    End If
                ElseIf objHdw.ModType = 9 Then              'Optical DO modules alternate between reading the inputs
                    ' Setup-request replies are 85 bytes (80 data bytes), and input-request
                    ' replies are 101 bytes (96 data bytes).
                    If mbOptoDOToggle(ControlNum) Then      ' & then reading the set up and calibration data
                        miBytesToRead = 85
                    Else
                        miBytesToRead = 101
                    End If
                Else
                    miBytesToRead = UBound(objHdw.Inputs) + 1 + 5   '5 = 3 bytes response header + 2 bytes CRC
                End If
            ElseIf FunctionNum = 2 Or FunctionNum = 6 Or FunctionNum > 31 Then
                ' Replies to function 2, function 6 and any code of 32 or more are four bytes:
                ' unit, function and two CRC bytes.
                miBytesToRead = 3 + 1
            End If

            Try

                ' Stale bytes are dropped so the fixed-length read starts with this reply.
                objRS232.DiscardInBuffer()
                objRS232.ReadTimeout = 200
                objRS232.WriteTimeout = 1000

                objRS232.Write(bytTxBuff, 0, UBound(bytTxBuff) + 1)
                If objHdw.ModType = 8 Or objHdw.ModType = 9 Then
                    System.Threading.Thread.Sleep(60)
                Else
                    System.Threading.Thread.Sleep(60)
                End If
            Catch ex As Exception
                Err = ex
                ' Write failures and timeouts go to ModbusError with the control number, so
                ' ModType 9 failures count against the right channel.
                ModbusError("No Transmit Complete Event", objHdw, ControlNum)
                Exit Sub
            End Try

            Try
                Ind = objRS232.Read(mabRcvBuff, 0, miBytesToRead)
            Catch ex As Exception
                Err = ex
                ModbusError("Comm Timeout waiting for response.", objHdw, ControlNum)
                Exit Sub
            End Try

            ' A short reply is logged as a hex dump of all 256 buffer bytes, each as two digits,
            ' so 10 appears as 0A.
            If Ind < miBytesToRead Then
                Dim Tmp As String = ""
                Dim TmpHex As String
                For Ind = 0 To UBound(mabRcvBuff)
                    TmpHex = Hex(mabRcvBuff(Ind))
                    If Len(TmpHex) = 1 Then
                        Tmp = Tmp & "0" & TmpHex & " "
                    Else
                        Tmp = Tmp & TmpHex & " "
                    End If
                Next
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.WARNING, clsQUAVOVEXEventLogger.LogTargets.FILE, "Inc Response - " & Tmp)
                ModbusError("Incomplete response.", objHdw, ControlNum)
                Exit Sub
            End If

            If mabRcvBuff(0) <> bUnitId Then        'The device that responded was not the device that was transmitted to.
                ModbusError("Wrong device ID responded.", objHdw, ControlNum)
                Exit Sub
            End If

            ' For the alternating requests, the echoed function code must match the code actually
            ' sent (3 or 4, or 3 or 1), not FunctionNum.
            If FunctionNum = 1 And objHdw.ModType = 8 Then
                If mbPresSensInToggle And mabRcvBuff(1) <> 3 Then
                    ModbusError("Error response.", objHdw, ControlNum)
                    Exit Sub
                ElseIf Not mbPresSensInToggle And mabRcvBuff(1) <> 4 Then
                    ModbusError("Error response.", objHdw, ControlNum)
                    Exit Sub
                End If
            ElseIf FunctionNum = 1 And objHdw.ModType = 9 Then
                If mbOptoDOToggle(ControlNum) And mabRcvBuff(1) <> 3 Then
                    ModbusError("Error response.", objHdw, ControlNum)
                    Exit Sub
                ElseIf Not mbOptoDOToggle(ControlNum) And mabRcvBuff(1) <> 1 Then
                    ModbusError("Error response.", objHdw, ControlNum)
                    Exit Sub
                End If
            ElseIf mabRcvBuff(1) <> FunctionNum Then        'The Function number in the response is incorrect.
                ModbusError("Error response.", objHdw, ControlNum)
                Exit Sub
            End If


            Call CalcCRC16(mabRcvBuff, miBytesToRead - 2, bytCalcCRC)

            If UBound(mabRcvBuff) < miBytesToRead - 1 Or UBound(bytCalcCRC) < 1 Then
                ModbusError("CRC Error in response.", objHdw, ControlNum)
                Exit Sub
            End If

            If mabRcvBuff(miBytesToRead - 2) <> bytCalcCRC(0) Or mabRcvBuff(miBytesToRead - 1) <> bytCalcCRC(1) Then
                ModbusError("CRC Error in response.", objHdw, ControlNum)
                Exit Sub
            End If

            ' Info bytes start at offset 3, after the three header bytes. ModType 1 adds 48
            ' probe-info bytes from offset 23.
            If FunctionNum = 0 Then
                If objHdw.ModType = 1 Then               'IND modules have module info and ISM probe info
                    ReDim bytTxBuff(19)
                    For Ind = 0 To 19
                        bytTxBuff(Ind) = mabRcvBuff(Ind + 3)    'First get the module info.
                    Next Ind
                    objHdw.SetInfo(bytTxBuff)

                    ReDim bytTxBuff(47)
                    For Ind = 0 To 47
                        bytTxBuff(Ind) = mabRcvBuff(Ind + 23)    'Then get the ISMProbe info.
                    Next Ind
                    objHdw.SetISMInfo(bytTxBuff)
                ElseIf objHdw.ModType = 8 Then          'The Pressure sensor modules have module info only
                    ReDim bytTxBuff(15)
                    For Ind = 0 To 15
                        bytTxBuff(Ind) = mabRcvBuff(Ind + 3)    'First get the module info.
                    Next Ind
                    objHdw.SetInfo(bytTxBuff)
                ElseIf objHdw.ModType = 9 Then          'The Optical Double Current Module Hardware has Module information and calibration offset and slope
                    ReDim bytTxBuff(95)
                    For Ind = 0 To 95
                        bytTxBuff(Ind) = mabRcvBuff(Ind + 23)
                    Next Ind
                    objHdw.SetInfo(bytTxBuff, ControlNum)

                Else
                    ReDim bytTxBuff(19)
                    For Ind = 0 To 19
                        bytTxBuff(Ind) = mabRcvBuff(Ind + 3)    'First get the module info.
                    Next Ind
                    objHdw.SetInfo(bytTxBuff)
                End If
            ElseIf FunctionNum = 1 Then
                If objHdw.ModType = 8 Then                      'This module alternates between the inputs
                    ' A code 4 reply (toggle False) fills 12 input bytes and switches the next
                    ' request to 3. A code 3 reply fills 43 register bytes and switches back to 4.
                    If Not mbPresSensInToggle Then              'and the master pressure data with calibration settings.
                        ReDim bytTxBuff(11)
                        For Ind = 0 To 11
                            bytTxBuff(Ind) = mabRcvBuff(Ind + 3)
                        Next Ind
                        objHdw.SetInputs(bytTxBuff)
                        mbPresSensInToggle = True
                    Else
                        ReDim bytTxBuff(42)
                        For Ind = 0 To 42
                            bytTxBuff(Ind) = mabRcvBuff(Ind + 3)
                        Next Ind
                        objHdw.SetRegisters(bytTxBuff)
                        mbPresSensInToggle = False
                    End If
                ElseIf objHdw.ModType = 9 Then          'Optical D.O. Double current modules alternate between two different methods of polling. 
                    If Not mbOptoDOToggle(ControlNum) Then          'First: update the input data.
                        ReDim bytTxBuff(95)                         'Second: Update setup and calibration factors.
                        For Ind = 0 To 95
                            bytTxBuff(Ind) = mabRcvBuff(Ind + 3)
                        Next Ind
                        objHdw.SetInputs(bytTxBuff, ControlNum)
                        mbOptoDOToggle(ControlNum) = True
                    Else
                        ReDim bytTxBuff(79)
                        For Ind = 0 To 79
                            bytTxBuff(Ind) = mabRcvBuff(Ind + 3)
                        Next Ind
                        objHdw.SetRegisters(bytTxBuff, ControlNum)
                        mbOptoDOToggle(ControlNum) = False
                    End If
                Else
                    'Case 1 - get inputs
                    ReDim bytTxBuff(miBytesToRead - 6)
                    ' Copies miBytesToRead - 5 bytes from offset 3. An 8-byte input block is read
                    ' as 13 bytes and copied from offsets 3 to 10.
                    For Ind = 0 To miBytesToRead - 6        'Data starts in location 3
                        bytTxBuff(Ind) = mabRcvBuff(Ind + 3)
                    Next Ind
                    objHdw.SetInputs(bytTxBuff)
                End If
                miGoodGetInp += 1
                If miGoodGetInp > 100000000 Then miGoodGetInp = 0

            Else
                ' An acknowledged ModType 1 write sets Outputs(1) to 0, the value SetOutputs
                ' tests. That module is not written again until the byte is set back to 255.
                If FunctionNum = 2 And objHdw.ModType = 1 Then
                    'Case 2 PLC set outputs
                    bytTxBuff = objHdw.Outputs
                    bytTxBuff(1) = 0
                    objHdw.SetOutputs(bytTxBuff)
                ElseIf (objHdw.ModType = 8 Or objHdw.ModType = 9) And FunctionNum = 2 Then
                    ' ModType 8 and 9 calibration sends happen once: the SendCal flag for that
                    ' channel is cleared when the write is acknowledged.
                    objHdw.SendCal(ControlNum) = False
                End If
                miGoodSetOut = miGoodSetOut + 1
                If miGoodSetOut > 10000000 Then miGoodSetOut = 0
            End If

            ' GoodCount wraps to 0 after passing 100,000,000. Any good reply also clears the retry
            ' count that ModbusError raises.
            If objHdw.GoodCount > 100000000 Then
                objHdw.SetGood(0)  'Error counting
            Else
                objHdw.SetGood(objHdw.GoodCount + 1)  'Error counting
            End If
            objHdw.SetRetries(0)          'If we had an error on the last cycle, then we reset the error counter.

            objHdw.SetActive(True)

            If objHdw.ModType = 9 And FunctionNum = 0 Then
                miOptoDOErrs(ControlNum) = 0
            End If

            ' A good reply from unit byte 0 (ModType 0, control number 0) marks the whole
            ' controller active. This undoes OpenComm marking it inactive when the port fails.
            If objHdw.ModType = 0 And ControlNum = 0 Then   'If we have communicated with the control bus, we are done 
                objController.SetActive(True)               'with configuration
            End If

        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Builds, sends and checks one flow-controller frame and stores the result in objHdw. Each
    ''' frame is three 255 bytes, then 2, the address plus 128, a function code, a length, the data,
    ''' and the XOR of bytes 3 onward. FunctionNum 0 reads the name (code 0), 1 the value (code 1),
    ''' 2 writes four output bytes (code 146), 32 changes an address (code 6), and 33 sends code 39
    ''' with data 0. Other numbers send nothing. A good reply raises GoodCount, clears retries and
    ''' marks objHdw active.
    ''' </summary>
    Private Sub DoTMFCFunction(ByVal FunctionNum As Integer, ByVal Address As Integer, ByVal ControlNum As Integer, ByVal objHdw As clsB310HdwModule, ByVal objComm As clsSerialPort)
        Dim Ind, BytesToRead As Integer
        Static bytGood As Integer = 0
        Dim bFuncCode As Byte
        Dim bytTxBuff() As Byte = Nothing
        Dim Err As Exception
        BytesToRead = 0

        If FunctionNum = 0 Then     'Get TMFC Firmware version function
            bFuncCode = 0
            ReDim bytTxBuff(7)
            bytTxBuff(0) = &HFF        'Preamble bytes
            bytTxBuff(1) = &HFF
            bytTxBuff(2) = &HFF
            bytTxBuff(3) = 2           'Function identifier. Note it already reserves bit 7 as the flag, so we can add the network address to the function number.
            bytTxBuff(4) = Address + &H80 'Network Address, with calibration flag set
            bytTxBuff(5) = bFuncCode        'Function 0
            bytTxBuff(6) = 0           'Len bytes
            bytTxBuff(7) = bytTxBuff(3) Xor bytTxBuff(4) Xor bytTxBuff(5) Xor bytTxBuff(6)     'XOR checksum
            BytesToRead = 21
        ElseIf FunctionNum = 1 Then 'Get inputs
            bFuncCode = 1          '
            ReDim bytTxBuff(7)
            bytTxBuff(0) = &HFF        'Preamble bytes
            bytTxBuff(1) = &HFF
            bytTxBuff(2) = &HFF
            bytTxBuff(3) = 2           'Function identifier. Note it already reserves bit 7 as the flag, so we can add the network address to the function number.
            bytTxBuff(4) = Address + &H80 'Network Address, with calibration flag set
            bytTxBuff(5) = bFuncCode        'Function 1
            bytTxBuff(6) = 0           'Len bytes
            bytTxBuff(7) = bytTxBuff(3) Xor bytTxBuff(4) Xor bytTxBuff(5) Xor bytTxBuff(6)     'XOR checksum
            BytesToRead = 14
        ElseIf FunctionNum = 2 Then 'Set outputs
            bFuncCode = 146          '
            ReDim bytTxBuff(12)
            bytTxBuff(0) = &HFF        'Preamble bytes
            bytTxBuff(1) = &HFF
            bytTxBuff(2) = &HFF
            bytTxBuff(3) = 2           'Function identifier. Note it already reserves bit 7 as the flag, so we can add the network address to the function number.
            bytTxBuff(4) = Address + &H80 'Network Address, with calibration flag set
            bytTxBuff(5) = bFuncCode        'Function 146
            bytTxBuff(6) = 5           'Len bytes
            ' The data is the byte 1 followed by Outputs(0) to Outputs(3), so the length byte is
            ' 5.
            bytTxBuff(7) = 1
            For Ind = 0 To 3
                bytTxBuff(8 + Ind) = objHdw.Outputs(Ind)
            Next Ind
            bytTxBuff(12) = bytTxBuff(3) Xor bytTxBuff(4) Xor bytTxBuff(5) Xor bytTxBuff(6) Xor bytTxBuff(7) Xor bytTxBuff(8) Xor bytTxBuff(9) Xor bytTxBuff(10) Xor bytTxBuff(11)     'XOR checksum
            BytesToRead = 14
        ElseIf FunctionNum = 32 Then 'Set network address in TMFC
            ' For function 32, ControlNum is the current address and Address the new one. A
            ' ControlNum of 32 or more is reduced by 32. Otherwise a new address outside 4 to 8,
            ' other than 0, is refused.
            If ControlNum >= 32 Then
                ControlNum = ControlNum - 32
            ElseIf Address < 4 Or Address > 8 Then
                If Address <> 0 Then Exit Sub
            End If

            bFuncCode = 6          '
            ReDim bytTxBuff(8)
            bytTxBuff(0) = &HFF        'Preamble bytes
            bytTxBuff(1) = &HFF
            bytTxBuff(2) = &HFF
            bytTxBuff(3) = 2           'Function identifier. Note it already reserves bit 7 as the flag, so we can add the network address to the function number.
            ' The frame goes to the old address and carries the new one. ControlNum 9 and Address
            ' 0 give address byte 137 and data byte 0.
            bytTxBuff(4) = ControlNum + &H80 'Network Address, with calibration flag set
            bytTxBuff(5) = bFuncCode        'Function 6
            bytTxBuff(6) = 1           'Len bytes
            bytTxBuff(7) = Address           ' new address
            bytTxBuff(8) = bytTxBuff(3) Xor bytTxBuff(4) Xor bytTxBuff(5) Xor bytTxBuff(6) Xor bytTxBuff(7)     'XOR checksum
            BytesToRead = 10
        ElseIf FunctionNum = 33 Then 'set network state
            bFuncCode = 39            '
            ReDim bytTxBuff(8)
            bytTxBuff(0) = &HFF        'Preamble bytes
            bytTxBuff(1) = &HFF
            bytTxBuff(2) = &HFF
            bytTxBuff(3) = 2           'Function identifier. Note it already reserves bit 7 as the flag, so we can add the network address to the function number.
            bytTxBuff(4) = Address + &H80 'Network Address, with calibration flag set
            bytTxBuff(5) = bFuncCode        'Function 39
            bytTxBuff(6) = 1           'Len bytes
            bytTxBuff(7) = 0           ' data byte
            bytTxBuff(8) = bytTxBuff(3) Xor bytTxBuff(4) Xor bytTxBuff(5) Xor bytTxBuff(6) Xor bytTxBuff(7)     'XOR checksum
            BytesToRead = 10
        End If

        If BytesToRead <= 0 Then Exit Sub           'unknown function - nothing to send


        Try
            objComm.DiscardInBuffer()       'remove any garbage that might be in the input buffer
            objComm.ReadTimeout = miCommDelay                           'Set timeout low - the tmfc responds well before this lapses in a good connection
            objComm.WriteTimeout = miCommDelay
            objComm.WriteBuf(bytTxBuff, 0, UBound(bytTxBuff) + 1)
            If FunctionNum = 32 Then
                System.Threading.Thread.Sleep(100)
            ElseIf FunctionNum = 33 Or FunctionNum = 0 Then
                System.Threading.Thread.Sleep(250)
            Else
                System.Threading.Thread.Sleep(100)
            End If
        Catch ex As Exception
            Err = ex
            objComm.DiscardOutBuffer()
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoTMFCFunction - No Transmit complete Event Address:" & Address & " - " & Err.ToString)
            ' Flow-controller failures go through the same ModbusError bookkeeping as main-bus
            ' failures and count against objHdw.
            ModbusError("No Transmit Complete Event", objHdw, ControlNum)
            Exit Sub
        End Try

        Ind = 0
        objComm.DiscardOutBuffer()

        Try
            Ind = objComm.Read(mabTMFCRcvBuff, 0, BytesToRead)
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoTMFCFunction - ReadTimeout Address:" & Address & " - " & Err.ToString)
            ModbusError("Comm Timeout waiting for response to function " & FunctionNum, objHdw, ControlNum)
            Exit Sub
        End Try

        Ind = 0
        Try
            ' Same header search as GetTMFCFWRev: a header is accepted only at offsets 0 to 9.
            For Ind = 0 To 10               'First lets scan for the header from the device
                If mabTMFCRcvBuff(Ind) = 255 And mabTMFCRcvBuff(Ind + 1) = 255 And mabTMFCRcvBuff(Ind + 2) = 6 Then Exit For
            Next Ind
        Catch ex As Exception
            Ind = 10
            'Do nothing
        End Try

        Try
            If Ind < 10 Then         'We found the start of the valid response.

                If Ind > 0 Then         'We found the header somewhere past the beginning of the buffer.
                    Dim bytMove(59) As Byte
                    Dim bytCount As Integer
                    ' Example: with BytesToRead 14 and the header at 2, two more bytes are read
                    ' and placed at 12 and 13 after the shift.
                    Dim iDataLen As Integer = BytesToRead - Ind
                    bytCount = 0
                    Try
                        BytesToRead = objComm.Read(bytMove, 0, Ind)
                    Catch ex As Exception
                        Err = ex
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoTMFCFunction - Incomplete Resp. Address:" & Address & " - " & Err.ToString)
                        ModbusError("Comm Timeout waiting for response to function " & FunctionNum, objHdw, ControlNum)
                        Exit Sub
                    End Try
                    If BytesToRead < Ind Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoTMFCFunction - Incomplete Resp2. Address:" & Address)
                        ModbusError("Incomplete response.", objHdw, ControlNum)
                        Exit Sub
                    End If


                    For Index As Integer = Ind To UBound(mabTMFCRcvBuff)
                        mabTMFCRcvBuff((Index - Ind)) = mabTMFCRcvBuff(Index)
                    Next
                    bytCount = 0


                    For Index As Integer = iDataLen To iDataLen + Ind - 1
                        mabTMFCRcvBuff(Index) = bytMove(bytCount)
                        bytCount += 1
                    Next
                End If
            Else
                ModbusError("Bad Preamble or Dir", objHdw, ControlNum)
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoTMFCFunction - Bad Preamble Address:" & Address)
                Exit Sub
            End If
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoTMFCFunctionRx Address:" & Address & " - " & Err.ToString)
            Exit Sub
        End Try

        Try
            If FunctionNum = 32 Then
                ' Function 32 was sent to the old address held in ControlNum, so its reply's
                ' address byte is checked against 128 + ControlNum. All other replies are checked
                ' against 128 + Address.
                If mabTMFCRcvBuff(3) <> (128 + ControlNum) Then    'The device that responded was not the device that was transmitted to.
                    ModbusError("Wrong device ID responded.", objHdw, ControlNum)
                    Exit Sub
                End If
            Else
                If mabTMFCRcvBuff(3) <> (128 + Address) Then    'The device that responded was not the device that was transmitted to.
                    ModbusError("Wrong device ID responded.", objHdw, ControlNum)
                    Exit Sub
                End If
            End If

            Dim bytTmp() As Byte
            If FunctionNum = 0 Then           'Function 0 returns the name of the tmfc
                ReDim bytTmp(15)
                ' The name is bytes 8 to 19 of the reply, padded with four bytes of value 20 to
                ' the 16 bytes passed to SetInfo.
                For Ind = 0 To 11
                    bytTmp(Ind) = mabTMFCRcvBuff(Ind + 8)
                Next Ind
                For Ind = 12 To 15
                    bytTmp(Ind) = 20     'pad it out
                Next
                objHdw.SetInfo(bytTmp)

            ElseIf FunctionNum = 1 Then           'Function 1 returns the TMFC actual value
                ReDim bytTmp(3)
                For Ind = 0 To 3
                    ' The value is the four bytes at offsets 9 to 12 of the realigned reply.
                    bytTmp(Ind) = mabTMFCRcvBuff(Ind + 9)
                Next Ind
                objHdw.SetInputs(bytTmp)
                miGoodGetInp = miGoodGetInp + 1
                If miGoodGetInp > 100000000 Then miGoodGetInp = 0
            Else
                miGoodSetOut = miGoodSetOut + 1
                If miGoodSetOut > 100000000 Then miGoodSetOut = 0
            End If

            If objHdw.GoodCount > 100000000 Then
                objHdw.SetGood(0)  'Error counting
            Else
                objHdw.SetGood(objHdw.GoodCount + 1)  'Error counting
            End If
            objHdw.SetRetries(0)          'If we had an error on the last cycle, then we reset the error counter.
            objHdw.SetActive(True)

        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "DoTMFCFunctionProc " & Err.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Probes addresses 0 to 31 in order with IsTMFCResponding and returns the first that answers,
    ''' skipping DoNotTry, or -1 if none answers. Each try waits 120 ms after writing, plus the read
    ''' timeout on a miss.
    ''' </summary>
    Private Function FindRespondingTMFC(ByVal DoNotTry As Integer) As Integer
        Dim Ind As Integer
        For Ind = 0 To 31
            If Ind <> DoNotTry Then
                If IsTMFCResponding(Ind, objRSTMFC) Then Return Ind
            End If
        Next Ind
        FindRespondingTMFC = -1
    End Function

    ''' <summary>
    ''' Sends function 1 to Address and returns True when a 255, 255, 6 header appears at offsets 0
    ''' to 9 of the reply and, for a late header, the missing bytes can be read. Example frame for
    ''' address 4: 255, 255, 255, 2, 132, 1, 0 and checksum 2 XOR 132 XOR 1 XOR 0 = 135.
    ''' </summary>
    Private Function IsTMFCResponding(ByVal Address As Integer, ByVal objComm As clsSerialPort) As Boolean
        Dim bytTxBuff(7) As Byte
        Dim Err As Exception
        Dim Ind, BytesToRead As Integer
        BytesToRead = 14

        bytTxBuff(0) = &HFF        'Preamble bytes
        bytTxBuff(1) = &HFF
        bytTxBuff(2) = &HFF
        bytTxBuff(3) = 2           'Function identifier. Note it already reserves bit 7 as the flag, so we can add the network address to the function number.
        bytTxBuff(4) = Address + &H80 'Network Address, with calibration flag set
        bytTxBuff(5) = 1        'Function 1
        bytTxBuff(6) = 0           'Len bytes
        bytTxBuff(7) = bytTxBuff(3) Xor bytTxBuff(4) Xor bytTxBuff(5) Xor bytTxBuff(6)     'XOR checksum


        Try

            objComm.DiscardInBuffer()       'remove any garbage that might be in the input buffer
            objComm.ReadTimeout = miCommDelay                       'Set timeout low - the tmfc responds well before this lapses in a good connection
            objComm.WriteTimeout = miCommDelay
            objComm.WriteBuf(bytTxBuff, 0, 8)
            System.Threading.Thread.Sleep(120)
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in IsTMFCResponding Address:" & Address & " - " & Err.ToString)
            Return False
        End Try

        Try
            Ind = objComm.Read(mabTMFCRcvBuff, 0, BytesToRead)

        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in IsTMFCResponding, No Resp.Address:" & Address & " - " & Err.ToString)
            Return False
        End Try

        objComm.DiscardOutBuffer()

        Ind = 0
        Try
            For Ind = 0 To 10               'First lets scan for the header from the device
                If mabTMFCRcvBuff(Ind) = 255 And mabTMFCRcvBuff(Ind + 1) = 255 And mabTMFCRcvBuff(Ind + 2) = 6 Then Exit For
            Next Ind
        Catch ex As Exception
            Ind = 10
            'Do nothing
        End Try

        Try
            If Ind < 10 Then         'We found the start of the valid response.
                ' A late header only needs its missing bytes read. Nothing is shifted, because no
                ' reply field is used afterwards.
                If Ind > 0 Then         'We found the header somewhere past the beginning of the buffer.
                    Dim bytMove(59) As Byte
                    Try
                        BytesToRead = objComm.Read(bytMove, 0, Ind)
                    Catch ex As Exception
                        Err = ex
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in IsTMFCResponding, Incomplete Resp. Address:" & Address & " - " & Err.ToString)
                        Return False
                    End Try
                    If BytesToRead < Ind Then
                        ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in IsTMFCResponding - Inc. Resp2. Address:" & Address)
                        Return False
                    End If

                End If
            Else
                ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in IsTMFCResponding - Inc. Resp3. Address:" & Address)
                Return False
            End If
        Catch ex As Exception
            Err = ex
            ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Err in IsTMFCResponding Address:" & Address & " - " & Err.ToString)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Records a failed exchange on objHdw and decides when the module goes inactive. ModType 9
    ''' counts failures per channel up to 3 and zeroes that channel's info at 3. It deactivates the
    ''' module only when all four channels have reached 3. Other types raise the error and retry
    ''' counts and go inactive when retries exceed 4, which is the fifth failure in a row. ModType
    ''' 10 is the exception and stays active. A module that is already inactive is only logged.
    ''' </summary>
    Private Sub ModbusError(ByVal ErrDesc As String, ByVal objHdw As clsB310HdwModule, ByVal ControlNum As Integer)
        Dim Err As Exception
        Try
            If objHdw.ModType = 10 Then
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus modbus err - " & ErrDesc)
            Else
                If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.WARNING, clsQUAVOVEXEventLogger.LogTargets.FILE, "clsControlBus modbus err - " & ErrDesc)
            End If

            ' Returning before counting keeps ErrorCount and RetryCount from growing while the
            ' module is inactive.
            If Not objHdw.Active Then Exit Sub      'This hardware has already gone inactive

            If objHdw.ModType = 9 Then                  'Optical D.O. modules get special treatment
                'We will count errors on the different loops separately. When we detect an error on a loop
                'If the count is high enough (3) set the inputs to zero.  The Resetting of the individual probe
                'counters takes place in DoModbusFunction
                Dim bytTxBuff(95) As Byte
                Dim Tot, Ind As Integer
                For Ind = 0 To 95
                    bytTxBuff(Ind) = 0
                Next Ind

                If miOptoDOErrs(ControlNum) < 3 Then      'Three errors on four channels = 12 consecutive errors until the module goes inactive.
                    miOptoDOErrs(ControlNum) = miOptoDOErrs(ControlNum) + 1
                    If miOptoDOErrs(ControlNum) >= 3 Then
                        objHdw.SetInfo(bytTxBuff, ControlNum)   'When we get three consecutive errors on any one probe, set all of it's inputs to zero.
                    End If
                End If
                Tot = 0
                For Ind = 0 To 3
                    Tot += miOptoDOErrs(Ind)
                Next Ind
                If Tot >= 12 Then                         '   When all probes are at the third error, set the
                    objHdw.SetActive(False)               'hardware to inactive as long as communciations does not start to work.
                    objHdw.SetErrors(objHdw.ErrorCount + 1)
                    For Ind = 0 To 3
                        objHdw.SetInfo(bytTxBuff, Ind)
                    Next Ind
                End If
                Exit Sub
            Else 'For all other modules - we pass errors along the control system
                objHdw.SetErrors(objHdw.ErrorCount + 1)
                objHdw.SetRetries((objHdw.RetryCount + 1))
            End If

            If objHdw.RetryCount > 4 And objHdw.ModType <> 10 Then objHdw.SetActive(False)

        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try
    End Sub

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="QueryPerformanceFrequency")> _
    Private Shared Function QueryPerformanceFrequency(ByRef lpFrequency As Long) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="QueryPerformanceCounter")> _
    Private Shared Function QueryPerformanceCounter(ByRef lpCounter As Long) As Integer
    End Function

    ''' <summary>
    ''' Busy-waits DelayTime milliseconds on the performance counter instead of sleeping. The
    ''' counter frequency divided by 1000 gives counts per millisecond. At 10,000,000 counts per
    ''' second that is 10,000, so 6 ms ends 60,000 counts past the starting value. It returns at
    ''' once if either counter call reports no support.
    ''' </summary>
    Private Sub InLineDelay(ByVal DelayTime As Integer)
        Dim Err As Exception
        Dim PerfTime As Long
        Dim Increment As Long
        Dim CurrentTime As Long
        Try
            If QueryPerformanceFrequency(CurrentTime) = 0 Then
                Exit Sub    ' System does not support high resolution counters
            End If
            If QueryPerformanceCounter(PerfTime) = 0 Then
                Exit Sub    ' System does not support high resolution counters
            End If
            Increment = CurrentTime \ 1000 * DelayTime
            PerfTime = PerfTime + Increment
            Do
                QueryPerformanceCounter(CurrentTime)
            Loop While PerfTime > CurrentTime
        Catch ex As Exception
            Err = ex
            If ActivityLog.Logger IsNot Nothing Then ActivityLog.Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Err.ToString & " " & Err.StackTrace)
        End Try
    End Sub

End Class
