' Polls one serial instrument on a background thread and exposes the last value it parsed through
' PV, with Status turning to 1 after repeated failures or when no port exists. The constructor
' fills the CRC lookup tables and reads a sectioned text file ([Comm Parameters], [Driver] and the
' [ParamN] section picked by Param). It then creates the port and starts SerialCommThread only if
' the port number is still nonzero. Each pass of that thread first sends any command queued by
' SendCmd or SetCalParams, then builds a request in ASCII or Modbus framing, reads the reply and
' hands it to ProcessResponseString or ProcessModbusResponse, which update mfReadValue and the
' miRetries counter. Every port access is wrapped in EdgePort.mEdgePortMutex, and the port is
' reopened with this instance's settings before each send; CloseDevice clears the run flag, waits
' for the thread and disposes the port.
Option Strict On
Option Explicit On

Imports System.Threading
Imports System.IO.Ports
Imports B310CTRL.ActivityLog

Public Class clsSerialDevice

    ''' <summary>
    ''' Declares RtlMoveMemory with a Short destination and a Single source so the raw bits of a
    ''' Single can be copied into 16-bit words without numeric conversion; BuildModbusCommand calls
    ''' it with a length of 4 so both elements of CmdData are written.
    ''' </summary>
    Private Declare Sub CpySngToInt Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Short, ByRef Source As Single, ByVal Length As Long)
    ''' <summary>
    ''' Reverse of the declaration above: copies raw 16-bit register words into a Single's bytes,
    ''' used by ProcessModbusResponse with a length of 4 to rebuild a float from two registers.
    ''' </summary>
    Private Declare Sub CpyIntToSng Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Single, ByRef Source As UShort, ByVal Length As Long)

    'Module level variables
    Private msConfigFile As String = ""
    ''' <summary>
    ''' Filled from the DriverID= line of the [Driver] section.
    ''' </summary>
    Private msDriverID As String = ""
    ''' <summary>
    ''' Port number held as text; "0" means no port. The constructor sets it from its argument,
    ''' ReadConfigFile resets it to "0" on any config error, and the constructor tests it afterwards
    ''' to decide whether to create the port and thread.
    ''' </summary>
    Private msCommPort As String
    ''' <summary>
    ''' Raw CommSettings= text, parsed by ReadConfigFile into miBaud, miWordLen, meStopBits and
    ''' meParity; for example "9600,8,1,N" gives 9600 baud, 8 data bits, one stop bit and no parity.
    ''' </summary>
    Private msCommSettings As String
    ''' <summary>
    ''' Framing selector; ReadConfigFile accepts only "ASCII" or "Modbus" and disables the port for
    ''' anything else, and the polling thread branches on it for both building and parsing.
    ''' </summary>
    Private msProtocol As String = ""
    Private moRS232 As SerialPort
    Private msDeviceAddr As String = ""
    ''' <summary>
    ''' Number of the [ParamN] section to load, so one config file can hold several channels and
    ''' each instance reads one of them.
    ''' </summary>
    Private miParam As Integer
    ''' <summary>
    ''' Request framing tokens: a start token (LF, CR, CRLF, STX, a quote followed by a character,
    ''' or a decimal byte value), a request template parsed by AssembleString, and an end token of
    ''' the same kinds.
    ''' </summary>
    Private msReqStChar As String = ""
    Private msReqStr As String = ""
    Private msReqEndChar As String = ""
    ''' <summary>
    ''' Reply timeout text in milliseconds; InitializeDevice converts it to miTimeout, with 200 ms
    ''' when it is blank or not numeric.
    ''' </summary>
    Private msTimeout As String = ""
    ''' <summary>
    ''' Number of reply bytes to read; when numeric the thread reads exactly that count, otherwise
    ''' it waits miTimeout and takes whatever arrived. BuildModbusRequest overwrites it with the
    ''' expected Modbus reply length.
    ''' </summary>
    Private msRcvLength As String = ""
    ''' <summary>
    ''' Where the value starts in an ASCII reply: a marker token (CR, LF, TAB or a quote plus one
    ''' character) or a 1-based byte position, with StartOffset= added afterwards.
    ''' </summary>
    Private msRcvStart As String = ""
    Private msStOffset As String = ""
    ''' <summary>
    ''' Where the value ends: a marker token searched from the start position, or a 1-based absolute
    ''' position in the whole reply, with EndOffset= added afterwards.
    ''' </summary>
    Private msRcvEnd As String = ""
    Private msEndOffset As String = ""
    Private msChkSum As String = "N"
    ''' <summary>
    ''' Command template; the command phase sends nothing while this is empty, even if SendCmd has
    ''' set the flag.
    ''' </summary>
    Private msCmdStr As String = ""
    Private msCmdStChar As String = ""
    Private msCmdEndChar As String = ""
    ''' <summary>
    ''' Seconds to sleep between polling passes; InitializeDevice uses 5 when it is blank or not
    ''' numeric.
    ''' </summary>
    Private msUpdateInterval As String = ""
    ''' <summary>
    ''' Modbus register address and data type (FLOAT, SINGLE, LONG, or anything else for one 16-bit
    ''' register) for reading; the two Cmd fields below are the same for writing.
    ''' </summary>
    Private msReqAddr As String = ""
    Private msReqDataType As String = ""
    Private msCmdAddr As String = ""
    Private msCmdDataType As String = ""
    Private msRequestString As String = ""
    ''' <summary>
    ''' Which occurrence of the start marker FindStartPos should stop at; values below 1 or
    ''' non-numeric text count as 1.
    ''' </summary>
    Private msRcvStartCnt As String = ""
    ''' <summary>
    ''' Optional .NET format string applied to the command value in BuildCommandString; empty means
    ''' CStr is used instead.
    ''' </summary>
    Private msCmdFormat As String = ""
    Private miDevAddr As Integer
    Private miTimeout As Integer
    Private miUpdateInterval As Integer
    ''' <summary>
    ''' Last successfully parsed reading, returned by PV. It is zeroed once miRetries passes 3 on
    ''' missing replies, and again when the polling loop ends.
    ''' </summary>
    Private mfReadValue As Single = 0
    Private mfCmdValue As Single = 0
    ''' <summary>
    ''' Set by SendCmd and SetCalParams and cleared by the polling thread just before it sends, so a
    ''' command queued while one is being sent is kept for the next pass.
    ''' </summary>
    Private mbCmdFlag As Boolean = False
    Private miCalStep As Integer
    ''' <summary>
    ''' Run flag for the polling loop; SerialCommThread sets it true on entry and CloseDevice clears
    ''' it to end the loop.
    ''' </summary>
    Private mbSerCommFlag As Boolean
    Private mtSerCommThrd As Thread
    Private miBaud As Integer
    Private miWordLen As Integer
    Private meStopBits As StopBits
    Private meParity As Parity
    ''' <summary>
    ''' 256-entry lookup tables filled by InitializeCRCTables and indexed by CalcCRC16; they must be
    ''' filled before any Modbus frame is built or checked.
    ''' </summary>
    Private HiCRC(255) As Byte
    Private LoCRC(255) As Byte
    ''' <summary>
    ''' Pause in milliseconds taken from a DLY token by AssembleString; while it is nonzero, the
    ''' send loops sleep that long and build the next chunk of the template.
    ''' </summary>
    Private miDelayTime As Integer
    ''' <summary>
    ''' Remaining unsent part of the current template; AssembleString consumes it chunk by chunk,
    ''' cutting it at each DLY.
    ''' </summary>
    Private msWorkingString As String
    ''' <summary>
    ''' Count of consecutive failed polls; reset to 0 on every good parse. Status reports 1 from 3
    ''' onward, and the thread caps it at 3 on missing replies.
    ''' </summary>
    Private miRetries As Integer
    ''' <summary>
    ''' Calibration values kept as hundredths by SetCalParams.
    ''' </summary>
    Private miPhaseMax As Integer
    Private miPhaseMin As Integer
    Private midpH As Integer
    Private mipH0 As Integer
    ''' <summary>
    ''' Milliseconds to sleep before writing each byte; 0 writes the whole frame at once. Config
    ''' values from 1 to 5000 are clamped to 2..5000; the CharSpace property sets it without
    ''' clamping.
    ''' </summary>
    Private miCharSpace As Integer
    Private msResponse As String
    ''' <summary>
    ''' While true, the polling loop only sleeps one second per pass and does not touch the port.
    ''' </summary>
    Private mbPauseCommThread As Boolean
    Private mbCommWasOpen As Boolean = False


    'Property procedure for reading exporting PV variable
    Public ReadOnly Property PV() As Single
        Get
            ' Holds the last good value, or 0 after more than three missed replies or after the
            ' thread has stopped.
            PV = mfReadValue
        End Get
    End Property

    'Property for accessing serial device "type
    Public ReadOnly Property SSType() As String
        Get
            SSType = msProtocol
        End Get
    End Property

    'Property to return the state of the serial device
    Public ReadOnly Property Status() As Integer
        Get
            ' Reports a fault either when no port was created (port 0 or a bad config) or once
            ' three or more consecutive polls have failed; ProcessResponseString can push
            ' miRetries above 3, and that still counts as a fault here.
            If (miRetries >= 3) Or (moRS232 Is Nothing) Then
                Status = 1
            Else
                Status = 0
            End If
        End Get
    End Property

    'Property procedures for serial device timeout in seconds
    Public Property TimeOut() As Integer
        Get
            ' Stored in milliseconds and returned in whole seconds by integer division, so a
            ' config value of 1500 reads back as 1.
            TimeOut = Me.miTimeout \ 1000
        End Get
        Set(ByVal Value As Integer)
            ' Takes seconds; setting 2 makes the read timeout 2000 ms. Because InitializeDevice
            ' copies the config value during construction, a value set afterwards replaces the
            ' configured one.
            miTimeout = Value * 1000
        End Set
    End Property

    'Property procedures for inter-character delay time in mSec
    Public Property CharSpace() As Integer
        Get
            ' Unlike the CharSpace= config entry, this property applies no 2..5000 clamp.
            CharSpace = miCharSpace
        End Get
        Set(ByVal Value As Integer)
            miCharSpace = Value
        End Set
    End Property

    'Property procedures for Pause property
    Public Property PauseCommThread() As Boolean
        Get
            ' The polling thread reads this flag at the top of each pass, so a pause starts only
            ' after the current pass ends, and that can include its full update-interval sleep.
            PauseCommThread = mbPauseCommThread
        End Get
        Set(ByVal Value As Boolean)
            mbPauseCommThread = Value
        End Set
    End Property

    'Public method to set pH calibration parameters
    Public Sub SetCalParams(ByVal fMax As Single, ByVal fMin As Single, ByVal dpH As Single, ByVal pH0 As Single)
        ' Acts only when the protocol is "SSpH". It stores each value as a whole number of
        ' hundredths, so 6.86 becomes 686, then queues a send through mbCmdFlag and restarts the
        ' step counter.
        If msProtocol = "SSpH" Then
            miPhaseMax = CInt(fMax * 100)
            miPhaseMin = CInt(fMin * 100)
            midpH = CInt(dpH * 100)
            mipH0 = CInt(pH0 * 100)
            mbCmdFlag = True
            miCalStep = 0
        End If
    End Sub

    'Public sub to send a generic output to the serial device
    Public Sub SendCmd(ByVal Value As Single)
        ' Only queues the value; the thread sends it at the start of its next pass, so it can wait
        ' up to one update interval plus the time of the current request.
        mfCmdValue = Value
        mbCmdFlag = True
    End Sub

    ''' <summary>
    ''' The order matters: the CRC tables must exist before any Modbus frame is built, and
    ''' ReadConfigFile must run before the port test because it sets msCommPort to "0" when the
    ''' configuration is unusable. A CommPort of 0 therefore leaves the instance with no port and no
    ''' thread, and Status reports 1.
    ''' </summary>
    Public Sub New(ByVal ConfigFile As String, ByVal Param As Integer, ByVal CommPort As Integer)
        msConfigFile = ConfigFile
        msCommPort = CStr(CommPort)
        miParam = Param
        miCharSpace = 20
        mbPauseCommThread = False
        miRetries = 0
        ' Fills HiCRC and LoCRC before anything can call CalcCRC16.
        InitializeCRCTables()
        ReadConfigFile()
        ' With port 0 no SerialPort is created, so the loop condition in SerialCommThread and the
        ' Status property both see moRS232 as Nothing.
        If msCommPort <> "0" Then
            moRS232 = New SerialPort()
            ' The port is only named here; its speed and framing are applied inside the polling
            ' thread just before each open.
            moRS232.PortName = "COM" & msCommPort
            InitializeDevice()
        End If
    End Sub

    ''' <summary>
    ''' Stops the poller: clearing the flag ends the loop at its next check, Join waits at most 5
    ''' seconds, and disposing the port lets a thread still asleep leave its loop, because the loop
    ''' also tests moRS232.
    ''' </summary>
    Public Sub CloseDevice()
        mbSerCommFlag = False
        If Not mtSerCommThrd Is Nothing Then
            ' The thread can be inside its update-interval sleep, so with an interval above 5
            ' seconds Join returns before the thread has ended.
            mtSerCommThrd.Join(5000)
            mtSerCommThrd = Nothing
        End If
        If Not moRS232 Is Nothing Then
            moRS232.Dispose()
            moRS232 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reads the file once into three text buffers (comm, driver and the selected parameter
    ''' section), then parses each buffer line by line with ExtractParamValue. Within a section, a
    ''' later line with the same key replaces an earlier one. Any missing or malformed setting is
    ''' logged and sets msCommPort to "0", which stops the constructor from opening the port.
    ''' </summary>
    Private Sub ReadConfigFile()
        Dim sLine As String
        Dim iPos As Integer
        Dim sString As String
        Dim tsRdr As System.IO.StreamReader

        msCommSettings = ""
        Try
            'Read entire config file into strings
            tsRdr = New System.IO.StreamReader(msConfigFile)
            Dim sCommFile As String = ""
            Dim sDriverFile As String = ""
            Dim sParamFile As String = ""
            Dim sWorkingString As String = ""
            sLine = tsRdr.ReadLine()
            While sLine IsNot Nothing
                ' Section headers switch the target buffer; lines before the first header, and
                ' lines under other headers, are dropped.
                If InStr(sLine, "[Comm Parameters]") > 0 Then
                    sWorkingString = "Comm"
                ElseIf InStr(sLine, "[Driver]") > 0 Then
                    sWorkingString = "Driver"
                ElseIf InStr(sLine, "[Param" & miParam & "]") > 0 Then
                    sWorkingString = "Params"
                ElseIf InStr(sLine, "[Param") > 0 Then
                    sWorkingString = ""
                ElseIf sWorkingString = "Comm" Then
                    ' Lines are joined with vbCr so the parsing loops below can split them again
                    ' on that character.
                    sCommFile = sCommFile & sLine & vbCr
                ElseIf sWorkingString = "Driver" Then
                    sDriverFile = sDriverFile & sLine & vbCr
                ElseIf sWorkingString = "Params" Then
                    sParamFile = sParamFile & sLine & vbCr
                End If
                sLine = tsRdr.ReadLine()
            End While
            tsRdr.Close()

            'Now parse Comm Parameters
            iPos = InStr(sCommFile, vbCr)
            If iPos > 0 Then
                sLine = Left(sCommFile, iPos - 1)
                sCommFile = Right(sCommFile, Len(sCommFile) - iPos)
            Else
                sLine = Nothing
            End If
            While Not sLine Is Nothing
                'Extract relevant parms here
                sString = ExtractParamValue(sLine, "CommSettings=")
                If sString <> "" Then
                    msCommSettings = sString
                End If
                'Get optional inter-character delay
                sString = ExtractParamValue(sLine, "CharSpace=")
                If sString <> "" Then
                    ' Zero is kept as "no spacing", other numbers are clamped to 2..5000 (1
                    ' becomes 2, 9000 becomes 5000), and text that is not numeric falls back to
                    ' the 20 ms default.
                    If IsNumeric(sString) Then
                        miCharSpace = CInt(sString)
                        If miCharSpace <> 0 Then
                            If miCharSpace < 2 Then
                                miCharSpace = 2
                            ElseIf miCharSpace > 5000 Then
                                miCharSpace = 5000
                            End If
                        End If
                    Else
                        miCharSpace = 20
                    End If
                End If
                ' Moves to the next vbCr-terminated line; a buffer that has been used up yields
                ' Nothing and ends the loop.
                iPos = InStr(sCommFile, vbCr)
                If iPos > 0 Then
                    sLine = Left(sCommFile, iPos - 1)
                    sCommFile = Right(sCommFile, Len(sCommFile) - iPos)
                Else
                    sLine = Nothing
                End If
            End While

            'Now parse Driver file parameters
            iPos = InStr(sDriverFile, vbCr)
            If iPos > 0 Then
                sLine = Left(sDriverFile, iPos - 1)
                sDriverFile = Right(sDriverFile, Len(sDriverFile) - iPos)
            Else
                sLine = Nothing
            End If
            While Not sLine Is Nothing
                'Extract relevant parms here
                sString = ExtractParamValue(sLine, "DriverID=")
                If sString <> "" Then
                    msDriverID = sString
                End If
                sString = ExtractParamValue(sLine, "Protocol=")
                If sString <> "" Then
                    msProtocol = sString
                End If
                sString = ExtractParamValue(sLine, "DeviceAddress=")
                If sString <> "" Then
                    msDeviceAddr = sString
                End If
                iPos = InStr(sDriverFile, vbCr)
                If iPos > 0 Then
                    sLine = Left(sDriverFile, iPos - 1)
                    sDriverFile = Right(sDriverFile, Len(sDriverFile) - iPos)
                Else
                    sLine = Nothing
                End If
            End While

            'Now, parse parameter file
            iPos = InStr(sParamFile, vbCr)
            If iPos > 0 Then
                sLine = Left(sParamFile, iPos - 1)
                sParamFile = Right(sParamFile, Len(sParamFile) - iPos)
            Else
                sLine = Nothing
            End If
            While Not sLine Is Nothing
                ' Each key is tested on every line, and a match anywhere in the line counts. Keys
                ' are told apart by their trailing "=", so "RcvStart=" does not match a
                ' "RcvStartCnt=" line.
                sString = ExtractParamValue(sLine, "ReqStartChar=")
                If sString <> "" Then
                    msReqStChar = sString
                End If
                sString = ExtractParamValue(sLine, "ReqString=")
                If sString <> "" Then
                    msReqStr = sString
                End If
                sString = ExtractParamValue(sLine, "ReqEndChar=")
                If sString <> "" Then
                    msReqEndChar = sString
                End If
                sString = ExtractParamValue(sLine, "Timeout=")
                If sString <> "" Then
                    msTimeout = sString
                End If
                sString = ExtractParamValue(sLine, "RcvStart=")
                If sString <> "" Then
                    msRcvStart = sString
                End If
                sString = ExtractParamValue(sLine, "RcvStartCnt=")
                If sString <> "" Then
                    msRcvStartCnt = sString
                End If
                sString = ExtractParamValue(sLine, "RcvLength=")
                If sString <> "" Then
                    msRcvLength = sString
                End If
                sString = ExtractParamValue(sLine, "StartOffset=")
                If sString <> "" Then
                    msStOffset = sString
                End If
                sString = ExtractParamValue(sLine, "RcvEnd=")
                If sString <> "" Then
                    msRcvEnd = sString
                End If
                sString = ExtractParamValue(sLine, "EndOffset=")
                If sString <> "" Then
                    msEndOffset = sString
                End If
                sString = ExtractParamValue(sLine, "CheckSum=")
                If sString <> "" Then
                    msChkSum = sString
                End If
                sString = ExtractParamValue(sLine, "CmdStartChar=")
                If sString <> "" Then
                    msCmdStChar = sString
                End If
                sString = ExtractParamValue(sLine, "CmdString=")
                If sString <> "" Then
                    msCmdStr = sString
                End If
                sString = ExtractParamValue(sLine, "CmdFormat=")
                If sString <> "" Then
                    msCmdFormat = sString
                End If
                sString = ExtractParamValue(sLine, "CmdEndChar=")
                If sString <> "" Then
                    msCmdEndChar = sString
                End If
                sString = ExtractParamValue(sLine, "UpdateInterval=")
                If sString <> "" Then
                    msUpdateInterval = sString
                End If
                sString = ExtractParamValue(sLine, "ReqAddress=")
                If sString <> "" Then
                    msReqAddr = sString
                End If
                sString = ExtractParamValue(sLine, "ReqDataType=")
                If sString <> "" Then
                    msReqDataType = sString
                End If
                sString = ExtractParamValue(sLine, "CmdAddress=")
                If sString <> "" Then
                    msCmdAddr = sString
                End If
                sString = ExtractParamValue(sLine, "CmdDataType=")
                If sString <> "" Then
                    msCmdDataType = sString
                End If
                iPos = InStr(sParamFile, vbCr)
                If iPos > 0 Then
                    sLine = Left(sParamFile, iPos - 1)
                    sParamFile = Right(sParamFile, Len(sParamFile) - iPos)
                Else
                    sLine = Nothing
                End If
            End While

            'Check to see that we have valid comm port, settings and Device Type
            If msCommPort = "0" Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "No Comm Port specified ")
                Exit Sub
            End If
            If Not IsNumeric(msCommPort) Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Specified comn port not numeric ")
                msCommPort = "0"
                Exit Sub
            End If
            If msCommSettings = "" Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "No comm settings specidfied ")
                msCommPort = "0"
                Exit Sub
            End If

            'Extract comm settings
            iPos = InStr(msCommSettings, ",")	'Extract Baud rate
            ' iPos must be above 1 so the baud field is not empty.
            If iPos > 1 Then
                sString = Left(msCommSettings, iPos - 1)
                If IsNumeric(sString) Then
                    miBaud = CInt(sString)
                Else
                    If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Invalid Baud rate")
                    msCommPort = "0"
                    Exit Sub
                End If
            Else
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Invalid baud rate ")
                msCommPort = "0"
                Exit Sub
            End If
            Dim iPos2 As Integer = InStr(iPos + 1, msCommSettings, ",")	'Extract # of Data Bits
            ' Requires at least one character between the first and second commas.
            If iPos2 > (iPos + 1) Then
                sString = Mid(msCommSettings, (iPos + 1), (iPos2 - iPos - 1))
                If IsNumeric(sString) Then
                    miWordLen = CInt(sString)
                Else
                    If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Invalid data bits ")
                    msCommPort = "0"
                    Exit Sub
                End If
            Else
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Invalid data bits ")
                msCommPort = "0"
                Exit Sub
            End If
            iPos = InStr(iPos2 + 1, msCommSettings, ",")	'Extract Stop bits
            If iPos > (iPos2 + 1) Then
                sString = Mid(msCommSettings, (iPos2 + 1), (iPos - iPos2 - 1))
                If IsNumeric(sString) Then
                    ' iPos2 is reused here to hold the stop-bit count; any value above 1 selects
                    ' two stop bits, and every other numeric value selects one.
                    iPos2 = CInt(sString)
                    If iPos2 > 1 Then
                        meStopBits = StopBits.Two
                    Else
                        meStopBits = StopBits.One
                    End If
                Else
                    If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Invalid stop bits ")
                    msCommPort = "0"
                    Exit Sub
                End If
            Else
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Invalid stop bits ")
                msCommPort = "0"
                Exit Sub
            End If
            ' Parity is found by searching the whole settings string for E, O or M in that order;
            ' if none is found, no parity is used.
            If InStr(msCommSettings, "E") > 0 Then			'Extract Parity
                meParity = Parity.Even
            ElseIf InStr(msCommSettings, "O") > 0 Then
                meParity = Parity.Odd
            ElseIf InStr(msCommSettings, "M") > 0 Then
                meParity = Parity.Mark
            Else
                meParity = Parity.None
            End If

            'Check protocol and finish up...
            If (msProtocol <> "ASCII") And (msProtocol <> "Modbus") Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, " No valid protocol specified ")
                msCommPort = "0"
            End If

        Catch ex As Exception
            ' Covers a missing or unreadable file and any conversion error above; the device is
            ' then left without a port.
            msCommPort = "0"
            If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Error reading serial device ")
        End Try
    End Sub

    ''' <summary>
    ''' Converts the text settings to numbers with defaults (address 0, 200 ms timeout, 5 s
    ''' interval), makes sure the shared port mutex exists, and starts the polling thread. It is
    ''' called only from the constructor, after the port has been created.
    ''' </summary>
    Private Sub InitializeDevice()
        'First, check for numeric values and set to defaults if invalid
        If IsNumeric(msDeviceAddr) Then
            miDevAddr = CInt(msDeviceAddr)
        Else
            miDevAddr = 0
        End If
        If IsNumeric(msTimeout) Then
            miTimeout = CInt(msTimeout)
        Else
            miTimeout = 200
        End If
        If IsNumeric(msUpdateInterval) Then
            miUpdateInterval = CInt(msUpdateInterval)
        Else
            miUpdateInterval = 5
        End If

        'Make sure there is a mutex for accessing the RS232 ports 
        If EdgePort.mEdgePortMutex Is Nothing Then
            EdgePort.mEdgePortMutex = New Mutex(False)
        End If

        'Start serial communicating thread here
        mtSerCommThrd = New Thread(AddressOf SerialCommThread)
        mtSerCommThrd.Start()
    End Sub

    ''' <summary>
    ''' Polling loop that runs for the life of the device. In each pass it sends any queued command,
    ''' then sends a request, reads the reply, parses it, and sleeps for the update interval. Errors
    ''' are never thrown out of the loop: they are swallowed locally or counted in miRetries, and
    ''' Status reports 1 once that count reaches 3.
    ''' </summary>
    Private Sub SerialCommThread()
        Dim baCmd As Byte() = Nothing
        Dim baResp As Byte() = Nothing

        mbSerCommFlag = True                  'Setup an indicator
        mbCommWasOpen = True
        miRetries = 0

        'Read the serial port until we are told to stop
        While mbSerCommFlag = True And Not moRS232 Is Nothing
            If mbPauseCommThread = False Then
                Try
                    'Check to see if we are going to send a command
                    If mbCmdFlag = True Then
                        mbCmdFlag = False
                        'First, send generic command
                        msWorkingString = msCmdStr
                        If msWorkingString <> "" Then
                            ' Runs once per DLY-separated chunk. For ASCII, a template such as
                            ' "AB" DLY500 "C" sends the start token plus AB, sleeps 500 ms, then
                            ' sends the start token plus C, the value and the end token. Modbus
                            ' always sends one frame.
                            Do
                                'Note for subsequent delays, use miDelayTime = x to delay x msec
                                'Build command as appropriate
                                If msProtocol = "ASCII" Then
                                    baCmd = BuildCommandString()
                                ElseIf msProtocol = "Modbus" Then
                                    baCmd = BuildModbusCommand()
                                    miDelayTime = 0
                                Else
                                    miDelayTime = 0
                                End If

                                'Open serial port and send command string
                                If msProtocol = "ASCII" Or msProtocol = "Modbus" Then
                                    EdgePort.mEdgePortMutex.WaitOne()
                                    Try
                                        ' Closing before applying the settings and reopening means
                                        ' each send uses this instance's baud, data bits, parity
                                        ' and stop bits, whatever another user of the mutex left
                                        ' the port set to.
                                        moRS232.Close()
                                        moRS232.BaudRate = miBaud
                                        moRS232.DataBits = miWordLen
                                        moRS232.Parity = meParity
                                        moRS232.StopBits = meStopBits
                                        moRS232.Open()
                                        If Not moRS232.IsOpen Then
                                            Throw New ApplicationException("Unable to open Comm " & msCommPort)
                                        End If
                                        If Not Logger Is Nothing Then
                                            Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Sending RS232 command - " & ByteArrayToHexStr(baCmd))
                                        End If
                                        ' Clears stale bytes so that leftovers from an earlier
                                        ' exchange are not mistaken for the reply.
                                        moRS232.DiscardInBuffer()
                                        If miCharSpace = 0 Then
                                            moRS232.Write(baCmd, 0, baCmd.Length)
                                        Else
                                            ' With spacing, each byte is preceded by a sleep, so
                                            ' an 8-byte frame at the default 20 ms takes at least
                                            ' 160 ms to send.
                                            For iCount As Integer = 0 To UBound(baCmd)
                                                Thread.Sleep(miCharSpace)
                                                moRS232.Write(baCmd, iCount, 1)
                                            Next
                                        End If
                                    Catch ex As Exception
                                        'Note errors and retry later
                                    End Try
                                    EdgePort.mEdgePortMutex.ReleaseMutex()
                                End If

                                'Check for any delay and loop again as appropriate
                                If miDelayTime <> 0 Then
                                    Thread.Sleep(miDelayTime)
                                Else
                                    Thread.Sleep(100)
                                End If
                            Loop Until miDelayTime = 0
                        End If
                    End If

                    'Now, handle the request command
                    msWorkingString = msReqStr
                    ' Both buffers are cleared so that an empty request template results in no
                    ' read and counts as a missing reply.
                    baCmd = Nothing
                    baResp = Nothing
                    ' Modbus polling also needs a non-empty ReqString, even though
                    ' BuildModbusRequest does not use its text.
                    If msWorkingString <> "" Then
                        Do
                            'Note for subsequent delays, use miDelayTime = x to delay x msec
                            'Build command as appropriate
                            If msProtocol = "ASCII" Then
                                baCmd = BuildRequestString()
                            ElseIf msProtocol = "Modbus" Then
                                baCmd = BuildModbusRequest()
                                miDelayTime = 0
                            Else
                                miDelayTime = 0
                            End If

                            'Open serial port and send command string
                            If msProtocol = "ASCII" Or msProtocol = "Modbus" Then
                                EdgePort.mEdgePortMutex.WaitOne()
                                Try
                                    moRS232.Close()
                                    moRS232.BaudRate = miBaud
                                    moRS232.DataBits = miWordLen
                                    moRS232.Parity = meParity
                                    moRS232.StopBits = meStopBits
                                    moRS232.Open()
                                    If Not moRS232.IsOpen Then
                                        Throw New ApplicationException("Unable to open Comm " & msCommPort)
                                    End If
                                    ' Read timeout in milliseconds for the fixed-length read
                                    ' below.
                                    moRS232.ReadTimeout = miTimeout
                                    ' BuildRequestString returns Nothing for an empty frame;
                                    ' nothing is written then, and the read phase is skipped.
                                    If Not baCmd Is Nothing Then
                                        If Not Logger Is Nothing Then
                                            Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Sending RS232 request - " & ByteArrayToHexStr(baCmd) & " : CharSpace is " & CStr(miCharSpace))
                                        End If
                                        moRS232.DiscardInBuffer()
                                        If miCharSpace = 0 Then
                                            moRS232.Write(baCmd, 0, baCmd.Length)
                                        Else
                                            For iCount As Integer = 0 To UBound(baCmd)
                                                Thread.Sleep(miCharSpace)
                                                moRS232.Write(baCmd, iCount, 1)
                                            Next
                                        End If
                                    End If
                                Catch ex As Exception
                                    'Note errors and retry later
                                End Try
                                EdgePort.mEdgePortMutex.ReleaseMutex()
                            End If

                            'Check for any delay and loop again as appropriate
                            If miDelayTime <> 0 Then
                                Thread.Sleep(miDelayTime)
                            Else
                                Thread.Sleep(100)
                            End If
                        Loop Until miDelayTime = 0
                    End If
                    ' The read takes the mutex again on its own, separate from the send.
                    If Not baCmd Is Nothing Then
                        'Attempt to read the serial port until we get the minimum read
                        EdgePort.mEdgePortMutex.WaitOne()
                        Try
                            ' With a fixed length (set by BuildModbusRequest to 7 or 9 for
                            ' Modbus), the read waits up to miTimeout for the bytes; otherwise the
                            ' code sleeps for the timeout and takes whatever has arrived, and an
                            ' empty buffer is treated as no response.
                            If IsNumeric(msRcvLength) Then
                                ReDim baResp(CInt(msRcvLength) - 1)
                                moRS232.Read(baResp, 0, CInt(msRcvLength))
                            Else
                                Thread.Sleep(miTimeout)
                                moRS232.ReadTimeout = miTimeout
                                Dim iBytesLeft As Integer = moRS232.BytesToRead
                                If iBytesLeft > 0 Then
                                    ReDim baResp(iBytesLeft - 1)
                                    moRS232.Read(baResp, 0, iBytesLeft)
                                Else
                                    baResp = Nothing
                                End If
                            End If
                            ' If the read throws, this Close is skipped, but the next send closes
                            ' the port before it reconfigures it.
                            moRS232.Close()
                        Catch ex As Exception
                            'Ignore timeouts and IO Exceptions...try again later
                        End Try
                        EdgePort.mEdgePortMutex.ReleaseMutex()
                    End If

                    'Check to see if we got a response
                    If msProtocol = "ASCII" Then
                        If Not baResp Is Nothing Then
                            If Not Logger Is Nothing Then
                                Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Received RS232 response - " & ByteArrayToHexStr(baResp))
                            End If
                            ProcessResponseString(baResp)
                        Else
                            If Not Logger Is Nothing Then
                                Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Receive timeout with no response.")
                            End If
                            ' The first three misses keep the previous reading while Status
                            ' changes to 1 at the third; from the fourth miss on, the count stays
                            ' at 3 and PV is forced to 0.
                            miRetries += 1
                            If miRetries > 3 Then
                                miRetries = 3
                                mfReadValue = 0
                            End If
                        End If
                    ElseIf msProtocol = "Modbus" Then
                        If Not baResp Is Nothing Then
                            If Not Logger Is Nothing Then
                                Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Received RS232 response - " & ByteArrayToHexStr(baResp))
                            End If
                            ProcessModbusResponse(baResp)
                        Else
                            If Not Logger Is Nothing Then
                                Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Receive timeout with no response.")
                            End If
                            miRetries += 1
                            If miRetries > 3 Then
                                miRetries = 3
                                mfReadValue = 0
                            End If
                        End If
                    End If

                    'Delay until next re-read
                    Thread.Sleep(miUpdateInterval * 1000)

                Catch ex As Exception
                    'Ignore exceptions during initialization of devices
                    miRetries += 1
                    If miRetries > 3 Then
                        miRetries = 3
                        mfReadValue = 0
                    End If
                    Try
                        ' The mutex may or may not be held when the exception occurs; releasing it
                        ' when it is not owned throws, and that exception is swallowed.
                        EdgePort.mEdgePortMutex.ReleaseMutex()
                    Catch ex2 As Exception

                    End Try
                    Thread.Sleep(1000)
                End Try

            Else
                Thread.Sleep(1000)
            End If
        End While
        ' Clears the reading when the loop ends, so PV shows 0 after CloseDevice.
        mfReadValue = 0
    End Sub

    'Function builds generic command string and returns it as an array of bytes
    Private Function BuildCommandString() As Byte()
        Dim iCount As Integer
        Dim iStringPtr As Integer
        Dim sAddString As String
        Dim baCommand() As Byte = New Byte(255) {}		 'Define command string, and max of 256 bytes

        'Process start characters
        If UCase(msCmdStChar) = "LF" Then
            baCommand(0) = 10
            iStringPtr = 1
        ElseIf UCase(msCmdStChar) = "CR" Then
            baCommand(0) = 13
            iStringPtr = 1
        ElseIf UCase(msCmdStChar) = "LFCR" Then
            baCommand(0) = 10
            baCommand(1) = 13
            iStringPtr = 2
        ElseIf UCase(msCmdStChar) = "CRLF" Then
            baCommand(0) = 13
            baCommand(1) = 10
            iStringPtr = 2
        ElseIf UCase(msCmdStChar) = "TAB" Then
            baCommand(0) = 9
            iStringPtr = 1
        ElseIf UCase(msCmdStChar) = "STX" Then
            baCommand(0) = 2
            iStringPtr = 1
        ElseIf UCase(msCmdStChar) = "ETX" Then
            baCommand(0) = 3
            iStringPtr = 1
        ElseIf UCase(msCmdStChar) = "ACK" Then
            baCommand(0) = 6
            iStringPtr = 1
        ElseIf UCase(msCmdStChar) = "NAK" Then
            baCommand(0) = 21
            iStringPtr = 1
        ElseIf Left(msCmdStChar, 1) = """" Then
            baCommand(0) = CByte(Asc(Mid(msCmdStChar, 2, 1)))
            iStringPtr = 1
        ElseIf IsNumeric(msCmdStChar) Then
            baCommand(0) = CByte(msCmdStChar)
            iStringPtr = 1
        End If

        'Convert optional command string portion
        sAddString = AssembleString()
        ' AssembleString has already advanced msWorkingString and set miDelayTime by this point,
        ' so the value test below sees whether more chunks follow.
        For iCount = 1 To Len(sAddString)
            baCommand(iStringPtr + iCount - 1) = CByte(Asc(Mid(sAddString, iCount, 1)))
        Next
        iStringPtr = iStringPtr + Len(sAddString)

        'Convert output string if no delay being used
        If miDelayTime = 0 Then
            Dim sTempString As String
            If msCmdFormat = "" Then
                sTempString = CStr(mfCmdValue)
            Else
                sTempString = Format(mfCmdValue, msCmdFormat)
            End If
            For iCount = 1 To Len(sTempString)
                baCommand(iStringPtr - 1 + iCount) = CByte(Asc(Mid(sTempString, iCount, 1)))
            Next
            iStringPtr = iStringPtr + Len(sTempString)
        End If

        'Always add ending character at the end of command string (if any)
        If msCmdEndChar = "LF" Then
            baCommand(iStringPtr) = 10
            iStringPtr = iStringPtr + 1
        ElseIf msCmdEndChar = "CR" Then
            baCommand(iStringPtr) = 13
            iStringPtr = iStringPtr + 1
        ElseIf msCmdEndChar = "LFCR" Then
            baCommand(iStringPtr) = 10
            baCommand(iStringPtr + 1) = 13
            iStringPtr = iStringPtr + 2
        ElseIf msCmdEndChar = "CRLF" Then
            baCommand(iStringPtr) = 13
            baCommand(iStringPtr + 1) = 10
            iStringPtr = iStringPtr + 2
        ElseIf UCase(msCmdEndChar) = "TAB" Then
            baCommand(iStringPtr) = 9
            iStringPtr = iStringPtr + 1
        ElseIf UCase(msCmdEndChar) = "STX" Then
            baCommand(iStringPtr) = 2
            iStringPtr = iStringPtr + 1
        ElseIf UCase(msCmdEndChar) = "ETX" Then
            baCommand(iStringPtr) = 3
            iStringPtr = iStringPtr + 1
        ElseIf UCase(msCmdEndChar) = "ACK" Then
            baCommand(iStringPtr) = 6
            iStringPtr = iStringPtr + 1
        ElseIf UCase(msCmdEndChar) = "NAK" Then
            baCommand(iStringPtr) = 21
            iStringPtr = iStringPtr + 1
        ElseIf Left(msCmdEndChar, 1) = """" Then
            baCommand(iStringPtr) = CByte(Asc(Mid(msCmdEndChar, 2, 1)))
            iStringPtr = iStringPtr + 1
        ElseIf IsNumeric(msCmdEndChar) Then
            baCommand(iStringPtr) = CByte(msCmdEndChar)
            iStringPtr = iStringPtr + 1
        End If

        'Copy to command string to new array preserving the exact length of the command...and sending it
        ReDim Preserve baCommand(iStringPtr - 1)
        BuildCommandString = baCommand
    End Function

    ''' <summary>
    ''' Renders bytes for the debug log as unpadded hex, each followed by a space, so 10 and 31
    ''' appear as "A 1F ". Nothing gives an empty string.
    ''' </summary>
    Private Function ByteArrayToHexStr(ByVal baInput() As Byte) As String
        Dim smPtr As Integer
        Dim sTemp As String = ""

        If baInput Is Nothing Then
            ByteArrayToHexStr = sTemp
        Else
            For smPtr = 0 To UBound(baInput)
                sTemp = sTemp & Hex(baInput(smPtr)) & " "
            Next
            ByteArrayToHexStr = sTemp
        End If

    End Function

    ''' <summary>
    ''' Pulls a number out of an ASCII reply. It finds the start (a marker or a position, plus
    ''' StartOffset), copies the bytes from there into baMidResp, finds the end inside that copy (a
    ''' marker, a position, or the last byte, plus EndOffset) and converts the bytes in between.
    ''' Example: reply "#01 +23.5" + CR with RcvStart set to a quote and "+", RcvEnd=CR and
    ''' EndOffset=-1 gives start 4, a copy "+23.5" + CR, end 5-1 = 4, and the value 23.5. Each
    ''' failure adds to miRetries and leaves PV unchanged.
    ''' </summary>
    Private Sub ProcessResponseString(ByVal Resp() As Byte)
        Dim iCount As Integer
        Dim iStartPos As Integer
        Dim iEndPos As Integer
        Dim sValue As String
        Dim iStartVal As Integer
        Dim iEndVal As Integer
        Dim baMidResp() As Byte = Nothing


        'First, find the starting index ... if we are looking for a specific start character
        If Left(msRcvStart, 1) = """" Then
            iStartVal = Asc(Mid(msRcvStart, 2, 1))
            iStartPos = FindStartPos(Resp, iStartVal)
            If iStartPos = -1 Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Couldn't Find Start Char - " & CStr(iStartVal))
                miRetries += 1
                Exit Sub
            End If
        ElseIf msRcvStart = "CR" Then
            iStartVal = 13
            iStartPos = FindStartPos(Resp, iStartVal)
            If iStartPos = -1 Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Couldn't Find Start Char - " & CStr(iStartVal))
                miRetries += 1
                Exit Sub
            End If
        ElseIf msRcvStart = "LF" Then
            iStartVal = 10
            iStartPos = FindStartPos(Resp, iStartVal)
            If iStartPos = -1 Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Couldn't Find Start Char - " & CStr(iStartVal))
                miRetries += 1
                Exit Sub
            End If
        ElseIf msRcvStart = "TAB" Then
            iStartVal = 9
            iStartPos = FindStartPos(Resp, iStartVal)
            If iStartPos = -1 Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Couldn't Find Start Char - " & CStr(iStartVal))
                miRetries += 1
                Exit Sub
            End If
        ElseIf IsNumeric(msRcvStart) Then
            ' A numeric RcvStart is 1-based, so "5" starts at index 4.
            iStartPos = CInt(msRcvStart) - 1
        Else
            iStartPos = 0
        End If

        'Now check for any offset from the start loc'n and adjust
        If IsNumeric(msStOffset) Then
            iStartPos = iStartPos + CInt(msStOffset)
        End If
        ' A negative offset cannot move the start before the first byte.
        If iStartPos < 0 Then iStartPos = 0

        ''' Copy response string starting at start char/offset so
        ''' that offset is now the 'zero' loc'n
        If iStartPos <= UBound(Resp) Then
            ReDim baMidResp(UBound(Resp) - iStartPos)
            For iCount = 0 To (UBound(Resp) - iStartPos)
                baMidResp(iCount) = Resp(iStartPos + iCount)
            Next
        End If

        'Now, process the End Position
        If Left(msRcvEnd, 1) = """" Then
            iEndVal = Asc(Mid(msRcvEnd, 2, 1))
            ' The end marker is searched in the trimmed copy. If the start and end markers are the
            ' same byte, it is found at index 0 unless StartOffset has moved the start past the
            ' marker.
            iEndPos = FindEndPos(baMidResp, iEndVal)
            If iEndPos = -1 Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Couldn't Find End Char - " & CStr(iEndVal))
                miRetries += 1
                Exit Sub
            End If
        ElseIf msRcvEnd = "CR" Then
            iEndVal = 13
            iEndPos = FindEndPos(baMidResp, iEndVal)
            If iEndPos = -1 Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Couldn't Find End Char - " & CStr(iEndVal))
                miRetries += 1
                Exit Sub
            End If
        ElseIf msRcvEnd = "LF" Then
            iEndVal = 10
            iEndPos = FindEndPos(baMidResp, iEndVal)
            If iEndPos = -1 Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Couldn't Find End Char - " & CStr(iEndVal))
                miRetries += 1
                Exit Sub
            End If
        ElseIf msRcvEnd = "TAB" Then
            iEndVal = 9
            iEndPos = FindEndPos(baMidResp, iEndVal)
            If iEndPos = -1 Then
                If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Couldn't Find End Char - " & CStr(iEndVal))
                miRetries += 1
                Exit Sub
            End If
        ElseIf IsNumeric(msRcvEnd) Then
            ' Converts the 1-based absolute end position into an index in the trimmed copy; with
            ' RcvStart "5" (index 4) and RcvEnd "9", the end index is 9-4-1 = 4, which covers
            ' reply bytes 5 to 9.
            iEndPos = CInt(msRcvEnd) - iStartPos - 1
        Else	 'Use end of received data
            iEndPos = UBound(baMidResp)
        End If

        'Add any end offset...double check for range
        If IsNumeric(msEndOffset) Then
            iEndPos = iEndPos + CInt(msEndOffset)
        End If
        ' An end beyond the data is clamped to the last byte, but a negative end is treated as a
        ' failed parse.
        If iEndPos > UBound(baMidResp) Then	'Check for overrun outside range
            iEndPos = UBound(baMidResp)
        End If
        If iEndPos < 0 Then
            If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Receive End Pos < 0")
            miRetries += 1
            Exit Sub
        End If

        'Finally, convert substring from start to end pos to String value and return it
        sValue = ""
        For iCount = 0 To iEndPos
            sValue = sValue & Chr(baMidResp(iCount))
        Next
        ' Success is the only path that resets the retry count; text that does not parse keeps the
        ' old reading and counts as a miss.
        If IsNumeric(sValue) Then
            mfReadValue = CSng(sValue)
            miRetries = 0
        Else
            If Not Logger Is Nothing Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Receive String Not Numeric")
            miRetries += 1
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the Nth occurrence of Value, where N comes from RcvStartCnt (1 when
    ''' blank, non-numeric or below 1), or -1 when the reply is Nothing or has fewer occurrences.
    ''' For example, with RcvStartCnt "2" and a CR marker it returns the index of the second CR.
    ''' </summary>
    Private Function FindStartPos(ByVal Resp() As Byte, ByVal Value As Integer) As Integer
        Dim iCount As Integer
        Dim iCharCnt As Integer

        FindStartPos = -1		'Default to no Start pos found
        If Not Resp Is Nothing Then
            If IsNumeric(msRcvStartCnt) Then
                iCharCnt = CInt(msRcvStartCnt)
                If iCharCnt < 1 Then iCharCnt = 1
            Else
                iCharCnt = 1
            End If
            For iCount = 0 To UBound(Resp)
                If Resp(iCount) = Value Then
                    iCharCnt = iCharCnt - 1
                    If iCharCnt < 1 Then
                        FindStartPos = iCount
                        Exit For
                    End If
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns the index of the first occurrence of Value, or -1 when the array is Nothing or the
    ''' value is not found; unlike FindStartPos it does not use an occurrence count.
    ''' </summary>
    Private Function FindEndPos(ByVal Resp() As Byte, ByVal Value As Integer) As Integer
        Dim iCount As Integer

        FindEndPos = -1		'Default to no End pos found
        If Not Resp Is Nothing Then
            For iCount = 0 To UBound(Resp)
                If Resp(iCount) = Value Then
                    FindEndPos = iCount
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Turns the next chunk of msWorkingString into raw text. Quoted text is copied as it is, and
    ''' an empty pair "" gives a literal quote. Unquoted words CR, LF, TAB, STX, ETX, ACK and NAK
    ''' become control characters, and DLY followed by digits stops the chunk, sets miDelayTime and
    ''' leaves the rest of the template in msWorkingString. Unrecognised unquoted characters pile up
    ''' in sTempStr until a space, an ampersand or a quote clears them, so tokens must be separated,
    ''' for example "CR LF", not "CRLF".
    ''' </summary>
    Private Function AssembleString() As String
        Dim iCount As Integer
        Dim iQCount As Integer = -1
        Dim sAssemStr As String = ""
        Dim sTempStr As String = ""
        Dim sCh As String
        Dim bDelay As Boolean = False

        For iCount = 1 To Len(msWorkingString)
            sCh = Mid(msWorkingString, iCount, 1)
            'Simply add char if checking for digits
            If bDelay Then
                If IsNumeric(sCh) Then
                    sTempStr = sTempStr & sCh
                Else
                    'Non-numeric char... if there is a delay string, return it and return
                    If sTempStr <> "" Then
                        miDelayTime = CInt(sTempStr)
                        msWorkingString = Right(msWorkingString, Len(msWorkingString) - iCount + 1)
                        Return sAssemStr
                    ElseIf sCh <> " " Then
                        miDelayTime = 0
                        msWorkingString = Right(msWorkingString, Len(msWorkingString) - iCount + 1)
                        Return sAssemStr
                    End If
                End If
            Else
                ' iQCount is -1 outside quotes and otherwise counts characters copied since the
                ' opening quote, which is what lets a quote that closes an empty pair be told
                ' apart from one that closes text.
                If sCh = """" Then
                    If iQCount = -1 Then
                        iQCount = 0
                    ElseIf iQCount = 0 Then
                        sAssemStr = sAssemStr & """"
                        iQCount = -1
                    Else
                        iQCount = -1
                    End If
                    sTempStr = ""
                ElseIf iQCount >= 0 Then
                    sAssemStr = sAssemStr & sCh
                    iQCount = iQCount + 1
                Else
                    sTempStr = sTempStr & sCh
                    If UCase(sTempStr) = "CR" Then
                        sAssemStr = sAssemStr & vbCr
                        sTempStr = ""
                    ElseIf UCase(sTempStr) = "LF" Then
                        sAssemStr = sAssemStr & vbLf
                        sTempStr = ""
                    ElseIf UCase(sTempStr) = "TAB" Then
                        sAssemStr = sAssemStr & vbTab
                        sTempStr = ""
                    ElseIf UCase(sTempStr) = "STX" Then
                        sAssemStr = sAssemStr & Chr(2)
                        sTempStr = ""
                    ElseIf UCase(sTempStr) = "ETX" Then
                        sAssemStr = sAssemStr & Chr(3)
                        sTempStr = ""
                    ElseIf UCase(sTempStr) = "ACK" Then
                        sAssemStr = sAssemStr & Chr(6)
                        sTempStr = ""
                    ElseIf UCase(sTempStr) = "NAK" Then
                        sAssemStr = sAssemStr & Chr(21)
                        sTempStr = ""
                    ElseIf UCase(sTempStr) = "DLY" Then
                        sTempStr = ""
                        bDelay = True
                    ElseIf sCh = " " Then
                        sTempStr = ""
                    ElseIf sCh = "&" Then	'Overlay character...ignore
                        sTempStr = ""
                    End If
                End If
            End If
        Next

        'Now, finish up processing...return str if we get here
        miDelayTime = 0
        Return sAssemStr

    End Function

    'Function builds request string and returns it as an array of bytes
    Private Function BuildRequestString() As Byte()
        Dim iCount As Integer
        Dim iStringPtr As Integer
        Dim sAddString As String
        Dim baCommand() As Byte = New Byte(255) {}		 'Define command string, and max of 256 bytes

        'Process start characters
        If UCase(msReqStChar) = "LF" Then
            baCommand(0) = 10
            iStringPtr = 1
        ElseIf UCase(msReqStChar) = "CR" Then
            baCommand(0) = 13
            iStringPtr = 1
        ElseIf UCase(msReqStChar) = "LFCR" Then
            baCommand(0) = 10
            baCommand(1) = 13
            iStringPtr = 2
        ElseIf UCase(msReqStChar) = "CRLF" Then
            baCommand(0) = 13
            baCommand(1) = 10
            iStringPtr = 2
        ElseIf UCase(msReqStChar) = "TAB" Then
            baCommand(0) = 9
            iStringPtr = 1
        ElseIf UCase(msReqStChar) = "STX" Then
            baCommand(0) = 2
            iStringPtr = 1
        ElseIf UCase(msReqStChar) = "ETX" Then
            baCommand(0) = 3
            iStringPtr = 1
        ElseIf UCase(msReqStChar) = "ACK" Then
            baCommand(0) = 6
            iStringPtr = 1
        ElseIf UCase(msReqStChar) = "NAK" Then
            baCommand(0) = 21
            iStringPtr = 1
        ElseIf Left(msReqStChar, 1) = """" Then
            baCommand(0) = CByte(Asc(Mid(msReqStChar, 2, 1)))
            iStringPtr = 1
        ElseIf IsNumeric(msReqStChar) Then
            baCommand(0) = CByte(msReqStChar)
            iStringPtr = 1
        End If

        'Convert optional command string portion
        sAddString = AssembleString()
        For iCount = 1 To Len(sAddString)
            baCommand(iStringPtr + iCount - 1) = CByte(Asc(Mid(sAddString, iCount, 1)))
        Next
        iStringPtr = iStringPtr + Len(sAddString)

        'No delays in request string
        If msReqEndChar = "LF" Then
            baCommand(iStringPtr) = 10
            iStringPtr = iStringPtr + 1
        ElseIf msReqEndChar = "CR" Then
            baCommand(iStringPtr) = 13
            iStringPtr = iStringPtr + 1
        ElseIf msReqEndChar = "LFCR" Then
            baCommand(iStringPtr) = 10
            baCommand(iStringPtr + 1) = 13
            iStringPtr = iStringPtr + 2
        ElseIf msReqEndChar = "CRLF" Then
            baCommand(iStringPtr) = 13
            baCommand(iStringPtr + 1) = 10
            iStringPtr = iStringPtr + 2
        ElseIf UCase(msReqEndChar) = "TAB" Then
            baCommand(iStringPtr) = 9
            iStringPtr = iStringPtr + 1
        ElseIf UCase(msReqEndChar) = "STX" Then
            baCommand(iStringPtr) = 2
            iStringPtr = iStringPtr + 1
        ElseIf UCase(msReqEndChar) = "ETX" Then
            baCommand(iStringPtr) = 3
            iStringPtr = iStringPtr + 1
        ElseIf UCase(msReqEndChar) = "ACK" Then
            baCommand(iStringPtr) = 6
            iStringPtr = iStringPtr + 1
        ElseIf UCase(msReqEndChar) = "NAK" Then
            baCommand(iStringPtr) = 21
            iStringPtr = iStringPtr + 1
        ElseIf Left(msReqEndChar, 1) = """" Then
            baCommand(iStringPtr) = CByte(Asc(Mid(msReqEndChar, 2, 1)))
            iStringPtr = iStringPtr + 1
        ElseIf IsNumeric(msReqEndChar) Then
            baCommand(iStringPtr) = CByte(msReqEndChar)
            iStringPtr = iStringPtr + 1
        End If

        'Copy to command string to new array preserving the exact length of the command...and send it
        If iStringPtr > 0 Then
            ReDim Preserve baCommand(iStringPtr - 1)
            Return baCommand
        Else
            Return Nothing            'Don't send a request if the built request is empty
        End If
    End Function

    ''' <summary>
    ''' Builds a Modbus write-multiple-registers request (function 16): device address, function,
    ''' register address (high byte, then low), register count, byte count, data words, then the two
    ''' CRC bytes. It writes one register for plain integers and two registers for FLOAT, SINGLE and
    ''' LONG. It throws on a non-numeric device or register address, and the polling loop counts
    ''' that as a retry.
    ''' </summary>
    Private Function BuildModbusCommand() As Byte()
        Dim baCommand() As Byte
        Dim baCRC(1) As Byte
        Dim CmdData(1) As Short
        Dim CmdAddr As Integer
        Dim DataLen As Integer
        Dim CmdLong As Integer
        Dim CmdValue As Single

        If Not IsNumeric(msDeviceAddr) Then
            Throw New Exception("Modbus device address is not numeric.")
        End If
        If Not IsNumeric(msCmdAddr) Then
            Throw New Exception("Modbus request register address is not numeric.")
        End If

        If UCase(msCmdDataType) = "FLOAT" Then
            DataLen = 2
            CmdValue = mfCmdValue
            ' The Single's bits are copied rather than converted; the frame below sends CmdData(1)
            ' first, then CmdData(0).
            CpySngToInt(CmdData(0), CmdValue, 4)
        ElseIf UCase(msCmdDataType) = "SINGLE" Then
            DataLen = 2
            CmdValue = mfCmdValue
            CpySngToInt(CmdData(0), CmdValue, 4)
        ElseIf UCase(msCmdDataType) = "LONG" Then
            DataLen = 2
            CmdLong = CInt(mfCmdValue)
            ' On a little-endian machine CmdData(0) receives the low 16 bits and CmdData(1) the
            ' high 16 bits, so 70000 (hex 00011170) goes out as data bytes 00 01 11 70.
            CmdData(0) = BitConverter.ToInt16(BitConverter.GetBytes(CmdLong), 0)
            CmdData(1) = BitConverter.ToInt16(BitConverter.GetBytes(CmdLong), 2)
        Else
            DataLen = 1
            CmdLong = CInt(mfCmdValue)
            ' Only values that fit in a Short can be converted, so the one-register form handles
            ' -32768 to 32767; a negative value such as -5 is sent as FF FB.
            CmdData(0) = CShort((CmdLong Mod &H10000))
        End If

        'Assemble modbus command with CRC
        ReDim baCommand(8 + (DataLen * 2))
        baCommand(0) = CByte(msDeviceAddr)	'Device addrress
        baCommand(1) = &H10		'Modbus function
        CmdAddr = CInt(msCmdAddr)
        ' Splits the address into bytes; 40001 gives 156 and 65. Addresses above 65535 do not fit
        ' in a byte and raise an error.
        baCommand(2) = CByte(CmdAddr \ &H100)	'Command Address HO
        baCommand(3) = CByte(CmdAddr Mod &H100)	'Command Address LO
        baCommand(4) = &H0		'Command Length HO
        baCommand(5) = CByte(DataLen)		'Command Length LO
        baCommand(6) = CByte(DataLen * 2)	'Byte count
        If DataLen = 2 Then
            baCommand(7) = CByte((CmdData(1) >> 8) And &HFF)	'First data word
            baCommand(8) = CByte(CmdData(1) And &HFF)
            baCommand(9) = CByte((CmdData(0) >> 8) And &HFF)	'Second data word
            baCommand(10) = CByte(CmdData(0) And &HFF)
            'Add CRC and Send the whole shooting match
            CalcCRC16(baCommand, 11, baCRC)
            baCommand(11) = baCRC(0)
            baCommand(12) = baCRC(1)
        Else
            baCommand(7) = CByte((CmdData(0) >> 8) And &HFF)	'First data word
            baCommand(8) = CByte(CmdData(0) And &HFF)
            'Add CRC and Send the whole shooting match
            CalcCRC16(baCommand, 9, baCRC)
            baCommand(9) = baCRC(0)
            baCommand(10) = baCRC(1)
        End If

        'Return the command string as a byte array
        BuildModbusCommand = baCommand
    End Function

    ''' <summary>
    ''' Builds an 8-byte Modbus read-holding-registers request (function 3) for one or two
    ''' registers. As a side effect it sets msRcvLength to the exact reply size, 3 header bytes + 2
    ''' per register + 2 CRC bytes (7 or 9), which makes the polling thread use a fixed-length read.
    ''' </summary>
    Private Function BuildModbusRequest() As Byte()
        Dim baCommand() As Byte = New Byte(7) {}		 'Define command string, and max of 8 bytes
        Dim baCRC(1) As Byte
        Dim ReqNumeric As Integer
        Dim DataLen As Integer

        If Not IsNumeric(msDeviceAddr) Then
            Throw New Exception("Modbus device address is not numeric.")
        End If
        If Not IsNumeric(msReqAddr) Then
            Throw New Exception("Modbus request register address is not numeric.")
        End If

        baCommand(0) = CByte(msDeviceAddr)	'Device addrress
        baCommand(1) = &H3			'Modbus function
        ReqNumeric = CInt(msReqAddr)
        baCommand(2) = CByte(ReqNumeric \ &H100)	'Request Address HO
        baCommand(3) = CByte(ReqNumeric Mod &H100)	'Request Address LO
        If UCase(Me.msReqDataType) = "FLOAT" Then
            DataLen = 2
            Me.msRcvLength = "9"
        ElseIf UCase(Me.msReqDataType) = "SINGLE" Then
            DataLen = 2
            Me.msRcvLength = "9"
        ElseIf UCase(Me.msReqDataType) = "LONG" Then
            DataLen = 2
            Me.msRcvLength = "9"
        Else
            DataLen = 1
            Me.msRcvLength = "7"
        End If
        baCommand(4) = &H0			'Data Length HO
        baCommand(5) = CByte(DataLen)			'Data Lengrh LO
        ' The CRC covers bytes 0 to 5 and fills the last two slots.
        CalcCRC16(baCommand, 6, baCRC)
        baCommand(6) = baCRC(0)
        baCommand(7) = baCRC(1)

        'Return the request string as a byte array
        BuildModbusRequest = baCommand
    End Function

    ''' <summary>
    ''' Checks a Modbus read reply and decodes it into mfReadValue. The device address, function
    ''' code 3 and byte count must match the request, and the CRC over the header and data must
    ''' equal the two bytes after the data; any mismatch adds to miRetries and leaves PV unchanged.
    ''' It relies on the fixed read having returned at least 3 + 2*DataLen + 2 bytes.
    ''' </summary>
    Private Sub ProcessModbusResponse(ByVal Resp() As Byte)
        Dim baCRC(1) As Byte
        Dim DataLen As Integer
        Dim RespData(1) As UShort
        Dim LongValue As Integer
        Dim SngValue As Single

        If Not IsNumeric(msDeviceAddr) Then
            Throw New Exception("Modbus device address is not numeric.")
        End If
        If Not IsNumeric(msReqAddr) Then
            Throw New Exception("Modbus request register address is not numeric.")
        End If

        If UCase(msReqDataType) = "FLOAT" Then
            DataLen = 2
        ElseIf UCase(msReqDataType) = "SINGLE" Then
            DataLen = 2
        ElseIf UCase(msReqDataType) = "LONG" Then
            DataLen = 2
        Else
            DataLen = 1
        End If

        If CByte(msDeviceAddr) <> Resp(0) Then
            miRetries += 1
            Exit Sub
        End If
        If Resp(1) <> &H3 Then
            miRetries += 1
            Exit Sub
        End If
        If Resp(2) <> (DataLen * 2) Then
            miRetries += 1
            Exit Sub
        End If
        ' For one register the CRC covers bytes 0 to 4 and is compared with bytes 5 and 6; for two
        ' registers it covers bytes 0 to 6 and is compared with bytes 7 and 8.
        CalcCRC16(Resp, (DataLen * 2) + 3, baCRC)
        If Resp((DataLen * 2) + 3) <> baCRC(0) Then
            miRetries += 1
            Exit Sub
        End If
        If Resp((DataLen * 2) + 4) <> baCRC(1) Then
            miRetries += 1
            Exit Sub
        End If
        'Process the response...assume IEEE floating point and copy the words into a single
        If DataLen = 2 Then
            ' For two registers, the first register is treated as the high word (RespData(1)) and
            ' the second as the low word (RespData(0)), which mirrors the word order used by
            ' BuildModbusCommand.
            RespData(1) = Convert.ToUInt16((Resp(3) * 256) + Resp(4))
            RespData(0) = Convert.ToUInt16((Resp(5) * 256) + Resp(6))
        Else
            RespData(0) = Convert.ToUInt16((Resp(3) * 256) + Resp(4))
            RespData(1) = Convert.ToUInt16(0)
        End If
        If UCase(Me.msReqDataType) = "FLOAT" Or UCase(Me.msReqDataType) = "SINGLE" Then
            ' Copies four bytes starting at RespData(0), so both array elements supply the
            ' Single's bits.
            CpyIntToSng(SngValue, RespData(0), 4)
            mfReadValue = SngValue
        Else
            ' Rebuilds a 32-bit value as high word times 65536 plus low word; words 0001 and 1170
            ' hex give 70000. The shift wraps into the sign bit, so a high word of FFFF and a low
            ' word of FFFE give -2. In the one-register case the high word is 0, so the range is 0
            ' to 65535.
            LongValue = Convert.ToInt32(RespData(1)) << 16
            LongValue = LongValue + Convert.ToInt32(RespData(0))
            mfReadValue = LongValue
        End If
        ' A reply that passes every check clears the failure count, so Status returns to 0 right
        ' away.
        miRetries = 0
    End Sub

    'Function searches for a ParamName at the begining of a line.  It returns either the
    'value for that parameter or an empty string if the param line was not found.
    Private Function ExtractParamValue(ByVal InString As String, ByVal Param As String) As String
        Dim sValue As String
        Dim iPos As Integer

        iPos = InStr(InString, Param)
        If iPos > 0 Then
            ' Moves iPos to the last character of the key, so Right keeps exactly the characters
            ' after it.
            iPos = iPos + Len(Param) - 1
            sValue = Right(InString, Len(InString) - iPos)
        Else
            sValue = ""
        End If
        Return sValue
    End Function

    'Function calculates a 16-bit CRC of an input array
    Private Sub CalcCRC16(ByVal bArray() As Byte, ByVal Len As Integer, ByRef bResult() As Byte)
        Dim iIndex As Integer
        Dim iHiCRC As Integer = &HFF
        Dim iLoCRC As Integer = &HFF

        ' The Len parameter shadows the Len function inside this method, and only the bytes before
        ' the CRC slots are included.
        For countr As Integer = 0 To (Len - 1)
            iIndex = iHiCRC Xor bArray(countr)
            iHiCRC = iLoCRC Xor HiCRC(iIndex)
            iLoCRC = LoCRC(iIndex)
        Next
        ReDim bResult(1)
        bResult(0) = CByte(iHiCRC)
        bResult(1) = CByte(iLoCRC)
    End Sub

    ''' <summary>
    ''' Loads the two fixed 256-entry tables that CalcCRC16 indexes by byte value; the constructor
    ''' calls it before anything else so that every Modbus frame built or checked later uses filled
    ''' tables.
    ''' </summary>
    Private Sub InitializeCRCTables()
        HiCRC(0) = 0
        HiCRC(1) = 193
        HiCRC(2) = 129
        HiCRC(3) = 64
        HiCRC(4) = 1
        HiCRC(5) = 192
        HiCRC(6) = 128
        HiCRC(7) = 65
        HiCRC(8) = 1
        HiCRC(9) = 192
        HiCRC(10) = 128
        HiCRC(11) = 65
        HiCRC(12) = 0
        HiCRC(13) = 193
        HiCRC(14) = 129
        HiCRC(15) = 64
        HiCRC(16) = 1
        HiCRC(17) = 192
        HiCRC(18) = 128
        HiCRC(19) = 65
        HiCRC(20) = 0
        HiCRC(21) = 193
        HiCRC(22) = 129
        HiCRC(23) = 64
        HiCRC(24) = 0
        HiCRC(25) = 193
        HiCRC(26) = 129
        HiCRC(27) = 64
        HiCRC(28) = 1
        HiCRC(29) = 192
        HiCRC(30) = 128
        HiCRC(31) = 65
        HiCRC(32) = 1
        HiCRC(33) = 192
        HiCRC(34) = 128
        HiCRC(35) = 65
        HiCRC(36) = 0
        HiCRC(37) = 193
        HiCRC(38) = 129
        HiCRC(39) = 64
        HiCRC(40) = 0
        HiCRC(41) = 193
        HiCRC(42) = 129
        HiCRC(43) = 64
        HiCRC(44) = 1
        HiCRC(45) = 192
        HiCRC(46) = 128
        HiCRC(47) = 65
        HiCRC(48) = 0
        HiCRC(49) = 193
        HiCRC(50) = 129
        HiCRC(51) = 64
        HiCRC(52) = 1
        HiCRC(53) = 192
        HiCRC(54) = 128
        HiCRC(55) = 65
        HiCRC(56) = 1
        HiCRC(57) = 192
        HiCRC(58) = 128
        HiCRC(59) = 65
        HiCRC(60) = 0
        HiCRC(61) = 193
        HiCRC(62) = 129
        HiCRC(63) = 64
        HiCRC(64) = 1
        HiCRC(65) = 192
        HiCRC(66) = 128
        HiCRC(67) = 65
        HiCRC(68) = 0
        HiCRC(69) = 193
        HiCRC(70) = 129
        HiCRC(71) = 64
        HiCRC(72) = 0
        HiCRC(73) = 193
        HiCRC(74) = 129
        HiCRC(75) = 64
        HiCRC(76) = 1
        HiCRC(77) = 192
        HiCRC(78) = 128
        HiCRC(79) = 65
        HiCRC(80) = 0
        HiCRC(81) = 193
        HiCRC(82) = 129
        HiCRC(83) = 64
        HiCRC(84) = 1
        HiCRC(85) = 192
        HiCRC(86) = 128
        HiCRC(87) = 65
        HiCRC(88) = 1
        HiCRC(89) = 192
        HiCRC(90) = 128
        HiCRC(91) = 65
        HiCRC(92) = 0
        HiCRC(93) = 193
        HiCRC(94) = 129
        HiCRC(95) = 64
        HiCRC(96) = 0
        HiCRC(97) = 193
        HiCRC(98) = 129
        HiCRC(99) = 64
        HiCRC(100) = 1
        HiCRC(101) = 192
        HiCRC(102) = 128
        HiCRC(103) = 65
        HiCRC(104) = 1
        HiCRC(105) = 192
        HiCRC(106) = 128
        HiCRC(107) = 65
        HiCRC(108) = 0
        HiCRC(109) = 193
        HiCRC(110) = 129
        HiCRC(111) = 64
        HiCRC(112) = 1
        HiCRC(113) = 192
        HiCRC(114) = 128
        HiCRC(115) = 65
        HiCRC(116) = 0
        HiCRC(117) = 193
        HiCRC(118) = 129
        HiCRC(119) = 64
        HiCRC(120) = 0
        HiCRC(121) = 193
        HiCRC(122) = 129
        HiCRC(123) = 64
        HiCRC(124) = 1
        HiCRC(125) = 192
        HiCRC(126) = 128
        HiCRC(127) = 65
        HiCRC(128) = 1
        HiCRC(129) = 192
        HiCRC(130) = 128
        HiCRC(131) = 65
        HiCRC(132) = 0
        HiCRC(133) = 193
        HiCRC(134) = 129
        HiCRC(135) = 64
        HiCRC(136) = 0
        HiCRC(137) = 193
        HiCRC(138) = 129
        HiCRC(139) = 64
        HiCRC(140) = 1
        HiCRC(141) = 192
        HiCRC(142) = 128
        HiCRC(143) = 65
        HiCRC(144) = 0
        HiCRC(145) = 193
        HiCRC(146) = 129
        HiCRC(147) = 64
        HiCRC(148) = 1
        HiCRC(149) = 192
        HiCRC(150) = 128
        HiCRC(151) = 65
        HiCRC(152) = 1
        HiCRC(153) = 192
        HiCRC(154) = 128
        HiCRC(155) = 65
        HiCRC(156) = 0
        HiCRC(157) = 193
        HiCRC(158) = 129
        HiCRC(159) = 64
        HiCRC(160) = 0
        HiCRC(161) = 193
        HiCRC(162) = 129
        HiCRC(163) = 64
        HiCRC(164) = 1
        HiCRC(165) = 192
        HiCRC(166) = 128
        HiCRC(167) = 65
        HiCRC(168) = 1
        HiCRC(169) = 192
        HiCRC(170) = 128
        HiCRC(171) = 65
        HiCRC(172) = 0
        HiCRC(173) = 193
        HiCRC(174) = 129
        HiCRC(175) = 64
        HiCRC(176) = 1
        HiCRC(177) = 192
        HiCRC(178) = 128
        HiCRC(179) = 65
        HiCRC(180) = 0
        HiCRC(181) = 193
        HiCRC(182) = 129
        HiCRC(183) = 64
        HiCRC(184) = 0
        HiCRC(185) = 193
        HiCRC(186) = 129
        HiCRC(187) = 64
        HiCRC(188) = 1
        HiCRC(189) = 192
        HiCRC(190) = 128
        HiCRC(191) = 65
        HiCRC(192) = 0
        HiCRC(193) = 193
        HiCRC(194) = 129
        HiCRC(195) = 64
        HiCRC(196) = 1
        HiCRC(197) = 192
        HiCRC(198) = 128
        HiCRC(199) = 65
        HiCRC(200) = 1
        HiCRC(201) = 192
        HiCRC(202) = 128
        HiCRC(203) = 65
        HiCRC(204) = 0
        HiCRC(205) = 193
        HiCRC(206) = 129
        HiCRC(207) = 64
        HiCRC(208) = 1
        HiCRC(209) = 192
        HiCRC(210) = 128
        HiCRC(211) = 65
        HiCRC(212) = 0
        HiCRC(213) = 193
        HiCRC(214) = 129
        HiCRC(215) = 64
        HiCRC(216) = 0
        HiCRC(217) = 193
        HiCRC(218) = 129
        HiCRC(219) = 64
        HiCRC(220) = 1
        HiCRC(221) = 192
        HiCRC(222) = 128
        HiCRC(223) = 65
        HiCRC(224) = 1
        HiCRC(225) = 192
        HiCRC(226) = 128
        HiCRC(227) = 65
        HiCRC(228) = 0
        HiCRC(229) = 193
        HiCRC(230) = 129
        HiCRC(231) = 64
        HiCRC(232) = 0
        HiCRC(233) = 193
        HiCRC(234) = 129
        HiCRC(235) = 64
        HiCRC(236) = 1
        HiCRC(237) = 192
        HiCRC(238) = 128
        HiCRC(239) = 65
        HiCRC(240) = 0
        HiCRC(241) = 193
        HiCRC(242) = 129
        HiCRC(243) = 64
        HiCRC(244) = 1
        HiCRC(245) = 192
        HiCRC(246) = 128
        HiCRC(247) = 65
        HiCRC(248) = 1
        HiCRC(249) = 192
        HiCRC(250) = 128
        HiCRC(251) = 65
        HiCRC(252) = 0
        HiCRC(253) = 193
        HiCRC(254) = 129
        HiCRC(255) = 64
        LoCRC(0) = 0
        LoCRC(1) = 192
        LoCRC(2) = 193
        LoCRC(3) = 1
        LoCRC(4) = 195
        LoCRC(5) = 3
        LoCRC(6) = 2
        LoCRC(7) = 194
        LoCRC(8) = 198
        LoCRC(9) = 6
        LoCRC(10) = 7
        LoCRC(11) = 199
        LoCRC(12) = 5
        LoCRC(13) = 197
        LoCRC(14) = 196
        LoCRC(15) = 4
        LoCRC(16) = 204
        LoCRC(17) = 12
        LoCRC(18) = 13
        LoCRC(19) = 205
        LoCRC(20) = 15
        LoCRC(21) = 207
        LoCRC(22) = 206
        LoCRC(23) = 14
        LoCRC(24) = 10
        LoCRC(25) = 202
        LoCRC(26) = 203
        LoCRC(27) = 11
        LoCRC(28) = 201
        LoCRC(29) = 9
        LoCRC(30) = 8
        LoCRC(31) = 200
        LoCRC(32) = 216
        LoCRC(33) = 24
        LoCRC(34) = 25
        LoCRC(35) = 217
        LoCRC(36) = 27
        LoCRC(37) = 219
        LoCRC(38) = 218
        LoCRC(39) = 26
        LoCRC(40) = 30
        LoCRC(41) = 222
        LoCRC(42) = 223
        LoCRC(43) = 31
        LoCRC(44) = 221
        LoCRC(45) = 29
        LoCRC(46) = 28
        LoCRC(47) = 220
        LoCRC(48) = 20
        LoCRC(49) = 212
        LoCRC(50) = 213
        LoCRC(51) = 21
        LoCRC(52) = 215
        LoCRC(53) = 23
        LoCRC(54) = 22
        LoCRC(55) = 214
        LoCRC(56) = 210
        LoCRC(57) = 18
        LoCRC(58) = 19
        LoCRC(59) = 211
        LoCRC(60) = 17
        LoCRC(61) = 209
        LoCRC(62) = 208
        LoCRC(63) = 16
        LoCRC(64) = 240
        LoCRC(65) = 48
        LoCRC(66) = 49
        LoCRC(67) = 241
        LoCRC(68) = 51
        LoCRC(69) = 243
        LoCRC(70) = 242
        LoCRC(71) = 50
        LoCRC(72) = 54
        LoCRC(73) = 246
        LoCRC(74) = 247
        LoCRC(75) = 55
        LoCRC(76) = 245
        LoCRC(77) = 53
        LoCRC(78) = 52
        LoCRC(79) = 244
        LoCRC(80) = 60
        LoCRC(81) = 252
        LoCRC(82) = 253
        LoCRC(83) = 61
        LoCRC(84) = 255
        LoCRC(85) = 63
        LoCRC(86) = 62
        LoCRC(87) = 254
        LoCRC(88) = 250
        LoCRC(89) = 58
        LoCRC(90) = 59
        LoCRC(91) = 251
        LoCRC(92) = 57
        LoCRC(93) = 249
        LoCRC(94) = 248
        LoCRC(95) = 56
        LoCRC(96) = 40
        LoCRC(97) = 232
        LoCRC(98) = 233
        LoCRC(99) = 41
        LoCRC(100) = 235
        LoCRC(101) = 43
        LoCRC(102) = 42
        LoCRC(103) = 234
        LoCRC(104) = 238
        LoCRC(105) = 46
        LoCRC(106) = 47
        LoCRC(107) = 239
        LoCRC(108) = 45
        LoCRC(109) = 237
        LoCRC(110) = 236
        LoCRC(111) = 44
        LoCRC(112) = 228
        LoCRC(113) = 36
        LoCRC(114) = 37
        LoCRC(115) = 229
        LoCRC(116) = 39
        LoCRC(117) = 231
        LoCRC(118) = 230
        LoCRC(119) = 38
        LoCRC(120) = 34
        LoCRC(121) = 226
        LoCRC(122) = 227
        LoCRC(123) = 35
        LoCRC(124) = 225
        LoCRC(125) = 33
        LoCRC(126) = 32
        LoCRC(127) = 224
        LoCRC(128) = 160
        LoCRC(129) = 96
        LoCRC(130) = 97
        LoCRC(131) = 161
        LoCRC(132) = 99
        LoCRC(133) = 163
        LoCRC(134) = 162
        LoCRC(135) = 98
        LoCRC(136) = 102
        LoCRC(137) = 166
        LoCRC(138) = 167
        LoCRC(139) = 103
        LoCRC(140) = 165
        LoCRC(141) = 101
        LoCRC(142) = 100
        LoCRC(143) = 164
        LoCRC(144) = 108
        LoCRC(145) = 172
        LoCRC(146) = 173
        LoCRC(147) = 109
        LoCRC(148) = 175
        LoCRC(149) = 111
        LoCRC(150) = 110
        LoCRC(151) = 174
        LoCRC(152) = 170
        LoCRC(153) = 106
        LoCRC(154) = 107
        LoCRC(155) = 171
        LoCRC(156) = 105
        LoCRC(157) = 169
        LoCRC(158) = 168
        LoCRC(159) = 104
        LoCRC(160) = 120
        LoCRC(161) = 184
        LoCRC(162) = 185
        LoCRC(163) = 121
        LoCRC(164) = 187
        LoCRC(165) = 123
        LoCRC(166) = 122
        LoCRC(167) = 186
        LoCRC(168) = 190
        LoCRC(169) = 126
        LoCRC(170) = 127
        LoCRC(171) = 191
        LoCRC(172) = 125
        LoCRC(173) = 189
        LoCRC(174) = 188
        LoCRC(175) = 124
        LoCRC(176) = 180
        LoCRC(177) = 116
        LoCRC(178) = 117
        LoCRC(179) = 181
        LoCRC(180) = 119
        LoCRC(181) = 183
        LoCRC(182) = 182
        LoCRC(183) = 118
        LoCRC(184) = 114
        LoCRC(185) = 178
        LoCRC(186) = 179
        LoCRC(187) = 115
        LoCRC(188) = 177
        LoCRC(189) = 113
        LoCRC(190) = 112
        LoCRC(191) = 176
        LoCRC(192) = 80
        LoCRC(193) = 144
        LoCRC(194) = 145
        LoCRC(195) = 81
        LoCRC(196) = 147
        LoCRC(197) = 83
        LoCRC(198) = 82
        LoCRC(199) = 146
        LoCRC(200) = 150
        LoCRC(201) = 86
        LoCRC(202) = 87
        LoCRC(203) = 151
        LoCRC(204) = 85
        LoCRC(205) = 149
        LoCRC(206) = 148
        LoCRC(207) = 84
        LoCRC(208) = 156
        LoCRC(209) = 92
        LoCRC(210) = 93
        LoCRC(211) = 157
        LoCRC(212) = 95
        LoCRC(213) = 159
        LoCRC(214) = 158
        LoCRC(215) = 94
        LoCRC(216) = 90
        LoCRC(217) = 154
        LoCRC(218) = 155
        LoCRC(219) = 91
        LoCRC(220) = 153
        LoCRC(221) = 89
        LoCRC(222) = 88
        LoCRC(223) = 152
        LoCRC(224) = 136
        LoCRC(225) = 72
        LoCRC(226) = 73
        LoCRC(227) = 137
        LoCRC(228) = 75
        LoCRC(229) = 139
        LoCRC(230) = 138
        LoCRC(231) = 74
        LoCRC(232) = 78
        LoCRC(233) = 142
        LoCRC(234) = 143
        LoCRC(235) = 79
        LoCRC(236) = 141
        LoCRC(237) = 77
        LoCRC(238) = 76
        LoCRC(239) = 140
        LoCRC(240) = 68
        LoCRC(241) = 132
        LoCRC(242) = 133
        LoCRC(243) = 69
        LoCRC(244) = 135
        LoCRC(245) = 71
        LoCRC(246) = 70
        LoCRC(247) = 134
        LoCRC(248) = 130
        LoCRC(249) = 66
        LoCRC(250) = 67
        LoCRC(251) = 131
        LoCRC(252) = 65
        LoCRC(253) = 129
        LoCRC(254) = 128
        LoCRC(255) = 64
    End Sub


End Class
