' Loads the controller configuration from an XML file into the shared gCtrlCfg table and copies
' each entry onto the controller, the data logger and the unit LED display, using fixed defaults
' for non-numeric values. It also wraps Windows and vendor native libraries: EWF volume
' protection, registry-based TCP/IP and SBC settings, WMI USB lookup, removable drive search, file
' flushing and a single-instance check. ReadXMLConfigFile is the configuration entry point: it
' reads the file, runs SendControlCfgToDLL, re-initializes 32 loop objects and, on a default start
' only, seeds three registers on hardware module 8. clsUnitLED drives a one-digit display through
' susi.dll GPIO pins and shifts out eight bits whenever its unit number or decimal point changes.
' State is shared through module fields and globals such as gCtrlCfg, objController, objUnitLED
' and goLoops.
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Net
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32
Imports System.IO

Imports B310CTRL
Imports Microsoft.Web.Administration


Namespace QUAVOVEXController
Module Module1
    ''' <summary>
    ''' Version parts are zero-padded as text so that VERSION has a fixed-width look.
    ''' </summary>
    Private VMajor As String = My.Application.Info.Version.Major.ToString("0#")
    Private VMinor As String = My.Application.Info.Version.Minor.ToString("0#")
    Private VBuild As String = My.Application.Info.Version.Build.ToString("000#")
    ''' <summary>
    ''' Format "0#" gives at least two digits and "000#" at least four, so application version
    ''' 1.2.37 becomes "Server 01.02.0037".
    ''' </summary>
    Public Property VERSION As String = "Server " + VMajor + "." + VMinor + "." + VBuild
    Public Const SVRDATE As String = "November 17, 2022"
    ''' <summary>
    ''' Return code of GetDriveType for removable media; GetUSBDrive compares each drive against it.
    ''' </summary>
    Private Const DRIVE_REMOVABLE As Integer = 2
    Private MsgFlag As Boolean = False
    ''' <summary>
    ''' Bound to the ANSI entry point, so a root path such as "E:\" is marshaled as an ANSI string;
    ''' the Integer result is a drive type code such as DRIVE_REMOVABLE.
    ''' </summary>
    Public Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer

    Public Const SW_SHOWNORMAL As Integer = 1
    ''' <summary>
    ''' Sentinel compared with the results of EwfMgrOpenProtected and EwfMgrOpenOverlayStore, which
    ''' return 32-bit Integer handles; -1 means the open failed.
    ''' </summary>
    Public Const INVALID_HANDLE_VALUE As Int32 = -1


    'Api functions used for XP OS settings
    Public Const SPI_SCREENSAVEACTIVE As Int32 = 17
    Public Const SPI_SCREENSAVETIMEOUT As Int32 = 15
    ''' <summary>
    ''' These fWinIni flags for SystemParametersInfo are separate bits and can be combined, e.g.
    ''' SPIF_UPDATEINIFILE Or SPIF_SENDCHANGE = 3.
    ''' </summary>
    Public Const SPIF_SENDCHANGE As Int32 = 2
    Public Const SPIF_UPDATEINIFILE As Int32 = 1


    ''' <summary>
    ''' Underlying values are 0, 1 and 2 in declaration order, so an unassigned variable of this
    ''' type starts as UFD_NONE.
    ''' </summary>
    Enum UFDState
        UFD_NONE
        UFD_ENABLED
        UFD_DONE
    End Enum

    ''' <summary>
    ''' Pack 1 removes all padding, so the structure is exactly 56 bytes: 40 bytes of device name
    ''' followed by 16 bytes of volume ID. The ByValArray sizes must stay as declared for native
    ''' code to find the fields at the right offsets.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure EWF_VOLUME_DESC

        ' Drive letter of the protected volume, with a trailing ":" and a null character.
        ' For example, to specify drive C, use the string "C:" in Unicode.
        '
        ' INCLUSION:
        '    Device name cannot include wildcard characters or backslash ("\")
        ' EXCLUSION:
        '    VolumeID must not exist

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=40)>
        Public Devicename() As Byte

        ' GUID of the protected volume, without enclosing brackets in its text representation.
        ' For example: "F852E637-E044-49D4-B7FC-8680BEFDF924" in Unicode.
        '
        '  As part of this structure, it is represented and treated in binary format.
        '  The text representation of a volume GUID is 16 bytes long.
        '  The binary internal representation is 40 bytes long for 16 characters of the text representation
        '  The conversion to and from binary format is based on the byte order on the device.
        '
        ' INCLUSION: 
        '  - Volume ID cannot include wildcard characters or backslash ("\")
        ' EXCLUSION:
        '  - Volume ID must not exist
        '  - Volume ID must be unique on system.
        '
        ' When using EwfFltrManagerAddVolume, Empty  GUID (all zero's) is not allowed. "0000000000000000"

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Public VolumeID() As Byte
    End Structure


    ' Layout of the overlay structure and its supporting structures in an overlay file.
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure EWF_OVERLAY_STORE_CONFIG

        ' Unique format version number for the persistent structure (version of this operating system).
        Public FormatVersion As ULong

        ''' <summary>
        ''' Signed 64-bit field; GetEwfOverlaySize reads its result straight from the native buffer
        ''' with Marshal.ReadInt64 instead of marshaling the buffer into this structure.
        ''' </summary>
        Public VolumeSize As Long

        ' Total number of overlay segments available in other volumes and not committed.
        ' That is, neither reserved by any protected volume nor marked as permanently used by any  protected volume.
        Public NumSegments As ULong

        ' Total number of overlay segments currently available on this overlay volume.
        ' This is NumSegments minus the number of segments claimed by still-active redirection entries.
        Public FreeSegments As ULong

        ' Size of one overlay segment in bytes
        ' Must be a multiple of sector size of the drive
        Public SegmentSize As ULong

        ' Maximum number of entries in the volume currently available on this overlay volume.
        ' Is equal to the maximum number of simultaneous volumes that can be configured on this OS.
        Public MaxVolumes As ULong

        ' Total number of volumes currently configured on this overlay volume.
        Public NumVolumes As ULong

        ' Total number of redirection levels currently in use on this overlay volume.
        Public MaxLevels As UShort

        ' Volume information for this protected volume
        Public theEWFVolDesc As EWF_VOLUME_DESC
    End Structure


    ' 64-bit value to store luid data
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure LUID
        ''' <summary>
        ''' Two Int32 fields with Pack 1 give the 8-byte layout that LookupPrivilegeValue fills
        ''' through its ByRef LUID argument, low part first.
        ''' </summary>
        Dim LowPart As Int32
        Dim HighPart As Int32
    End Structure


    ''' <summary>
    ''' Twelve bytes: an 8-byte LUID followed by a 32-bit attribute mask such as
    ''' SE_PRIVILEGE_ENABLED.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure LUID_AND_ATTRIBUTES
        Dim theLuid As LUID
        Dim Attributes As Int32
    End Structure


    ''' <summary>
    ''' Holds exactly one privilege, because the count is followed inline by the fields of a single
    ''' LUID_AND_ATTRIBUTES (16 bytes in all), so PrivilegeCount must be 1 when this is passed ByRef
    ''' to AdjustTokenPrivileges.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure TOKEN_PRIVILEGES
        Dim PrivilegeCount As Int32
        '64 bit value to hold data for these privileges
        Dim theLuid As LUID
        Dim Attributes As Int32
    End Structure


    ''' <summary>
    ''' Filled by GetTCPIPParameters and written back by SetTCPIPParameters; the arrays mirror
    ''' multi-string registry values, and after a successful read each one has at least one element.
    ''' </summary>
    Public Structure TCPIPParams
        Dim DHCPEnabled As Boolean
        Dim IPAddress() As String
        Dim DefGateway() As String
        Dim SubnetMask() As String
    End Structure


    ''' <summary>
    ''' Values match the Win32 token constants; TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY = 40 is the
    ''' access mask that OpenProcessToken needs to both query and adjust privileges.
    ''' </summary>
    Public Const TOKEN_ADJUST_PRIVILEGES As Integer = 32
    Public Const TOKEN_QUERY As Integer = 8
    Public Const SE_PRIVILEGE_ENABLED As Integer = 2
    ''' <summary>
    ''' Takes the raw handle as a 32-bit Integer; FlushFileToDisk passes the handle of an open
    ''' FileStream and ignores the Boolean result.
    ''' </summary>
    <DllImport("Kernel32.dll")>
    Public Function FlushFileBuffers(ByVal Handle As Integer) As Boolean
    End Function
    ''' <summary>
    ''' ExitWindowsEx flags combine with Or, e.g. EWX_REBOOT Or EWX_FORCE = 6. EWX_POWEROFF is
    ''' declared Long, so any expression using it is Long and is narrowed when passed to the Integer
    ''' Flags parameter.
    ''' </summary>
    Public Const EWX_SHUTDOWN As Integer = 1
    Public Const EWX_REBOOT As Integer = 2
    Public Const EWX_FORCE As Integer = 4
    Public Const EWX_POWEROFF As Long = 8

    ''' <summary>
    ''' Takes the volume path as a null-terminated UTF-16 byte array built by BuildUnicodeArray and
    ''' returns a 32-bit handle, or INVALID_HANDLE_VALUE on failure; DisableEWF releases each handle
    ''' it opens with EwfMgrClose.
    ''' </summary>
    <DllImport("ewfapi.dll")>
    Public Function EwfMgrOpenProtected(ByVal Volume() As Byte) As Integer
    End Function
    <DllImport("ewfapi.dll")>
    Public Function EwfMgrClose(ByVal hDevice As Integer) As Boolean
    End Function
    ''' <summary>
    ''' DisableEWF passes fCommit as False here and calls EwfMgrCommit as a separate step
    ''' afterwards.
    ''' </summary>
    <DllImport("ewfapi.dll")>
    Public Function EwfMgrDisable(ByVal hDevice As Integer, ByVal fCommit As Boolean) As Boolean
    End Function
    <DllImport("ewfapi.dll")>
    Public Function EwfMgrEnable(ByVal hDevice As Integer) As Boolean
    End Function
    <DllImport("ewfapi.dll")>
    Public Function EwfMgrCommit(ByVal hDevice As Integer) As Boolean
    End Function
    <DllImport("ewfapi.dll")>
    Public Function EwfMgrGetProtectedVolumeConfig(ByVal hDevice As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' Opens the overlay store instead of a protected volume, so no volume path is needed;
    ''' GetEwfOverlaySize passes False to request synchronous access.
    ''' </summary>
    <DllImport("ewfapi.dll")>
    Public Function EwfMgrOpenOverlayStore(ByVal fOpenForAsyncIO As Boolean) As Integer
    End Function
    ''' <summary>
    ''' Returns a pointer to a native configuration buffer, not a marshaled structure;
    ''' GetEwfOverlaySize reads a 64-bit value at byte offset 4 and then frees the buffer with
    ''' Marshal.FreeHGlobal.
    ''' </summary>
    <DllImport("ewfapi.dll")>
    Public Function EwfMgrGetOverlayStoreConfig(ByVal hDevice As Integer) As IntPtr
    End Function

    ' Need this to play sounds
    <DllImport("winmm.dll")>
    Public Function PlaySound(ByVal Name As String, ByVal hMod As Integer, ByVal Flags As Integer) As Integer
    End Function
    <DllImport("winmm.dll")>
    Public Function auxSetVolume(ByVal DeviceNum As Integer, ByVal Volume As Integer) As Integer
    End Function
    ''' <summary>
    ''' Volume packs two 16-bit channel levels into one Integer, left channel in the low word and
    ''' right in the high word, so &amp;HFFFF sets the left channel to full and the right to zero.
    ''' </summary>
    <DllImport("winmm.dll")>
    Public Function waveOutSetVolume(ByVal DeviceNum As Integer, ByVal Volume As Integer) As Integer
    End Function
    ''' <summary>
    ''' pVoid is a plain Int32 passed by value, which suits actions whose parameter is a number or
    ''' flag, such as SPI_SCREENSAVEACTIVE and SPI_SCREENSAVETIMEOUT.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Function SystemParametersInfo(ByVal Action As Int32, ByVal Param As Int32, ByVal pVoid As Int32, ByVal fWinIni As Int32) As Boolean
    End Function
    ''' <summary>
    ''' The byte buffer is passed as a native array; Size carries the buffer length in and the
    ''' length of the name out.
    ''' </summary>
    <DllImport("Kernel32.dll")>
    Public Function GetComputerName(ByVal NameBuff() As Byte, ByRef Size As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Under the DllImport defaults the new name is marshaled as an ANSI string.
    ''' </summary>
    <DllImport("Kernel32.dll")>
    Public Function SetComputerName(ByVal NewName As String) As Boolean
    End Function

    ' SBC User Panel LED stuff
    <DllImport("susi.dll")>
    Public Function SusiDllInit() As Boolean
    End Function
    ''' <summary>
    ''' Like the other susi.dll calls here, this is only meaningful after SusiDllInit has returned
    ''' True; clsUnitLED calls none of them unless that initialization succeeded.
    ''' </summary>
    <DllImport("susi.dll")>
    Public Function SusiIOAvailable() As Boolean
    End Function
    ''' <summary>
    ''' Both pin counts come back through the ByRef parameters; the Boolean result reports whether
    ''' the call succeeded.
    ''' </summary>
    <DllImport("susi.dll")>
    Public Function SusiIOCountEx(ByRef InCount As Integer, ByRef OutCount As Integer) As Boolean
    End Function
    ''' <summary>
    ''' PinDirMask receives the resulting direction mask; InitLEDOutputs passes a scratch variable
    ''' and does not read it.
    ''' </summary>
    <DllImport("susi.dll")>
    Public Function SusiIOSetDirection(ByVal PinNum As Integer, ByVal Dir As Integer, _
           ByRef PinDirMask As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Sets one pin to 1 or 0; UpdateLED toggles the data, clock and output lines with it.
    ''' </summary>
    <DllImport("susi.dll")>
    Public Function SusiIOWriteEx(ByVal PinNum As Integer, ByVal OutStatus As Integer) As Boolean
    End Function


    ''' <summary>
    ''' Forced, reboot or power-off requests need the shutdown privilege enabled in the process
    ''' token beforehand, through OpenProcessToken, LookupPrivilegeValue and AdjustTokenPrivileges.
    ''' </summary>
    <DllImport("User32.dll")>
    Public Function ExitWindowsEx(ByVal Flags As Integer, ByVal Reason As Integer) As Boolean
    End Function
    ''' <summary>
    ''' ProcHandle can be the pseudo handle from GetCurrentProcess; the token handle returned ByRef
    ''' is a real handle and should be released with CloseHandle.
    ''' </summary>
    <DllImport("Advapi32.dll")>
    Public Function OpenProcessToken(ByVal ProcHandle As Integer, ByVal DesiredAccess As Integer, ByRef TokenHandle As Integer) As Boolean
    End Function
    ''' <summary>
    ''' NewState is ByRef so the single-privilege TOKEN_PRIVILEGES is marshaled as a pointer;
    ''' PrevState and ReturnLen are plain Integers, so passing 0 for both asks for no previous
    ''' state.
    ''' </summary>
    <DllImport("Advapi32.dll")>
    Public Function AdjustTokenPrivileges(ByVal TokenHandle As Integer, ByVal DisableAll As Integer, ByRef NewState As TOKEN_PRIVILEGES, ByVal Bufferlen As Integer, _
        ByVal PrevState As Integer, ByVal ReturnLen As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Turns a privilege name into the LUID that goes into TOKEN_PRIVILEGES; a Nothing SystemName
    ''' looks it up on the local system.
    ''' </summary>
    <DllImport("Advapi32.dll")>
    Public Function LookupPrivilegeValue(ByVal SystemName As String, ByVal Name As String, ByRef PLuid As LUID) As Boolean
    End Function
    <DllImport("Kernel32.dll")>
    Public Function CloseHandle(ByVal handle As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns a pseudo handle for the current process (-1 as Int32) that does not need closing.
    ''' </summary>
    <DllImport("Kernel32.dll")>
    Public Function GetCurrentProcess() As Int32
    End Function

    ''' <summary>
    ''' Reads the file through clsXmlConfig, with gsDefFile as its DefaultPath, and then applies the
    ''' result in a fixed order: SendControlCfgToDLL pushes the values to the controller and
    ''' peripherals, and only after that do the 32 loop objects in goLoops, indexes 0 to 31, re-read
    ''' their own settings.
    ''' </summary>
    Public Sub ReadXMLConfigFile(Filename As String)
        Dim objXMLCfgRdr As clsXmlConfig = New clsXmlConfig(Filename) With {.DefaultPath = gsDefFile}
        Dim iTmp As Integer

        ' Read it and apply the values
        objXMLCfgRdr.ReadCfg()
        SendControlCfgToDLL()
        For iTmp = 0 To 31
            goLoops(iTmp).InitConfig()
        Next
        ' The three register writes happen only when hardware module 8 exists and DefaultStart is
        ' set; clearing DefaultStart first means later reloads skip them. And evaluates both
        ' operands, which does no harm here because neither has side effects.
        If (objController.HdwModules(8) IsNot Nothing) And (DefaultStart = True) Then
            DefaultStart = False
            objController.HdwModules(8).WriteOptopHRegister(3, 30)
            objController.HdwModules(8).WriteOptopHRegister(4, 1)
            objController.HdwModules(8).WriteOptopHRegister(0, 50)
        End If
        ' Writes the controller's current TMFC count back into gCtrlCfg after the hardware has
        ' been configured, so later readers of the table see the controller's value.
        gCtrlCfg("NumTMFCs") = objController.NumTMFCs
    End Sub

    ''' <summary>
    ''' Copies each gCtrlCfg entry onto its target, each inside its own Try with an empty Catch: if
    ''' a lookup, conversion or assignment throws, only that target keeps its previous value and the
    ''' next entry is still applied. Numeric entries that fail IsNumeric get a fixed default, flags
    ''' are True only for a case-insensitive "TRUE", and text entries are copied as they are.
    ''' </summary>
    Public Sub SendControlCfgToDLL()
        Dim sTmp As String

        ' Unit Numn
        Try
            ' A value such as "3.6" passes IsNumeric and CType rounds it to 4. The LED setter
            ' turns anything outside 0 to 9 into 0, so "12" gives controller unit 12 but LED digit
            ' 0.
            sTmp = gCtrlCfg("UnitNumber")
            If IsNumeric(sTmp) Then
                objController.UnitNumber = CType(sTmp, Integer)
                ' When GPIO is initialized, each of these two LED property sets shifts a full
                ' pattern out to the display, so this block refreshes it twice.
                objUnitLED.UnitNum = CType(sTmp, Integer)
                objUnitLED.DecPtOn = False
            Else
                objController.UnitNumber = 0
                objUnitLED.UnitNum = 0
                objUnitLED.DecPtOn = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("DatalogSampleRate")
            ' The sample rate is applied only when the logger object already exists; otherwise the
            ' entry is ignored until this method runs again.
            If gobjLogger IsNot Nothing Then
                If IsNumeric(sTmp) Then
                    gobjLogger.LogInterval = CType(sTmp, Integer)
                Else
                    ' Non-numeric rates fall back to 30.
                    gobjLogger.LogInterval = 30
                End If
            End If
        Catch ex As Exception
        End Try

        ' Vessel Size
        Try
            sTmp = gCtrlCfg("VesselSize")
            If IsNumeric(sTmp) Then
                objController.VesselSize = CType(sTmp, Single)
            Else
                ' A non-numeric vessel size falls back to 1, while the four flow limits below fall
                ' back to 0.
                objController.VesselSize = 1
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("VesselType")
            ' Text entries such as the vessel type are passed through unchecked, including an
            ' empty string.
            objController.VesselType = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("DriveType")
            objController.DriveType = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("DriveMotor")
            objController.DriveMotor = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("TempControl")
            objController.TempControl = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("MaxMixFlow")
            If IsNumeric(sTmp) Then
                objController.MixTotalFlow = CType(sTmp, Single)
            Else
                objController.MixTotalFlow = 0.0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("MinMixFlow")
            If IsNumeric(sTmp) Then
                objController.MixMinFlow = CType(sTmp, Single)
            Else
                objController.MixMinFlow = 0.0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("MaxOvlyFlow")
            If IsNumeric(sTmp) Then
                objController.MaxOvlyFlow = CType(sTmp, Single)
            Else
                objController.MaxOvlyFlow = 0.0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("MinOvlyFlow")
            If IsNumeric(sTmp) Then
                objController.MinOvlyFlow = CType(sTmp, Single)
            Else
                objController.MinOvlyFlow = 0.0
            End If
        Catch ex As Exception
        End Try

        ' Gas Mix Mode
        Try
            sTmp = gCtrlCfg("GasMixMode")
            If IsNumeric(sTmp) Then
                objController.GasMixMode = CType(sTmp, Integer)
            Else
                objController.GasMixMode = 0
            End If
        Catch ex As Exception
        End Try

        ' Overlay Mix Mode
        Try
            sTmp = gCtrlCfg("OvlyMixMode")
            If IsNumeric(sTmp) Then
                objController.OvlyMixMode = CType(sTmp, Integer)
            Else
                objController.OvlyMixMode = 0
            End If
        Catch ex As Exception
        End Try

        ' Gas Mix Time
        Try
            sTmp = gCtrlCfg("GasMixPeriod")
            If IsNumeric(sTmp) Then
                objController.GasMixPeriod = CType(sTmp, Integer)
            Else
                ' Non-numeric mix periods fall back to 2000, while the mix modes fall back to 0.
                objController.GasMixPeriod = 2000
            End If
        Catch ex As Exception
        End Try

        ' Overlay Gas Mix Time
        Try
            sTmp = gCtrlCfg("GasOvlyMixPeriod")
            If IsNumeric(sTmp) Then
                objController.GasOvlyMixPeriod = CType(sTmp, Integer)
            Else
                objController.GasOvlyMixPeriod = 2000
            End If
        Catch ex As Exception
        End Try

        ' Gas Mix Cycle Time
        ' This field is back in use, replaces idle feature
        Try
            sTmp = gCtrlCfg("GasMixCycleTime")
            If IsNumeric(sTmp) Then
                objController.GasMixCycleTime = CType(sTmp, Integer)
            Else
                ' Both the cycle time and the off time fall back to 0 when the entry is not
                ' numeric.
                objController.GasMixCycleTime = 0
            End If
        Catch ex As Exception
        End Try

        ' Gas Mix Off Time
        Try
            sTmp = gCtrlCfg("GasMixOffTime")
            If IsNumeric(sTmp) Then
                objController.GasMixOffTime = CType(sTmp, Integer)
            Else
                objController.GasMixOffTime = 0
            End If
        Catch ex As Exception
        End Try

        ' Reactor Mode(Microcontroller, BioControl)
        Try
            sTmp = gCtrlCfg("ReactorMode")
            objController.ControllerMode = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("ScaleOption")
            ' UCase makes the match case-insensitive, so "true" or "True" enables the option,
            ' while "1", "yes" or an empty value disables it.
            If UCase(sTmp) = "TRUE" Then
                objController.ScaleOpt = True
            Else
                objController.ScaleOpt = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("OverlayMix")
            If UCase(sTmp) = "TRUE" Then
                objController.OverlayMix = True
            Else
                objController.OverlayMix = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("RedoxMode")
            If UCase(sTmp) = "TRUE" Then
                objController.RedoxMode = True
            Else
                objController.RedoxMode = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("OITLocked")
            If UCase(sTmp) = "TRUE" Then
                objController.OITLocked = True
            Else
                objController.OITLocked = False
            End If
        Catch ex As Exception
        End Try

        ' Exhaust Heater
        Try

            sTmp = gCtrlCfg("ExhaustHtrOn")
            If UCase(sTmp) = "TRUE" Then
                objController.ExHtrOn = True
            Else
                objController.ExHtrOn = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("TMFC1SerialNum")
            objController.TMFC1SerNum = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("TMFC2SerialNum")
            objController.TMFC2SerNum = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("TMFC3SerialNum")
            objController.TMFC3SerNum = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("TMFC4SerialNum")
            objController.TMFC4SerNum = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("OvlySerialNum")
            objController.TMFCOSerNum = sTmp
        Catch ex As Exception
        End Try

        ' Update serial numbers for the LDTMFC, and set the type of Mass Flow Controllers being used(B310TMFC or CVMCS)
        Try
            Dim objHdw As clsB310HdwModule = objController.HdwModules(8)
            sTmp = gCtrlCfg("OptopHSampleRate")
            ' CType runs only inside the If, so a non-numeric rate never reaches the conversion.
            ' Rates below 5 are replaced by 30 both locally and in gCtrlCfg, so the corrected
            ' value is what stays in the table; e.g. "2" becomes "30" and register 3 receives 30.
            If IsNumeric(sTmp) And (objHdw IsNot Nothing) Then
                If (CType(sTmp, Integer) < 5) Then
                    sTmp = "30"
                    gCtrlCfg("OptopHSampleRate") = "30"
                End If
                objHdw.WriteOptopHRegister(3, CType(sTmp, Integer))
            End If
            ' The TMFC type goes to the control bus and to modules 10 through 14, and the serial
            ' numbers go in order: 10 to 13 take TMFC1 to TMFC4 and 14 takes the overlay serial.
            ' Because this whole block shares one Try, an exception at any step, for example a
            ' missing module, skips the remaining assignments in this block only.
            objControlBus.TMFCType = gCtrlCfg("TMFCType")
            If objController IsNot Nothing Then
                Dim CardIndx As Integer
                For CardIndx = 10 To 14
                    objController.HdwModules(CardIndx).TMFCType = gCtrlCfg("TMFCType")
                Next
                objController.HdwModules(10).TMFCSerNum = gCtrlCfg("TMFC1SerialNum")
                objController.HdwModules(11).TMFCSerNum = gCtrlCfg("TMFC2SerialNum")
                objController.HdwModules(12).TMFCSerNum = gCtrlCfg("TMFC3SerialNum")
                objController.HdwModules(13).TMFCSerNum = gCtrlCfg("TMFC4SerialNum")
                objController.HdwModules(14).TMFCSerNum = gCtrlCfg("OvlySerialNum")
            End If
        Catch ex As Exception
        End Try

        ' External file transfer
        Try
            sTmp = gCtrlCfg("RunBatch")
            If UCase(sTmp) = "TRUE" Then
                objController.RunBatch = True
            Else
                objController.RunBatch = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("EFTStartTime")
            ' Applied only when the text parses as a date; unlike the numeric entries there is no
            ' default, so an invalid value leaves the previous start time in place.
            If IsDate(sTmp) Then
                objController.SetEFTStart(CType(sTmp, Date))
            End If
        Catch ex As Exception
        End Try

        ' Mail Server
        Try
            sTmp = gCtrlCfg("EMailServer")
            ' The mail settings are copied as plain text with no validation; an empty server or
            ' list is passed on as empty.
            objController.EMailServer = sTmp
        Catch ex As Exception
        End Try

        ' Mail User
        Try
            sTmp = gCtrlCfg("EMailUser")
            objController.EMailUser = sTmp
        Catch ex As Exception
        End Try

        ' Mail Password
        Try
            sTmp = gCtrlCfg("EMailPassword")
            objController.EMailPassword = sTmp
        Catch ex As Exception
        End Try

        ' Mail Sender Name
        Try
            sTmp = gCtrlCfg("EMailSender")
            objController.EMailSender = sTmp
        Catch ex As Exception
        End Try

        ' Mail Destination List
        Try
            sTmp = gCtrlCfg("EMailToList")
            objController.EMailToList = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("SMSToList")
            objController.SMSToList = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("EMailSecureLogon")
            If UCase(sTmp) = "TRUE" Then
                objController.EMailSecureLogon = True
            Else
                objController.EMailSecureLogon = False
            End If
        Catch ex As Exception
        End Try

        ' Mail Server Port
        Try
            sTmp = gCtrlCfg("EMailServerPort")
            If IsNumeric(sTmp) Then
                ' Port 0 is the fallback for a non-numeric entry.
                objController.EMailServerPort = CType(sTmp, Integer)
            Else
                objController.EMailServerPort = 0
            End If
        Catch ex As Exception
        End Try

        ' Alarm Mode
        Try
            sTmp = gCtrlCfg("Level1AlarmMode")
            objController.Level1AlarmMode = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level2AlarmMode")
            objController.Level2AlarmMode = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level3AlarmMode")
            objController.Level3AlarmMode = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level1Audible")
            If UCase(sTmp) = "TRUE" Then
                objController.Level1Audible = True
            Else
                objController.Level1Audible = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level2Audible")
            If UCase(sTmp) = "TRUE" Then
                objController.Level2Audible = True
            Else
                objController.Level2Audible = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level3Audible")
            If UCase(sTmp) = "TRUE" Then
                objController.Level3Audible = True
            Else
                objController.Level3Audible = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level1Notify")
            If UCase(sTmp) = "TRUE" Then
                objController.Level1Notify = True
            Else
                objController.Level1Notify = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level2Notify")
            If UCase(sTmp) = "TRUE" Then
                objController.Level2Notify = True
            Else
                objController.Level2Notify = False
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level3Notify")
            If UCase(sTmp) = "TRUE" Then
                objController.Level3Notify = True
            Else
                objController.Level3Notify = False
            End If
        Catch ex As Exception
        End Try

        ' Alarm Shutdown Mask
        Try
            sTmp = gCtrlCfg("Level1ShutDnMask")
            If IsNumeric(sTmp) Then
                ' Masks are converted to Long, so any value in the 64-bit signed range is
                ' accepted.
                objController.Level1ShutDnMask = CType(sTmp, Long)
            Else
                objController.Level1ShutDnMask = 0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level2ShutDnMask")
            If IsNumeric(sTmp) Then
                objController.Level2ShutDnMask = CType(sTmp, Long)
            Else
                objController.Level2ShutDnMask = 0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level3ShutDnMask")
            If IsNumeric(sTmp) Then
                objController.Level3ShutDnMask = CType(sTmp, Long)
            Else
                objController.Level3ShutDnMask = 0
            End If
        Catch ex As Exception
        End Try

        ' Alarm sensitiviy in % (higher is more alarms)
        Try
            sTmp = gCtrlCfg("Level1Sensitivity")
            If IsNumeric(sTmp) Then
                objController.Level1Sensitivity = CType(sTmp, Single)
            Else
                ' Each level's sensitivity falls back to 50 when its entry is not numeric.
                objController.Level1Sensitivity = 50
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level2Sensitivity")
            If IsNumeric(sTmp) Then
                objController.Level2Sensitivity = CType(sTmp, Single)
            Else
                objController.Level2Sensitivity = 50
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("Level3Sensitivity")
            If IsNumeric(sTmp) Then
                objController.Level3Sensitivity = CType(sTmp, Single)
            Else
                objController.Level3Sensitivity = 50
            End If
        Catch ex As Exception
        End Try

        ' Heater temperature limits
        Try
            sTmp = gCtrlCfg("HeaterHighLimit")
            If IsNumeric(sTmp) Then
                objController.HeaterHighLimit = CType(sTmp, Single)
            Else
                ' The fallbacks for the heater high limit, low limit and low reset are 140, 92 and
                ' 85.
                objController.HeaterHighLimit = 140.0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("HeaterLowLimit")
            If IsNumeric(sTmp) Then
                objController.HeaterLowLimit = CType(sTmp, Single)
            Else
                objController.HeaterLowLimit = 92.0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("HeaterLowReset")
            If IsNumeric(sTmp) Then
                objController.HeaterLowReset = CType(sTmp, Single)
            Else
                objController.HeaterLowReset = 85.0
            End If
        Catch ex As Exception
        End Try

        ' Oxygen linearity percentage
        Try
            sTmp = gCtrlCfg("O2Linearity")
            If IsNumeric(sTmp) Then
                objController.O2Linearity = CType(sTmp, Single)
            Else
                objController.O2Linearity = 2.0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("UnitRunTime")
            ' dtTmp starts at a fixed fallback date and is replaced only when the entry parses as
            ' a date; the run time then goes through ChangeCtrlConfigItem with the UNITRT item
            ' type instead of through a property.
            Dim dtTmp As Date = "01/01/2000 00:00:00"
            If IsDate(sTmp) Then
                dtTmp = sTmp
            End If
            objController.ChangeCtrlConfigItem(clsB310Controller.ItemType.UNITRT, dtTmp)
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("AutoCalAgitSP")
            If IsNumeric(sTmp) Then
                objController.AutoCalAgitSP = CType(sTmp, Single)
            Else
                objController.AutoCalAgitSP = 0.0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("AutoCalFlowSP")
            If IsNumeric(sTmp) Then
                objController.AutoCalFlowSP = CType(sTmp, Single)
            Else
                objController.AutoCalFlowSP = 0.0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("AutoCalTempSP")
            If IsNumeric(sTmp) Then
                objController.AutoCalTempSP = CType(sTmp, Single)
            Else
                objController.AutoCalTempSP = 0.0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("AutoCalFactor")
            If IsNumeric(sTmp) Then
                objController.AutoCalFactor = CType(sTmp, Single)
            Else
                objController.AutoCalFactor = 0.0
            End If
        Catch ex As Exception
        End Try

        ' AutoCal100Mode
        Try
            sTmp = gCtrlCfg("AutoCal100Mode")
            objController.AutoCal100Mode = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("AutoCalZeroMode")
            objController.AutoCalZeroMode = sTmp
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("AutoCalState")
            If IsNumeric(sTmp) Then
                objController.AutoCalState = CType(sTmp, Integer)
            Else
                objController.AutoCalState = 0
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("AutoCalPolMins")
            If IsNumeric(sTmp) Then
                objController.AutoCalPolMins = CType(sTmp, Integer)
            Else
                objController.AutoCalPolMins = 360
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("AutoCalLpNum")
            If IsNumeric(sTmp) Then
                objController.AutoCalLpNum = CType(sTmp, Integer)
            Else
                ' A non-numeric loop number falls back to -1 rather than 0.
                objController.AutoCalLpNum = -1
            End If
        Catch ex As Exception
        End Try

        ' Preventative Maintenence

        Try
            sTmp = gCtrlCfg("UnitPMTime")
            If IsNumeric(sTmp) Then
                objController.UnitPMTime = CType(sTmp, Integer)
            Else
                ' The maintenance fallbacks are 360 for the unit timer and 8760 for each user
                ' timer.
                objController.UnitPMTime = 360
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("UserPMTime1")
            If IsNumeric(sTmp) Then
                objController.UserPMTime1 = CType(sTmp, Integer)
            Else
                objController.UserPMTime1 = 8760
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("UserPMTime2")
            If IsNumeric(sTmp) Then
                objController.UserPMTime2 = CType(sTmp, Integer)
            Else
                objController.UserPMTime2 = 8760
            End If
        Catch ex As Exception
        End Try

        Try
            sTmp = gCtrlCfg("EnablePMNotify")
            If UCase(sTmp) = "TRUE" Then
                objController.PrevMaintNotifyEnabled = True
            Else
                objController.PrevMaintNotifyEnabled = False
            End If
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' The process count includes this process, so a result above 1 means another process with the
    ''' same executable name is running; e.g. two copies started give 2 and True. Matching is by
    ''' file name only, so an unrelated program with the same name also counts.
    ''' </summary>
    Public Function isProcessRunning() As Boolean
        Dim EXEname As String
        Dim procCount As Integer

        isProcessRunning = False

        EXEname = Path.GetFileNameWithoutExtension(Process.GetCurrentProcess().MainModule.ModuleName)
        procCount = Process.GetProcessesByName(EXEname).Length
        If procCount > 1 Then
            isProcessRunning = True
        End If
    End Function


    ''' <summary>
    ''' Opens the file with FileMode.Open, which by default requests read/write access, and passes
    ''' its raw handle to FlushFileBuffers so that buffered writes for that file reach the disk
    ''' before the stream is closed. A missing file or any other failure throws inside the Try and
    ''' is ignored, and the flush result is not checked.
    ''' </summary>
    Public Sub FlushFileToDisk(sPath As String)
        Dim stream As FileStream
        Dim sh As SafeHandle
        Dim ivalue As Integer

        Try
            stream = New FileStream(sPath, FileMode.Open)
            If stream IsNot Nothing Then
                sh = stream.SafeFileHandle
                ivalue = sh.DangerousGetHandle.ToInt32
                FlushFileBuffers(ivalue)
                ' Closing the stream closes its handle.
                stream.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Writes each character's Asc code as a low byte followed by a zero high byte and then two
    ''' zero bytes as a terminator, which gives UTF-16LE for characters in the ASCII range. OutArray
    ''' needs room for 2*Len+2 bytes (UBound at least 2*Len+1); if it is smaller, the sub returns
    ''' without changing it. For "C:" the bytes are 43 00 3A 00 00 00.
    ''' </summary>
    Public Sub BuildUnicodeArray(ByVal Str As String, ByRef OutArray As Byte())
        Dim II As Integer
        Dim iLen As Integer = Len(Str)
        If UBound(OutArray) < iLen * 2 + 1 Then Exit Sub
        For II = 0 To iLen - 1
            OutArray(II * 2) = Asc(Mid(Str, II + 1, 1))
            OutArray(II * 2 + 1) = 0
        Next II
        OutArray(iLen * 2) = 0
        OutArray(iLen * 2 + 1) = 0
    End Sub


    ''' <summary>
    ''' Returns the "SBC Type" string from a per-user registry key opened read-only. A missing key
    ''' or value yields "", and any exception also yields "".
    ''' </summary>
    Public Function GetSBCType() As String
        Dim reg As RegistryKey
        Dim sVal As String

        Try
            sVal = ""
            reg = Registry.CurrentUser.OpenSubKey("Software\\DorvoRia\\CGBLU\\SBC", False)
            If reg IsNot Nothing Then
                sVal = reg.GetValue("SBC Type", "")
            End If
            Return sVal
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Walks every USB controller-to-device association reported by WMI, resolves each Dependent
    ''' reference to its Win32_PnPEntity, and returns True at the first entity whose Name,
    ''' Description or Manufacturer contains Name, compared case-insensitively. Each association
    ''' costs a second WMI query.
    ''' </summary>
    Public Function IsUSBDevicePresent(Name As String) As Boolean
        Dim searcher As New ManagementObjectSearcher("Select * from Win32_USBControllerDevice")
        Dim collection As ManagementObjectCollection = searcher.Get

        For Each device As ManagementObject In collection
            ' Dependent is an object path of the form Win32_PnPEntity.DeviceID="..."; removing the
            ' quotes and keeping the text after the first "=" leaves the bare device ID, which is
            ' then placed inside the WQL string literal.
            Dim DP As String = device("Dependent").ToString
            DP = DP.Replace("""", "")
            Dim iIndex As Integer = DP.IndexOf("=")
            DP = DP.Substring(iIndex + 1)
            Dim searchDep As ManagementObjectSearcher = New ManagementObjectSearcher("Select * From Win32_PnPEntity Where DeviceID = '" + DP + "'")
            Dim Dep As ManagementObjectCollection = searchDep.Get
            For Each mo As ManagementObject In Dep
                ' InStr with an empty search string returns 1, so an empty Name matches the first
                ' entity whose checked text is non-empty.
                If InStr(UCase(mo("Name")), UCase(Name)) > 0 Then Return True
                If InStr(UCase(mo("Description")), UCase(Name)) > 0 Then Return True
                If InStr(UCase(mo("Manufacturer")), UCase(Name)) > 0 Then Return True
            Next
        Next
        ' False is also the result when WMI reports no USB associations at all.
        Return False
    End Function

    ''' <summary>
    ''' Reads the ServiceName of each subkey under NetworkCards in HKLM. Each name is stored at the
    ''' same index as its subkey, and the array grows only up to the last subkey that had a name, so
    ''' skipped subkeys leave Nothing entries. The result is Nothing when the key is missing or no
    ''' name was found.
    ''' </summary>
    Public Function GetNetworkCardServiceNames() As String()
        Dim sServiceNames() As String = Nothing
        Dim sKeys() As String
        Dim sTmp As String
        Dim R, S As RegistryKey
        Dim sKeyStr As String = "SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\NetworkCards"

        R = Registry.LocalMachine.OpenSubKey(sKeyStr)
        If R IsNot Nothing Then
            sKeys = R.GetSubKeyNames()
            If sKeys IsNot Nothing Then
                For II = 0 To UBound(sKeys)

                    S = R.OpenSubKey(sKeys(II))
                    If S IsNot Nothing Then
                        Try
                            ' GetValue returns Nothing for a missing value, and Visual Basic
                            ' compares Nothing as equal to "", so such subkeys are skipped just
                            ' like empty names.
                            sTmp = S.GetValue("ServiceName")
                            If sTmp <> "" Then
                                ReDim Preserve sServiceNames(II)
                                sServiceNames(II) = sTmp
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                Next
            End If
        End If

        Return sServiceNames

    End Function


    ''' <summary>
    ''' Reads the adapter's TCP/IP values from its Services registry key into Params; EnableDHCP
    ''' converts to True for any nonzero value. Empty gateway, address or mask arrays are replaced
    ''' by one placeholder entry, so element 0 can be read. A missing value makes GetValue return
    ''' Nothing and the Length check throw, so the function returns False and Params may be partly
    ''' filled; a missing key also returns False.
    ''' </summary>
    Public Function GetTCPIPParameters(Servicename As String, ByRef Params As TCPIPParams) As Boolean
        Dim R As RegistryKey
        Dim sKeyStr As String = "SYSTEM\\CurrentControlSet\\Services\\" + Servicename + "\\Parameters\\Tcpip"

        R = Registry.LocalMachine.OpenSubKey(sKeyStr)
        If R IsNot Nothing Then
            Try
                Params.DHCPEnabled = R.GetValue("EnableDHCP")
                Params.DefGateway = R.GetValue("DefaultGateway")
                If Params.DefGateway.Length = 0 Then
                    ReDim Params.DefGateway(0)
                    Params.DefGateway(0) = "0.0.0.0"
                End If
                Params.IPAddress = R.GetValue("IPAddress")
                If Params.IPAddress.Length = 0 Then
                    ReDim Params.IPAddress(0)
                    Params.IPAddress(0) = "0.0.0.0"
                End If
                Params.SubnetMask = R.GetValue("SubnetMask")
                If Params.SubnetMask.Length = 0 Then
                    ReDim Params.SubnetMask(0)
                    Params.SubnetMask(0) = "255.255.255.255"
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
        Return False
    End Function


    ''' <summary>
    ''' Writes the three arrays back as multi-string values and EnableDHCP as 1 or 0 under the same
    ''' key, opened for writing. The values are written one at a time, so a failure such as a
    ''' Nothing array returns False after the earlier values have already been changed.
    ''' </summary>
    Public Function SetTCPIPParameters(Servicename As String, ByRef Params As TCPIPParams) As Boolean
        Dim R As RegistryKey
        Dim sKeyStr As String = "SYSTEM\\CurrentControlSet\\Services\\" + Servicename + "\\Parameters\\Tcpip"

        R = Registry.LocalMachine.OpenSubKey(sKeyStr, True)
        If R IsNot Nothing Then
            Try
                R.SetValue("DefaultGateway", Params.DefGateway)
                R.SetValue("IPAddress", Params.IPAddress)
                R.SetValue("SubnetMask", Params.SubnetMask)
                If Params.DHCPEnabled = True Then
                    R.SetValue("EnableDHCP", 1)
                Else
                    R.SetValue("EnableDHCP", 0)
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the root of the first removable drive other than A:, C: and D:, in GetLogicalDrives
    ''' order, such as "E:\", or "" when no drive qualifies or enumeration fails. The Dir call acts
    ''' as a probe: if it throws, for example with no media inserted, that drive is skipped and the
    ''' search goes on.
    ''' </summary>
    Public Function GetUSBDrive() As String

        Dim drives() As String
        Dim sDrive As String
        Dim sTmp As String

        Try
            drives = IO.Directory.GetLogicalDrives
            For Each sDrive In drives
                If GetDriveType(sDrive) = DRIVE_REMOVABLE Then
                    ' An exact text comparison is enough here, because GetLogicalDrives returns
                    ' upper-case roots that end in a backslash.
                    If (sDrive <> "C:\") And (sDrive <> "D:\") And (sDrive <> "A:\") Then
                        Try
                            sTmp = UCase(Dir(sDrive))
                            Return sDrive
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next sDrive
            Return ""
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Opens the C: volume through its \\.\C: device path, asks EWF to disable protection without
    ''' committing, then issues a separate commit and closes the handle. It returns True only when
    ''' both the open and the disable succeed. The commit result is not checked, and once the open
    ''' has succeeded the handle is closed on both the failure and success paths.
    ''' </summary>
    Public Function DisableEWF() As Boolean
        ' Dim ewfVolume(40) gives 41 bytes, which is enough for the 6-character path:
        ' BuildUnicodeArray needs a UBound of at least 13 and writes bytes 0 to 13.
        Dim ewfVolume(40) As Byte

        ' Build the array to use to disable the ewf volume
        Try
            BuildUnicodeArray("\\.\C:", ewfVolume)

            ' The open result is used directly as a handle; only -1 counts as failure.
            Dim lRet As Integer = EwfMgrOpenProtected(ewfVolume)
            If lRet = INVALID_HANDLE_VALUE Then
                Return False
            End If

            If EwfMgrDisable(lRet, False) = False Then
                EwfMgrClose(lRet)
                Return False
            End If

            EwfMgrCommit(lRet)
            EwfMgrClose(lRet)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the 64-bit value at byte offset 4 of the overlay store configuration buffer. It
    ''' returns -1 when the overlay store cannot be opened and -2 when any step throws, such as when
    ''' ewfapi.dll cannot be loaded. Before returning, the buffer is freed with Marshal.FreeHGlobal
    ''' and the handle is closed.
    ''' </summary>
    Public Function GetEwfOverlaySize() As Long
        Dim ocStore As EWF_OVERLAY_STORE_CONFIG

        Try
            Dim lRet As Integer = EwfMgrOpenOverlayStore(False)
            If lRet = INVALID_HANDLE_VALUE Then
                Return -1
            End If

            Dim pStoreConfig As IntPtr = EwfMgrGetOverlayStoreConfig(lRet)
            Dim _VolSize As Long = Runtime.InteropServices.Marshal.ReadInt64(IntPtr.Add(pStoreConfig, 4))
            Runtime.InteropServices.Marshal.FreeHGlobal(pStoreConfig)
            EwfMgrClose(lRet)

            Return _VolSize

        Catch ex As Exception
            Return -2
        End Try
    End Function

    ''' <summary>
    ''' Shows the unit number as one digit on a display driven through susi.dll GPIO pins. Pin 2
    ''' carries the data bits, pin 3 is pulsed once per bit, and pin 4 is pulsed once after eight
    ''' bits. If susi.dll was not initialized, the properties only store their values and no pin is
    ''' touched.
    ''' </summary>
    Public Class clsUnitLED
        Dim mbIOInit As Boolean = False
        Dim miUnitNum As Integer = 0
        Dim mbDecPt As Boolean
        ''' <summary>
        ''' One output pattern for each digit 0 to 9, indexed by miUnitNum; every entry is below
        ''' &amp;H80, which leaves that bit free for the decimal point added in UpdateLED.
        ''' </summary>
        Dim SegMask(9) As Integer


        Public Sub New()
            SegMask(0) = &H3F
            SegMask(1) = &H6
            SegMask(2) = &H5B
            SegMask(3) = &H4F
            SegMask(4) = &H66
            SegMask(5) = &H6D
            SegMask(6) = &H7D
            SegMask(7) = &H7
            SegMask(8) = &H7F
            SegMask(9) = &H6F

            ' GPIO is initialized only when WRITEDRIVE equals DrivePath("D:\"); otherwise mbIOInit
            ' stays False and the class makes no further susi.dll calls after construction.
            If WRITEDRIVE = DrivePath("D:\") Then   ' SBC only
                mbIOInit = SusiDllInit()
            End If
            If mbIOInit Then
                InitLEDOutputs()
            End If
        End Sub


        Public Property UnitNum As Integer
            Get
                Return miUnitNum
            End Get
            Set(value As Integer)
                ' Out-of-range values are stored as 0 rather than rejected, which keeps
                ' SegMask(miUnitNum) in bounds; e.g. 12 or -1 both show digit 0.
                If (value < 0) Or (value > 9) Then
                    miUnitNum = 0
                Else
                    miUnitNum = value
                End If
                ' Each assignment refreshes the display synchronously on the caller's thread.
                If mbIOInit Then
                    UpdateLED()
                End If
            End Set
        End Property


        Public Property DecPtOn As Boolean
            Get
                Return mbDecPt
            End Get
            Set(value As Boolean)
                mbDecPt = value
                If mbIOInit Then
                    UpdateLED()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Pins 0, 2, 3 and 4 get direction 0 and pin 1 direction 1. Pin 0 is driven high and pins
        ''' 2, 3 and 4 low, and then UpdateLED shifts out the first pattern.
        ''' </summary>
        Private Sub InitLEDOutputs()
            Dim iMask As Integer

            SusiIOSetDirection(0, 0, iMask)
            SusiIOWriteEx(0, 1)
            SusiIOSetDirection(1, 1, iMask)
            SusiIOSetDirection(2, 0, iMask)
            SusiIOWriteEx(2, 0)
            SusiIOSetDirection(3, 0, iMask)
            SusiIOWriteEx(3, 0)
            SusiIOSetDirection(4, 0, iMask)
            SusiIOWriteEx(4, 0)
            UpdateLED()
        End Sub


        ''' <summary>
        ''' Shifts eight bits out, most significant first: each bit is set on pin 2 and followed by
        ''' a 1-then-0 pulse on pin 3 with 10 ms waits, and then pin 4 is pulsed to output the byte.
        ''' For digit 3 with the decimal point, &amp;H4F + &amp;H80 = &amp;HCF goes out as
        ''' 1,1,0,0,1,1,1,1. The waits add up to about 250 ms per call, and the caller is blocked
        ''' for that time.
        ''' </summary>
        Private Sub UpdateLED()
            Dim iBitMask As Integer
            Dim iLedNum As Integer
            Dim LoopIndx As Integer

            iLedNum = SegMask(miUnitNum)
            If mbDecPt Then
                iLedNum = iLedNum + &H80
            End If
            iBitMask = &H80
            For LoopIndx = 0 To 7
                ' The And result is nonzero only when the current bit is set; iBitMask halves on
                ' each pass, from &H80 down to 1.
                If (iLedNum And iBitMask) Then
                    SusiIOWriteEx(2, 1)
                Else
                    SusiIOWriteEx(2, 0)
                End If

                System.Threading.Thread.Sleep(10)
                ' Clock in
                SusiIOWriteEx(3, 1)
                System.Threading.Thread.Sleep(10)
                SusiIOWriteEx(3, 0)
                System.Threading.Thread.Sleep(10)
                iBitMask = iBitMask \ 2
            Next
            ' Send out the data
            SusiIOWriteEx(4, 1)
            System.Threading.Thread.Sleep(10)
            SusiIOWriteEx(4, 0)
            ' Turn off Data Out line
            SusiIOWriteEx(0, 0)
        End Sub


    End Class

    ''' <summary>
    ''' The values work as bit flags: READWRITEABLE (3) equals READABLE Or WRITEABLE, so a single
    ''' access right can be tested with And.
    ''' </summary>
    Enum OPCAccess As Short
        ' Summary:
        '     Read Value 
        READABLE = 1
        ' Summary:
        '     Write Value 
        WRITEABLE = 2
        ' Summary:
        '     Write and Read Value 
        READWRITEABLE = 3
    End Enum


End Module
End Namespace
