Imports System.Collections
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Threading
Imports BF315OPCProvider

' The tests share globals of PublicData (WRITEDRIVE, ServerUnits, EvLogger): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A unit as the GUI sees it: http://address/R320XMLSvr/opcxmldaserver.asmx served by the IIS
''' stand-in, whose web service reaches an OPC DA item table that this fixture serves over Remoting
''' (as the unit's server does), and one clsBF315Unit connected to it. Shared by the "R320 unit" tests.
''' </summary>
Public Class UnitService
    Implements IDisposable

    Public ReadOnly UnitAddress As String = "127.0." & New Random().Next(1, 255) & "." & New Random().Next(2, 255)

    ''' <summary>
    ''' The unit's items: values by handle, writes recorded. Counters (the modules' GoodCount) rise
    ''' with every read, as the module bus counts its polls.
    ''' </summary>
    Public Class ItemTable
        Inherits OPCDeviceInterface
        Public ReadOnly Values As New Hashtable
        Public ReadOnly Written As New Hashtable
        Public ReadOnly Counters As New HashSet(Of Long)
        Public Overrides Function ReadValue(ByVal Handle As Long) As Object
            SyncLock Values
                If Counters.Contains(Handle) Then Values(Handle) = CInt(Values(Handle)) + 1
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

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "r320xmlda" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Table As New ItemTable
    ''' <summary>Handles of the served items by item name.</summary>
    Public ReadOnly ItemHandles As New Dictionary(Of String, Long)
    Public ReadOnly Unit As clsBF315Unit
    Private mFirst As clsBF315Unit
    Private mIis As Process
    Private mChannel As TcpChannel

    Public Sub New()
        Directory.CreateDirectory(Dir)
        PublicData.EvLogger = New clsQUAVOVEXEventLogger(Path.Combine(Dir, "ClientEventLog.log"), "R320 test - ")
        PublicData.EvLogger.FilterLevel = clsQUAVOVEXEventLogger.LogType.DEBUG

        Dim prov As clsOPCProvider = New clsOPCConnection().Provider
        AddItem(prov, "BF315.SoftwareVersion", 1L, "V9.9 test")
        AddItem(prov, "BF315.Loop1.SP", 2L, 30.0F)
        ' The controller configuration file, as the unit's server hands it out.
        AddItem(prov, "BF315.ConfigFile", 3L, New clsControlCfgBuilder().ToXmlString())
        StartWebService(ServeItems())

        ' The unit's server registers every item the unit subscribes to; here the names are
        ' taken from the subscription lists of a first unit, with the defaults of the
        ' configuration, and the unit the tests use subscribes to them once they all exist.
        mFirst = New clsBF315Unit(UnitAddress, "Quavovex.BF315.1")
        Dim first As clsBF315Unit = mFirst
        Dim t0 As Date = Date.Now.AddSeconds(20)
        Dim defaults As New clsControlCfgBuilder
        Dim handle As Long = 100
        For Each grp As String In {"moUnitCfgGrp", "moLoopCfgGrp", "moTMFCHdwGrp", "moStatGrp"}
            Dim fld = GetType(clsBF315Unit).GetField(grp, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Do While fld.GetValue(first) Is Nothing And Date.Now < t0
                Thread.Sleep(100)
            Loop
            For Each it As xmldanet.xmlda.SubscribeRequestItem In CType(fld.GetValue(first), xmldanet.xmlda.SubscribeRequestItemList).Items
                If Not prov.ItemExists(it.ItemName) Then
                    handle += 1
                    Dim v As String = defaults.GetItemVal(it.ItemName.Substring(6))
                    AddItem(prov, it.ItemName, handle, If(v = "", "0", v))
                End If
            Next
        Next
        Unit = New clsBF315Unit(UnitAddress, "Quavovex.BF315.1")
        WaitConnected()
    End Sub

    ''' <summary>Waits up to 60 s for the unit to be connected (after an outage it reconnects by itself).</summary>
    Public Sub WaitConnected()
        Dim t As Date = Date.Now.AddSeconds(60)
        Do Until Unit.Connected Or Date.Now > t
            Thread.Sleep(200)
        Loop
    End Sub

    Private Sub AddItem(ByVal prov As clsOPCProvider, ByVal name As String, ByVal handle As Long, ByVal value As Object)
        Table.Values(handle) = value
        ItemHandles(name) = handle
        If name.EndsWith(".GoodCount") Then Table.Counters.Add(handle)
        prov.AddItem(name, handle, 3, Table)
    End Sub

    Public ReadOnly Property Log As String
        Get
            Return File.ReadAllText(Path.Combine(Dir, "ClientEventLog.log"))
        End Get
    End Property

    ''' <summary>The value written to the item, or Nothing when no write came within 20 s.</summary>
    Public Function WaitWritten(ByVal name As String) As Object
        Dim h As Long = ItemHandles(name)
        Dim t As Date = Date.Now.AddSeconds(20)
        Do Until Date.Now > t
            SyncLock Table.Values
                If Table.Written.ContainsKey(h) Then Return Table.Written(h)
            End SyncLock
            Thread.Sleep(200)
        Loop
        Return Nothing
    End Function

    ''' <summary>Sets the item's value as the unit's server would.</summary>
    Public Sub SetValue(ByVal name As String, ByVal value As Object)
        SyncLock Table.Values
            Table.Values(ItemHandles(name)) = value
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Unit IsNot Nothing Then Unit.Dispose()
        If mFirst IsNot Nothing Then mFirst.Dispose()
        If mIis IsNot Nothing Then
            Try
                mIis.Kill()
            Catch ex As Exception
            End Try
            mIis.WaitForExit(5000)
        End If
        If mChannel IsNot Nothing Then ChannelServices.UnregisterChannel(mChannel)
        Try
            Directory.Delete(Dir, True)
        Catch ex As Exception
        End Try
    End Sub

    Private Function ServeItems() As Integer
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
        Dim iis As String = Path.Combine(Dir, "iis")
        Directory.CreateDirectory(iis)
        For Each f As String In {"IIS.exe", "xmldanet.dll", "OPCDA.NET.dll", "BF315OPCProvider.dll"}
            File.Copy(Path.Combine(here, f), Path.Combine(iis, f))
        Next
        File.WriteAllText(Path.Combine(iis, "IIS.exe.config"),
            "<?xml version=""1.0""?><configuration><appSettings>" &
            "<add key=""Address"" value=""" & UnitAddress & """/><add key=""Port"" value=""80""/>" &
            "</appSettings></configuration>")
        Dim app As String = Path.Combine(Dir, "R320XMLSvr")
        Directory.CreateDirectory(app)
        File.Copy(FindRepoFile("006_opcxml/src/opcxml/OpcXmlDaServer.asmx"), Path.Combine(app, "OpcXmlDaServer.asmx"))
        File.WriteAllText(Path.Combine(Dir, "iis-state.xml"),
            "<iis><site name=""Default Web Site""><application path=""/R320XMLSvr"" physicalPath=""" & app & """>" &
            "<virtualDirectory path=""/"" physicalPath=""" & app & """/></application></site></iis>")

        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(iis, "IIS.exe") & """")
        psi.WorkingDirectory = Dir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("IISSTUB_DIR") = Dir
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
End Class

<CollectionDefinition("R320 unit")>
Public Class UnitCollection
    Implements ICollectionFixture(Of UnitService)
End Class

''' <summary>
''' clsBF315Unit as a client of a unit's XML-DA service (see UnitService).
''' </summary>
<Collection("R320 unit")>
Public Class UnitXmlDaTests
    Private ReadOnly mSvc As UnitService

    Public Sub New(ByVal svc As UnitService)
        mSvc = svc
    End Sub

    <Fact>
    Public Sub UnitConnectsThroughTheXmlDaService()
        Dim unit As clsBF315Unit = mSvc.Unit
        mSvc.WaitConnected()
        Assert.True(unit.Connected, mSvc.Log)

        ' The unit configuration group (subscription and polled refresh) brings the version in.
        Dim t As Date = Date.Now.AddSeconds(20)
        Do Until unit.SoftwareVersion = "V9.9 test" Or Date.Now > t
            Thread.Sleep(200)
        Loop
        Assert.Equal("V9.9 test", unit.SoftwareVersion)
    End Sub
End Class
