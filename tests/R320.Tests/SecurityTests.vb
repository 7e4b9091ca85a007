Imports System.IO

''' <summary>
''' Logon, new user, change password and security on/off, through clsSecurity and clsUserInfo on
''' Active\SecurityInfo.dat under PublicData.WRITEDRIVE, as MainWindow and the settings panel use them.
''' </summary>
Public Class SecurityTests
    Implements IDisposable

    Private ReadOnly mDir As String

    Public Sub New()
        mDir = Path.Combine(Path.GetTempPath(), "r320sec" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Path.Combine(mDir, "Active"))
        PublicData.WRITEDRIVE = mDir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mDir, True)
    End Sub

    Private ReadOnly Property DatFile As String
        Get
            Return PublicData.WRITEDRIVE & "Active\SecurityInfo.dat"
        End Get
    End Property

    <Fact>
    Public Sub LogonAndChangePasswordGoThroughSecurityInfoDat()
        ' First start: no file, the default Admin is logged on and security is off.
        Dim sec As New clsSecurity
        Assert.False(sec.Enabled)
        Assert.Equal(0, sec.CurrentUser.PrivilegeLevel)

        ' Adding a user (security tab) writes every user as a 64-byte record.
        sec.AddUser("bob", "pw1", PublicData.PRIV.OPERATOR)
        Dim bytes As Byte() = File.ReadAllBytes(DatFile)
        Assert.Equal(2 * 64, bytes.Length)
        Assert.Equal(CByte(Asc("B") + 128), bytes(64))
        Assert.Equal(CByte(20 + 128), bytes(64 + 48))

        ' Next start reads the file: security is on and nobody is logged on.
        sec = New clsSecurity
        Assert.True(sec.Enabled)
        Assert.Null(sec.CurrentUser)
        Assert.Null(sec.Logon("bob", "wrong"))
        Dim user As clsUserInfo = sec.Logon("Bob", "pw1")
        Assert.NotNull(user)
        Assert.Equal(CInt(PublicData.USERLEVELS.OPERATOR), user.PrivilegeLevel)

        ' Change password as MainWindow does it: AddUser with the same name and level.
        sec.AddUser(user.UserName, "pw2", user.PrivilegeLevel)
        sec = New clsSecurity
        Assert.Null(sec.Logon("bob", "pw1"))
        Assert.Equal("BOB", sec.Logon("bob", "pw2").UserName)
        sec.LogOff()
        Assert.Null(sec.CurrentUser)
    End Sub

    <Fact>
    Public Sub SwitchingSecurityOffKeepsTheUsersInTheBackupFile()
        Dim sec As New clsSecurity
        sec.AddUser("ann", "pw", PublicData.PRIV.SUPERVISOR)
        sec = New clsSecurity
        ' Only an administrator may switch security; a supervisor's attempt changes nothing.
        sec.Logon("ann", "pw")
        sec.Enabled = False
        Assert.True(sec.Enabled)
        Assert.True(File.Exists(DatFile))

        sec.Logon("admin", "ADMIN")
        sec.Enabled = False
        Assert.False(File.Exists(DatFile))
        Assert.True(File.Exists(PublicData.WRITEDRIVE & "Active\SecurityInfo.bak"))
        Assert.False(New clsSecurity().Enabled)

        sec.Enabled = True
        Assert.True(File.Exists(DatFile))
        Dim again As New clsSecurity
        Assert.True(again.Enabled)
        Assert.Equal(CInt(PublicData.PRIV.SUPERVISOR), again.Logon("ann", "pw").PrivilegeLevel)
    End Sub

    <Fact>
    Public Sub SecurityCanBeSwitchedWhileABackupFileIsLeft()
        Dim sec As New clsSecurity
        sec.AddUser("ann", "pw", PublicData.PRIV.SUPERVISOR)
        sec = New clsSecurity
        sec.Logon("admin", "ADMIN")
        sec.Enabled = False
        ' A user added while security is off writes the file again beside the backup, so the next
        ' start has security on, and switching it off meets the backup.
        sec.AddUser("bob", "pw", PublicData.PRIV.OPERATOR)
        sec = New clsSecurity
        sec.Logon("admin", "ADMIN")
        sec.Enabled = False
        Assert.False(sec.Enabled)

        sec.AddUser("carl", "pw", PublicData.PRIV.OPERATOR)
        sec.Enabled = True
        Assert.True(sec.Enabled)
        Assert.Equal(CInt(PublicData.PRIV.SUPERVISOR), New clsSecurity().Logon("ann", "pw").PrivilegeLevel)
    End Sub

    <Fact>
    Public Sub ALongUserNameKeepsThePassword()
        Dim name As String = "CELL CULTURE LAB NIGHT SHIFT OPERATOR"
        Dim sec As New clsSecurity
        sec.AddUser(name, "pw1", PublicData.PRIV.OPERATOR)
        ' The record holds the first 32 characters of the name.
        Assert.NotNull(New clsSecurity().Logon(name.Substring(0, 32), "pw1"))
    End Sub

    <Fact>
    Public Sub AUserWithAnAccentedLetterIsSavedAndReadBack()
        Dim sec As New clsSecurity
        sec.AddUser("josé", "café1", PublicData.PRIV.OPERATOR)
        Assert.Equal("JOSÉ", New clsSecurity().Logon("José", "café1").UserName)
    End Sub

    <Fact>
    Public Sub TheResetLogonTakesItsPairFromTheSettings()
        Dim sec As New clsSecurity
        sec.AddUser("ann", "pw", PublicData.PRIV.SUPERVISOR)
        Dim builtIn As String = My.Settings.ResetPassword
        ' A site that sets its own reset password in R320.exe.config.
        My.Settings("ResetPassword") = "site reset 1"
        Try
            sec = New clsSecurity
            Assert.Null(sec.Logon(My.Settings.ResetUser, builtIn))
            Assert.True(sec.Enabled)
            Assert.Equal(CInt(PublicData.PRIV.SUPERVISOR), New clsSecurity().Logon("ann", "pw").PrivilegeLevel)

            ' The site's pair still resets: users and files gone, security off, Admin logged on.
            Assert.Equal("Admin", sec.Logon(My.Settings.ResetUser, "site reset 1").UserName)
            Assert.False(sec.Enabled)
            Assert.False(File.Exists(DatFile))
        Finally
            My.Settings.Reload()
        End Try
    End Sub
End Class
