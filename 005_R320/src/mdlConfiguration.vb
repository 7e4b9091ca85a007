''' <summary>
''' Reads and rewrites per-unit configuration text files at PublicData.WRITEDRIVE &amp;
''' "Active\CONTROL&lt;unit&gt;.CFG", and declares native entry points from ewfapi.dll and Windows
''' system libraries. A file is split into loop sections, each starting at a bracketed header such
''' as [03] or [12] and running to the next "[", and each holding Key=Value lines separated by CR
''' LF. Reading flows GetDBValue to ReadTextFile, GetLoopSection and then GetString. Writing flows
''' SaveDBValue to ReadTextFile, splices the new value into the text, then calls WriteTextFile and
''' optionally FlushFileToDisk. The helpers catch their own exceptions and show a popup instead of
''' rethrowing, so callers see an empty or "No match" string, or an unwritten file, rather than an
''' error.
''' </summary>
Module mdlConfiguration
    'Definitions for Disk Protection API's.
    Public Declare Function EwfMgrOpenProtected Lib "ewfapi.dll" (ByVal Volume() As Byte) As Integer
    Public Declare Function EwfMgrGetProtectedVolumeConfig Lib "ewfapi.dll" (ByVal hDevice As Integer) As IntPtr
    Public Declare Function EwfMgrClose Lib "ewfapi.dll" (ByVal hDevice As Integer) As Boolean
    Public Declare Function EwfMgrDisable Lib "ewfapi.dll" (ByVal hDevice As Integer, ByVal fCommit As Boolean) As Boolean
    Public Declare Function EwfMgrEnable Lib "ewfapi.dll" (ByVal hDevice As Integer) As Boolean
    Public Declare Function EwfMgrCommit Lib "ewfapi.dll" (ByVal hDevice As Integer) As Boolean

    'Structures and consts for getting computer name and changing computer name.
    Public Declare Function GetComputerName Lib "Kernel32.dll" (ByVal NameBuff() As Byte, ByRef Size As Integer) As Boolean
    Public Declare Function SetComputerNameEx Lib "Kernel32.dll" (ByVal NameType As Integer, ByVal NewName As String) As Boolean

    'Structures and consts for shutting down the PC.
    Public Const EWX_SHUTDOWN = &H1
    Public Const EWX_REBOOT = &H2
    Public Const EWX_FORCE = &H4
    Public Const EWX_POWEROFF As Long = &H8
    Public Const TOKEN_ADJUST_PRIVILEGES = 32
    Public Const TOKEN_QUERY = 8
    Public Const SE_PRIVILEGE_ENABLED = &H2
    Public Const SW_SHOWNORMAL = 1

    Public Const INVALID_HANDLE_VALUE = -1

    ''' <summary>
    ''' Pack:=1 lays fields out back to back: LUID is two Integers (8 bytes), so TOKEN_PRIVILEGES is
    ''' 4 + 8 + 4 = 16 bytes, a count followed by exactly one LUID and attribute pair.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
    Public Structure LUID
        Dim LowPart As Integer
        Dim HighPart As Integer
    End Structure

    <System.Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
    Public Structure TOKEN_PRIVILEGES
        Dim PrivilegeCount As Integer
        Dim theLuid As LUID
        Dim Attributes As Integer
    End Structure

    ''' <summary>
    ''' Same 12-byte layout as the LUID and attribute pair embedded in TOKEN_PRIVILEGES.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)> _
    Public Structure LUID_AND_ATTRIBUTES
        Dim theLuid As LUID
        Dim Attributes As Integer
    End Structure

    ''' <summary>
    ''' MessageBoxW receives text and caption as byte arrays, so callers must supply UTF-16 bytes
    ''' ending in a two-byte zero.
    ''' </summary>
    Public Declare Function MessageBoxW Lib "user32.dll" (ByVal hWnd As Integer, ByVal Text() As Byte, ByVal Caption() As Byte, ByVal Flags As Integer) As Integer
    Public Declare Function ExitWindowsEx Lib "User32.dll" (ByVal Flags As Integer, ByVal Reason As Integer) As Boolean
    Public Declare Function OpenProcessToken Lib "Advapi32.dll" (ByVal ProcHandle As Integer, ByVal DesiredAccess As Integer, ByRef TokenHandle As Integer) As Boolean
    Public Declare Function AdjustTokenPrivileges Lib "Advapi32.dll" (ByVal TokenHandle As Integer, ByVal DisableAll As Integer, ByRef NewState As TOKEN_PRIVILEGES, ByVal Bufferlen As Integer, ByVal PrevState As Integer, ByVal ReturnLen As Integer) As Boolean
    Public Declare Function LookupPrivilegeValue Lib "Advapi32.dll" (ByVal SystemName As String, ByVal Name As String, ByRef PLuid As LUID) As Boolean
    Public Declare Function CloseHandle Lib "Kernel32.dll" (ByVal handle As Integer) As Boolean
    Public Declare Function GetCurrentProcess Lib "Kernel32.dll" () As Integer


    'Declare wrapper function for .Net implementation
    Public Declare Function FlushFileBuffers Lib "Kernel32.dll" (ByVal Handle As Integer) As Boolean

    ''' <summary>
    ''' Returns the whole file as one string, or an empty string when the file cannot be opened or
    ''' read, so GetDBValue and SaveDBValue cannot tell a missing file from an empty one.
    ''' </summary>
    Function ReadTextFile(ByVal sPath As String) As String
        'Input sPath - Fully qualified path of text file
        'Output      - Retrieves the contents of a text file

        Dim sText As String
        Dim oStream As System.IO.StreamReader

        sText = ""

        Try
            oStream = New System.IO.StreamReader(sPath)
            sText = oStream.ReadToEnd
            oStream.Close()
            oStream = Nothing

        Catch E As Exception
            PublicData.MsgBox(E.Message & vbCrLf & vbCrLf & E.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Module1-ReadTextFile")
            If Not PublicData.EvLogger Is Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, E.Message + E.StackTrace)
            End If
        End Try

        ReadTextFile = sText

    End Function

    ''' <summary>
    ''' Returns the body of one loop section with its header line removed, or an empty string after
    ''' a popup when the header or the end of the section is not found.
    ''' </summary>
    Function GetLoopSection(ByVal sUnitSection As String, ByVal iLoop As Integer) As String
        'Input sUnitSection - Data from config file
        '      iLoop        - Loop number to extract from sUnitSection
        'Output             - Extracts configuration data for selected loop number
        Dim i, ii As Integer
        Dim sTemp As String
        Dim sText As String

        sText = ""

        Try
            'Calculate the start and stop point
            If iLoop > 9 Then
                ' Loop numbers 10 and above are used as is, e.g. 12 gives "[12]"; below 10 a
                ' leading zero is added, e.g. 3 gives "[03]", so the header is four characters for
                ' loops 0 to 99.
                sTemp = "[" & iLoop & "]"
            Else
                sTemp = "[0" & iLoop & "]"
            End If
            'Find start of loop
            i = InStr(sUnitSection, sTemp)
            If i = 0 Then
                PublicData.MsgBox("Invalid Filename!", WinPopupMsg.MessageType.OK, "ERROR - Loop Section Not Found")
                GetLoopSection = ""
                Exit Function
            End If
            sTemp = "["
            'Figure loop length
            ii = InStr(i + 1, sUnitSection, sTemp)
            ' The section ends at the first "[" after its own header, so the last section in a
            ' file is only found when some later "[" follows it; otherwise this branch reports it
            ' as not found.
            If ii = 0 Then
                PublicData.MsgBox("Invalid Filename!", WinPopupMsg.MessageType.OK, "ERROR - Loop Section Not Found")
                GetLoopSection = ""
                Exit Function
            End If
            ' Example: a header at i = 40 and the next "[" at ii = 95 copies the 55 characters
            ' from 40 to 94, header included; dropping the first six then removes the
            ' four-character header and the CR LF after it, leaving the first Key=Value line at
            ' position 1 as GetString expects.
            sText = Mid(sUnitSection, i, ii - i)
            'eliminate section header
            sText = Mid(sText, 7)
        Catch E As Exception
            PublicData.MsgBox(E.Message & vbCrLf & vbCrLf & E.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Module1-GetLoopSection")
            If Not PublicData.EvLogger Is Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, E.Message + E.StackTrace)
            End If
        End Try
        GetLoopSection = sText
    End Function

    ''' <summary>
    ''' Returns the value of key sSection in loop iLoop of unit iUnit's file, reading the file again
    ''' on every call.
    ''' </summary>
    Function GetDBValue(ByVal iUnit As Integer, ByVal iLoop As Integer, ByVal sSection As String) As String
        'Input iUnit - Unit number
        '      iLoop - Loop number
        '      sSection - Input requested data
        'Output        - Retrieves requested data

        Dim sTemp As String

        sTemp = ""

        ' Example: unit 2, loop 5, key "Gain" reads CONTROL2.CFG, cuts out section [05] and
        ' returns the text between "Gain=" and the next CR; a missing section gives "" and a
        ' missing key usually gives "No match" from GetString.
        Try
            'Open config file for specified unit and loop
            sTemp = GetString(GetLoopSection(ReadTextFile(PublicData.WRITEDRIVE + "Active\CONTROL" & iUnit & ".CFG"), iLoop), sSection)

        Catch E As Exception
            PublicData.MsgBox(E.Message & vbCrLf & vbCrLf & E.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Module1-GetDBValue")
            If Not PublicData.EvLogger Is Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, E.Message + E.StackTrace)
            End If
        End Try

        GetDBValue = sTemp

    End Function

    ''' <summary>
    ''' Replaces the value of one key in one loop section and rewrites the whole file; when the
    ''' section, its end or the key is not found, nothing is written and no message is shown.
    ''' </summary>
    Sub SaveDBValue(ByVal iUnit As Integer, ByVal iLoop As Integer, ByVal sSection As String, ByVal sValue As String, ByVal Flush As Boolean)
        'Input  iUnit - Unit number
        '       iLoop - Loop number
        '       sSection - Field name
        '       sValue - Setting

        Dim sUnit(10) As String
        Dim sFile As String
        Dim sTemp As String
        Dim i, ii As Long
        Dim jj, kk, ll As Long
        Dim cr As String = vbCrLf

        Try
            If Not PublicData.EvLogger Is Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "SaveDBValue - " & sSection & " " & sValue & ".")
            End If

            sFile = PublicData.WRITEDRIVE + "Active\CONTROL" & iUnit & ".CFG"
            ' sUnit is used as scratch slots: 0 the whole file, 1 the text before the header, 10
            ' the section with its header, 6 the text from the next "[" on, 2 and 4 the section
            ' before and after the old value, 8 the rebuilt section and 9 the rebuilt file.
            sUnit(0) = ReadTextFile(sFile)

            'Calculate the start and stop point
            If iLoop > 9 Then
                sTemp = "[" & iLoop & "]"
            Else
                sTemp = "[0" & iLoop & "]"
            End If
            ' cr is reused as a search string, first "[" to find where the section ends and later
            ' vbCrLf to find line starts.
            cr = "["
            'Find start of loop
            i = InStr(1, sUnit(0), sTemp, CompareMethod.Text)
            ' Searches here use CompareMethod.Text, so the header and key match
            ' case-insensitively, unlike the binary key comparison in GetString.
            If i > 0 Then
                'Figure loop length
                ii = InStr(CInt(i + 1), sUnit(0), cr, CompareMethod.Text)
                If ii > i Then
                    sUnit(10) = Mid(sUnit(0), CInt(i), CInt(ii - i))
                    sUnit(1) = Mid(sUnit(0), 1, CInt(i - 1))
                    sUnit(6) = Mid(sUnit(0), CInt(ii))
                    cr = vbCrLf
                    ' Requiring CR LF before the key anchors it to a line start, so "Gain" will
                    ' not match inside "MaxGain"; the first key still matches because the header
                    ' line ends in CR LF.
                    jj = InStr(1, sUnit(10), cr & sSection & "=", CompareMethod.Text)
                    If jj > 0 Then
                        kk = InStr(CInt(jj), sUnit(10), "=", CompareMethod.Text)
                        If kk > jj Then
                            ' ll is the CR LF that ends the old value; jj, kk and ll are positions
                            ' within the section text sUnit(10), not within the file.
                            ll = InStr(CInt(kk + 1), sUnit(10), cr, CompareMethod.Text)
                            If ii > kk Then
                                sUnit(2) = Mid(sUnit(10), 1, CInt(kk))
                                sUnit(4) = Mid(sUnit(10), CInt(ll))
                                ' Example: section "[03]" CR LF "Gain=2.5" CR LF with key "Gain"
                                ' and value "3.0" gives kk = 11 and ll = 15, so the first 11
                                ' characters up to "=" are kept, "3.0" follows and then the text
                                ' from the CR LF onward.
                                sUnit(8) = sUnit(2) & sValue & sUnit(4)
                                sUnit(9) = sUnit(1) & sUnit(8) & sUnit(6)
                                ' The file is rebuilt from the text before the section, the edited
                                ' section and the text after it; Flush is passed through to force
                                ' the data to the device.
                                WriteTextFile(sFile, sUnit(9), Flush)

                                If Not PublicData.EvLogger Is Nothing Then
                                    PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Exit SaveDBValue")
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch E As Exception
            PublicData.MsgBox(E.Message & vbCrLf & vbCrLf & E.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Module1-SaveDBValue")
            If Not PublicData.EvLogger Is Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, E.Message + E.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reopens an existing file and has Windows write its cached data to the device through
    ''' FlushFileBuffers; a failure only shows a popup, without an event log entry.
    ''' </summary>
    Sub FlushFileToDisk(ByVal sPath As String)
        Try

            Dim fs As System.IO.FileStream
            ' FileMode.Open without an access argument opens for reading and writing and throws if
            ' the file does not exist; FlushFileBuffers needs that write access.
            fs = New System.IO.FileStream(sPath, IO.FileMode.Open)
            If Not fs Is Nothing Then
                Dim h As Microsoft.Win32.SafeHandles.SafeFileHandle
                h = fs.SafeFileHandle
                If Not FlushFileBuffers(h.DangerousGetHandle().ToInt32()) Then
                    PublicData.MsgBox("Flush To Disk failed")
                End If
                If Not h.IsClosed Then
                    h.Close()
                End If
                fs.Close()
            End If
        Catch e As Exception
            PublicData.MsgBox(e.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Creates or overwrites sPath with sValue; when Flush is set the data is also forced from the
    ''' operating system cache to the device.
    ''' </summary>
    Sub WriteTextFile(ByVal sPath As String, ByVal sValue As String, ByVal Flush As Boolean)
        'INPUT: sPath - Fully qualified path
        '       sValue - Data

        Dim oFile As System.IO.StreamWriter

        Try
            oFile = New System.IO.StreamWriter(sPath)

            oFile.Write(sValue)
            If Flush Then
                oFile.Flush()
            End If
            ' The writer must be closed before FlushFileToDisk runs, because its handle shares
            ' only read access and the read-write reopen there would fail.
            oFile.Close()
            If Flush Then
                FlushFileToDisk(sPath)
            End If
            oFile = Nothing
        Catch E As Exception
            PublicData.MsgBox(E.Message & vbCrLf & vbCrLf & E.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Module1-WriteTextFile")
            If Not PublicData.EvLogger Is Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, E.Message + E.StackTrace)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Scans Key=Value lines from the start and returns the text after the first key exactly equal
    ''' to sLabel, case-sensitive, up to the next CR or the end of the text.
    ''' </summary>
    Function GetString(ByVal sStream As String, ByVal sLabel As String) As String
        'INPUT: sStream - Output from <ReadTextFile>

        Dim sText As String
        Dim sData As String
        Dim sEqual As String
        Dim lCurIdx, lClosePos As Integer

        sText = ""
        sData = ""
        sEqual = "="
        lCurIdx = 1
        lClosePos = 0

        Try
            sData = sStream
            Do
                ' Ends the scan at the end of the text; an empty stream returns "" and a scan that
                ' runs out after a non-matching key returns "No match".
                If lCurIdx >= Len(sData) Then
                    Exit Do
                End If
                'search for end of Label
                lClosePos = InStr(lCurIdx, sData, sEqual, CompareMethod.Binary)

                If lClosePos = 0 Then
                    Exit Do
                Else
                    ' The label is everything from the line start to the next "="; a line without
                    ' "=" is read together with the following line as one label, so the key on
                    ' that following line cannot match.
                    sText = Mid(sData, lCurIdx, lClosePos - lCurIdx)

                    ' Example: stream "Gain=2.5" CR LF "Mode=AUTO" CR with label "Mode": "Gain"
                    ' fails, the scan jumps to position 11, finds "=" at 15, and Mid(16, 4)
                    ' returns "AUTO".
                    If sText = sLabel Then
                        'find matching Label
                        lCurIdx = lClosePos + 1
                        'search for end of Value
                        lClosePos = InStr(lCurIdx, sData, vbCr, CompareMethod.Binary)
                        ' A value on the last line with no trailing CR runs to the end of the
                        ' text.
                        If lClosePos = 0 Then lClosePos = Len(sData) + 1
                        sText = Mid(sData, lCurIdx, lClosePos - lCurIdx)
                        Exit Do
                    Else
                        ' This marker becomes the result if no later key matches.
                        sText = "No match"
                        lCurIdx = lClosePos
                        lClosePos = InStr(lCurIdx + 1, sData, vbCr, CompareMethod.Binary)

                        If lClosePos = 0 Then
                            Exit Do
                        Else
                            ' Skipping two characters steps over CR LF to the first character of
                            ' the next line, so lines must end in CR LF.
                            lCurIdx = lClosePos + 2
                        End If
                    End If
                End If
            Loop While sText <> ""
        Catch E As Exception
            PublicData.MsgBox(E.Message & vbCrLf & vbCrLf & E.StackTrace, WinPopupMsg.MessageType.OK, "ERROR:Module1-GetString")
            If Not PublicData.EvLogger Is Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, E.Message + E.StackTrace)
            End If
        End Try

        GetString = sText

    End Function

End Module
