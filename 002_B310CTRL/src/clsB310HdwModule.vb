' Holds the live state of one hardware module: raw input bytes, output bytes, register and
' calibration buffers, and one override value per output. The index passed to the constructor
' fixes the module kind. Code in the same assembly pushes fresh data in through the Friend Set*
' methods (SetInputs, SetRegisters, SetInfo, SetOutputs), and the public properties decode those
' byte arrays into readings, choosing byte offsets by miModType. SetSPWM, SetFPWM, SetAnalogOut,
' SetDigTMFCOut, OutputOverride and the calibration setters encode values back into mabOutput, or
' into request rows, SendCal flags and the register write queue. Most access to the shared arrays
' sits between WaitOne and ReleaseMutex on one Threading.Mutex, which the owning thread may
' re-enter, so a member that holds it can call other locking members. Most getters return 0, an
' empty string or Nothing when the module type or index does not match.
Imports System.IO
Imports System.Xml

''' <summary>
''' IDisposable is implemented only to log and drop the mutex reference; see the Dispose overload
''' below.
''' </summary>
Public Class clsB310HdwModule : Implements IDisposable
    Public Enum XRS_State As Integer
        XRS_Startup = 0
        XRS_Init = 1
        XRS_ClrES = 2
        XRS_Run = 3
        XRS_Stop = 4
    End Enum
    ''' <summary>
    ''' The numeric value of this enum is written straight into output byte 2 of a type 0 module by
    ''' the DigitalOutputCfg setter, so the member values must stay as numbered.
    ''' </summary>
    Public Enum DOUT_CFG As Integer
        DOUT_GasMix8 = 0
        DOUT_GasMix4 = 1
        DOUT_32Out = 2
    End Enum

    ''' <summary>
    ''' One entry per input channel, handed out by GetInputDevices. The constructor sets DevType for
    ''' each channel, sets LpAssgn to -1 and sets LpDevice to an empty string.
    ''' </summary>
    Public Structure InpDev
        Dim DevType As clsB310Loop.InType
        Dim LpAssgn As Integer
        Dim LpDevice As String
    End Structure

    ''' <summary>
    ''' One entry per output channel, handed out by GetOutputDevices. The constructor initialises it
    ''' the same way as InpDev, with LpAssgn at -1.
    ''' </summary>
    Public Structure OutDev
        Dim DevType As clsB310Loop.OutType
        Dim LpAssgn As Integer
        Dim LpDevice As String
    End Structure

#Region "Declarations"
    ''' <summary>
    ''' Only SetActive changes this flag. ISMProbeInfo reports template 0 for every type 9 channel
    ''' while it is False.
    ''' </summary>
    Private mbActive As Boolean
    Private mbHasInputs As Boolean
    Private mbHasOutputs As Boolean
    ''' <summary>
    ''' Communication counters written by SetErrors, SetRetries and SetGood and read back through
    ''' the matching properties.
    ''' </summary>
    Private miErrorCount As Integer
    Private miRetryCount As Integer
    Private miGoodCount As Integer
    ''' <summary>
    ''' Module kind, assigned only in the constructor: indexes 0-9 map to themselves and 10-14 all
    ''' map to 10. Nearly every member branches on it to choose byte offsets and valid index ranges.
    ''' </summary>
    Private miModType As Integer
    Private mbAuxModule As Boolean
    ''' <summary>
    ''' Raw input bytes. The constructor sizes this array per type, but SetInputs usually replaces
    ''' it with the caller's array, so its length follows the last delivery.
    ''' </summary>
    Private mabInput() As Byte
    ''' <summary>
    ''' Bytes destined for the module. Setters store 16-bit values low byte first at type-specific
    ''' offsets, and SetOutputs or SetInfo can replace or enlarge the array.
    ''' </summary>
    Private mabOutput() As Byte
    Private msName As String
    Private msModInfo As String
    ''' <summary>
    ''' Four 12-byte probe descriptors, one per ISM slot, each laid out low byte first. Bytes 0-1
    ''' hold the model, byte 2 a letter offset, byte 3 the version number, bytes 4-7 the part
    ''' number, bytes 8-10 the serial and byte 11 the template ID.
    ''' </summary>
    Private mabISMProbeInfo(47) As Byte
    Private mtInAssignments() As InpDev
    Private mtOutAssignments() As OutDev
    ''' <summary>
    ''' One override per output. &amp;H1_0000_0000 means not overridden. Any lower value is an
    ''' active override packed as period * &amp;H10000 + pulse width, and the normal setters refuse
    ''' to write an overridden output.
    ''' </summary>
    Private mlOutOverrides() As Long
    ''' <summary>
    ''' Three sensitivities kept between 0 and 100. On type 2 modules, SetInputs re-applies them to
    ''' the FPWM outputs on every input delivery.
    ''' </summary>
    Private mfProbeSens(2) As Single
    ''' <summary>
    ''' Process value and setpoint used instead of the byte buffers when TMFCType holds the one
    ''' literal that the TMFC members compare against.
    ''' </summary>
    Private mfBrooksTMFCPV As Single = 0
    Private mfBrooksTMFCSP As Single = 0
    ''' <summary>
    ''' Guards the byte arrays shared between the thread that delivers data through the Friend Set*
    ''' methods and the readers. Because the owner can re-enter it, ISMProbeInfo can call the
    ''' locking probe getters while already holding it.
    ''' </summary>
    Private mMutex As Threading.Mutex
    Private mfFWRev As Single
    Private meOutputCfg As DOUT_CFG
    ''' <summary>
    ''' Per-channel flags raised by the calibration setters once new calibration bytes are ready.
    ''' Read and written through the SendCal property.
    ''' </summary>
    Private mbSendCal(3) As Boolean
    Private moController As clsB310Controller
    ''' <summary>
    ''' Register image of a type 8 module, 43 bytes long. Bytes 0-12 are single-byte settings, 13-28
    ''' are little-endian words, and 29-42 are firmware text.
    ''' </summary>
    Private mabPreSensReg() As Byte
    ''' <summary>
    ''' Per-channel (0-3) buffers of a type 9 module. SetInfo fills the probe identity rows,
    ''' SetInputs the live readings, and SetRegisters the stored calibration.
    ''' </summary>
    Private mabOptoDOProbeInfo(3, 79) As Byte
    Private mabOptoDOInputs(3, 95) As Byte
    Private mabOptoDOCalInfo(3, 79) As Byte
    ''' <summary>
    ''' Outgoing 54-byte calibration request rows filled by the ISMProbeCalData setter. Declared
    ''' Friend so the rest of the assembly can read the rows once SendCal is raised.
    ''' </summary>
    Friend mabOptoDOCalReq(3, 53) As Byte
    ''' <summary>
    ''' First-in, first-out list of {register, value} Integer pairs for a type 8 module. Only
    ''' created for that type, so it stays Nothing otherwise.
    ''' </summary>
    Private moWriteReqs As Collection
    ''' <summary>
    ''' Counts consecutive rejected jumps of the type 8 reading in SetInputs. A jump is accepted
    ''' once the count reaches 30.
    ''' </summary>
    Private miOutOfRangeCount As Integer = 0
    Private miOutOfRangeCount2 As Integer = 0
    Private msTMFCSerNum As String = ""
    Private mabTMFCID(4) As Byte
    Private msTMFCType As String = ""
    Private mdPresensCalDate As Date = CDate("1/1/2000 00:00")
    ''' <summary>
    ''' Scratch grids that callers fill and read through the Set/Get*CalParam methods and the
    ''' *CalBuff properties. The getters hand out the arrays themselves, not copies.
    ''' </summary>
    Private mdISMCalBuff(3, 5) As Double
    Private mdOptoDOCalBuff(3, 13) As Double
    Private mdPresensCalBuff(5) As Double
    Private miTMFCModelNum As Integer
    Private miTMFCDeviceID As Long
    Private mfTurnDownRatio As Single
    Private mfTMFCCalPress As Single
#End Region

#Region "Properties"
    Public ReadOnly Property ModuleName As String
        Get
            Return msName
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            Return mbActive
        End Get
    End Property

    Public ReadOnly Property BrooksTMFCPV As Single
        Get
            Return mfBrooksTMFCPV
        End Get
    End Property

    Public Property BrooksTMFCSP As Single
        Set(value As Single)
            mfBrooksTMFCSP = value
        End Set
        Get
            Return mfBrooksTMFCSP
        End Get
    End Property

    Public Property TMFCSerNum As String
        Set(value As String)
            msTMFCSerNum = value
        End Set
        Get
            Return msTMFCSerNum
        End Get
    End Property

    ''' <summary>
    ''' Setting any type other than the compared literal drops the stored TMFC ID bytes. Setting the
    ''' literal keeps whatever SetTMFCID stored.
    ''' </summary>
    Public Property TMFCType As String
        Set(value As String)
            msTMFCType = value
            If msTMFCType <> "Brooks" Then
                mabTMFCID = Nothing
            End If
        End Set
        Get
            Return msTMFCType
        End Get
    End Property

    Public ReadOnly Property TMFCID As Byte()
        Get
            Return mabTMFCID
        End Get
    End Property

    Public ReadOnly Property HasInputs As Boolean
        Get
            Return mbHasInputs
        End Get
    End Property

    Public ReadOnly Property HasOutputs As Boolean
        Get
            Return mbHasOutputs
        End Get
    End Property

    Public ReadOnly Property ModType As Integer
        Get
            Return miModType
        End Get
    End Property

    Public ReadOnly Property ISMCalBuff As Double(,)
        Get
            Return mdISMCalBuff
        End Get
    End Property

    Public ReadOnly Property OptoDOCalBuff As Double(,)
        Get
            Return mdOptoDOCalBuff
        End Get
    End Property

    Public ReadOnly Property PresensCalBuff As Double()
        Get
            Return mdPresensCalBuff
        End Get
    End Property

    Public ReadOnly Property FWRev As Single
        Get
            Return mfFWRev
        End Get
    End Property

    ''' <summary>
    ''' Returns a copy of msModInfo with NUL characters removed, because SetInfo turns fixed-length
    ''' byte blocks into text that may be NUL-padded. For example, bytes 'A', 'B', 0, 0 give "AB".
    ''' </summary>
    Public ReadOnly Property ModInfo As String
        Get
            Dim MyInfo As String
            Dim X As Integer

            mMutex.WaitOne()
            MyInfo = ""
            For X = 1 To Len(msModInfo)
                If (Mid(msModInfo, X, 1) <> Chr(0)) Then MyInfo &= Mid(msModInfo, X, 1)
            Next
            ModInfo = MyInfo
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' On a type 0 module, the enum value goes straight to output byte 2. SetFPWM and the
    ''' OutputOverride setter also write byte 2, so whichever runs last decides that byte.
    ''' </summary>
    Public Property DigitalOutputCfg As DOUT_CFG
        Set(value As DOUT_CFG)
            meOutputCfg = value
            If miModType = 0 Then
                mabOutput(2) = CByte(meOutputCfg)
            End If
        End Set
        Get
            Return meOutputCfg
        End Get
    End Property

    Public ReadOnly Property RetryCount As Integer
        Get
            Return miRetryCount
        End Get
    End Property

    Public Property ErrorCount As Integer
        Set(ByVal value As Integer)
            miErrorCount = value
        End Set
        Get
            Return miErrorCount
        End Get
    End Property

    Public Property GoodCount As Integer
        Set(ByVal value As Integer)
            miGoodCount = 0
        End Set
        Get
            Return miGoodCount
        End Get
    End Property

    ''' <summary>
    ''' Returns the live array reference, not a copy, so callers see later in-place changes. The
    ''' lock only orders the read of the reference itself.
    ''' </summary>
    Public ReadOnly Property Inputs As Byte()
        Get
            Inputs = Nothing
            mMutex.WaitOne()
            Inputs = mabInput
            mMutex.ReleaseMutex()
        End Get
    End Property

    Public ReadOnly Property Outputs As Byte()
        Get
            Outputs = Nothing
            mMutex.WaitOne()
            Outputs = mabOutput
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Type 5 only: the little-endian word at input bytes 8-9. For example, byte 8 = &amp;H10 and
    ''' byte 9 = &amp;H02 give 2*256+16 = 528.
    ''' </summary>
    Public ReadOnly Property RTDCount As Integer
        Get
            RTDCount = 0
            If (miModType = 5) Then
                mMutex.WaitOne()
                RTDCount = mabInput(9) * 256 + mabInput(8)
                mMutex.ReleaseMutex()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type 5 only: the little-endian word at input bytes 10-11, the same bytes AnalogIn(5)
    ''' returns.
    ''' </summary>
    Public ReadOnly Property CalCount As Integer
        Get
            CalCount = 0
            If (miModType = 5) Then
                mMutex.WaitOne()
                CalCount = mabInput(11) * 256 + mabInput(10)
                mMutex.ReleaseMutex()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type 0 only: the little-endian word at input bytes 4-5.
    ''' </summary>
    Public ReadOnly Property TachFreq As Integer
        Get
            TachFreq = 0
            If (miModType = 0) Then
                mMutex.WaitOne()
                TachFreq = mabInput(5) * 256 + mabInput(4)
                mMutex.ReleaseMutex()
            End If
        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so module(i) reads it. On a type 1 module, channel i's word
    ''' sits at bytes 2i and 2i+1; for example, channel 3 is at bytes 6-7.
    ''' </summary>
    Default Public ReadOnly Property pHFreq(ByVal Index As Integer) As Integer
        Get
            pHFreq = 0
            If (miModType = 1 And Index >= 0 And Index < 4) Then
                mMutex.WaitOne()
                pHFreq = mabInput(Index * 2 + 1) * 256 + mabInput(Index * 2)
                mMutex.ReleaseMutex()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads the same byte pairs as pHFreq. The constructor assigns IT_DO to channels 1 and 3, so
    ''' those are the DO channels.
    ''' </summary>
    Public ReadOnly Property DOFreq(ByVal Index As Integer) As Integer
        Get
            DOFreq = 0
            If (miModType = 1 And Index >= 0 And Index < 4) Then
                mMutex.WaitOne()
                DOFreq = mabInput(Index * 2 + 1) * 256 + mabInput(Index * 2)
                mMutex.ReleaseMutex()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type 6, index 0 only: the four input bytes read as a Single in machine byte order.
    ''' </summary>
    Public ReadOnly Property Weight(ByVal Index As Integer) As Single
        Get
            Weight = 0
            If (Index = 0 And miModType = 6) Then
                Weight = System.BitConverter.ToSingle(mabInput, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Indexes 4-7 address the four ISM slots. Slot s = Index-4 keeps its fields at input byte
    ''' s*26+n, with n from 8 to 31, so slot 1's word here is at bytes 34-35. The value is signed:
    ''' raw &amp;HFF38 (65336) is at least &amp;H8000 and becomes 65336-65536 = -200.
    ''' </summary>
    Public ReadOnly Property ISMpHmV(ByVal Index As Integer) As Integer
        Get
            Dim iVal As Integer = 0

            ISMpHmV = 0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    iVal = mabInput(Index * 26 + 9) * 256 + mabInput(Index * 26 + 8)
                    If iVal >= &H8000 Then
                        ISMpHmV = iVal - &H10000
                    Else
                        ISMpHmV = iVal
                    End If
                    mMutex.ReleaseMutex()
                    Return ISMpHmV
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property


    ''' <summary>
    ''' Reads slot bytes n = 8-11 as one 32-bit integer in machine byte order. These bytes overlap
    ''' the 16-bit fields that ISMpHmV and ISMORPmV read for pH probes; the probe template decides
    ''' which meaning applies.
    ''' </summary>
    Public ReadOnly Property ISMDOpA(ByVal Index As Integer) As Integer
        Get
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMDOpA = System.BitConverter.ToInt32(
                                 New Byte() {mabInput(Index * 26 + 8),
                                             mabInput(Index * 26 + 9),
                                             mabInput(Index * 26 + 10),
                                             mabInput(Index * 26 + 11)}, 0)
                    mMutex.ReleaseMutex()
                    Return ISMDOpA
                Catch ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Signed word at slot bytes n = 10-11, the same bytes ISMpCO2 reads. The sign is handled the
    ''' same way as in ISMpHmV.
    ''' </summary>
    Public ReadOnly Property ISMORPmV(ByVal Index As Integer) As Integer
        Get
            Dim iVal As Integer = 0

            ISMORPmV = 0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    iVal = mabInput(Index * 26 + 11) * 256 + mabInput(Index * 26 + 10)
                    If iVal >= &H8000 Then
                        ISMORPmV = iVal - &H10000
                    Else
                        ISMORPmV = iVal
                    End If
                    mMutex.ReleaseMutex()
                    Return ISMORPmV
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Identical decoding to ISMORPmV. Both names exist so callers can ask for the reading that
    ''' matches their probe.
    ''' </summary>
    Public ReadOnly Property ISMpCO2(ByVal Index As Integer) As Integer
        Get
            Dim iVal As Integer = 0

            ISMpCO2 = 0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    iVal = mabInput(Index * 26 + 11) * 256 + mabInput(Index * 26 + 10)
                    If iVal >= &H8000 Then
                        ISMpCO2 = iVal - &H10000
                    Else
                        ISMpCO2 = iVal
                    End If
                    mMutex.ReleaseMutex()
                    Return ISMpCO2
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Signed hundredths at slot bytes n = 12-13. Raw 2537 gives 25.37, and raw &amp;HFF9C becomes
    ''' -100 and so -1.00.
    ''' </summary>
    Public ReadOnly Property ISMTemp(ByVal Index As Integer) As Single
        Get
            Dim iVal As Integer

            ISMTemp = 0.0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    iVal = mabInput(Index * 26 + 13) * 256 + mabInput(Index * 26 + 12)
                    If iVal >= &H8000 Then iVal = iVal - &H1_0000
                    ISMTemp = CSng(iVal / 100)
                Catch Ex As Exception
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unsigned word at slot bytes n = 14-15. ISMDOPolmV reads the same bytes as a signed value.
    ''' </summary>
    Public ReadOnly Property ISMRGlass(ByVal Index As Integer) As Integer
        Get
            ISMRGlass = 0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMRGlass = mabInput(Index * 26 + 15) * 256 + mabInput(Index * 26 + 14)
                    mMutex.ReleaseMutex()
                    Return ISMRGlass
                Catch ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Signed reading of slot bytes n = 14-15: &amp;H8000 and above wrap to negative, exactly as in
    ''' ISMpHmV.
    ''' </summary>
    Public ReadOnly Property ISMDOPolmV(ByVal Index As Integer) As Integer
        Get
            Dim iVal As Integer = 0

            ISMDOPolmV = 0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    iVal = mabInput(Index * 26 + 15) * 256 + mabInput(Index * 26 + 14)
                    If iVal >= &H8000 Then
                        ISMDOPolmV = iVal - &H10000
                    Else
                        ISMDOPolmV = iVal
                    End If
                    mMutex.ReleaseMutex()
                    Return ISMDOPolmV
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unsigned word at slot bytes n = 16-17. ISMDOImpedance reads the same bytes and scales them
    ''' by 100.
    ''' </summary>
    Public ReadOnly Property ISMRRef(ByVal Index As Integer) As Integer
        Get
            ISMRRef = 0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMRRef = mabInput(Index * 26 + 17) * 256 + mabInput(Index * 26 + 16)
                    mMutex.ReleaseMutex()
                    Return ISMRRef
                Catch ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Slot bytes n = 16-17 times 100, so raw 250 gives 25000.
    ''' </summary>
    Public ReadOnly Property ISMDOImpedance(ByVal Index As Integer) As Integer
        Get
            ISMDOImpedance = 0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMDOImpedance = (mabInput(Index * 26 + 17) * 256 + mabInput(Index * 26 + 16)) * 100
                    mMutex.ReleaseMutex()
                    Return ISMDOImpedance
                Catch ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unsigned word at slot bytes n = 18-19, mapped linearly as raw*0.0011-2.0; raw 8182 gives
    ''' 7.0002. SaveISMCalibration applies the inverse when writing.
    ''' </summary>
    Public ReadOnly Property ISMCalpH1(ByVal Index As Integer) As Single
        Get
            ISMCalpH1 = 0.0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMCalpH1 = CUShort(mabInput(Index * 26 + 19) * 256 + mabInput(Index * 26 + 18))
                    ISMCalpH1 = ISMCalpH1 * 0.0011 - 2.0
                    mMutex.ReleaseMutex()
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same bytes as ISMCalpH1 but for DO probes: raw minus 8190. Raw 8190 means an offset of 0,
    ''' and raw 0 means -8190.
    ''' </summary>
    Public ReadOnly Property ISMCalpAOffset(ByVal Index As Integer) As Single
        Get
            ISMCalpAOffset = 0.0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMCalpAOffset = CUShort(mabInput(Index * 26 + 19) * 256 + mabInput(Index * 26 + 18)) - 8190.0
                    mMutex.ReleaseMutex()
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Slot bytes n = 20-21, mapped as raw*0.1-819.1. Raw 8191 gives 0 and raw 10000 gives 180.9.
    ''' </summary>
    Public ReadOnly Property ISMCalmV1(ByVal Index As Integer) As Single
        Get
            ISMCalmV1 = 0.0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMCalmV1 = CUShort(mabInput(Index * 26 + 21) * 256 + mabInput(Index * 26 + 20))
                    ISMCalmV1 = ISMCalmV1 * 0.1 - 819.1
                    mMutex.ReleaseMutex()
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Slot bytes n = 20-22 form a 24-bit little-endian value mapped as raw*0.1-10000. Raw 100000
    ''' (&amp;H0186A0) gives a slope of 0.
    ''' </summary>
    Public ReadOnly Property ISMCalDOSlope(ByVal Index As Integer) As Single
        Get
            ISMCalDOSlope = 0.0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMCalDOSlope = CUInt(mabInput(Index * 26 + 22) * 65536 + mabInput(Index * 26 + 21) * 256 + mabInput(Index * 26 + 20))
                    ISMCalDOSlope = ISMCalDOSlope * 0.1 - 10000.0
                    mMutex.ReleaseMutex()
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property


    ''' <summary>
    ''' Second calibration point: slot bytes n = 22-23, with the same mapping as ISMCalpH1.
    ''' </summary>
    Public ReadOnly Property ISMCalpH2(ByVal Index As Integer) As Single
        Get
            ISMCalpH2 = 0.0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMCalpH2 = CUShort(mabInput(Index * 26 + 23) * 256 + mabInput(Index * 26 + 22))
                    ISMCalpH2 = ISMCalpH2 * 0.0011 - 2.0
                    mMutex.ReleaseMutex()
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Slot bytes n = 24-25, with the same mapping as ISMCalmV1.
    ''' </summary>
    Public ReadOnly Property ISMCalmV2(ByVal Index As Integer) As Single
        Get
            ISMCalmV2 = 0.0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMCalmV2 = CUShort(mabInput(Index * 26 + 25) * 256 + mabInput(Index * 26 + 24))
                    ISMCalmV2 = ISMCalmV2 * 0.1 - 819.1
                    mMutex.ReleaseMutex()
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same bytes as ISMCalmV2, returned unscaled for DO probes.
    ''' </summary>
    Public ReadOnly Property ISMCalPress(ByVal Index As Integer) As Single
        Get
            ISMCalPress = 0.0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMCalPress = CUShort(mabInput(Index * 26 + 25) * 256 + mabInput(Index * 26 + 24))
                    mMutex.ReleaseMutex()
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Slot bytes n = 26-27, mapped as raw*0.1-50, so raw 750 gives 25.0.
    ''' </summary>
    Public ReadOnly Property ISMCalTemp(ByVal Index As Integer) As Single
        Get
            ISMCalTemp = 0.0
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    ISMCalTemp = CUShort(mabInput(Index * 26 + 27) * 256 + mabInput(Index * 26 + 26))
                    ISMCalTemp = ISMCalTemp * 0.1 - 50
                    mMutex.ReleaseMutex()
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return 0
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Slot bytes n = 28-29 are multiplied by 1440, so they count whole days; bytes n = 30-31 add
    ''' minutes. The total is added as minutes to BASEDATE, so 1 day and 90 minutes give 1530
    ''' minutes after it. A non-type 1 module gets Nothing, which is the zero Date, and an exception
    ''' returns that zero Date too.
    ''' </summary>
    Public ReadOnly Property ISMCalDate(ByVal Index As Integer) As Date
        Get
            Dim BASEDATE As Date = "1/1/1998 00:00"
            Dim iYears As Integer
            Dim iMinutes As Integer

            ISMCalDate = Nothing
            If (miModType = 1 And Index >= 4 And Index < 8) Then
                Index -= 4
                Try
                    mMutex.WaitOne()
                    iYears = mabInput(Index * 26 + 29) * 256 + mabInput(Index * 26 + 28)
                    iMinutes = mabInput(Index * 26 + 31) * 256 + mabInput(Index * 26 + 30) + iYears * 1440
                    ISMCalDate = DateAdd(DateInterval.Minute, iMinutes, BASEDATE)
                    mMutex.ReleaseMutex()
                Catch Ex As Exception
                    mMutex.ReleaseMutex()
                    Return #12:00:00 AM#
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' True while output byte 1 is non-zero. SaveISMCalibration and SaveISMDOCalibration set that
    ''' byte to &amp;HFF when they place a calibration, so this stays True until something clears
    ''' byte 1 or replaces the output array.
    ''' </summary>
    Public ReadOnly Property ISMCalBusy As Boolean
        Get
            ISMCalBusy = False
            If (miModType = 1) Then         'must be main iSM module to perform calibration
                If (mabOutput(1) = 0) Then
                    ISMCalBusy = False
                Else
                    ISMCalBusy = True
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type 8 word at input bytes 8-9, the value that SetInputs filters against sudden jumps.
    ''' </summary>
    Public ReadOnly Property Raw_OpH As Integer
        Get
            Raw_OpH = 0
            If miModType = 8 Then
                mMutex.WaitOne()
                Raw_OpH = mabInput(9) * 256 + mabInput(8)
                mMutex.ReleaseMutex()
            End If
        End Get
    End Property

    ''' <summary>
    ''' 24-bit little-endian value from bytes 0-2. For example, bytes &amp;H10, &amp;H27, &amp;H01
    ''' give 10000 + 65536 = 75536.
    ''' </summary>
    Public ReadOnly Property Raw_Amp As Integer
        Get
            Raw_Amp = 0
            If miModType = 8 Then
                mMutex.WaitOne()
                Raw_Amp = mabInput(1) * 256 + mabInput(0) + 65536 * mabInput(2)
                mMutex.ReleaseMutex()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type 8 little-endian word at input bytes 4-5.
    ''' </summary>
    Public ReadOnly Property Raw_Phase As Integer
        Get
            Raw_Phase = 0
            If miModType = 8 Then
                mMutex.WaitOne()
                Raw_Phase = mabInput(5) * 256 + mabInput(4)
                mMutex.ReleaseMutex()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type 9: bytes 16-19 of the channel's input row are copied in reverse, so byte 16 becomes the
    ''' most significant byte of a Single on a little-endian machine. The Single is then converted
    ''' to the Integer return type with rounding.
    ''' </summary>
    Public ReadOnly Property Raw_ODO(Index As Integer) As Integer
        Get
            Dim B(3) As Byte

            Raw_ODO = 0
            If miModType = 9 And Index >= 0 And Index < 4 Then
                mMutex.WaitOne()
                B(3) = mabOptoDOInputs(Index, 16)
                B(2) = mabOptoDOInputs(Index, 17)
                B(1) = mabOptoDOInputs(Index, 18)
                B(0) = mabOptoDOInputs(Index, 19)
                mMutex.ReleaseMutex()

                Raw_ODO = BitConverter.ToSingle(B, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same big-endian-to-Single conversion, on row bytes 0-3. The lock covers only the byte copy,
    ''' not the conversion.
    ''' </summary>
    Public ReadOnly Property ODOValue(Index As Integer) As Single
        Get
            Dim B(3) As Byte

            ODOValue = 0.0F
            If miModType = 9 And Index >= 0 And Index < 4 Then
                mMutex.WaitOne()
                B(3) = mabOptoDOInputs(Index, 0)
                B(2) = mabOptoDOInputs(Index, 1)
                B(1) = mabOptoDOInputs(Index, 2)
                B(0) = mabOptoDOInputs(Index, 3)
                mMutex.ReleaseMutex()

                ODOValue = BitConverter.ToSingle(B, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Big-endian Single at row bytes 40-43, decoded like ODOValue.
    ''' </summary>
    Public ReadOnly Property ODOPhiTb(Index As Integer) As Single
        Get
            Dim B(3) As Byte

            ODOPhiTb = 0.0F
            If miModType = 9 And Index >= 0 And Index < 4 Then
                mMutex.WaitOne()
                B(3) = mabOptoDOInputs(Index, 40)
                B(2) = mabOptoDOInputs(Index, 41)
                B(1) = mabOptoDOInputs(Index, 42)
                B(0) = mabOptoDOInputs(Index, 43)
                mMutex.ReleaseMutex()
                ODOPhiTb = BitConverter.ToSingle(B, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Big-endian Single at row bytes 44-47.
    ''' </summary>
    Public ReadOnly Property ODOPhiTref(Index As Integer) As Single
        Get
            Dim B(3) As Byte

            ODOPhiTref = 0.0F
            If miModType = 9 And Index >= 0 And Index < 4 Then
                mMutex.WaitOne()
                B(3) = mabOptoDOInputs(Index, 44)
                B(2) = mabOptoDOInputs(Index, 45)
                B(1) = mabOptoDOInputs(Index, 46)
                B(0) = mabOptoDOInputs(Index, 47)
                mMutex.ReleaseMutex()
                ODOPhiTref = BitConverter.ToSingle(B, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Big-endian Single at row bytes 48-51.
    ''' </summary>
    Public ReadOnly Property ODOTm(Index As Integer) As Single
        Get
            Dim B(3) As Byte

            ODOTm = 0.0F
            If miModType = 9 And Index >= 0 And Index < 4 Then
                mMutex.WaitOne()
                B(3) = mabOptoDOInputs(Index, 48)
                B(2) = mabOptoDOInputs(Index, 49)
                B(1) = mabOptoDOInputs(Index, 50)
                B(0) = mabOptoDOInputs(Index, 51)
                mMutex.ReleaseMutex()
                ODOTm = BitConverter.ToSingle(B, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Big-endian Single at row bytes 52-55. The ISMProbeCalData setter reads its grid column 12
    ''' back as a pressure.
    ''' </summary>
    Public ReadOnly Property ODOTb(Index As Integer) As Single
        Get
            Dim B(3) As Byte

            ODOTb = 0.0F
            If miModType = 9 And Index >= 0 And Index < 4 Then
                mMutex.WaitOne()
                B(3) = mabOptoDOInputs(Index, 52)
                B(2) = mabOptoDOInputs(Index, 53)
                B(1) = mabOptoDOInputs(Index, 54)
                B(0) = mabOptoDOInputs(Index, 55)
                mMutex.ReleaseMutex()
                ODOTb = BitConverter.ToSingle(B, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Big-endian word: byte 94 is the high byte, unlike the little-endian words in mabInput. For
    ''' example, 1 and 2 give 258.
    ''' </summary>
    Public ReadOnly Property ODOExtStatus(Index As Integer) As Integer
        Get
            ODOExtStatus = 0
            If miModType = 9 And Index >= 0 And Index < 4 Then
                mMutex.WaitOne()
                ODOExtStatus = mabOptoDOInputs(Index, 94) * 256 + mabOptoDOInputs(Index, 95)
                mMutex.ReleaseMutex()
            End If
        End Get
    End Property

    ''' <summary>
    ''' On type 2 the result is inverted: a zero word at bytes 2i and 2i+1 reports 1, and anything
    ''' else reports 0. On type 4 the raw 16-bit word for inputs 0-3 is returned unchanged. Every
    ''' other type returns 0.
    ''' </summary>
    Public ReadOnly Property DigitalIn(Index As Integer) As Integer
        Get
            If (miModType = 2) Then
                If (Index < 0 Or Index > 2) Then Return 0
                mMutex.WaitOne()
                If ((mabInput(Index * 2 + 1) * 256 + mabInput(Index * 2)) = 0) Then
                    DigitalIn = 1
                Else
                    DigitalIn = 0
                End If
                mMutex.ReleaseMutex()
            ElseIf miModType = 4 Then
                If (Index < 0 Or Index > 3) Then Return 0
                mMutex.WaitOne()
                DigitalIn = mabInput(Index * 2 + 1) * 256 + mabInput(Index * 2)
                mMutex.ReleaseMutex()
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type 10: unless TMFCType holds the compared literal, input bytes 0-3 are read as a
    ''' big-endian Single, so &amp;H40, &amp;H20, 0, 0 give 2.5. With that literal, it returns the
    ''' value stored through the Friend process-value setter instead.
    ''' </summary>
    Public ReadOnly Property DigTMFCIn As Single
        Get
            Dim fVal As Single = 0.0F
            Dim B(3) As Byte

            If miModType = 10 Then
                If msTMFCType <> "Brooks" Then
                    mMutex.WaitOne()
                    B(0) = mabInput(3)
                    B(1) = mabInput(2)
                    B(2) = mabInput(1)
                    B(3) = mabInput(0)
                    fVal = BitConverter.ToSingle(B, 0)
                    mMutex.ReleaseMutex()
                Else
                    mMutex.WaitOne()
                    fVal = mfBrooksTMFCPV
                    mMutex.ReleaseMutex()
                End If
            End If
            DigTMFCIn = fVal
        End Get
    End Property

    ''' <summary>
    ''' Type 10 only: the little-endian word at input bytes 4-5, divided by 10, so 253 gives 25.3.
    ''' </summary>
    Public ReadOnly Property DigTMFCIntTemp As Single
        Get
            Dim fVal As Single = 0.0F

            If miModType = 10 Then
                mMutex.WaitOne()
                fVal = (mabInput(5) * 256 + mabInput(4)) / 10.0F
                mMutex.ReleaseMutex()
            End If
            DigTMFCIntTemp = fVal
        End Get
    End Property

    ''' <summary>
    ''' Set through SetTMFCTurnDown; the constructor starts it at 0.
    ''' </summary>
    Public ReadOnly Property TMFCTurnDownRatio As Single
        Get
            TMFCTurnDownRatio = mfTurnDownRatio
        End Get
    End Property

    Public ReadOnly Property TMFCDeviceID As Long
        Get
            TMFCDeviceID = miTMFCDeviceID
        End Get
    End Property

    Public ReadOnly Property TMFCModelNumber As Integer
        Get
            TMFCModelNumber = miTMFCModelNum
        End Get
    End Property

    Public ReadOnly Property TMFCCalPressure As Single
        Get
            TMFCCalPressure = mfTMFCCalPress
        End Get
    End Property

    ''' <summary>
    ''' The index check comes before the type check, so indexes outside 0-7 return 0 on any module.
    ''' On type 5, index i reads bytes 2i and 2i+1, so index 4 returns the same word as RTDCount and
    ''' index 5 the same word as CalCount.
    ''' </summary>
    Public ReadOnly Property AnalogIn(ByVal Index As Integer) As Integer
        Get
            If (Index < 0 Or Index > 7) Then Return 0

            If (miModType = 5) Then
                mMutex.WaitOne()
                AnalogIn = mabInput(Index * 2 + 1) * 256 + mabInput(Index * 2)
                mMutex.ReleaseMutex()
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Clamps the value to 0-100 and ignores indexes outside 0-2; for example, 120 is stored as
    ''' 100. The stored value is applied to the FPWM outputs on the next type 2 input delivery.
    ''' </summary>
    Public Property ProbeSensitivity(ByVal Index As Integer) As Single
        Set(ByVal value As Single)
            Try
                If (Index < 0 Or Index > 2) Then Exit Property
                If (value > 100.0F) Then
                    mfProbeSens(Index) = 100.0F
                ElseIf value < 0 Then
                    mfProbeSens(Index) = 0.0F
                Else
                    mfProbeSens(Index) = value
                End If
            Catch ex As Exception
                If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            End Try
        End Set
        Get
            Try
                If (Index < 0 Or Index > 2) Then Return 0
                Return mfProbeSens(Index)
            Catch ex As Exception
                If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only indexes 0-3 are valid: out-of-range sets are ignored, and out-of-range gets return
    ''' False.
    ''' </summary>
    Public Property SendCal(ByVal Index As Integer) As Boolean
        Set(ByVal value As Boolean)
            If (Index >= 0 And Index < 4) Then mbSendCal(Index) = value
        End Set
        Get
            If (Index >= 0 And Index < 4) Then
                Return mbSendCal(Index)
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type 8: register byte 0. This and the following Optop* getters read single bytes of
    ''' mabPreSensReg, or little-endian words at 13-14 and 15-16. After Dispose clears mMutex, they
    ''' return 0 without reading.
    ''' </summary>
    Public ReadOnly Property OptopHSensorCurrent As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(0)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 1.
    ''' </summary>
    Public ReadOnly Property OptopHReferenceCurrent As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(1)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 2.
    ''' </summary>
    Public ReadOnly Property OptopHModulationFreq As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(2)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 3. SetRegisters queues a write of 30 to this register whenever a fresh
    ''' register image reports less than 5.
    ''' </summary>
    Public ReadOnly Property OptopHSampleRate As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    If (miModType = 8) Then iRes = mabPreSensReg(3)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 4.
    ''' </summary>
    Public ReadOnly Property OptopHAveraging As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(4)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 5.
    ''' </summary>
    Public ReadOnly Property OptopHWDTConfig As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(5)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 6.
    ''' </summary>
    Public ReadOnly Property OptopHSelfTestConfig As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(6)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 7.
    ''' </summary>
    Public ReadOnly Property OptopHAPLConfig As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(7)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 8. Register byte 9 has no getter.
    ''' </summary>
    Public ReadOnly Property OptopHEchoStatus As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(8)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 10.
    ''' </summary>
    Public ReadOnly Property OptopHSensorType As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(10)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 11.
    ''' </summary>
    Public ReadOnly Property OptopHOperMode As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(11)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Register byte 12.
    ''' </summary>
    Public ReadOnly Property OptopHUnitID As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(12)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Word from bytes 13 (low) and 14 (high). For example, &amp;H34 and &amp;H12 give &amp;H1234 =
    ''' 4660.
    ''' </summary>
    Public ReadOnly Property OptopHRefAmplitudeLow As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(14) * 256 + mabPreSensReg(13)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Type 9 stored calibration for channel row Index, which must be 0-3 because it is used
    ''' directly as an array index. Bytes 0-3 are listed in reverse for BitConverter, which reads
    ''' them as a big-endian Single.
    ''' </summary>
    Public ReadOnly Property OptoDOcalPhi0_Tb(Index As Integer) As Single
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return BitConverter.ToSingle({mabOptoDOCalInfo(Index, 3),
                                              mabOptoDOCalInfo(Index, 2),
                                            mabOptoDOCalInfo(Index, 1),
                                            mabOptoDOCalInfo(Index, 0)}, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Calibration row bytes 4-7 as a big-endian Single.
    ''' </summary>
    Public ReadOnly Property OptoDOcalPhi100_Tb(Index As Integer) As Single
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return BitConverter.ToSingle({mabOptoDOCalInfo(Index, 7),
                                              mabOptoDOCalInfo(Index, 6),
                                            mabOptoDOCalInfo(Index, 5),
                                            mabOptoDOCalInfo(Index, 4)}, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Calibration row bytes 8-11 as a big-endian Single.
    ''' </summary>
    Public ReadOnly Property OptoDOcalPhi0_Tref(Index As Integer) As Single
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return BitConverter.ToSingle({mabOptoDOCalInfo(Index, 11),
                                              mabOptoDOCalInfo(Index, 10),
                                              mabOptoDOCalInfo(Index, 9),
                                              mabOptoDOCalInfo(Index, 8)}, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Calibration row bytes 12-15 as a big-endian Single.
    ''' </summary>
    Public ReadOnly Property OptoDOcalPhi100_Tref(Index As Integer) As Single
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return BitConverter.ToSingle({mabOptoDOCalInfo(Index, 15),
                                              mabOptoDOCalInfo(Index, 14),
                                              mabOptoDOCalInfo(Index, 13),
                                              mabOptoDOCalInfo(Index, 12)}, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Calibration row bytes 16-19 as a big-endian Single.
    ''' </summary>
    Public ReadOnly Property OptoDOcalTm0(Index As Integer) As Single
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return BitConverter.ToSingle({mabOptoDOCalInfo(Index, 19),
                                              mabOptoDOCalInfo(Index, 18),
                                              mabOptoDOCalInfo(Index, 17),
                                              mabOptoDOCalInfo(Index, 16)}, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Calibration row bytes 20-23 as a big-endian Single.
    ''' </summary>
    Public ReadOnly Property OptoDOcalTm100(Index As Integer) As Single
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return BitConverter.ToSingle({mabOptoDOCalInfo(Index, 23),
                                              mabOptoDOCalInfo(Index, 22),
                                              mabOptoDOCalInfo(Index, 21),
                                              mabOptoDOCalInfo(Index, 20)}, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Calibration row bytes 24-27 as a big-endian Single.
    ''' </summary>
    Public ReadOnly Property OptoDOcalTb(Index As Integer) As Single
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return BitConverter.ToSingle({mabOptoDOCalInfo(Index, 27),
                                              mabOptoDOCalInfo(Index, 26),
                                              mabOptoDOCalInfo(Index, 25),
                                              mabOptoDOCalInfo(Index, 24)}, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Decodes ASCII digit pairs from the calibration row: the year offset from 2000 at 37-38,
    ''' month at 40-41, day at 43-44, hour at 45-46 and minute at 48-49. Each is added to the base
    ''' built from the constant string.
    ''' </summary>
    Public ReadOnly Property OptoDOcalDate(Index As Integer) As Date
        Get
            Dim sDateStr As String = ""

            If miModType <> 9 Then
                Return #1/1/2000 12:00:00 AM#
            Else
                Try
                    sDateStr = Chr(mabOptoDOCalInfo(Index, 37))
                    sDateStr &= Chr(mabOptoDOCalInfo(Index, 38))
                    ' A non-numeric year pair, as in an all-zero row, returns the same fallback as
                    ' any conversion failure in the Catch.
                    If Not IsNumeric(sDateStr) Then
                        sDateStr = "01/01/2000 00:00"
                        Return (CDate(sDateStr))
                    End If

                    Dim Dt As Date = CDate("01/01/2000 00:00")
                    Dt = Dt.AddYears(CInt(sDateStr))
                    sDateStr = Chr(mabOptoDOCalInfo(Index, 40))
                    sDateStr &= Chr(mabOptoDOCalInfo(Index, 41))
                    ' Month and day are 1-based, so 1 is subtracted before adding. Month
                    ' characters '0','3' add 2 months to the base month.
                    Dt = Dt.AddMonths(CInt(sDateStr) - 1)
                    sDateStr = Chr(mabOptoDOCalInfo(Index, 43))
                    sDateStr &= Chr(mabOptoDOCalInfo(Index, 44))
                    Dt = Dt.AddDays(CInt(sDateStr) - 1)
                    sDateStr = Chr(mabOptoDOCalInfo(Index, 45))
                    sDateStr &= Chr(mabOptoDOCalInfo(Index, 46))
                    Dt = Dt.AddHours(CInt(sDateStr))
                    sDateStr = Chr(mabOptoDOCalInfo(Index, 48))
                    sDateStr &= Chr(mabOptoDOCalInfo(Index, 49))
                    Dt = Dt.AddMinutes(CInt(sDateStr))
                    Return Dt
                Catch ex As Exception
                    sDateStr = "01/01/2000 00:00"
                    Return (CDate(sDateStr))
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Big-endian word from calibration row bytes 50-51. For example, 3 and 245 give 1013.
    ''' </summary>
    Public ReadOnly Property OptoDOcalPres(Index As Integer) As Integer
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return mabOptoDOCalInfo(Index, 50) * 256 + mabOptoDOCalInfo(Index, 51)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Single byte at calibration row offset 52.
    ''' </summary>
    Public ReadOnly Property OptoDOcalHumidity(Index As Integer) As Integer
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return mabOptoDOCalInfo(Index, 52)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Big-endian word from calibration row bytes 53-54.
    ''' </summary>
    Public ReadOnly Property OptoDOcalSalinity(Index As Integer) As Integer
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return mabOptoDOCalInfo(Index, 53) * 256 + mabOptoDOCalInfo(Index, 54)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Single byte at calibration row offset 55, placed in column 14 of the ISMProbeCalData grid.
    ''' </summary>
    Public ReadOnly Property OptoDOLastCalError(Index As Integer) As Integer
        Get
            If miModType <> 9 Then
                Return 0
            Else
                Return mabOptoDOCalInfo(Index, 55)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Word from bytes 15 (low) and 16 (high), the counterpart of OptopHRefAmplitudeLow.
    ''' </summary>
    Public ReadOnly Property OptopHRefAmplitudeHigh As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(16) * 256 + mabPreSensReg(15)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' This and the next five getters read the six calibration words at register bytes 17-28, low
    ''' byte first. The Double() property below returns them together, and its setter writes the
    ''' same positions.
    ''' </summary>
    Public ReadOnly Property PresensCalParam1 As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(18) * 256 + mabPreSensReg(17)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property PresensCalParam2 As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(20) * 256 + mabPreSensReg(19)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property PresensCalParam3 As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(22) * 256 + mabPreSensReg(21)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property PresensCalParam4 As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(24) * 256 + mabPreSensReg(23)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property PresensCalParam5 As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(26) * 256 + mabPreSensReg(25)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property PresensCalParam6 As Integer
        Get
            Dim iRes As Integer = 0

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    iRes = mabPreSensReg(28) * 256 + mabPreSensReg(27)
                    mMutex.ReleaseMutex()
                End If
                Return iRes
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Appends register bytes 29-42 as 14 characters, keeping any NULs, unlike ModInfo, which
    ''' strips them.
    ''' </summary>
    Public ReadOnly Property OptopHFirmwareRev As String
        Get
            Dim iX As Integer
            Dim sRes As String = ""

            If miModType = 8 Then
                If (Not mMutex Is Nothing) Then
                    mMutex.WaitOne()
                    If (miModType = 8) Then
                        For iX = 29 To 42
                            sRes &= Chr(mabPreSensReg(iX))
                        Next
                    End If
                    mMutex.ReleaseMutex()
                End If
                Return sRes
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Slot Index (0-3) selects a 12-byte descriptor whose bytes 0-1 form the model number, low
    ''' byte first. Indexes past 3 run off the 48-byte array; the exception is caught and 0 is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property ISMProbeModelNum(ByVal Index As Integer) As Integer
        Get
            Dim iRes As Integer

            mMutex.WaitOne()
            Try
                iRes = mabISMProbeInfo(Index * 12) + 256 * mabISMProbeInfo(Index * 12 + 1)
                ISMProbeModelNum = iRes
            Catch ex As Exception
                ISMProbeModelNum = 0
            End Try
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Adds &amp;H41 to the stored byte, so 0 gives "A" and 2 gives "C". ISMProbeInfo joins this
    ''' with the version number, for example "C.5".
    ''' </summary>
    Private ReadOnly Property ISMProbeVerLetter(ByVal Index As Integer) As String
        Get
            Dim sVal As String

            mMutex.WaitOne()
            Try
                sVal = Chr(mabISMProbeInfo(Index * 12 + 2) + &H41)
                ISMProbeVerLetter = sVal
            Catch ex As Exception
                ISMProbeVerLetter = ""
            End Try
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Descriptor byte 3 as a plain number; returns 0 when the slot index runs off the array.
    ''' </summary>
    Private ReadOnly Property ISMProbeVerNumber(ByVal Index As Integer) As Integer
        Get
            mMutex.WaitOne()
            Try
                ISMProbeVerNumber = CInt(mabISMProbeInfo(Index * 12 + 3))
            Catch ex As Exception
                ISMProbeVerNumber = 0
            End Try
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' 32-bit little-endian value from descriptor bytes 4-7. It is built with Long arithmetic, so a
    ''' top byte of 255 gives up to 4294967295 without Integer overflow.
    ''' </summary>
    Public ReadOnly Property ISMProbePartNumber(ByVal Index As Integer) As Long
        Get
            mMutex.WaitOne()
            Try
                ISMProbePartNumber = ((mabISMProbeInfo(Index * 12 + 7) * 256L + mabISMProbeInfo(Index * 12 + 6)) * 256L + mabISMProbeInfo(Index * 12 + 5)) * 256L + mabISMProbeInfo(Index * 12 + 4)
            Catch ex As Exception
                ISMProbePartNumber = 0
            End Try
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' 24-bit little-endian value from descriptor bytes 8-10.
    ''' </summary>
    Public ReadOnly Property ISMProbeSerialNumber(ByVal Index As Integer) As Long
        Get
            mMutex.WaitOne()
            Try
                ISMProbeSerialNumber = (mabISMProbeInfo(Index * 12 + 10) * 256L + mabISMProbeInfo(Index * 12 + 9)) * 256L + mabISMProbeInfo(Index * 12 + 8)
            Catch ex As Exception
                ISMProbeSerialNumber = 0
            End Try
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Descriptor byte 11. The ISMProbeCalData members use this value to pick the pH layout (1 or
    ''' 9) or the DO layout, and SetInfo sets it to 0 or 31 for type 9 channels.
    ''' </summary>
    Public ReadOnly Property ISMProbeTemplateID(ByVal Index As Integer) As Integer
        Get
            mMutex.WaitOne()
            Try
                ISMProbeTemplateID = CInt(mabISMProbeInfo(Index * 12 + 11))
            Catch ex As Exception
                ISMProbeTemplateID = 0
            End Try
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Builds an indented XML document describing the probes. Type 1 uses the slots in
    ''' mabISMProbeInfo; type 9 uses text fields in mabOptoDOProbeInfo; other types get an empty
    ''' string. The lock is held for the whole build while the helper getters lock again, which
    ''' works because the owning thread may re-enter a Mutex.
    ''' </summary>
    Public ReadOnly Property ISMProbeInfo As String
        Get
            Dim iX As Integer
            Dim objWriter As XmlTextWriter
            Dim stmData As IO.Stream

            mMutex.WaitOne()
            If miModType = 1 Or miModType = 9 Then
                stmData = New MemoryStream()
                objWriter = New XmlTextWriter(stmData, System.Text.Encoding.UTF8)
                objWriter.Formatting = Formatting.Indented

                objWriter.WriteStartDocument()
                objWriter.WriteStartElement("ISM_PROBE_INFO")
                If miModType = 1 Then
                    For iX = 0 To 3
                        ' Type 1 elements are numbered 4-7 to match the ISM input indexes, while
                        ' type 9 elements use 0-3.
                        objWriter.WriteStartElement("INPUT_DEVICE" & (iX + 4))
                        ' ISMProbeModelNum returns an Integer, which is converted to String
                        ' implicitly for AddXMLItem.
                        AddXMLItem(objWriter, "Model Number", ISMProbeModelNum(iX))
                        AddXMLItem(objWriter, "Version", ISMProbeVerLetter(iX) & "." &
                            ISMProbeVerNumber(iX))
                        AddXMLItem(objWriter, "Part Number", CStr(ISMProbePartNumber(iX)))
                        AddXMLItem(objWriter, "Serial Number", CStr(ISMProbeSerialNumber(iX)))
                        AddXMLItem(objWriter, "TemplateID", CStr(ISMProbeTemplateID(iX)))
                        objWriter.WriteEndElement()
                    Next
                Else        'Opto DO
                    Dim iChar As Integer
                    Dim strData As String = ""

                    For iX = 0 To 3
                        iChar = 0
                        strData = ""
                        objWriter.WriteStartElement("INPUT_DEVICE" & iX)
                        ' The model text is bytes 0-12 up to the first NUL. The version (27-30)
                        ' and serial (13-19) follow the same rule, and Part Number is always
                        ' written empty.
                        While (iChar < 13 And mabOptoDOProbeInfo(iX, iChar) <> 0)
                            strData &= Chr(mabOptoDOProbeInfo(iX, iChar))
                            iChar += 1
                        End While
                        AddXMLItem(objWriter, "Model Number", strData)
                        strData = ""
                        iChar = 27
                        While (iChar < 31 And mabOptoDOProbeInfo(iX, iChar) <> 0)
                            strData &= Chr(mabOptoDOProbeInfo(iX, iChar))
                            iChar += 1
                        End While
                        AddXMLItem(objWriter, "Version", strData)
                        AddXMLItem(objWriter, "Part Number", "")
                        strData = ""
                        iChar = 13
                        While (iChar < 20 And mabOptoDOProbeInfo(iX, iChar) <> 0)
                            strData &= Chr(mabOptoDOProbeInfo(iX, iChar))
                            iChar += 1
                        End While
                        AddXMLItem(objWriter, "Serial Number", strData)
                        ' Mirrors the template byte that SetInfo stores: 0 for an empty descriptor
                        ' (first byte 0), 31 otherwise. It also reports 0 while the module is
                        ' inactive.
                        If mabOptoDOProbeInfo(iX, 0) = 0 Or mbActive = False Then
                            AddXMLItem(objWriter, "TemplateID", "0")
                        Else
                            AddXMLItem(objWriter, "TemplateID", "31")
                        End If
                        objWriter.WriteEndElement()
                    Next
                End If
                objWriter.WriteEndElement()

                objWriter.WriteEndDocument()
                objWriter.Flush()
                ' Rewinds the stream so the StreamReader starts at the beginning; without this,
                ' ReadToEnd would return an empty string.
                stmData.Position = 0

                ISMProbeInfo = New StreamReader(stmData).ReadToEnd()
                If (ISMProbeInfo Is Nothing) Then ISMProbeInfo = ""
            Else
                ISMProbeInfo = ""
            End If
            mMutex.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Writes one empty item element carrying key and value attributes. Every entry under a device
    ''' element in ISMProbeInfo has this shape.
    ''' </summary>
    Private Sub AddXMLItem(ByVal writer As XmlTextWriter, ByVal key As String, ByVal value As String)
        writer.WriteStartElement("item")
        writer.WriteAttributeString("key", key)
        writer.WriteAttributeString("value", value)
        writer.WriteEndElement()
    End Sub

    Public Property PresensCalDate As Date
        Get
            Return mdPresensCalDate
        End Get
        Set(value As Date)
            mdPresensCalDate = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the six register words as Doubles; on other module types each word reads
    ''' as 0.
    ''' </summary>
    Public Property PresensCalData As Double()
        Get
            Dim dVals As Double() = {
                                    PresensCalParam1,
                                    PresensCalParam2,
                                    PresensCalParam3,
                                    PresensCalParam4,
                                    PresensCalParam5,
                                    PresensCalParam6
                                    }

            Return dVals
        End Get
        Set(value As Double())
            ' Type 8 only, and value needs at least six elements. Each value is split into a low
            ' byte (Mod 256) and a high byte (\ 256). Both are stored in the register image at
            ' 17-28 and in a 12-byte array; for example, 1000 becomes 232 and 3.
            If miModType = 8 Then
                Dim bVals(11) As Byte

                bVals(0) = value(0) Mod 256
                bVals(1) = value(0) \ 256
                mabPreSensReg(17) = bVals(0)
                mabPreSensReg(18) = bVals(1)

                bVals(2) = value(1) Mod 256
                bVals(3) = value(1) \ 256
                mabPreSensReg(19) = bVals(2)
                mabPreSensReg(20) = bVals(3)

                bVals(4) = value(2) Mod 256
                bVals(5) = value(2) \ 256
                mabPreSensReg(21) = bVals(4)
                mabPreSensReg(22) = bVals(5)

                bVals(6) = value(3) Mod 256
                bVals(7) = value(3) \ 256
                mabPreSensReg(23) = bVals(6)
                mabPreSensReg(24) = bVals(7)

                bVals(8) = value(4) Mod 256
                bVals(9) = value(4) \ 256
                mabPreSensReg(25) = bVals(8)
                mabPreSensReg(26) = bVals(9)

                bVals(10) = value(5) Mod 256
                bVals(11) = value(5) \ 256
                mabPreSensReg(27) = bVals(10)
                mabPreSensReg(28) = bVals(11)

                ' SetOutputs replaces the whole output array with these 12 bytes. SendCal(0) then
                ' marks the calibration as ready.
                SetOutputs(bVals)
                SendCal(0) = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Type 1 returns a 4x8 grid, one row per ISM slot. Templates 1 and 9 fill the pH columns: pH1,
    ''' mV1, pH2, mV2, calibration temperature, date, and current temperature. Other templates fill
    ''' the DO columns: offset, slope, pressure, calibration temperature, date, and current
    ''' temperature. Type 9 returns a 4x15 grid; every other type returns Nothing.
    ''' </summary>
    Public Property ISMProbeCalData As Double(,)
        Get
            If miModType = 1 Then
                Dim dvals(3, 7) As Double
                Dim Dt As Date
                For X As Integer = 0 To 3
                    If ISMProbeTemplateID(X) = 1 Or
                       ISMProbeTemplateID(X) = 9 Then
                        dvals(X, 0) = ISMCalpH1(X + 4)
                        dvals(X, 1) = ISMCalmV1(X + 4)
                        dvals(X, 2) = ISMCalpH2(X + 4)
                        dvals(X, 3) = ISMCalmV2(X + 4)
                        dvals(X, 4) = ISMCalTemp(X + 4)
                        ' Dates travel as OLE Automation doubles so the whole grid stays Double.
                        ' The setter turns them back with FromOADate and compares them with the
                        ' stored date.
                        Dt = ISMCalDate(X + 4)
                        dvals(X, 5) = Dt.ToOADate
                        dvals(X, 6) = ISMTemp(X + 4)
                        dvals(X, 7) = 0             'not used for pH or PCO2
                    Else                            'must be DO probe
                        dvals(X, 0) = ISMCalpAOffset(X + 4)
                        dvals(X, 1) = ISMCalDOSlope(X + 4)
                        dvals(X, 2) = ISMCalPress(X + 4)
                        dvals(X, 3) = 0                 'not used for DO probe
                        dvals(X, 4) = ISMCalTemp(X + 4)
                        Dt = ISMCalDate(X + 4)
                        dvals(X, 5) = Dt.ToOADate
                        dvals(X, 6) = ISMTemp(X + 4)
                        dvals(X, 7) = 0
                    End If
                Next
                Return dvals
            ElseIf miModType = 9 Then
                ' Type 9 columns: 0-4 and 6-8 are stored calibration, 5 is the calibration date,
                ' 9-13 are live readings, and 14 is the last calibration error.
                Dim dvals(3, 14) As Double
                Dim iX As Integer
                Dim Dt As Date

                For iX = 0 To 3
                    dvals(iX, 0) = OptoDOcalPhi0_Tb(iX)
                    dvals(iX, 1) = OptoDOcalPhi100_Tb(iX)
                    dvals(iX, 2) = OptoDOcalPhi0_Tref(iX)
                    dvals(iX, 3) = OptoDOcalPhi100_Tref(iX)
                    dvals(iX, 4) = OptoDOcalTb(iX)
                    Dt = OptoDOcalDate(iX)
                    dvals(iX, 5) = Dt.ToOADate
                    dvals(iX, 6) = OptoDOcalTm0(iX)
                    dvals(iX, 7) = OptoDOcalTm100(iX)
                    dvals(iX, 8) = OptoDOcalPres(iX)
                    dvals(iX, 9) = ODOPhiTb(iX)
                    dvals(iX, 10) = ODOPhiTref(iX)
                    dvals(iX, 11) = ODOTm(iX)
                    dvals(iX, 12) = ODOTb(iX)
                    dvals(iX, 13) = ODOExtStatus(iX)
                    dvals(iX, 14) = OptoDOLastCalError(iX)
                Next
                Return dvals
            Else
                Return Nothing
            End If
        End Get
        Set(value As Double(,))
            ' Writes at most one slot per assignment: the first slot whose column 5 date differs
            ' from the stored date and whose template is 1 or 9 (pH layout) or 3 (DO layout).
            ' Slots with unchanged dates are skipped, so a caller must change the date for a slot
            ' to be saved.
            If miModType = 1 Then           'save to hardware calibration values.
                Dim dt As Date

                For X As Integer = 0 To 3
                    dt = Date.FromOADate(value(X, 5))
                    If dt <> ISMCalDate(X + 4) Then
                        If ISMProbeTemplateID(X) = 1 Or
                                   ISMProbeTemplateID(X) = 9 Then
                            SaveISMCalibration(
                                    X + 4,
                                    CSng(value(X, 0)),
                                    CSng(value(X, 1)),
                                    CSng(value(X, 2)),
                                    CSng(value(X, 3)),
                                    CSng(value(X, 4)),
                                    dt)
                            Return
                        ElseIf dt <> ISMCalDate(X + 4) Then
                            If ISMProbeTemplateID(X) = 3 Then            'optical DO probe
                                SaveISMDOCalibration(
                                    X + 4,
                                    CSng(value(X, 0)),
                                    CSng(value(X, 1)),
                                    CSng(value(X, 2)),
                                    CSng(value(X, 4)),
                                    dt)
                                Return
                            End If
                        End If
                    End If
                Next
            ElseIf miModType = 9 Then
                Dim dt As Date
                Dim bVals(3) As Byte
                Dim iVal As Integer

                ' Builds one 54-byte request row for the first channel whose date differs, raises
                ' SendCal for that channel, and stops. Each Single is stored big-endian by
                ' reversing BitConverter's bytes.
                For X As Integer = 0 To 3
                    dt = Date.FromOADate(value(X, 5))
                    If dt <> OptoDOcalDate(X) Then
                        ' Byte 0 comes from grid column 13, and byte 1 is fixed at 1.
                        mabOptoDOCalReq(X, 0) = CByte(value(X, 13))
                        mabOptoDOCalReq(X, 1) = 1           'OptoDO
                        bVals = BitConverter.GetBytes(CSng(value(X, 0)))        'calPhi0_Tb
                        mabOptoDOCalReq(X, 2) = bVals(3)
                        mabOptoDOCalReq(X, 3) = bVals(2)
                        mabOptoDOCalReq(X, 4) = bVals(1)
                        mabOptoDOCalReq(X, 5) = bVals(0)
                        bVals = BitConverter.GetBytes(CSng(value(X, 1)))        'calPhi100_Tb
                        mabOptoDOCalReq(X, 6) = bVals(3)
                        mabOptoDOCalReq(X, 7) = bVals(2)
                        mabOptoDOCalReq(X, 8) = bVals(1)
                        mabOptoDOCalReq(X, 9) = bVals(0)
                        bVals = BitConverter.GetBytes(CSng(value(X, 2)))        'calPhi0_Tref
                        mabOptoDOCalReq(X, 10) = bVals(3)
                        mabOptoDOCalReq(X, 11) = bVals(2)
                        mabOptoDOCalReq(X, 12) = bVals(1)
                        mabOptoDOCalReq(X, 13) = bVals(0)
                        bVals = BitConverter.GetBytes(CSng(value(X, 3)))        'calPhi100_Tref
                        mabOptoDOCalReq(X, 14) = bVals(3)
                        mabOptoDOCalReq(X, 15) = bVals(2)
                        mabOptoDOCalReq(X, 16) = bVals(1)
                        mabOptoDOCalReq(X, 17) = bVals(0)
                        ' calTb goes to bytes 26-29 and is written before calTm0 (18-21) and
                        ' calTm100 (22-25). The byte positions, not the statement order, define
                        ' the row.
                        bVals = BitConverter.GetBytes(CSng(value(X, 4)))        'calTb
                        mabOptoDOCalReq(X, 26) = bVals(3)
                        mabOptoDOCalReq(X, 27) = bVals(2)
                        mabOptoDOCalReq(X, 28) = bVals(1)
                        mabOptoDOCalReq(X, 29) = bVals(0)
                        bVals = BitConverter.GetBytes(CSng(value(X, 6)))        'calTm0
                        mabOptoDOCalReq(X, 18) = bVals(3)
                        mabOptoDOCalReq(X, 19) = bVals(2)
                        mabOptoDOCalReq(X, 20) = bVals(1)
                        mabOptoDOCalReq(X, 21) = bVals(0)
                        bVals = BitConverter.GetBytes(CSng(value(X, 7)))        'calTm100
                        mabOptoDOCalReq(X, 22) = bVals(3)
                        mabOptoDOCalReq(X, 23) = bVals(2)
                        mabOptoDOCalReq(X, 24) = bVals(1)
                        mabOptoDOCalReq(X, 25) = bVals(0)
                        mabOptoDOCalReq(X, 30) = 0
                        ' Column 12 is stored as a big-endian Single at bytes 31-34, with zero
                        ' bytes at 30 and 35 on either side.
                        bVals = BitConverter.GetBytes(CSng(value(X, 12)))      'last pressure
                        mabOptoDOCalReq(X, 31) = bVals(3)
                        mabOptoDOCalReq(X, 32) = bVals(2)
                        mabOptoDOCalReq(X, 33) = bVals(1)
                        mabOptoDOCalReq(X, 34) = bVals(0)
                        mabOptoDOCalReq(X, 35) = 0
                        ' Each date field is two ASCII digits, where 48 is '0'. A year offset of 7
                        ' becomes '0','7' and minute 5 becomes '0','5', with '/' at 38 and 41 and
                        ' ':' at 46.
                        iVal = dt.Year - 2000
                        mabOptoDOCalReq(X, 36) = CByte(iVal \ 10 + 48)
                        mabOptoDOCalReq(X, 37) = CByte(iVal Mod 10 + 48)
                        mabOptoDOCalReq(X, 38) = CByte(Asc("/"))
                        iVal = dt.Month
                        mabOptoDOCalReq(X, 39) = CByte(iVal \ 10 + 48)
                        mabOptoDOCalReq(X, 40) = CByte(iVal Mod 10 + 48)
                        mabOptoDOCalReq(X, 41) = CByte(Asc("/"))
                        iVal = dt.Day
                        mabOptoDOCalReq(X, 42) = CByte(iVal \ 10 + 48)
                        mabOptoDOCalReq(X, 43) = CByte(iVal Mod 10 + 48)
                        iVal = dt.Hour
                        mabOptoDOCalReq(X, 44) = CByte(iVal \ 10 + 48)
                        mabOptoDOCalReq(X, 45) = CByte(iVal Mod 10 + 48)
                        mabOptoDOCalReq(X, 46) = CByte(Asc(":"))
                        iVal = dt.Minute
                        mabOptoDOCalReq(X, 47) = CByte(iVal \ 10 + 48)
                        mabOptoDOCalReq(X, 48) = CByte(iVal Mod 10 + 48)
                        ' Column 8 goes big-endian into bytes 49-50, so 1013 becomes 3 and 245.
                        ' The last three bytes are fixed at 100, 0 and 0.
                        iVal = CInt(value(X, 8))
                        mabOptoDOCalReq(X, 49) = CByte(iVal \ 256)
                        mabOptoDOCalReq(X, 50) = CByte(iVal Mod 256)
                        mabOptoDOCalReq(X, 51) = 100
                        mabOptoDOCalReq(X, 52) = 0
                        mabOptoDOCalReq(X, 53) = 0
                        SendCal(X) = True
                        Return
                    End If
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Queues a {Register, Value} pair for a type 8 module; GetWriteRegRequest hands pairs out in
    ''' the order they were added. The call is ignored on other types, or when the queue or lock is
    ''' missing.
    ''' </summary>
    Public Sub WriteOptopHRegister(ByVal Register As Integer, ByVal Value As Integer)
        If (miModType <> 8 Or moWriteReqs Is Nothing Or mMutex Is Nothing) Then Exit Sub

        Dim iDat(1) As Integer

        mMutex.WaitOne()
        iDat(0) = Register
        iDat(1) = Value
        moWriteReqs.Add(iDat)
        mMutex.ReleaseMutex()
    End Sub

#End Region

#Region "Friend Methods"

    ''' <summary>
    ''' Takes the oldest pair off the queue: Collection indexes start at 1, so Item(1) and Remove(1)
    ''' take the head. Returns Nothing when the queue is absent or empty.
    ''' </summary>
    Friend Function GetWriteRegRequest() As Integer()
        Dim iDat(1) As Integer

        If (moWriteReqs Is Nothing) Then Return Nothing
        If (Not mMutex Is Nothing) Then
            mMutex.WaitOne()
            If (moWriteReqs.Count <= 0) Then
                iDat = Nothing
            Else
                iDat = CType(moWriteReqs.Item(1), Integer())
                moWriteReqs.Remove(1)
            End If
            mMutex.ReleaseMutex()
        End If

        Return iDat
    End Function

    ''' <summary>
    ''' Encodes one pH calibration into output bytes 0-15 for ISM slot Index-4, with Index from 4 to
    ''' 7. Each value is clamped and scaled as the inverse of its getter, and byte 1 is set to
    ''' &amp;HFF last so that ISMCalBusy turns True.
    ''' </summary>
    Private Sub SaveISMCalibration(ByVal Index As Integer,
                                   ByVal CalpH1 As Single,
                                   ByVal CalmV1 As Single,
                                   ByVal CalpH2 As Single,
                                   ByVal CalmV2 As Single,
                                   ByVal CalTemp As Single,
                                   ByVal CalDate As Date)
        Dim iVal As UShort
        Dim BASEDATE As Date = "1/1/1998 00:00"
        Dim iMin As Long

        If (Index < 4 Or Index >= 8 Or mMutex Is Nothing) Then Exit Sub

        Try
            mMutex.WaitOne()
            mabOutput(0) = CByte(Index - 4) 'index of ISM$ being calibrated
            If (CalpH1 <= -2.0) Then
                iVal = 0
            ElseIf CalpH1 >= 16.0 Then
                iVal = CUShort(&H4000 - 12)     'less 12 is safety factor
            Else
                ' Inverse of ISMCalpH1: 7.0 gives (7+2)/0.0011 = 8181.8, which CUShort rounds to
                ' 8182 and which is stored as 246 and 31.
                iVal = CUShort((CalpH1 + 2.0) / 0.0011)
            End If
            mabOutput(2) = CByte(iVal Mod 256)      'caGain1L
            mabOutput(3) = CByte(iVal \ 256)        'caGain1H
            If CalmV1 <= -819.1 Then
                iVal = 0
            ElseIf CalmV1 >= 819.2 Then
                iVal = &H4000 - 1
            Else
                ' 0 mV gives 819.1/0.1 = 8191, matching the getter's zero point.
                iVal = CUShort((CalmV1 + 819.1) / 0.1)
            End If
            mabOutput(4) = CByte(iVal Mod 256)      'caZero1L
            mabOutput(5) = CByte(iVal \ 256)        'caZero1H
            If CalpH2 <= -2.0 Then
                iVal = 0
            ElseIf CalpH2 >= 16.0 Then
                iVal = CUShort(&H4000 - 12)     'less 12 is safety factor
            Else
                iVal = CUShort((CalpH2 + 2.0) / 0.0011)
            End If
            mabOutput(6) = CByte(iVal Mod 256)      'caGain2L
            mabOutput(7) = CByte(iVal \ 256)        'caGain2H
            If (CalmV2 <= -819.1) Then
                iVal = 0
            ElseIf CalmV2 >= 819.2 Then
                iVal = CUShort(&H4000 - 1)
            Else
                iVal = CUShort((CalmV2 + 819.1) / 0.1)
            End If
            mabOutput(8) = CByte(iVal Mod 256)      'caZero2L
            mabOutput(9) = CByte(iVal \ 256)        'caZero2H
            If (CalTemp <= -50) Then
                iVal = 0
            ElseIf CalTemp >= 150 Then
                iVal = 2000
            Else
                ' 25 degrees gives (25+50)/0.1 = 750, which ISMCalTemp reads back as 25.0.
                iVal = CUShort((CalTemp + 50.0) / 0.1)
            End If
            mabOutput(10) = CByte(iVal Mod 256)     'temperature low byte
            mabOutput(11) = CByte(iVal \ 256)       'temperature high byte
            ' Minutes from BASEDATE are split into whole days and remaining minutes, the layout
            ' ISMCalDate reads; 1530 minutes give 1 day and 90 minutes.
            iMin = DateDiff(DateInterval.Minute, BASEDATE, CalDate)
            iVal = CUShort(iMin \ 1440)
            mabOutput(12) = CByte(iVal Mod 256)
            mabOutput(13) = CByte(iVal \ 256)
            iVal = CUShort(iMin Mod 1440)
            mabOutput(14) = CByte(iVal Mod 256)
            mabOutput(15) = CByte(iVal \ 256)
            mabOutput(1) = &HFF
            mMutex.ReleaseMutex()

        Catch Ex As Exception
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' DO variant with the same slot index and date layout. Offset, a 24-bit slope, pressure and
    ''' temperature go in bytes 2-11. Byte 1 is set to &amp;HFF before the fields are filled, all
    ''' inside one lock.
    ''' </summary>
    Private Sub SaveISMDOCalibration(ByVal Index As Integer,
                                   ByVal CalpAOffset As Single,
                                   ByVal CalSlope As Single,
                                   ByVal CalPres As Single,
                                   ByVal CalTemp As Single,
                                   ByVal CalDate As Date)
        Dim iVal As UShort
        Dim lVal As UInteger
        Dim BASEDATE As Date = "1/1/1998 00:00"
        Dim iMin As Long

        If (Index < 4 Or Index >= 8 Or mMutex Is Nothing) Then Exit Sub

        Try
            mMutex.WaitOne()
            mabOutput(0) = CByte(Index - 4) 'index of ISM$ being calibrated
            mabOutput(1) = &HFF
            If (CalpAOffset <= -8190) Then
                iVal = 0
            ElseIf (CalpAOffset >= 8190) Then
                iVal = CUShort(&H4000 - 10)     'less 10 is safety factor
            Else
                ' Inverse of ISMCalpAOffset: an offset of 0 is stored as 8190.
                iVal = CUShort(CalpAOffset + 8190)
            End If
            mabOutput(2) = CByte(iVal Mod 256)      'caOffestL
            mabOutput(3) = CByte(iVal \ 256)        'caOffsetH
            If (CalSlope <= -10000) Then
                lVal = 0
            ElseIf CalSlope >= (&H4_0000 * 0.1 - 10000 - 0.1) Then
                lVal = CUInt(&H4_0000 - 10)     'less 10 is safety factor
            Else
                ' A slope of 0 gives 100000 = &H0186A0, which the next lines write as bytes 160,
                ' 134 and 1.
                lVal = CUInt((CalSlope + 10000) / 0.1)
            End If
            mabOutput(4) = CByte(lVal Mod 256)      'caSlopeL
            lVal = CUInt(lVal \ 256)
            mabOutput(5) = CByte(lVal Mod 256)      'caSlopeM
            mabOutput(6) = CByte(lVal \ 256)        'caSlopeH
            mabOutput(7) = 0
            ' Pressure is stored unscaled and clamped to 0-16383. ISMCalPress reads the same word
            ' back.
            If (CalPres <= 0) Then
                iVal = 0
            ElseIf CalPres >= 16383 Then
                iVal = 16383
            Else
                iVal = CUShort(CalPres)
            End If
            mabOutput(8) = CByte(iVal Mod 256)
            mabOutput(9) = CByte(iVal \ 256)
            If (CalTemp <= -50) Then
                iVal = 0
            ElseIf CalTemp >= 359.5 Then
                iVal = 3595                         '359.5 max value
            Else
                iVal = CUShort((CalTemp + 50.0) / 0.1)
            End If
            mabOutput(10) = CByte(iVal Mod 256)     'temperature low byte
            mabOutput(11) = CByte(iVal \ 256)       'temperature high byte
            iMin = DateDiff(DateInterval.Minute, BASEDATE, CalDate)
            iVal = CUShort(iMin \ 1440)
            mabOutput(12) = CByte(iVal Mod 256)
            mabOutput(13) = CByte(iVal \ 256)
            iVal = CUShort(iMin Mod 1440)
            mabOutput(14) = CByte(iVal Mod 256)
            mabOutput(15) = CByte(iVal \ 256)
            mMutex.ReleaseMutex()

        Catch Ex As Exception
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' ModIndex selects the module kind: 0-9 map to types 0-9, and 10-14 all map to type 10. Each
    ''' case sizes the input and output buffers and the assignment tables. An index outside 0-14
    ''' matches no case, leaving the arrays unallocated and the type at its default of 0.
    ''' </summary>
    Friend Sub New(ModIndex As Integer, Ctrlr As clsB310Controller)
        Dim iX As Integer

        Try
            ' The mutex is created before anything else because most later members lock on it. A
            ' failure further on is logged and leaves the object partly set up.
            mMutex = New Threading.Mutex
            mbActive = False
            msModInfo = "No info available"
            miRetryCount = 0
            miErrorCount = 0
            moController = Ctrlr
            mabTMFCID = Nothing
            For iX = 0 To 3
                mbSendCal(iX) = False
            Next

            Select Case ModIndex
                Case 0          'GIM, digital PWM, knock sensor and tach inputs
                    msName = "Base Power"
                    miModType = 0
                    meOutputCfg = DOUT_CFG.DOUT_GasMix8
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True
                    ' Type 0 outputs: bytes 0-3 serve the FPWM output, and each SPWM output 2-9
                    ' takes four bytes at (Index-1)*4, so output 9 ends at byte 35.
                    ReDim mabInput(7)      'array to hold inputs
                    For iX = 0 To 7
                        mabInput(iX) = 0
                    Next
                    ReDim mabOutput(35)
                    For iX = 0 To 35
                        mabOutput(iX) = 0
                    Next
                    ReDim mtInAssignments(2)               'assignment structure for each input device.
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_TACH
                    mtInAssignments(0).LpAssgn = -1
                    mtInAssignments(0).LpDevice = ""
                    mtInAssignments(1).DevType = clsB310Loop.InType.IT_TACH
                    mtInAssignments(1).LpAssgn = -1
                    mtInAssignments(1).LpDevice = ""
                    mtInAssignments(2).DevType = clsB310Loop.InType.IT_TACH
                    mtInAssignments(2).LpAssgn = -1
                    mtInAssignments(2).LpDevice = ""
                    ReDim mtOutAssignments(9)
                    mtOutAssignments(0).DevType = clsB310Loop.OutType.OT_FPWM
                    mtOutAssignments(0).LpAssgn = -1
                    mtOutAssignments(0).LpDevice = ""
                    mtOutAssignments(1).DevType = clsB310Loop.OutType.OT_NONE
                    mtOutAssignments(1).LpAssgn = -1
                    mtOutAssignments(1).LpDevice = ""
                    For iX = 2 To 9
                        mtOutAssignments(iX).DevType = clsB310Loop.OutType.OT_SPWM
                        mtOutAssignments(iX).LpAssgn = -1
                        mtOutAssignments(iX).LpDevice = ""
                    Next
                    ReDim mlOutOverrides(9)
                    For iX = 0 To 9
                        ' &H1_0000_0000 marks every output as not overridden.
                        mlOutOverrides(iX) = &H1_0000_0000
                    Next
                Case 1          'pH DO optical
                    msName = "Main pH/DO"
                    miModType = 1
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True
                    ' 112 input bytes hold the four ISM slots at s*26+8 to s*26+31, so the last
                    ' slot ends at byte 109.
                    ReDim mabInput(111)
                    For iX = 0 To 111
                        mabInput(iX) = 0
                    Next
                    ' No output assignments or overrides are created for this type, so
                    ' GetOutputDevices returns Nothing and OutputOverride reports no override.
                    ReDim mabOutput(15)
                    For iX = 0 To 15
                        mabOutput(iX) = 0
                    Next
                    ReDim mtInAssignments(7)               'assignment structure for each input device.
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_PH
                    mtInAssignments(0).LpAssgn = -1
                    mtInAssignments(0).LpDevice = ""
                    mtInAssignments(1).DevType = clsB310Loop.InType.IT_DO
                    mtInAssignments(1).LpAssgn = -1
                    mtInAssignments(1).LpDevice = ""
                    mtInAssignments(2).DevType = clsB310Loop.InType.IT_PH
                    mtInAssignments(2).LpAssgn = -1
                    mtInAssignments(2).LpDevice = ""
                    mtInAssignments(3).DevType = clsB310Loop.InType.IT_DO
                    mtInAssignments(3).LpAssgn = -1
                    mtInAssignments(3).LpDevice = ""
                    mtInAssignments(4).DevType = clsB310Loop.InType.IT_ISM
                    mtInAssignments(4).LpAssgn = -1
                    mtInAssignments(4).LpDevice = ""
                    mtInAssignments(5).DevType = clsB310Loop.InType.IT_ISM
                    mtInAssignments(5).LpAssgn = -1
                    mtInAssignments(5).LpDevice = ""
                    mtInAssignments(6).DevType = clsB310Loop.InType.IT_ISM
                    mtInAssignments(6).LpAssgn = -1
                    mtInAssignments(6).LpDevice = ""
                    mtInAssignments(7).DevType = clsB310Loop.InType.IT_ISM
                    mtInAssignments(7).LpAssgn = -1
                    mtInAssignments(7).LpDevice = ""
                Case 2          'pH conductivity, base level.
                    msName = "Base Level"
                    miModType = 2
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True
                    ' Three 16-bit inputs read by DigitalIn, and three FPWM words written by
                    ' SetFPWM.
                    ReDim mabInput(5)      'array to hold inputs
                    For iX = 0 To 5
                        mabInput(iX) = 0
                    Next
                    ReDim mabOutput(5)
                    For iX = 0 To 5
                        mabOutput(iX) = 0
                    Next
                    ReDim mtInAssignments(2)               'assignment structure for each input device.
                    For iX = 0 To 2
                        mtInAssignments(iX).DevType = clsB310Loop.InType.IT_COND
                        mtInAssignments(iX).LpAssgn = -1
                        mtInAssignments(iX).LpDevice = ""
                    Next
                    ReDim mlOutOverrides(2)
                    For iX = 0 To 2
                        mlOutOverrides(iX) = &H1_0000_0000
                    Next
                Case 3          'GIM, digital PWM, no inputs
                    msName = "Base Gas Mix"
                    miModType = 3
                    mbAuxModule = False
                    mbHasInputs = False
                    mbHasOutputs = True
                    ' A one-byte input array keeps mabInput non-Nothing even though this module
                    ' has no inputs.
                    ReDim mabInput(0)
                    ReDim mabOutput(31)
                    For iX = 0 To 31
                        mabOutput(iX) = 0
                    Next
                    ReDim mtOutAssignments(7)
                    For iX = 0 To 7
                        mtOutAssignments(iX).DevType = clsB310Loop.OutType.OT_SPWM
                        mtOutAssignments(iX).LpAssgn = -1
                        mtOutAssignments(iX).LpDevice = ""
                    Next
                    ReDim mlOutOverrides(7)
                    For iX = 0 To 7
                        mlOutOverrides(iX) = &H1_0000_0000
                    Next
                Case 4              'Digital I/O
                    msName = "Digital I/O"
                    miModType = 4
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True
                    ' 64 output bytes give four bytes to each SPWM output 0-15, at Index*4.
                    ReDim mabInput(15)
                    For iX = 0 To 15
                        mabInput(iX) = 0
                    Next
                    ReDim mabOutput(63)
                    For iX = 0 To 63
                        mabOutput(iX) = 0
                    Next
                    ReDim mtInAssignments(7)
                    For iX = 0 To 7
                        mtInAssignments(iX).DevType = clsB310Loop.InType.IT_DIGITAL
                        mtInAssignments(iX).LpAssgn = -1
                        mtInAssignments(iX).LpDevice = ""
                    Next
                    ReDim mtOutAssignments(15)
                    For iX = 0 To 15
                        mtOutAssignments(iX).DevType = clsB310Loop.OutType.OT_SPWM
                        mtOutAssignments(iX).LpAssgn = -1
                        mtOutAssignments(iX).LpDevice = ""
                    Next
                    ReDim mlOutOverrides(15)
                    For iX = 0 To 15
                        mlOutOverrides(iX) = &H1_0000_0000
                    Next
                Case 5          'main analog I/O
                    msName = "Main Analog I/O"
                    miModType = 5
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True
                    ReDim mabInput(15)
                    For iX = 0 To 15
                        mabInput(iX) = 0
                    Next
                    ReDim mabOutput(15)
                    For iX = 0 To 15
                        mabOutput(iX) = 0
                    Next
                    ' Five input assignments: four analog inputs and the RTD. Eight overrides are
                    ' created, while SetAnalogOut accepts only outputs 0-3; the override setter
                    ' writes any of 0-7 to bytes Dev*2.
                    ReDim mtInAssignments(4)
                    For iX = 0 To 3
                        mtInAssignments(iX).DevType = clsB310Loop.InType.IT_ANALOG
                        mtInAssignments(iX).LpAssgn = -1
                        mtInAssignments(iX).LpDevice = ""
                    Next
                    mtInAssignments(4).DevType = clsB310Loop.InType.IT_RTD
                    mtInAssignments(4).LpAssgn = -1
                    mtInAssignments(4).LpDevice = ""
                    ReDim mtOutAssignments(3)
                    For iX = 0 To 3
                        mtOutAssignments(iX).DevType = clsB310Loop.OutType.OT_ANALOG_I
                        mtOutAssignments(iX).LpAssgn = -1
                        mtOutAssignments(iX).LpDevice = ""
                    Next
                    ReDim mlOutOverrides(7)
                    For iX = 0 To 7
                        mlOutOverrides(iX) = &H1_0000_0000
                    Next
                Case 6          'scale input
                    msName = "Volume Scale"
                    msModInfo = "MT Scale Driver"
                    miModType = 6
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = False
                    ' Four input bytes, exactly what Weight reads as one Single.
                    ReDim mabInput(3)
                    ReDim mtInAssignments(0)
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_MTSCALE
                    mtInAssignments(0).LpAssgn = -1
                    mtInAssignments(0).LpDevice = ""
                    ReDim mabOutput(0)
                    ReDim mlOutOverrides(0)
                    mlOutOverrides(0) = &H1_0000_0000
                Case 7          'not used (Ether pH module)
                    msName = "Not used"
                    msModInfo = "Not Available"
                    miModType = 7
                    mbAuxModule = False
                    mbHasInputs = False
                    mbHasOutputs = False
                    ReDim mabInput(0)
                    ReDim mtInAssignments(0)
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_NONE
                    mtInAssignments(0).LpAssgn = -1
                    mtInAssignments(0).LpDevice = ""
                    ReDim mabOutput(0)
                    ReDim mlOutOverrides(0)
                    mlOutOverrides(0) = &H1_0000_0000
                Case 8          'Optical pH
                    msName = "Opto pH"
                    miModType = 8
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = False
                    ReDim mabInput(11)
                    For iX = 0 To 11
                        mabInput(iX) = 0
                    Next
                    ReDim mabOutput(11)
                    For iX = 0 To 11
                        mabOutput(iX) = 0
                    Next
                    ' Only type 8 allocates the register image and the write queue; the Optop*
                    ' getters and WriteOptopHRegister check for them.
                    ReDim mabPreSensReg(42)
                    For iX = 0 To 42
                        mabPreSensReg(iX) = 0
                    Next
                    ReDim mtInAssignments(0)
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_SSPH
                    mtInAssignments(0).LpAssgn = -1
                    moWriteReqs = New Collection
                Case 9      'Optical DO
                    msName = "Opto DO"
                    miModType = 9
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = False
                    ' The four-channel buffers are fixed-size fields, so they are zeroed here
                    ' rather than resized. mabInput and mabOutput stay unallocated for this type.
                    For iY As Integer = 0 To 3
                        For iX = 0 To 79
                            mabOptoDOProbeInfo(iY, iX) = 0
                        Next
                    Next
                    For iY As Integer = 0 To 3
                        For iX = 0 To 95
                            mabOptoDOInputs(iY, iX) = 0
                        Next
                    Next
                    For iY As Integer = 0 To 3
                        For iX = 0 To 79
                            mabOptoDOCalInfo(iY, iX) = 0
                        Next
                    Next
                    For iY As Integer = 0 To 3
                        For iX = 0 To 53
                            mabOptoDOCalReq(iY, iX) = 0
                        Next
                    Next
                    ReDim mtInAssignments(3)
                    For iY As Integer = 0 To 3
                        mtInAssignments(iY).DevType = clsB310Loop.InType.IT_SSDO
                        mtInAssignments(iY).LpAssgn = -1
                    Next
                Case 10, 11, 12, 13, 14             'digital TMFC
                    ' ModIndex 10 gives "TMFC1" and 14 gives "TMFC5".
                    msName = "TMFC" & (ModIndex - 9)
                    miModType = 10
                    meOutputCfg = DOUT_CFG.DOUT_GasMix8
                    mbAuxModule = False
                    mbHasInputs = True
                    mbHasOutputs = True
                    ReDim mabInput(15)      'array to hold inputs
                    For iX = 0 To 15
                        mabInput(iX) = 0
                    Next
                    ReDim mabOutput(3)
                    For iX = 0 To 3
                        mabOutput(iX) = 0
                    Next
                    ReDim mtInAssignments(1)               'assignment structure for each input device.
                    mtInAssignments(0).DevType = clsB310Loop.InType.IT_DTMFC
                    mtInAssignments(0).LpAssgn = -1
                    mtInAssignments(0).LpDevice = ""
                    mtInAssignments(1).DevType = clsB310Loop.InType.IT_DTMFC
                    mtInAssignments(1).LpAssgn = -1
                    mtInAssignments(1).LpDevice = ""
                    ReDim mtOutAssignments(1)
                    mtOutAssignments(0).DevType = clsB310Loop.OutType.OT_DTMFC
                    mtOutAssignments(0).LpAssgn = -1
                    mtOutAssignments(0).LpDevice = ""
                    mtOutAssignments(1).DevType = clsB310Loop.OutType.OT_DTMFC
                    mtOutAssignments(1).LpAssgn = -1
                    mtOutAssignments(1).LpDevice = ""
                    ReDim mlOutOverrides(1)
                    mlOutOverrides(0) = &H1_0000_0000
                    mlOutOverrides(1) = &H1_0000_0000
                    ' Zero device ID and model number stand for "not yet reported" until the
                    ' Friend setters below are called.
                    miTMFCDeviceID = 0      'Never saw an ID, so clear our ID.
                    miTMFCModelNum = 0
                    mfTMFCCalPress = 10
                    mfTurnDownRatio = 0.0F      'Unknown so far
            End Select
        Catch Ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Ex.ToString & " " & Ex.StackTrace)
            Return
        End Try
    End Sub

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Friend access limits disposal to code in the same assembly.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Logs and drops the mutex reference without closing it. Members that test mMutex for
        ' Nothing then return their defaults.
        If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Disposing clsHdwModule")
        If (mMutex IsNot Nothing) Then mMutex = Nothing
    End Sub

    ''' <summary>
    ''' Returns the internal array itself, so edits callers make to its entries are seen here. Type
    ''' 3 never allocates it, so it returns Nothing there.
    ''' </summary>
    Public Function GetInputDevices() As InpDev()
        Try
            Return mtInAssignments
        Catch ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the internal array. Types 1, 2, 6, 7, 8 and 9 never allocate it, so they get
    ''' Nothing.
    ''' </summary>
    Public Function GetOutputDevices() As OutDev()
        Try
            Return mtOutAssignments
        Catch ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ex.ToString & " " & ex.StackTrace)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores into the 4x6 scratch grid; out-of-range Sens or Param values are ignored, and
    ''' GetISMCalParam returns 0 for them.
    ''' </summary>
    Public Sub SetISMCalParam(ByVal Sens As Integer, ByVal Param As Integer, ByVal Val As Double)
        If (Sens >= 0 And Sens <= 3 And Param >= 0 And Param <= 5) Then
            mdISMCalBuff(Sens, Param) = Val
        End If
    End Sub

    Public Function GetISMCalParam(ByVal Sens As Integer, ByVal Param As Integer) As Double
        If (Sens >= 0 And Sens <= 3 And Param >= 0 And Param <= 5) Then
            Return mdISMCalBuff(Sens, Param)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Same pattern on the 4x14 grid, with Param from 0 to 13.
    ''' </summary>
    Public Sub SetOptoDOCalParam(ByVal Sens As Integer, ByVal Param As Integer, ByVal Val As Double)
        If (Sens >= 0 And Sens <= 3 And Param >= 0 And Param <= 13) Then
            mdOptoDOCalBuff(Sens, Param) = Val
        End If
    End Sub

    Public Function GetOptoDOCalParam(ByVal Sens As Integer, ByVal Param As Integer) As Double
        If (Sens >= 0 And Sens <= 3 And Param >= 0 And Param <= 13) Then
            Return mdOptoDOCalBuff(Sens, Param)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Same pattern on the six-element list, with Param from 0 to 5.
    ''' </summary>
    Public Sub SetPresensCalParam(ByVal Param As Integer, ByVal Val As Double)
        If (Param >= 0 And Param <= 5) Then
            mdPresensCalBuff(Param) = Val
        End If
    End Sub

    Public Function GetPresensCalParam(ByVal Param As Integer) As Double
        If (Param >= 0 And Param <= 5) Then
            Return mdPresensCalBuff(Param)
        End If
        Return 0
    End Function

#End Region

#Region "Internal Methods"
    ''' <summary>
    ''' Friend setters for values reported for the TMFC, read back through the TMFC* properties. The
    ''' constructor starts them at 0, 0, 10 and 0.
    ''' </summary>
    Friend Sub SetTMFCModel(ByVal Value As Integer)
        miTMFCModelNum = Value
    End Sub

    Friend Sub SetTMFCDeviceID(ByVal Value As Long)
        miTMFCDeviceID = Value
    End Sub

    Friend Sub SetTMFCCalPress(ByVal Value As Single)
        mfTMFCCalPress = Value
    End Sub

    Friend Sub SetTMFCTurnDown(ByVal Value As Single)
        mfTurnDownRatio = Value
    End Sub


    ''' <summary>
    ''' Friend setters that other code in the assembly uses to publish link state and counters into
    ''' this object.
    ''' </summary>
    Friend Sub SetActive(ByVal Active As Boolean)
        mbActive = Active
    End Sub

    Friend Sub SetErrors(ByVal Value As Integer)
        miErrorCount = Value
    End Sub

    Friend Sub SetGood(ByVal Value As Integer)
        miGoodCount = Value
    End Sub

    Friend Sub SetRetries(ByVal Value As Integer)
        miRetryCount = Value
    End Sub

    ''' <summary>
    ''' Stores the caller's array reference. The TMFCType setter may later set it to Nothing.
    ''' </summary>
    Friend Sub SetTMFCID(ID As Byte())
        mabTMFCID = ID
    End Sub

    Friend Sub SetBrooksTMFCPV(ByVal PV As Single)
        mfBrooksTMFCPV = PV
    End Sub

    ''' <summary>
    ''' Takes in a fresh block of input bytes. Where it lands depends on the module type and, for
    ''' types 9 and 10, on DOIndex.
    ''' </summary>
    Friend Sub SetInputs(ByVal bArray() As Byte, Optional ByVal DOIndex As Integer = -1)
        Dim iLast As Integer

        Try
            mMutex.WaitOne()
            ' Type 8 outside maintenance mode keeps the new array but filters the reading at bytes
            ' 8-9. A jump of more than 100 is replaced by the previous value for up to 29
            ' consecutive deliveries; the 30th is accepted and resets the count. For example, last
            ' 5000 and new 5200 differ by 200, the count becomes 1, and bytes 8-9 are set back to
            ' 136 and 19.
            If (miModType = 8 And Not moController.MaintenanceMode) Then
                If (miModType = 8) Then iLast = mabInput(9) * 256 + mabInput(8)
                ' The array reference is taken over, so the restore below writes into the caller's
                ' array.
                mabInput = bArray
                If miModType = 8 Then       'added filtering of wild values for opto pH
                    If Math.Abs((mabInput(9) * 256 + mabInput(8)) - iLast) > 100 Then
                        miOutOfRangeCount += 1
                        If (miOutOfRangeCount < 30) Then
                            mabInput(9) = CByte(iLast \ 256)
                            mabInput(8) = CByte(iLast Mod 256)
                        Else
                            miOutOfRangeCount = 0
                        End If
                    Else
                        ' Any delivery within 100 resets the count, so only consecutive jumps
                        ' accumulate toward 30.
                        miOutOfRangeCount = 0
                    End If
                End If
            ElseIf (miModType = 9 And DOIndex >= 0 And DOIndex <= 3) Then
                For X As Integer = 0 To 95
                    mabOptoDOInputs(DOIndex, X) = bArray(X)
                Next
            ElseIf (miModType = 10) Then        'for now
                ' Type 10 places a 4-byte chunk by DOIndex: -1 goes to bytes 0-3, 1 to 4-7, 2 to
                ' 8-11 and 3 to 12-15. DOIndex 0 or any other value stores nothing.
                If (DOIndex = -1) Then          'should only get that on digital Output Config Change
                    For X As Integer = 0 To 3
                        mabInput(X) = bArray(X)
                    Next
                ElseIf (DOIndex = 1) Then
                    For X As Integer = 0 To 3
                        mabInput(X + 4) = bArray(X)
                    Next
                ElseIf (DOIndex = 2) Then
                    For X As Integer = 0 To 3
                        mabInput(X + 8) = bArray(X)
                    Next
                ElseIf (DOIndex = 3) Then
                    For X As Integer = 0 To 3
                        mabInput(X + 12) = bArray(X)
                    Next
                End If
            Else
                mabInput = bArray
            End If
            ' For type 4, the unit type is input byte 0 plus twice byte 2, so 1 and 1 give 3. It
            ' is passed to the controller on every delivery.
            If (miModType = 4) Then     'set unit type for digital I/O module
                Dim iUnitType As Integer

                iUnitType = mabInput(0) + 2 * mabInput(2)
                moController.SetUnitType(iUnitType)
            End If
            mMutex.ReleaseMutex()
            ' Type 2 outputs are recomputed from the stored sensitivities after each delivery.
            ' This runs after ReleaseMutex, and SetFPWM takes the lock itself.
            If (miModType = 2) Then
                Dim iX As Integer

                For iX = 0 To 2
                    SetFPWM(iX, CInt(mfProbeSens(iX)))
                Next
            End If
        Catch Ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Ex.ToString & " " & Ex.StackTrace)
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Type 8 replaces the whole register image with the given array, which must reach byte 42 for
    ''' the getters. Type 9 copies 80 bytes into the calibration row for DOIndex; other types change
    ''' nothing.
    ''' </summary>
    Friend Sub SetRegisters(ByVal bArray() As Byte, Optional ByVal DOIndex As Integer = -1)
        Try
            mMutex.WaitOne()
            If miModType = 8 Then
                mabPreSensReg = bArray
                ' A fresh image with a sample rate below 5 queues register 3 = 30. The pair is
                ' added while the lock is already held.
                If (mabPreSensReg(3) < 5) Then  'make sure sample rate is not too high.  Causes default pscl return
                    Dim iDat(1) As Integer      'and the calibration data not to be read.

                    iDat(0) = 3
                    iDat(1) = 30
                    moWriteReqs.Add(iDat)
                End If
            ElseIf (miModType = 9 And DOIndex >= 0 And DOIndex <= 3) Then
                For X As Integer = 0 To 79
                    mabOptoDOCalInfo(DOIndex, X) = bArray(X)
                Next
            End If
            mMutex.ReleaseMutex()
        Catch Ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Ex.ToString & " " & Ex.StackTrace)
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the output array reference, so the array size becomes that of bArray. The
    ''' calibration data setter uses this to hand over 12 bytes.
    ''' </summary>
    Friend Sub SetOutputs(ByVal bArray() As Byte)
        Try
            mMutex.WaitOne()
            mabOutput = bArray
            mMutex.ReleaseMutex()
        Catch Ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Ex.ToString & " " & Ex.StackTrace)
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Turns the first 16 (types 8 and 10), 14 (type 9) or 20 (others) bytes into the info text.
    ''' For a channel index, it also stores the probe block.
    ''' </summary>
    Friend Sub SetInfo(ByVal bInfo() As Byte, Optional ByVal DOIndex As Integer = -1)
        Dim iX As Integer

        Try
            mMutex.WaitOne()
            Dim Ret As String = ""

            If (miModType = 8 Or miModType = 10) Then
                For iX = 0 To 15
                    Ret &= Chr(bInfo(iX))
                Next
            ElseIf (miModType = 9) Then
                For iX = 0 To 13
                    Ret &= Chr(bInfo(iX))
                Next
            Else
                For iX = 0 To 19
                    Ret &= Chr(bInfo(iX))
                Next
            End If
            msModInfo = Ret
            If (miModType = 0) Then
                Dim sTemp As String
                Dim iTemp As Integer

                ' Mid is 1-based, so this reads characters 16-17 of the info text as a version
                ' number. "03" or higher grows the output array to 44 bytes, keeping the existing
                ' bytes, which SetPMP13MinMax and SetPMP4MinMax require.
                sTemp = Mid(msModInfo, 16, 2)
                iTemp = 0
                If IsNumeric(sTemp) Then iTemp = CInt(sTemp)
                If iTemp >= 3 Then       'must to to version 3 or higher for digital IO module
                    ReDim Preserve mabOutput(43)
                End If
            End If
            ' A channel index of 0-3 also stores the 80-byte probe block and sets that slot's
            ' template byte: 0 when the first byte is 0, 31 otherwise. ISMProbeInfo reports the
            ' same rule.
            If (DOIndex >= 0 And DOIndex <= 3) Then
                For X As Integer = 0 To 79
                    mabOptoDOProbeInfo(DOIndex, X) = bInfo(X)
                Next
                If (bInfo(0) = 0) Then
                    mabISMProbeInfo(DOIndex * 12 + 11) = 0
                Else
                    mabISMProbeInfo(DOIndex * 12 + 11) = 31
                End If
            End If
            mMutex.ReleaseMutex()
        Catch Ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Ex.ToString & " " & Ex.StackTrace)
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Copies at most 48 bytes into the four probe descriptors; a shorter array leaves the
    ''' remaining bytes unchanged. An empty array has a UBound of -1, so nothing is copied.
    ''' </summary>
    Public Sub SetISMInfo(ByVal bInfo() As Byte)
        Dim iMax As Integer
        Dim X As Integer

        iMax = UBound(bInfo)
        If (iMax > 47) Then iMax = 47
        For X = 0 To iMax
            mabISMProbeInfo(X) = bInfo(X)
        Next
    End Sub

    ''' <summary>
    ''' Type 0 accepts only index 0. It writes the raw PWM as a 16-bit word to bytes 0-1, sets byte
    ''' 2 to 1 for one particular DriveMotor string and 0 otherwise, and clears byte 3. Type 2 maps
    ''' a 0-100 percentage through a three-part linear curve times 384 into bytes 2i and 2i+1.
    ''' Overridden outputs are left alone.
    ''' </summary>
    Public Sub SetFPWM(ByVal Index As Integer, ByVal PWM As Integer)
        Try
            Dim iTmp As Integer

            iTmp = PWM

            If miModType = 0 Then
                If (Index < 0 Or Index >= 1) Then Exit Sub
                If mlOutOverrides(Index) < &H1_0000_0000 Then Exit Sub     'output is overridden.
                mMutex.WaitOne()
                mabOutput(0) = CByte(iTmp Mod 256)
                mabOutput(1) = CByte(iTmp \ 256)
                If moController.DriveMotor = "ESM80K-C1" Then
                    mabOutput(2) = 1
                Else
                    mabOutput(2) = 0
                End If
                mabOutput(3) = 0
                mMutex.ReleaseMutex()
            ElseIf miModType = 2 Then      'conductivity module
                If (Index < 0 Or Index >= 3) Then Exit Sub
                If mlOutOverrides(Index) < &H1_0000_0000 Then Exit Sub     'output is overridden.

                mMutex.WaitOne()
                If (PWM > 100) Then iTmp = 100
                If iTmp <= 32 Then      'should be >=32.  Else output is off.
                    ' Worked values: 20 gives (15.626+60)*384 = 29040; 50 gives (14.065+75.72)*384
                    ' = 34477; 100 gives (10+87.4)*384 = 37402 after CInt rounding.
                    iTmp = CInt(((0.7813 * iTmp) + 60) * 384)       '384=8MHz/20.8kHz freq.
                ElseIf iTmp <= 65 Then
                    iTmp = CInt(((0.2813 * iTmp) + 75.72) * 384)
                Else
                    iTmp = CInt(((0.1 * iTmp) + 87.4) * 384)
                End If
                mabOutput(0 + Index * 2) = CByte(iTmp Mod 256)       'FPWM LSByte
                mabOutput(1 + Index * 2) = CByte(iTmp \ 256)         'FPWM MSByte
                mMutex.ReleaseMutex()
            End If
        Catch Ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Ex.ToString & " " & Ex.StackTrace)
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Reads the period word that SetSPWM writes, at the same per-type offsets. Indexes outside the
    ''' type's range return 0.
    ''' </summary>
    Public Function GetSPWMPeriod(ByVal Index As Integer) As Integer
        If (miModType = 0) Then
            If (Index < 2 Or Index >= 10) Then Return 0
            mMutex.WaitOne()
            Dim iVal As Integer = mabOutput(Index * 4 - 4) + mabOutput(Index * 4 - 3) * 256
            mMutex.ReleaseMutex()
            Return iVal
        ElseIf (miModType = 3) Then
            If (Index < 0 Or Index >= 8) Then Return 0
            mMutex.WaitOne()
            Dim iVal As Integer = mabOutput(Index * 4) + mabOutput(Index * 4 + 1) * 256
            mMutex.ReleaseMutex()
            Return iVal
        ElseIf (miModType = 4) Then
            If (Index < 0 Or Index >= 16) Then Return 0
            mMutex.WaitOne()
            Dim iVal As Integer = mabOutput(Index * 4) + mabOutput(Index * 4 + 1) * 256
            mMutex.ReleaseMutex()
            Return iVal
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Converts stored output words back into a percentage, or into the setpoint for type 10. Any
    ''' exception yields 0.
    ''' </summary>
    Public Function GetOutputPct(ByVal Index As Integer) As Single
        Try
            Dim iPeriod As Integer
            Dim iPW As Integer

            If (miModType = 0) Then
                If (Index = 0) Then
                    mMutex.WaitOne()
                    iPW = mabOutput(0) + mabOutput(1) * 256
                    mMutex.ReleaseMutex()
                    ' Words of &H8000 and above are turned into their distance from &H10000, so
                    ' &HFFF0 becomes 16, which gives 1.0 after dividing by 16.
                    If iPW >= &H8000 Then iPW = &H1_0000 - iPW
                    Return CSng(iPW / 16)
                ElseIf (Index >= 2 And Index < 6) Then
                    mMutex.WaitOne()
                    iPeriod = mabOutput(Index * 4 - 4) + mabOutput(Index * 4 - 3) * 256
                    iPW = mabOutput(Index * 4 - 2) + mabOutput(Index * 4 - 1) * 256
                    mMutex.ReleaseMutex()
                    If iPW >= &H8000 Then iPW = &H1_0000 - iPW
                    ' A zero period falls back to pulse width / 16; otherwise a pulse width of
                    ' 2500 over a period of 10000 gives 25.
                    If (iPeriod = 0) Then
                        Return CSng(iPW / 16)
                    Else
                        Return CSng((iPW / iPeriod) * 100)
                    End If
                ElseIf (Index >= 6 And Index < 8) Then
                    mMutex.WaitOne()
                    iPW = mabOutput(Index * 4 - 2) + mabOutput(Index * 4 - 1) * 256
                    mMutex.ReleaseMutex()
                    If iPW >= &H8000 Then iPW = &H1_0000 - iPW
                    ' Outputs 6 and 7 are scaled linearly: a pulse width of 3276 gives
                    ' (3276-655)/26.21 = 100.
                    Return CSng((iPW - 655) / 26.21)
                Else
                    Return 0
                End If
            ElseIf (miModType = 2) Then
                Dim sngRet As Single

                If (Index >= 0 And Index < 3) Then
                    mMutex.WaitOne()
                    sngRet = mabOutput(Index * 2) + mabOutput(Index * 2 + 1) * 256
                    mMutex.ReleaseMutex()
                    ' Dividing by 384 undoes only the final multiply in SetFPWM, so a percentage
                    ' of 100 reads back as 97.4, the curve's inner value.
                    Return sngRet / 384
                Else
                    Return 0
                End If
            ElseIf (miModType = 3) Then
                Dim sngPulseW As Single

                If (Index >= 0 And Index < 8) Then
                    mMutex.WaitOne()
                    iPeriod = mabOutput(Index * 4) + mabOutput(Index * 4 + 1) * 256
                    sngPulseW = mabOutput(Index * 4 + 2) + mabOutput(Index * 4 + 3) * 256
                    mMutex.ReleaseMutex()
                    ' Pulse width over period times 100, at the same offsets SetSPWM uses for type
                    ' 3: period 200 and pulse 50 give 25.
                    Return (sngPulseW / iPeriod) * 100
                Else
                    Return 0
                End If
            ElseIf (miModType = 5) Then
                Dim sngPW As Single

                If (Index >= 0 And Index < 8) Then
                    mMutex.WaitOne()
                    sngPW = mabOutput(Index * 2) + mabOutput(Index * 2 + 1) * 256
                    mMutex.ReleaseMutex()
                    ' 4095, the largest value SetAnalogOut stores, reads back as 100.
                    Return CSng(sngPW / 40.95) 'Return Single Percent (200 Max)
                Else
                    Return 0
                End If
            ElseIf (miModType = 4) Then
                Dim sngPulseW As Single

                If (Index >= 0 And Index < 16) Then
                    mMutex.WaitOne()
                    iPeriod = mabOutput(Index * 4) + mabOutput(Index * 4 + 1) * 256
                    sngPulseW = mabOutput(Index * 4 + 2) + mabOutput(Index * 4 + 3) * 256
                    mMutex.ReleaseMutex()
                    Return (sngPulseW / iPeriod) * 100
                Else
                    Return 0
                End If
            ElseIf (miModType = 10) Then
                Dim B(3) As Byte

                ' Type 10 reports the setpoint: either the big-endian Single that SetDigTMFCOut
                ' wrote to bytes 0-3, or the separate setpoint field for the compared TMFC type.
                If msTMFCType <> "Brooks" Then
                    mMutex.WaitOne()
                    B(3) = mabOutput(0)
                    B(2) = mabOutput(1)
                    B(1) = mabOutput(2)
                    B(0) = mabOutput(3)
                    mMutex.ReleaseMutex()

                    Return BitConverter.ToSingle(B, 0)
                Else
                    Dim fVal As Single

                    mMutex.WaitOne()
                    fVal = mfBrooksTMFCSP
                    mMutex.ReleaseMutex()
                    Return fVal
                End If
            Else
                Return 0
            End If
        Catch Ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Clamps the period to 0-30000 and replaces a pulse width of &amp;H10000 or more with 0, then
    ''' writes the pair as two little-endian words. Type 0 uses outputs 2-9 at byte (Index-1)*4, so
    ''' output 2 fills bytes 4-7; types 3 and 4 use Index*4. Overridden outputs are skipped.
    ''' </summary>
    Public Sub SetSPWM(ByVal Index As Integer, ByVal Period As Integer, ByVal PWM As Integer)
        Try
            Dim iPeriod As Integer

            If (Period > 30000) Then
                iPeriod = 30000
            ElseIf (Period < 0) Then
                iPeriod = 0
            Else
                iPeriod = Period
            End If
            If (PWM >= &H1_0000) Then
                PWM = 0
            End If

            If (miModType = 0) Then
                If (Index < 2 Or Index >= 10) Then                         'valid output on a GIM.
                    Exit Sub
                End If
                If mlOutOverrides(Index) < &H1_0000_0000 Then Exit Sub     'output is overridden.
                mMutex.WaitOne()
                mabOutput(Index * 4 - 4) = CByte(iPeriod Mod 256)          'SPWM LSByte
                mabOutput(Index * 4 - 3) = CByte(iPeriod \ 256)            'SPWM MSByte
                mabOutput(Index * 4 - 2) = CByte(PWM Mod 256)              'PWM LSByte
                mabOutput(Index * 4 - 1) = CByte(PWM \ 256)                'PWM MSByte
                mMutex.ReleaseMutex()
            ElseIf (miModType = 3) Then
                If (Index < 0 Or Index >= 8) Then                          'valid output on a 3 Gas Gas Mix Card.
                    Exit Sub
                End If
                If mlOutOverrides(Index) < &H1_0000_0000 Then Exit Sub     'output is overridden.
                mMutex.WaitOne()
                mabOutput(Index * 4) = CByte(iPeriod Mod 256)              'SPWM LSByte
                mabOutput(Index * 4 + 1) = CByte(iPeriod \ 256)            'SPWM MSByte
                mabOutput(Index * 4 + 2) = CByte(PWM Mod 256)              'PWM LSByte
                mabOutput(Index * 4 + 3) = CByte(PWM \ 256)                'PWM MSByte
                mMutex.ReleaseMutex()
            ElseIf (miModType = 4) Then
                If (Index < 0 Or Index >= 16) Then                          'valid output on a digital I/O card.
                    Exit Sub
                End If
                If mlOutOverrides(Index) < &H1_0000_0000 Then Exit Sub     'output is overridden.
                mMutex.WaitOne()
                mabOutput(Index * 4) = CByte(iPeriod Mod 256)              'SPWM LSByte
                mabOutput(Index * 4 + 1) = CByte(iPeriod \ 256)            'SPWM MSByte
                mabOutput(Index * 4 + 2) = CByte(PWM Mod 256)              'PWM LSByte
                mabOutput(Index * 4 + 3) = CByte(PWM \ 256)                'PWM MSByte
                mMutex.ReleaseMutex()
            End If
        Catch Ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Ex.ToString & " " & Ex.StackTrace)
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Needs the 44-byte output array that SetInfo creates for version 3 or higher on a type 0
    ''' module; otherwise it does nothing. Min and Max go to bytes 36-39, low byte first.
    ''' </summary>
    Public Sub SetPMP13MinMax(ByVal Min As Integer, ByVal Max As Integer)
        If (miModType = 0 And UBound(mabOutput) >= 43) Then
            mMutex.WaitOne()
            mabOutput(36) = CByte(Min Mod 256)
            mabOutput(37) = CByte(Min \ 256)
            mabOutput(38) = CByte(Max Mod 256)
            mabOutput(39) = CByte(Max \ 256)
            mMutex.ReleaseMutex()
        End If
    End Sub

    ''' <summary>
    ''' Same as SetPMP13MinMax, but writes bytes 40-43.
    ''' </summary>
    Public Sub SetPMP4MinMax(ByVal Min As Integer, ByVal Max As Integer)
        If (miModType = 0 And UBound(mabOutput) >= 43) Then
            mMutex.WaitOne()
            mabOutput(40) = CByte(Min Mod 256)
            mabOutput(41) = CByte(Min \ 256)
            mabOutput(42) = CByte(Max Mod 256)
            mabOutput(43) = CByte(Max \ 256)
            mMutex.ReleaseMutex()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same layout and period clamp as SetSPWM, but skips the override check, because this
    ''' is the path the OutputOverride setter uses to force an output. It also has no pulse-width
    ''' limit.
    ''' </summary>
    Private Sub OverrideSPWM(ByVal Index As Integer, ByVal Period As Integer, ByVal PWM As Integer)
        Try
            Dim iPeriod As Integer

            If (Period > 30000) Then
                iPeriod = 30000
            ElseIf (Period < 0) Then
                iPeriod = 0
            Else
                iPeriod = Period
            End If

            If (miModType = 0) Then
                If (Index < 2 Or Index >= 10) Then                         'valid output on a GIM.
                    Exit Sub
                End If
                mMutex.WaitOne()
                mabOutput(Index * 4 - 4) = CByte(iPeriod Mod 256)          'SPWM LSByte
                mabOutput(Index * 4 - 3) = CByte(iPeriod \ 256)            'SPWM MSByte
                mabOutput(Index * 4 - 2) = CByte(PWM Mod 256)              'PWM LSByte
                mabOutput(Index * 4 - 1) = CByte(PWM \ 256)                'PWM MSByte
                mMutex.ReleaseMutex()
            ElseIf (miModType = 3) Then
                If (Index < 0 Or Index >= 8) Then                          'valid output on a 3 Gas Gas Mix Card.
                    Exit Sub
                End If
                mMutex.WaitOne()
                mabOutput(Index * 4) = CByte(iPeriod Mod 256)              'SPWM LSByte
                mabOutput(Index * 4 + 1) = CByte(iPeriod \ 256)            'SPWM MSByte
                mabOutput(Index * 4 + 2) = CByte(PWM Mod 256)              'PWM LSByte
                mabOutput(Index * 4 + 3) = CByte(PWM \ 256)                'PWM MSByte
                mMutex.ReleaseMutex()
            ElseIf (miModType = 4) Then
                If (Index < 0 Or Index >= 16) Then                          'valid output on a digital I/O card.
                    Exit Sub
                End If
                mMutex.WaitOne()
                mabOutput(Index * 4) = CByte(iPeriod Mod 256)              'SPWM LSByte
                mabOutput(Index * 4 + 1) = CByte(iPeriod \ 256)            'SPWM MSByte
                mabOutput(Index * 4 + 2) = CByte(PWM Mod 256)              'PWM LSByte
                mabOutput(Index * 4 + 3) = CByte(PWM \ 256)                'PWM MSByte
                mMutex.ReleaseMutex()
            End If
        Catch Ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Ex.ToString & " " & Ex.StackTrace)
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Clamps the value to 0-4095 and writes outputs 0-3 of a type 5 module as little-endian words
    ''' at bytes 2i; 3000 is stored as 184 and 11.
    ''' </summary>
    Public Sub SetAnalogOut(ByVal Index As Integer, ByVal Value As Integer)
        Try
            Dim iPW As Integer

            If (Value > 4095) Then
                iPW = 4095
            ElseIf (Value < 0) Then
                iPW = 0
            Else
                iPW = Value
            End If
            If (miModType = 5 And (Index >= 0 And Index < 4)) Then
                If (mlOutOverrides(Index) < &H1_0000_0000) Then Exit Sub     'output is overridden.
                mMutex.WaitOne()
                mabOutput(Index * 2) = CByte(iPW Mod 256)        'PWM LSByte
                mabOutput(Index * 2 + 1) = CByte(iPW \ 256)      'PWM MSByte
                mMutex.ReleaseMutex()
            End If
        Catch Ex As Exception
            If (Logger IsNot Nothing) Then Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, Ex.ToString & " " & Ex.StackTrace)
            mMutex.ReleaseMutex()
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Checks only the first override entry. Writes Value as a big-endian Single: 1.0 comes from
    ''' BitConverter as 00 00 80 3F on a little-endian machine and lands in bytes 0-3 as 3F 80 00
    ''' 00. For the compared TMFC type, it updates the separate setpoint instead.
    ''' </summary>
    Public Sub SetDigTMFCOut(ByVal Value As Single)
        Dim bytTMFC(3) As Byte

        If miModType >= 10 And miModType <= 14 And mlOutOverrides(0) >= &H1_0000_0000 Then        'if not overridden
            If (msTMFCType <> "Brooks") Then
                bytTMFC = BitConverter.GetBytes(Value)
                mMutex.WaitOne()
                mabOutput(0) = bytTMFC(3)
                mabOutput(1) = bytTMFC(2)
                mabOutput(2) = bytTMFC(1)
                mabOutput(3) = bytTMFC(0)
                mMutex.ReleaseMutex()
            Else
                mMutex.WaitOne()
                mfBrooksTMFCSP = Value
                mMutex.ReleaseMutex()
            End If
        End If
    End Sub

#End Region

#Region "Friend Properties"
    ''' <summary>
    ''' Returns the stored override, or the no-override marker when the array is missing or Dev is
    ''' out of range.
    ''' </summary>
    Public Property OutputOverride(ByVal Dev As Integer) As Long
        Get
            If (mlOutOverrides Is Nothing) Then Return &H1_0000_0000
            If (Dev >= 0 And Dev <= UBound(mlOutOverrides)) Then
                Return mlOutOverrides(Dev)
            Else
                Return &H1_0000_0000
            End If
        End Get
        Set(ByVal value As Long)
            ' Stores the value when Dev is in range, then applies it at once. The marker value
            ' ends the override; for type 0 outputs 2-9, ending it also forces period 10000 with
            ' pulse width 0. Any lower value is split into a period (the Int of value / &H10000)
            ' and a pulse width (value Mod &H10000), so 655362500 gives period 10000 and pulse
            ' width 2500.
            Dim iPeriod As Integer

            If (mlOutOverrides Is Nothing) Then Exit Property

            If (Dev >= 0 And Dev <= UBound(mlOutOverrides)) Then
                mlOutOverrides(Dev) = value
            End If
            If value >= &H1_0000_0000 Then
                If miModType = 0 And Dev >= 2 And Dev <= 9 Then
                    OverrideSPWM(Dev, 10000, 0)
                End If
                Exit Property
            End If

            Select Case miModType
                Case 0
                    ' Type 0 outputs 0 and 1 both write the FPWM word at bytes 0-1 from the low 16
                    ' bits, with byte 2 set from DriveMotor as in SetFPWM.
                    If (Dev < 2) Then
                        mMutex.WaitOne()
                        iPeriod = CInt(value Mod &H1_0000)
                        mabOutput(0) = CByte(iPeriod Mod 256)      'PWM LSByte
                        mabOutput(1) = CByte(iPeriod \ 256)        'PWM MSByte
                        If moController.DriveMotor = "ESM80K-C1" Then
                            mabOutput(2) = 1
                        Else
                            mabOutput(2) = 0
                        End If
                        mabOutput(3) = 0
                        mMutex.ReleaseMutex()
                    ElseIf (Dev >= 2 And Dev <= 9) Then
                        iPeriod = CInt(Int(value / &H1_0000))
                        OverrideSPWM(Dev, iPeriod, CInt(value Mod &H1_0000))
                    End If
                ' Type 1 never reaches this branch, because its override array is not allocated
                ' and the setter exits earlier.
                Case 1              'for pH/DO ISM module
                Case 2          'pH conductivity module output only 3 FPWMs.
                    ' Type 2 writes the low 16 bits times 384 straight to the FPWM word, skipping
                    ' SetFPWM's curve; 90 becomes 34560.
                    If Dev >= 0 And Dev < 3 Then
                        mMutex.WaitOne()
                        iPeriod = CInt(value Mod &H1_0000)
                        iPeriod = iPeriod * 384
                        mabOutput(0 + Dev * 2) = CByte(iPeriod Mod 256)       'FPWM LSByte
                        mabOutput(1 + Dev * 2) = CByte(iPeriod \ 256)        'FPWM MSByte
                        mMutex.ReleaseMutex()
                    End If
                Case 3
                    If (Dev >= 0 And Dev < 8) Then
                        iPeriod = CInt(Int(value / &H1_0000))
                        OverrideSPWM(Dev, iPeriod, CInt(value Mod &H1_0000))
                    End If
                Case 4
                    If (Dev >= 0 And Dev < 16) Then
                        iPeriod = CInt(Int(value / &H1_0000))
                        OverrideSPWM(Dev, iPeriod, CInt(value Mod &H1_0000))
                    End If
                    ' On type 4, forcing output 0 to a zero pulse width also calls the
                    ' controller's ResetHtrHighTemp.
                    If Dev = 0 And (value Mod &H1_0000) = 0 Then
                        moController.ResetHtrHighTemp()
                    End If
                Case 5
                    If (Dev >= 0 And Dev < 8) Then
                        mMutex.WaitOne()
                        ' Type 5 treats the low 16 bits as a percentage times 40.95: 50 gives
                        ' 2047.5, which CInt rounds to the even value 2048.
                        iPeriod = CInt((CSng(value Mod &H1_0000) * 40.95))
                        mabOutput(Dev * 2) = CByte(iPeriod Mod 256)      'PWM LSByte
                        mabOutput(Dev * 2 + 1) = CByte(iPeriod \ 256)    'PWM MSByte
                        mMutex.ReleaseMutex()
                    End If
                ' Type 10 converts the low 16 bits to a Single setpoint and stores it as
                ' SetDigTMFCOut does, so an override of 25 sends 25.0.
                Case 10             'digital TMFC Master Channel
                    Dim bytTMFC(3) As Byte

                    If (miModType >= 10 And miModType <= 14) Then
                        If msTMFCType <> "Brooks" Then
                            bytTMFC = BitConverter.GetBytes(CSng(value Mod &H1_0000))
                            mMutex.WaitOne()
                            mabOutput(0) = bytTMFC(3)
                            mabOutput(1) = bytTMFC(2)
                            mabOutput(2) = bytTMFC(1)
                            mabOutput(3) = bytTMFC(0)
                            mMutex.ReleaseMutex()
                        Else
                            mMutex.WaitOne()
                            mfBrooksTMFCSP = CSng(value Mod &H1_0000)
                            mMutex.ReleaseMutex()
                        End If
                    End If
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Returns the little-endian word for Dev at bytes 2*Dev and 2*Dev+1, or 0 if the array is too
    ''' short. Type 5 input 6 is the exception: bytes 12-15 are read as a 32-bit integer in machine
    ''' byte order.
    ''' </summary>
    Public ReadOnly Property RawInput(ByVal Dev As Integer) As Integer
        Get
            If mabInput Is Nothing Then Return 0
            If miModType = 5 And Dev = 6 Then
                Return BitConverter.ToInt32(mabInput, 12)
            ElseIf UBound(mabInput) < (Dev * 2 + 1) Then
                Return 0
            End If
            Return mabInput(Dev * 2) + 256 * mabInput(Dev * 2 + 1)
        End Get
    End Property


#End Region

End Class
