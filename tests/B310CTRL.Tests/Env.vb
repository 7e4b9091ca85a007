Imports System.Reflection
Imports System.Threading

' The tests share one controller: it binds the Modbus TCP port and owns the alarm log, as in the server.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>All test classes share the controller; at the end the run folder goes.</summary>
<CollectionDefinition("B310")>
Public Class ControllerCollection
    Implements ICollectionFixture(Of ControllerCleanup)
End Class

Public Class ControllerCleanup
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        Env.Cleanup()
    End Sub
End Class

''' <summary>
''' One control bus created as 001 creates it, in a run folder of its own. Its bus port (COM97) does
''' not exist here, so no poll thread runs and the tests hand the modules their inputs as the poll
''' thread would (SetActive/SetInputs).
''' </summary>
Friend Module Env
    Public ReadOnly RunDir As String = Path.Combine(Path.GetTempPath(), "b310ctrl_tests_" & Process.GetCurrentProcess().Id) & Path.DirectorySeparatorChar
    Private moBus As clsB310ControlBus
    Private moLog As clsQUAVOVEXEventLogger

    Public Function Bus() As clsB310ControlBus
        If moBus Is Nothing Then
            Directory.CreateDirectory(RunDir)
            moLog = New clsQUAVOVEXEventLogger(RunDir & "EventLog.log", "B310CTRL tests ")
            moBus = New clsB310ControlBus(97, 38400, RunDir, "", False, 96)
            ' the controllers hold their outputs for the first minute after start-up
            GetType(clsB310ControlBus).GetField("mdStartUpTime", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(moBus, DateTime.Now.AddMinutes(-2))
        End If
        Return moBus
    End Function

    Public Sub Cleanup()
        If moBus Is Nothing Then Return
        moBus.Dispose()
        moBus = Nothing
        Try
            Directory.Delete(RunDir, True)
        Catch ex As IOException
        End Try
    End Sub

    Public Function RepoDir() As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Env).Assembly.Location), "../../../.."))
    End Function

    Public Function Ctl() As clsB310Controller
        Return Bus().Controller
    End Function

    ''' <summary>Loads a loop's configuration as 001's config reader does, then InitConfig.</summary>
    Public Function SetupLoop(LpNum As Integer, ParamArray kv() As String) As clsB310Loop
        Return SetupLoop(Ctl().Loops(LpNum), kv)
    End Function

    Public Function SetupLoop(oLp As clsB310Loop, ParamArray kv() As String) As clsB310Loop
        For i As Integer = 0 To kv.Length - 1 Step 2
            If oLp.LoopConfig.ContainsKey(kv(i)) Then oLp.LoopConfig(kv(i)) = kv(i + 1) Else oLp.LoopConfig.Add(kv(i), kv(i + 1))
        Next
        oLp.InitConfig()
        Return oLp
    End Function

    ''' <summary>What the poll thread does with a good fn 1 reply: the module's inputs, and it is active.</summary>
    Public Sub Feed(oMod As clsB310HdwModule, abInputs() As Byte)
        Friendly(oMod, "SetInputs", abInputs, -1)
        Friendly(oMod, "SetActive", True)
    End Sub

    ''' <summary>Sets one little-endian input word of a module, keeping its other inputs.</summary>
    Public Sub SetInputWord(oMod As clsB310HdwModule, iByte As Integer, iValue As Integer)
        Dim ab() As Byte = CType(oMod.Inputs.Clone(), Byte())
        ab(iByte) = CByte(iValue Mod 256) : ab(iByte + 1) = CByte(iValue \ 256)
        Feed(oMod, ab)
    End Sub

    Public Function Friendly(o As Object, sName As String, ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(o, args)
    End Function

    ''' <summary>Runs the controller's timer pass until Check holds (at most about TimeoutMs).</summary>
    Public Function WaitFor(Check As Func(Of Boolean), Optional TimeoutMs As Integer = 6000) As Boolean
        Dim t As DateTime = DateTime.Now.AddMilliseconds(TimeoutMs)
        Do
            If Check() Then Return True
            Thread.Sleep(100)
        Loop While DateTime.Now < t
        Return Check()
    End Function
End Module
