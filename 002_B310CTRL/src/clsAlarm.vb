''' <summary>
''' Holds one alarm record: the loop it came from, its source type, its value, and the times it was
''' raised, returned to normal and acknowledged. The public constructor stamps the raise time with
''' the current time and leaves the other two times at Date.MinValue. The Friend setters let code in
''' the same assembly rebuild an alarm field by field, starting from the empty constructor. Outside
''' callers can only read the fields or call Acknowledge.
''' </summary>
Public Class clsAlarm
    ' Representation of an alarm - it's source loop, the source type, and the value

    Private miLpNum As Integer
    Private meAlmType As clsB310Loop.AlarmSource
    Private mdTimeStamp As Date
    Private mdNormal As Date
    Private mdAck As Date
    Private mfValue As Single

    Public ReadOnly Property LpNumber() As Integer
        Get
            LpNumber = miLpNum
        End Get
    End Property

    Public ReadOnly Property AlmType() As clsB310Loop.AlarmSource
        Get
            AlmType = meAlmType
        End Get
    End Property

    Public ReadOnly Property Value() As Single
        Get
            Value = mfValue
        End Get
    End Property

    Public ReadOnly Property TimeStamp() As Date
        Get
            TimeStamp = mdTimeStamp
        End Get
    End Property

    Public ReadOnly Property NormalTime() As Date
        Get
            NormalTime = mdNormal
        End Get
    End Property

    Public ReadOnly Property AckTime() As Date
        Get
            AckTime = mdAck
        End Get
    End Property

    Friend Sub SetLpNum(ByVal Num As Integer)
        miLpNum = Num
    End Sub

    Friend Sub SetAlmType(ByVal Typ As Integer)
        ' CType does not check the range, so an Integer with no matching AlarmSource member is
        ' stored unchanged.
        meAlmType = CType(Typ, clsB310Loop.AlarmSource)
    End Sub

    Friend Sub SetAlmVal(ByVal Val As Single)
        mfValue = Val
    End Sub

    Friend Sub SetAlmTime(ByVal D As Date)
        mdTimeStamp = D
    End Sub

    Friend Sub SetNormalTime(ByVal D As Date)
        mdNormal = D
    End Sub

    Friend Sub SetAckTime(ByVal D As Date)
        mdAck = D
    End Sub

    ''' <summary>
    ''' Unlike SetNormalTime, this uses the current clock, not a value passed in.
    ''' </summary>
    Friend Sub SetNormal()
        mdNormal = Date.Now()
    End Sub

    Public Sub Acknowledge() 'For use in Host computers
        mdAck = Date.Now()
    End Sub

    ''' <summary>
    ''' All fields keep their defaults: LpNumber is 0 and all three times are Date.MinValue, the
    ''' same as an alarm not yet normalized or acknowledged.
    ''' </summary>
    Friend Sub New()
        ' Empty constructor for the unusual case of the PC controller without PB and Valve modules
    End Sub
    Public Sub New(ByVal LpNum As Integer, ByVal AlmType As clsB310Loop.AlarmSource, ByVal Value As Single)
        Me.meAlmType = AlmType
        Me.miLpNum = LpNum
        Me.mfValue = Value
        Me.mdTimeStamp = Date.Now()
        ' Date.MinValue here means the alarm has not yet returned to normal or been acknowledged.
        Me.mdNormal = Date.MinValue
        Me.mdAck = Date.MinValue

    End Sub

End Class
