Imports System.Collections
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Threading
Imports BF315OPCProvider

''' <summary>
''' clsBF315Unit as a client of a unit's XML-DA service: http://address/R320XMLSvr/opcxmldaserver.asmx
''' served by the IIS stand-in, whose web service reaches an OPC DA item table that this test serves
''' over Remoting (as the unit's server does).
''' </summary>
<Collection("R320 unit")>
Public Class UnitXmlDaTests
    Implements IDisposable

    Private ReadOnly UnitAddress As String = "127.0." & New Random().Next(1, 255) & "." & New Random().Next(2, 255)

    ''' <summary>The unit's items: values by handle, writes recorded.</summary>
    Private Class ItemTable
        Inherits OPCDeviceInterface
        Public ReadOnly Values As New Hashtable
        Public ReadOnly Written As New Hashtable
        Public Overrides Function ReadValue(ByVal Handle As Long) As Object
            SyncLock Values
                Return Values(Handle)
            End SyncLock
        End Function
        Public Overrides Function WriteValue(ByVal Handle As Long, ByVal Value As Object) As Boolean
            SyncLock Values
                Values(Handle) = Value
                Written(Handle) = Value
            End SyncLock
            Return False
        End Function
    End Class

    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "r320xmlda" & Guid.NewGuid().ToString("N"))
    Private mIis As Process
    Private mChannel As TcpChannel

    Public Sub New()
        Directory.CreateDirectory(mDir)
        PublicData.EvLogger = New clsQUAVOVEXEventLogger(Path.Combine(mDir, "ClientEventLog.log"), "R320 test - ")
        PublicData.EvLogger.FilterLevel = clsQUAVOVEXEventLogger.LogType.DEBUG
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mIis IsNot Nothing Then
            Try
                mIis.Kill()
            Catch ex As Exception
            End Try
            mIis.WaitForExit(5000)
        End If
        If mChannel IsNot Nothing Then ChannelServices.UnregisterChannel(mChannel)
        Try
            Directory.Delete(mDir, True)
        Catch ex As Exception
        End Try
    End Sub

    Private Function ServeItems(ByVal table As ItemTable) As Integer
        Dim props As New Hashtable
        props("port") = 0
        props("bindTo") = "127.0.0.1"
        props("name") = "r320test"
        mChannel = New TcpChannel(props, Nothing, New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = Runtime.Serialization.Formatters.TypeFilterLevel.Full})
        ChannelServices.RegisterChannel(mChannel, False)
        RemotingConfiguration.RegisterWellKnownServiceType(GetType(clsOPCConnection), "BF315OPCProvider", WellKnownObjectMode.Singleton)
        Dim uri As String = mChannel.GetUrlsForUri("BF315OPCProvider")(0)
        Return New Uri(uri).Port
    End Function

    Private Sub StartWebService(ByVal opcPort As Integer)
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim iis As String = Path.Combine(mDir, "iis")
        Directory.CreateDirectory(iis)
        For Each f As String In {"IIS.exe", "xmldanet.dll", "OPCDA.NET.dll", "BF315OPCProvider.dll"}
            File.Copy(Path.Combine(here, f), Path.Combine(iis, f))
        Next
        File.WriteAllText(Path.Combine(iis, "IIS.exe.config"),
            "<?xml version=""1.0""?><configuration><appSettings>" &
            "<add key=""Address"" value=""" & UnitAddress & """/><add key=""Port"" value=""80""/>" &
            "<add key=""OpcDaServerUrl"" value=""opcda://127.0.0.1/BF315OPCProvider""/>" &
            "</appSettings></configuration>")
        Dim app As String = Path.Combine(mDir, "R320XMLSvr")
        Directory.CreateDirectory(app)
        File.Copy(FindRepoFile("006_opcxml/src/opcxml/OpcXmlDaServer.asmx"), Path.Combine(app, "OpcXmlDaServer.asmx"))
        File.WriteAllText(Path.Combine(mDir, "iis-state.xml"),
            "<iis><site name=""Default Web Site""><application path=""/R320XMLSvr"" physicalPath=""" & app & """>" &
            "<virtualDirectory path=""/"" physicalPath=""" & app & """/></application></site></iis>")

        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(iis, "IIS.exe") & """")
        psi.WorkingDirectory = mDir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("IISSTUB_DIR") = mDir
        psi.EnvironmentVariables("OPCDA_PORT") = CStr(opcPort)
        mIis = Process.Start(psi)
        mIis.BeginOutputReadLine()
        mIis.BeginErrorReadLine()
        For i As Integer = 1 To 100
            Try
                Using c As New TcpClient(UnitAddress, 80)
                End Using
                Exit Sub
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New Exception("IIS stand-in did not start")
    End Sub

    Private Shared Function FindRepoFile(ByVal rel As String) As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do While d IsNot Nothing
            If File.Exists(Path.Combine(d.FullName, rel)) Then Return Path.Combine(d.FullName, rel)
            d = d.Parent
        Loop
        Return Path.Combine("/work/main", rel)
    End Function

    <Fact>
    Public Sub UnitConnectsThroughTheXmlDaService()
        Dim table As New ItemTable
        Dim prov As clsOPCProvider = New clsOPCConnection().Provider
        table.Values(1L) = "V9.9 test"
        prov.AddItem("BF315.SoftwareVersion", 1L, 1, table)
        table.Values(2L) = 30.0F
        prov.AddItem("BF315.Loop1.SP", 2L, 3, table)
        ' The controller configuration file, as the unit's server hands it out.
        table.Values(3L) = New clsControlCfgBuilder().ToXmlString()
        prov.AddItem("BF315.ConfigFile", 3L, 3, table)
        StartWebService(ServeItems(table))

        Dim unit As New clsBF315Unit(UnitAddress, "Quavovex.BF315.1")
        Try
            ' The unit's server registers every item the unit subscribes to; here the names are
            ' taken from the unit's own subscription lists, with the defaults of the configuration.
            Dim t0 As Date = Date.Now.AddSeconds(20)
            Dim defaults As New clsControlCfgBuilder
            Dim handle As Long = 100
            For Each grp As String In {"moUnitCfgGrp", "moLoopCfgGrp", "moTMFCHdwGrp", "moStatGrp"}
                Dim fld = GetType(clsBF315Unit).GetField(grp, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Do While fld.GetValue(unit) Is Nothing And Date.Now < t0
                    Thread.Sleep(100)
                Loop
                For Each it As xmldanet.xmlda.SubscribeRequestItem In CType(fld.GetValue(unit), xmldanet.xmlda.SubscribeRequestItemList).Items
                    If Not prov.ItemExists(it.ItemName) Then
                        handle += 1
                        Dim v As String = defaults.GetItemVal(it.ItemName.Substring(6))
                        table.Values(handle) = If(v = "", "0", v)
                        prov.AddItem(it.ItemName, handle, 3, table)
                    End If
                Next
            Next
            Dim t As Date = Date.Now.AddSeconds(40)
            Do Until unit.Connected Or Date.Now > t
                Thread.Sleep(200)
            Loop
            Assert.True(unit.Connected, File.ReadAllText(Path.Combine(mDir, "ClientEventLog.log")))

            ' The unit configuration group (subscription and polled refresh) brings the version in.
            t = Date.Now.AddSeconds(20)
            Do Until unit.SoftwareVersion = "V9.9 test" Or Date.Now > t
                Thread.Sleep(200)
            Loop
            If unit.SoftwareVersion <> "V9.9 test" Then Console.WriteLine(File.ReadAllText(Path.Combine(mDir, "ClientEventLog.log")))
            Assert.Equal("V9.9 test", unit.SoftwareVersion)

            ' A setpoint entered on a screen is queued and written to the unit's loop item.
            unit.Loops(0).SetPoint = 37.5F
            t = Date.Now.AddSeconds(20)
            Do Until table.Written.ContainsKey(2L) Or Date.Now > t
                Thread.Sleep(200)
            Loop
            Assert.Equal(37.5F, CSng(table.Written(2L)))
        Finally
            unit.Dispose()
        End Try
    End Sub
End Class
