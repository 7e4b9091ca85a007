Option Strict On
Option Explicit On
Public Class clsSecurity
    ''' <summary>
    ''' This collection contains all system users.
    ''' </summary>
    Dim m_Users As New Collection
    ''' <summary>
    ''' Holds the logged on user to the system.
    ''' </summary>
    Dim m_CurrentUser As clsUserInfo
    ''' <summary>
    ''' Name of the security information file.
    ''' </summary>
    Dim m_File As String
    ''' <summary>
    ''' Name of the backup security information file.
    ''' </summary>
    Dim m_BkFile As String
    ''' <summary>
    ''' Holds the flag to indicate the security should be enforced.
    ''' </summary>
    Private m_Enabled As Boolean


    Sub New()
        m_File = PublicData.WRITEDRIVE & "Active\SecurityInfo.dat"
        m_BkFile = PublicData.WRITEDRIVE & "Active\SecurityInfo.bak"
        If System.IO.File.Exists(m_File) Then
            ReadSecurityFile(m_File)
            m_CurrentUser = Nothing
            m_Enabled = True
        Else
            Dim ui As New clsUserInfo("Admin", "ADMIN", 0, True)
            m_Users.Add(ui, "ADMIN")
            m_CurrentUser = ui
            m_Enabled = False
        End If
    End Sub


    Private Sub ReadSecurityFile(ByVal FilePath As String)
        Dim fs As System.IO.FileStream
        Dim bBuff(63) As Byte
        Dim iNum As Integer
        Dim ui As clsUserInfo
        Dim b As Boolean

        b = False

        Try
            fs = System.IO.File.Open(FilePath, IO.FileMode.Open)

            Do
                iNum = fs.Read(bBuff, 0, 64)
                If iNum = 64 Then
                    ui = New clsUserInfo(bBuff)
                    m_Users.Add(ui, UCase(ui.UserName))
                    b = True
                End If
            Loop While iNum = 64

            fs.Close()

            If Not b Then
                ui = New clsUserInfo("Admin", "ADMIN", 0, True)
                m_Users.Add(ui, "ADMIN")
                m_CurrentUser = ui
                m_Enabled = False
            End If
        Catch ex As Exception
            'Log this
        End Try
    End Sub


    Public Sub WriteSecurityFile()
        Dim fs As System.IO.FileStream
        Dim ui As clsUserInfo

        'delete the existing file
        If System.IO.File.Exists(m_File) Then
            System.IO.File.Delete(m_File)
        End If

        fs = System.IO.File.Create(m_File)

        For Each ui In m_Users
            fs.Write(ui.FillBuff(), 0, 64)
        Next

        fs.Close()
    End Sub


    Public Sub AddUser(ByVal Name As String, ByVal PW As String, ByVal PL As Integer)
        Dim ui As clsUserInfo

        Try
            ui = CType(m_Users(UCase(Name)), clsUserInfo)
        Catch ex As Exception
            'Log this
            ui = Nothing
        End Try

        If ui Is Nothing Then
            ui = New clsUserInfo(UCase(Name), PW, PL, False)
            m_Users.Add(ui, UCase(Name))
        Else
            ui.Password = PW
            ui.PrivilegeLevel = PL
            ui.DefUser = False
        End If

        WriteSecurityFile()
    End Sub


    Public Sub RemoveUser(ByVal Name As String)
        Dim ui As clsUserInfo

        Try
            ui = CType(m_Users(UCase(Name)), clsUserInfo)
        Catch ex As Exception
            'Log this
            ui = Nothing
        End Try

        If Not ui Is Nothing Then
            'User was found, remove them
            m_Users.Remove(UCase(Name))
            WriteSecurityFile()
        End If
    End Sub

    Public ReadOnly Property CurrentUser() As clsUserInfo
        Get
            Return m_CurrentUser
        End Get
    End Property

    Public Function Logon(ByVal User As String, ByVal PW As String) As clsUserInfo
        Dim ui As clsUserInfo
        Dim bDefaultLogin As Boolean
        'Function returns Nothing if login fails

        m_CurrentUser = Nothing

        'reset logon for a lost admin password: the pair is a setting of R320.exe.config, so a site can change it
        bDefaultLogin = (User = My.Settings.ResetUser) And (PW = My.Settings.ResetPassword)
        If bDefaultLogin Then
            If System.IO.File.Exists(m_File) = True Then
                System.IO.File.Delete(m_File) 'recreate the file
            End If
            If System.IO.File.Exists(m_BkFile) = True Then
                System.IO.File.Delete(m_BkFile)
            End If
            ui = New clsUserInfo("Admin", "ADMIN", 0, True)
            m_Users.Clear()
            m_Users.Add(ui, "ADMIN")
            m_CurrentUser = ui
            m_Enabled = False
        Else
            'Search for user
            Try
                ui = CType(m_Users(UCase(User)), clsUserInfo)

                If Not ui Is Nothing Then
                    If PW = ui.Password Then
                        'USER WAS FOUND
                        m_CurrentUser = ui
                    End If
                End If
            Catch ex As Exception
                'Log this
            End Try
        End If

        Logon = m_CurrentUser
    End Function


    Public Sub LogOff()
        'Functionality left to call code
        m_CurrentUser = Nothing

    End Sub


    Public Sub ChangePermissionLevel(ByVal User As String, ByVal PL As Integer)
        Dim ui As clsUserInfo

        Try
            ui = CType(m_Users(UCase(User)), clsUserInfo)
        Catch ex As Exception
            'Log this
            ui = Nothing
        End Try

        If Not ui Is Nothing Then
            ui.PrivilegeLevel = PL
            WriteSecurityFile()
        End If
    End Sub

    Public Function GetUserByName(ByVal Name As String) As clsUserInfo
        Dim ui As clsUserInfo

        ui = Nothing

        Try
            ui = CType(m_Users(UCase(Name)), clsUserInfo)
        Catch ex As Exception
            'Log this
            GetUserByName = Nothing
            Exit Function
        End Try

        GetUserByName = ui
    End Function


    Public Property Enabled() As Boolean
        Get
            Return (m_Enabled)
        End Get

        Set(ByVal Value As Boolean)
            If m_CurrentUser.PrivilegeLevel = USERLEVELS.ADMINSTRATOR Then
                'Allow enable/disable if a member of Admin group
                If Value And Not m_Enabled Then
                    'security being enabled
                    'see if backup file exists
                    If System.IO.File.Exists(m_BkFile) Then
                        'copy backup file to new security file
                        System.IO.File.Copy(m_BkFile, m_File, True)
                        System.IO.File.Delete(m_BkFile)
                        m_Users = Nothing
                        m_Users = New Collection
                        ReadSecurityFile(m_File)
                    End If
                ElseIf m_Enabled And Not Value Then
                    'security being disabled
                    If System.IO.File.Exists(m_File) Then
                        System.IO.File.Copy(m_File, m_BkFile, True)
                        System.IO.File.Delete(m_File)
                    End If
                End If
                m_Enabled = Value
            End If
        End Set
    End Property

    Public ReadOnly Property Users() As Collection
        Get
            Return m_Users
        End Get
    End Property

End Class
