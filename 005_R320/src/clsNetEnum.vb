''' <summary>
''' Builds a list of computers on the network, each holding a host name and its first IPv4 address,
''' by one of two routes. In extended mode it walks the WinNT directory provider and keeps only
''' names containing 320. Otherwise it calls NetServerEnum at level 101 and reads workstation and
''' domain controller entries from the returned native buffer. Each name is resolved through DNS.
''' PublicData.CancelWorker is polled between entries so a background caller can stop early, leaving
''' the entries gathered so far. Results accumulate in lstComputerSettings, which LstSettings
''' exposes.
''' </summary>
Public Class clsNetEnum

    ''' <summary>
    ''' One result row. ServerNames and IPAddresses are filled by EnumerateServers, and IPAddresses
    ''' stays Nothing when a host has no IPv4 address.
    ''' </summary>
    Public Structure ComputerSettings
        Public ServerNames As String
        Public IPAddresses As String
        Public comname As String
        Public aliasname As String
        Public mac As String
    End Structure


    ''' <summary>
    ''' Status codes returned by the netapi32 calls. Only NERR_Success is tested here. The filler
    ''' field exists because a Visual Basic structure must declare at least one instance member.
    ''' </summary>
    Public Structure NERR
        Const NERR_Success = 0UI
        Const ERROR_MORE_DATA = 234UI
        Const ERROR_NO_BROWSER_SERVERS_FOUND = 6118UI
        Const ERROR_INVALID_LEVEL = 124UI
        Const ERROR_ACCESS_DENIED = 5UI
        Const ERROR_INVALID_PARAMETER = 87UI
        Const ERROR_NOT_ENOUGH_MEMORY = 8UI
        Const ERROR_NETWORK_BUSY = 54UI
        Const ERROR_BAD_NETPATH = 53UI
        Dim filler As Integer
    End Structure

    ''' <summary>
    ''' The -1 sentinel asks the API to allocate as large a buffer as the data needs.
    ''' EnumerateServers passes -1 directly.
    ''' </summary>
    Structure PREF_LENGTH
        Const MAX_PREFERRED_LENGTH = -1
        Dim filler As Integer
    End Structure

    ' See: http://msdn.microsoft.com/library/default.asp?url=/library/en-us/netmgmt/netmgmt/server_info_101.asp
    Public Structure SERVER_INFO_101

        ''' <summary>
        ''' The field order and widths mirror the native record, because PtrToStructure copies it
        ''' field by field and Marshal.SizeOf gives the stride between records.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv101_platform_id As UInteger
        ''' <summary>
        ''' LPWStr marshalling turns the native wide-character pointer into a managed String during
        ''' PtrToStructure.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public sv101_name As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv101_version_major As UInteger
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv101_version_minor As UInteger
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv101_type As UInteger
        ' e.g. "\MACHINE_NAME Lanman for Windows NT"
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public sv101_comment As String
    End Structure

    ' See: http://msdn.microsoft.com/library/default.asp?url=/library/en-us/netmgmt/netmgmt/server_info_102.asp
    Public Structure SERVER_INFO_102

        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv102_platform_id As UInteger
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public sv102_name As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv102_version_major As UInteger
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv102_version_minor As UInteger
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv102_type As UInteger
        ' e.g. "\MACHINE_NAME Lanman for Windows NT"
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public sv102_comment As String
        ' Maximum number of concurrent connections that the server can
        '   support.
        '
        '   This member is ignored.
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv102_users As UInteger
        ' The length (in minutes) of time that a client can remain connected
        '   to the server with no activity before being disconnected.
        '
        '   See: SV_NODISC
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv102_disc As UInteger
        ' Specifies whether the server is hidden.
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)> Public sv102_hidden As Boolean
        ' Interval (in seconds) between announcements from the server.
        '
        '   This member is ignored.
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv102_announce As UInteger
        ' Maximum number of network blocks (4096 bytes is a block).
        '
        '   This member is ignored.
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv102_anndelta As UInteger
        ' Maximum number of concurrent connections that the server can support.
        '
        '   This member determines licensing when running Windows NT Server.
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> Public sv102_licenses As UInteger
        ' Path name for the directory in which to store the user accounts
        '   database.
        '
        '   This member is ignored.
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public sv102_userpath As String
    End Structure


    ''' <summary>
    ''' Bit flags that are combined with Or into NetServerEnum's server-type filter. For example,
    ''' workstation (&amp;H1) Or domain controller (&amp;H8) gives &amp;H9.
    ''' </summary>
    Structure SV_101_TYPES
        Const SV_TYPE_WORKSTATION = &H1
        Const SV_TYPE_SERVER = &H2
        Const SV_TYPE_SQLSERVER = &H4
        Const SV_TYPE_DOMAIN_CTRL = &H8
        Const SV_TYPE_DOMAIN_BAKCTRL = &H10
        Const SV_TYPE_TIME_SOURCE = &H20
        Const SV_TYPE_AFP = &H40
        Const SV_TYPE_NOVELL = &H80
        Const SV_TYPE_DOMAIN_MEMBER = &H100
        Const SV_TYPE_PRINTQ_SERVER = &H200
        Const SV_TYPE_DIALIN_SERVER = &H400
        Const SV_TYPE_XENIX_SERVER = &H800
        Const SV_TYPE_SERVER_UNIX = SV_TYPE_XENIX_SERVER
        Const SV_TYPE_NT = &H1000
        Const SV_TYPE_WFW = &H2000
        Const SV_TYPE_SERVER_MFPN = &H4000
        Const SV_TYPE_SERVER_NT = &H8000
        Const SV_TYPE_POTENTIAL_BROWSER = &H10000
        Const SV_TYPE_BACKUP_BROWSER = &H20000
        Const SV_TYPE_MASTER_BROWSER = &H40000
        Const SV_TYPE_DOMAIN_MASTER = &H80000
        Const SV_TYPE_SERVER_OSF = &H100000
        Const SV_TYPE_SERVER_VMS = &H200000
        Const SV_TYPE_WINDOWS = &H400000
        Const SV_TYPE_DFS = &H800000
        Const SV_TYPE_CLUSTER_NT = &H1000000
        Const SV_TYPE_TERMINALSERVER = &H2000000
        Const SV_TYPE_CLUSTER_VS_NT = &H4000000
        Const SV_TYPE_DCE = &H10000000
        Const SV_TYPE_ALTERNATE_XPORT = &H20000000
        Const SV_TYPE_LOCAL_LIST_ONLY = &H40000000
        Const SV_TYPE_DOMAIN_ENUM = &H80000000
        Const SV_TYPE_ALL = &HFFFFFFFF
        Dim filler As Integer
    End Structure

    ''' <summary>
    ''' Never cleared in this class, so each Browse call appends to earlier results and a repeated
    ''' scan can produce duplicate names.
    ''' </summary>
    Private lstComputerSettings As New List(Of ComputerSettings)

    ''' <summary>
    ''' Declare Unicode marshals string arguments as UTF-16 wide strings, which the netapi32
    ''' functions expect.
    ''' </summary>
    Private Declare Unicode Function NetServerGetInfo Lib "netapi32.dll" (ByVal servername As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal level As UInteger, ByRef bufptr As UInteger) As UInteger

    'See:http://msdn.microsoft.com/library/default.asp?url=/library/en-us/netmgmt/netmgmt/netserverenum.asp
    Private Declare Unicode Function NetServerEnum Lib "netapi32.dll" (ByVal servername As String, _
         <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal level As UInteger, ByRef bufptr As UInteger, _
         ByVal prefmaxlen As Integer, ByRef entriesread As UInteger, ByRef totalentries As UInteger, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal servertype As UInteger, _
         ByVal domain As String, ByVal resume_handle As UInteger) As UInteger

    'See:http://msdn.microsoft.com/library/default.asp?url=/library/en-us/netmgmt/netmgmt/netapibufferfree.asp
    Private Declare Function NetApiBufferFree Lib "netapi32.dll" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U4)> ByVal buffer As UInteger) As UInteger

    ''' <summary>
    ''' Returns the live list, not a copy, so callers see later additions and can modify it.
    ''' </summary>
    Public ReadOnly Property LstSettings() As List(Of ComputerSettings)
        Get
            LstSettings = lstComputerSettings
        End Get
    End Property

    ''' <summary>
    ''' Runs a scan into lstComputerSettings. If the scan was cancelled, the list holds only what
    ''' was found before the cancel flag was seen.
    ''' </summary>
    Public Sub Browse(ByVal extended As Boolean)

        EnumerateServers(extended, lstComputerSettings)

        If PublicData.CancelWorker = True Then
            Return
        End If

    End Sub

#Region "Retrieve List of Computers"

    ''' <summary>
    ''' Both branches add to lstComputerSettings, which is the list Browse passes in. Any exception
    ''' that escapes the inner handling ends the scan silently, keeping the entries added so far.
    ''' </summary>
    Public Sub EnumerateServers(ByVal Extended As Boolean, ByRef dicCS As List(Of ComputerSettings))
        Dim dh As Integer = 0
        Dim tot As Integer = 0
        Dim entries As Integer = 0
        Dim serverlist(0) As String

        Try
            If Extended Then
                Dim alIPAddress() As System.Net.IPAddress
                ' Binding to the WinNT: root lists the top-level network entries. The inner loop
                ' below walks each entry's children, and their names are resolved as hosts.
                Dim dirDomain As DirectoryServices.DirectoryEntry = New DirectoryServices.DirectoryEntry("WinNT:")
                'Indicate how many computers we've found.
                Dim lvCounter As Integer = 0
                For Each dirComputer As DirectoryServices.DirectoryEntry In dirDomain.Children
                    For Each dirUser As DirectoryServices.DirectoryEntry In dirComputer.Children

                        If PublicData.CancelWorker Then
                            Return
                        End If
                        ' The entry named Schema is not a host, so it is skipped.
                        If dirUser.Name <> "Schema" Then
                            Try
                                ' ToUpper leaves digits unchanged, so this is a plain substring
                                ' test for 320.
                                If dirUser.Name.Contains("320".ToUpper) Then
                                    Dim s As New ComputerSettings
                                    s.ServerNames = dirUser.Name
                                    ' GetHostAddresses can return both IPv6 and IPv4 addresses.
                                    ' The loop keeps only the first IPv4 one.
                                    alIPAddress = System.Net.Dns.GetHostAddresses(dirUser.Name) 'ipv4 ipv6
                                    For idx As Integer = 0 To UBound(alIPAddress)
                                        If alIPAddress(idx).AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                            s.IPAddresses = alIPAddress(idx).ToString
                                            s.mac = alIPAddress(idx).ToString
                                            Exit For
                                        End If
                                    Next
                                    'add to list
                                    Math.Min(Threading.Interlocked.Increment(lvCounter), lvCounter - 1)
                                    lstComputerSettings.Add(s)
                                    Console.WriteLine(lvCounter.ToString & dirUser.Name & " " & alIPAddress.ToString)
                                    If PublicData.CancelWorker Then
                                        Return
                                    End If
                                End If
                            Catch ex As Exception
                                'do nothing. check non domain.
                            End Try
                        End If
                    Next
                Next
            Else
                Dim slevel As Integer
                Dim server_info As SERVER_INFO_101
                Dim result As UInteger

                ' Level 101 makes the API fill the buffer with a contiguous array of
                ' SERVER_INFO_101 records.
                slevel = 101
                ' Passing Nothing as the server name queries the local computer. The API allocates
                ' the buffer and stores its address in dh. tot receives the count actually read
                ' into the buffer and entries the total available, and the loop walks tot records.
                result = NetServerEnum(Nothing, slevel, dh, -1, tot, entries, _
                        SV_101_TYPES.SV_TYPE_WORKSTATION Or SV_101_TYPES.SV_TYPE_DOMAIN_CTRL, Nothing, Nothing)
                ' Any other status, including ERROR_MORE_DATA, skips reading the buffer.
                If CInt(result) = NERR.NERR_Success Then

                    ' curPtr holds the address of the current record as it walks through the
                    ' buffer.
                    Dim curPtr As Integer = dh
                    Dim index As Integer = 0

                    While index < tot
                        If PublicData.CancelWorker Then
                            Return
                        End If
                        Dim s As New ComputerSettings
                        ' PtrToStructure copies the native record into a managed struct and reads
                        ' the string fields from their pointers.
                        server_info = CType(Runtime.InteropServices.Marshal.PtrToStructure( _
                                        New IntPtr(curPtr), GetType(SERVER_INFO_101)), SERVER_INFO_101)

                        ' Advances by one record. In a 32-bit process SERVER_INFO_101 is six
                        ' 4-byte fields, so record k starts at dh + 24k.
                        curPtr = curPtr + Runtime.InteropServices.Marshal.SizeOf(server_info)
                        Dim alIPAddressv4 As System.Net.IPAddress()
                        s.ServerNames = server_info.sv101_name
                        ' A lookup failure here is not caught locally. It leaves through the outer
                        ' Catch and ends the whole enumeration.
                        alIPAddressv4 = System.Net.Dns.GetHostAddresses(s.ServerNames)
                        For idx As Integer = 0 To UBound(alIPAddressv4)
                            If alIPAddressv4(idx).AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                s.IPAddresses = alIPAddressv4(idx).ToString
                                Exit For
                            End If
                        Next
                        lstComputerSettings.Add(s)
                        ' Go to the next structure
                        Math.Min(Threading.Interlocked.Increment(index), index - 1)
                        If PublicData.CancelWorker Then
                            Return
                        End If
                    End While
                End If
                ' Free the allocated memory
                NetApiBufferFree(CType(dh, UInteger))
            End If
        Catch ex As Exception

        End Try

    End Sub


#End Region

End Class
