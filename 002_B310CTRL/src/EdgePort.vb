Imports System.Runtime.InteropServices

Module EdgePort
	Friend mEdgePortMutex As System.Threading.Mutex = Nothing

    ''' <summary>
    ''' Win32 GetComputerName fills NameBuff; Size carries the buffer length in and the name length
    ''' out.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="GetComputerName")>
    Public Function GetComputerName(ByVal NameBuff() As Byte, ByRef Size As Integer) As Boolean
    End Function


End Module
