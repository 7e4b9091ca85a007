Imports System.Reflection
Imports System.Windows.Forms

' One server per test run: it owns the module bus, the TCP channel and the files of its run folder.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<CollectionDefinition("Server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerRun)
End Class

''' <summary>
''' The server as its start makes it: frmMain built and run on a UI thread of its own, in a run folder
''' made from 001_BF315SVR/data (C/ and D/ stand for the drives, see App.config), with the device
''' stand-in (stubs/devices/start.sh) at the far end of COM1 and COM2. The tests reach its items
''' through the provider, as an OPC client does.
''' </summary>
Public Class ServerRun
    Implements IDisposable
    Public ReadOnly Dir As String = MakeRunFolder("bf315svr_tests_")
    Public ReadOnly Opc As clsOPCProvider
    Public Form As BF315SVR.QUAVOVEXController.frmMain

    Public Sub New()
        Environment.CurrentDirectory = Dir          ' the server opens "COMn" and the drive folders in its working folder
        Dim oReady As New ManualResetEvent(False)
        Dim oUI As New Thread(Sub()
                                  Form = New BF315SVR.QUAVOVEXController.frmMain()
                                  oReady.Set()
                                  Application.Run(Form)
                              End Sub)
        oUI.IsBackground = True
        oUI.SetApartmentState(ApartmentState.STA)
        oUI.Start()
        oReady.WaitOne(60000)
        ' the controllers hold their outputs for the first minute after start-up
        Dim oBus As Object = G("objControlBus")
        oBus.GetType().GetField("mdStartUpTime", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(oBus, DateTime.Now.AddMinutes(-2))
        ' what the Remoting singleton hands an OPC client: a connection of its own onto the one item table
        Opc = New clsOPCConnection().Provider
        WaitFor(Function() Opc.ItemExists("BF315.Loop1.PV"), 10000)
    End Sub

    Public Function Read(sItem As String) As Object
        Dim v As clsOPCItemValue = Opc.ReadItem(sItem)
        Assert.Equal(clsOPCProvider.S_OK, v.Result)
        Return v.Value
    End Function

    Public Sub Write(sItem As String, oValue As Object)
        Assert.Equal(clsOPCProvider.S_OK, Opc.WriteItem(sItem, oValue))
    End Sub

    Public Function ActiveFile(sName As String) As String
        Return Dir & "D/Active/" & sName
    End Function

    ''' <summary>A field of the server's Globals module.</summary>
    Public Shared Function G(sName As String) As Object
        Dim t As Type = GetType(BF315SVR.QUAVOVEXController.frmMain).Assembly.GetType("BF315SVR.QUAVOVEXController.Globals")
        Dim f As FieldInfo = t.GetField(sName, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        If f IsNot Nothing Then Return f.GetValue(Nothing)
        Return t.GetProperty(sName, BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(Nothing)     ' WithEvents
    End Function

    ''' <summary>Calls a private member of the form on its UI thread.</summary>
    Public Function OnForm(sMember As String, ParamArray args() As Object) As Object
        Dim m As MethodInfo = GetType(BF315SVR.QUAVOVEXController.frmMain).GetMethod(sMember, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Return Form.Invoke(New Func(Of Object)(Function() m.Invoke(Form, args)))
    End Function

    Public Sub SetFormField(sName As String, oValue As Object)
        GetType(BF315SVR.QUAVOVEXController.frmMain).GetField(sName, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Form, oValue)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Form.Invoke(New Action(Sub() CType(OnTimer(), Timer).Enabled = False))
            CType(G("gobjLogger"), IDisposable).Dispose()
            CType(G("objControlBus"), IDisposable).Dispose()
        Catch ex As Exception
        End Try
        StopRunFolder(Dir)
    End Sub

    Private Function OnTimer() As Object
        Return GetType(BF315SVR.QUAVOVEXController.frmMain).GetProperty("Timer1", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Form)
    End Function

    ' ---- run folders ----

    Public Shared Function RepoDir() As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(ServerRun).Assembly.Location), "../../../.."))
    End Function

    ''' <summary>A run folder: the shipped data files (C/, D/) and the device stand-in on COM1 and COM2.</summary>
    Public Shared Function MakeRunFolder(sPrefix As String) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), sPrefix & Process.GetCurrentProcess().Id) & Path.DirectorySeparatorChar
        Dim oCp As Process = Process.Start(New ProcessStartInfo("cp", "-r """ & Path.Combine(RepoDir(), "001_BF315SVR/data") & "/."" """ & sDir & """") With {.UseShellExecute = False})
        Directory.CreateDirectory(sDir)
        oCp.WaitForExit()
        Dim oP As Process = Process.Start(New ProcessStartInfo("sh", """" & Path.Combine(RepoDir(), "stubs/devices/start.sh") & """ """ & sDir & """") With {.UseShellExecute = False})
        oP.WaitForExit(120000)
        Return sDir
    End Function

    Public Shared Sub StopRunFolder(sDir As String)
        For Each sPid As String In File.ReadAllLines(sDir & "devices.pids")
            Try
                Process.GetProcessById(CInt(sPid)).Kill()
            Catch ex As Exception
            End Try
        Next
        Thread.Sleep(200)
        Try
            Directory.Delete(sDir, True)
        Catch ex As IOException
        End Try
    End Sub

    Public Shared Function WaitFor(Check As Func(Of Boolean), Optional TimeoutMs As Integer = 10000) As Boolean
        Dim t As DateTime = DateTime.Now.AddMilliseconds(TimeoutMs)
        Do
            Try
                If Check() Then Return True
            Catch ex As Exception
            End Try
            Thread.Sleep(200)
        Loop While DateTime.Now < t
        Return Check()
    End Function
End Class
