Option Strict On
Option Explicit On
Public Class clsUserInfo
    ''' <summary>
    ''' User name
    ''' </summary>
    Dim m_Name As String

    ''' <summary>
    ''' Password associated with this user
    ''' </summary>
    Dim m_PW As String

    ''' <summary>
    ''' Security level for this user
    ''' </summary>
    Dim m_PL As Integer

    ''' <summary>
    ''' Flag to indicate if this is a default user.
    ''' </summary>
    Dim m_Def As Boolean

    Sub New(ByVal Name As String, ByVal PW As String, ByVal PL As Integer, ByVal Def As Boolean)
        'creates a new user
        m_Name = Name
        m_PW = PW
        m_PL = PL
        m_Def = Def
    End Sub


    Sub New(ByVal bBuff() As Byte)
        'creates a user property from a byte buffer
        Dim i As Integer
        Dim strName As String
        Dim strPW As String

        strName = ""
        strPW = ""

        i = 0

        'get user name
        While i < 32 And bBuff(i) <> 128
            strName = strName & Chr((bBuff(i) + 128) Mod 256)
            i = i + 1
        End While
        m_Name = strName

        'get password
        i = 32
        While i < 48 And bBuff(i) <> 128
            strPW = strPW & Chr((bBuff(i) + 128) Mod 256)
            i = i + 1
        End While
        m_PW = strPW

        'get PL
        m_PL = bBuff(48) - 128

        m_Def = False
    End Sub


    Public Function FillBuff() As Byte()
        'this function returns a byte buffer 
        'representing this user
        Dim bVal(63) As Byte
        Dim i As Integer

        For i = 0 To 63
            bVal(i) = 128
        Next

        For i = 0 To Math.Min(Len(m_Name), 32) - 1
            bVal(i) = CByte((Asc(Mid(m_Name, i + 1, 1)) + 128) Mod 256)
        Next

        For i = 0 To Math.Min(Len(m_PW), 16) - 1
            bVal(i + 32) = CByte((Asc(Mid(m_PW, i + 1, 1)) + 128) Mod 256)
        Next

        bVal(48) = CByte(m_PL + 128)

        Return bVal

    End Function

    Public Property UserName() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_PW
        End Get
        Set(ByVal Value As String)
            m_PW = Value
        End Set
    End Property

    Public Property PrivilegeLevel() As Integer
        Get
            Return m_PL
        End Get
        Set(ByVal Value As Integer)
            m_PL = Value
        End Set
    End Property

    Public Property DefUser() As Boolean
        Get
            DefUser = m_Def
        End Get
        Set(ByVal Value As Boolean)
            m_Def = Value
        End Set
    End Property

End Class
