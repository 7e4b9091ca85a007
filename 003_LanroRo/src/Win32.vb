' Declares the Windows API calls, flag constants and marshaling structures for opening files and
' icons through the shell, restarting the machine, toggling a write filter on a volume, showing
' Unicode message boxes and moving windows. A restart runs in this order: OpenProcessToken on
' GetCurrentProcess, LookupPrivilegeValue for the LUID, AdjustTokenPrivileges to enable it, then
' ExitWindowsEx, with CloseHandle releasing the token. The write-filter calls share one handle
' from EwfMgrOpenProtected, which EwfMgrClose releases.
Imports System.Runtime.InteropServices

''' <summary>
'''Contains functions shared with any layer that uses LanroRo
''' </summary>
Friend Module Win32

#Region "Constants"
    ''' <summary>
    ''' These are bit flags to combine with Or; for example, EWX_REBOOT Or EWX_FORCE gives 6, a
    ''' reboot that does not wait for applications.
    ''' </summary>
    Public Const EWX_REBOOT As Integer = 2
    Public Const EWX_FORCE As Integer = 4
    Public Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
    Public Const TOKEN_QUERY As Integer = &H8
    Public Const SE_PRIVILEGE_ENABLED As Integer = &H2
    ''' <summary>
    ''' This is the failure value for Integer handles such as the one returned by
    ''' EwfMgrOpenProtected.
    ''' </summary>
    Public Const INVALID_HANDLE_VALUE As Integer = -1
#End Region

#Region "Open / close file"
    ''' <summary>
    ''' A Declare with no Ansi or Unicode modifier marshals String arguments as ANSI; a return value
    ''' above 32 means success.
    ''' </summary>
    Public Declare Function ShellExecute Lib "Shell32.dll" ( _
        ByVal WndHandle As Integer, _
        ByVal Operation As String, _
        ByVal File As String, _
        ByVal Params As String, _
        ByVal Directory As String, _
        ByVal Show As Integer) As Integer

    ''' <summary>
    ''' Release the returned icon handle with DestroyIcon.
    ''' </summary>
    Public Declare Function ExtractIcon Lib "Shell32.dll" ( _
        ByVal InstHandle As Integer, _
        ByVal FileName As String, _
        ByVal IconIndex As Integer) As IntPtr

    Public Declare Function DestroyIcon Lib "User32.dll" ( _
        ByVal IconHandle As IntPtr) As Boolean

    Public Const SW_SHOWNORMAL As Integer = 1
#End Region

#Region "Force restart"

    Public Declare Function ExitWindowsEx Lib "User32.dll" ( _
        ByVal Flags As Integer, _
        ByVal Reason As Integer) As Boolean

    Public Declare Function OpenProcessToken Lib "Advapi32.dll" ( _
        ByVal ProcHandle As Integer, _
        ByVal DesiredAccess As Integer, _
        ByRef TokenHandle As Integer) As Boolean

    Public Declare Function AdjustTokenPrivileges Lib "Advapi32.dll" ( _
        ByVal TokenHandle As Integer, _
        ByVal DisableAll As Integer, _
        ByRef NewState As TOKEN_PRIVILEGES, _
        ByVal Bufferlen As Integer, _
        ByVal PrevState As Integer, _
        ByVal ReturnLen As Integer) As Boolean

    Public Declare Function LookupPrivilegeValue Lib "Advapi32.dll" ( _
        ByVal SystemName As String, _
        ByVal Name As String, _
        ByRef PLuid As LUID) As Boolean

    Public Declare Function CloseHandle Lib "Kernel32.dll" ( _
        ByVal handle As Integer) As Boolean

    Public Declare Function GetCurrentProcess Lib "Kernel32.dll" () As Integer

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Structure LUID
        Public LowPart As Integer
        Public HighPart As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Structure LUID_AND_ATTRIBUTES
        Public theLuid As LUID
        Public Attributes As Integer
    End Structure

    ''' <summary>
    ''' The native header is flattened here with a single privilege entry inline, so each
    ''' AdjustTokenPrivileges call changes exactly one privilege.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Structure TOKEN_PRIVILEGES
        Public PrivilegeCount As Integer
        Public theLuid As LUID
        Public Attributes As Integer
    End Structure
#End Region


#Region "Protect/Unprotect drive"
    ''' <summary>
    ''' Volume must hold a UTF-16 string ending in a two-byte null, because the native function
    ''' reads wide characters.
    ''' </summary>
    Public Declare Function EwfMgrOpenProtected Lib "ewfapi.dll" ( _
          ByVal Volume() As Byte) As Integer
    Public Declare Function EwfMgrClose Lib "ewfapi.dll" ( _
          ByVal hDevice As Integer) As Boolean
    ''' <summary>
    ''' Passing True for fCommit writes the overlay's changes to the volume as part of disabling.
    ''' </summary>
    Public Declare Function EwfMgrDisable Lib "ewfapi.dll" ( _
          ByVal hDevice As Integer, _
          ByVal fCommit As Boolean) As Boolean
    Public Declare Function EwfMgrEnable Lib "ewfapi.dll" ( _
          ByVal hDevice As Integer) As Boolean
    Public Declare Function EwfMgrCommit Lib "ewfapi.dll" ( _
          ByVal hDevice As Integer) As Boolean
#End Region

#Region "MessageBox"
    ''' <summary>
    ''' Text and Caption must be UTF-16 bytes with a two-byte null terminator, since the W entry
    ''' point reads wide strings.
    ''' </summary>
    Public Declare Function MessageBoxW Lib "user32.dll" ( _
          ByVal hWnd As Integer, _
          ByVal Text() As Byte, _
          ByVal Caption() As Byte, _
          ByVal Flags As Integer) As Integer
#End Region

#Region "Move Window"
    ''' <summary>
    ''' Returns the topmost child window of hWnd, or 0 if it has none.
    ''' </summary>
    Public Declare Function GetTopWindow Lib "user32.dll" ( _
           ByVal hWnd As Integer) As Integer

    Public Declare Function MoveWindow Lib "user32.dll" ( _
           ByVal hDevice As Integer, _
           ByVal X As Integer, _
           ByVal Y As Integer, _
           ByVal Width As Integer, _
           ByVal Height As Integer, _
           ByVal Repaint As Boolean) As Boolean
#End Region

End Module
