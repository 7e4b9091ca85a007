'==========================================================================================
' File:			clsLpCfgDictionary.vb
' Description:	B310 Control Loop Configuration Dictionary class.  A sophisticated class to 
'               handle storage and retrieval of complicated B310 Control Loop configuration 
'               items.
'==========================================================================================

Public Class clsLpCfgDictionary

    ' Create a set of Dictionary with different "views" of configuration data

    Private moItemsByName As New Dictionary(Of String, String) ' Configuration data indexed by its textual name
    ''' <summary>
    ''' Kept in step with moItemsByName so that every stored key also has a handle.
    ''' </summary>
    Private moHandlesByName As New Dictionary(Of String, Integer) ' Handles indexed by textual names
    Private moNamesByHandle As New Dictionary(Of Integer, String) ' Names indexed by their handles
    ''' <summary>
    ''' Next handle to give out. It only ever grows, so handles freed by Remove are never reused.
    ''' </summary>
    Private miHandle As Integer ' Our current handle counter
    ''' <summary>
    ''' Every public member takes this mutex, so all three dictionaries change together. A Mutex can
    ''' be re-entered by the thread that owns it.
    ''' </summary>
    Private moCfgMtx As New System.Threading.Mutex ' Mutex to protect config access

    Public Sub New()
        ' Starting at 1 leaves 0 free to mean "not found" in Handle.
        miHandle = 1
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            moCfgMtx.WaitOne()
            Try
                Count = moItemsByName.Count
            Catch ex As Exception
                Count = 0
            End Try
            moCfgMtx.ReleaseMutex()
        End Get
    End Property

    Public Sub Add(ByVal Key As String, ByVal Item As String)
        moCfgMtx.WaitOne()
        Try
            ' A duplicate or Nothing key throws here, before any map changes. The catch then
            ' leaves nothing added, the counter unchanged and the caller uninformed.
            moItemsByName.Add(Key, Item)
            moHandlesByName.Add(Key, miHandle)
            moNamesByHandle.Add(miHandle, Key)
            ' Example: adding "A" gives handle 1 and adding "B" gives handle 2. After removing
            ' "A", adding "C" gives handle 3, and handle 1 stays unused.
            miHandle += 1
        Catch ex As Exception
            ' No value added...
        End Try
        moCfgMtx.ReleaseMutex()
    End Sub

    Public Overloads Function Remove(ByVal Key As String) As Boolean
        Dim iHandle As Integer

        moCfgMtx.WaitOne()
        Try
            Remove = moItemsByName.Remove(Key)
            ' For a missing key, Remove has already set False and this lookup throws, so the catch
            ' leaves the handle maps untouched.
            iHandle = moHandlesByName.Item(Key)
            moHandlesByName.Remove(Key)
            moNamesByHandle.Remove(iHandle)
        Catch ex As Exception
        End Try
        moCfgMtx.ReleaseMutex()
    End Function

    ''' <summary>
    ''' Reading a missing key returns "" instead of throwing. Setting a missing key adds it and
    ''' gives it a new handle.
    ''' </summary>
    Default Public Property Item(ByVal Key As String) As String
        Get
            moCfgMtx.WaitOne()
            Try
                Item = moItemsByName.Item(Key)
            Catch ex As Exception
                Item = ""
            End Try
            moCfgMtx.ReleaseMutex()
        End Get
        Set(ByVal value As String)
            moCfgMtx.WaitOne()
            Try
                If moItemsByName.ContainsKey(Key) Then
                    moItemsByName.Item(Key) = value
                Else
                    ' Add takes the same (re-entrant) mutex and gives the key its handle.
                    Add(Key, value)
                End If
            Catch ex As Exception
            End Try
            moCfgMtx.ReleaseMutex()
        End Set
    End Property

    ''' <summary>
    ''' Returns the inner dictionary's live key collection. The mutex guards only this fetch, so
    ''' later enumeration runs outside the lock and sees later changes.
    ''' </summary>
    Public ReadOnly Property Keys() As Dictionary(Of String, String).KeyCollection
        Get
            moCfgMtx.WaitOne()
            Try
                Keys = moItemsByName.Keys
            Catch ex As Exception
                Keys = Nothing
            End Try
            moCfgMtx.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Hands out the internal dictionary itself. Entries added or removed through it bypass the
    ''' handle maps.
    ''' </summary>
    Public ReadOnly Property ItemsByName() As Dictionary(Of String, String)
        Get
            moCfgMtx.WaitOne()
            Try
                ItemsByName = moItemsByName
            Catch ex As Exception
                ItemsByName = Nothing
            End Try
            moCfgMtx.ReleaseMutex()
        End Get
    End Property

    Public Function ContainsKey(ByVal Key As String) As Boolean
        moCfgMtx.WaitOne()
        Try
            ContainsKey = moItemsByName.ContainsKey(Key)
        Catch ex As Exception
            ContainsKey = False
        End Try
        moCfgMtx.ReleaseMutex()
    End Function

    ''' <summary>
    ''' Returns 0 for an unknown key, which no real handle can equal.
    ''' </summary>
    Public ReadOnly Property Handle(ByVal Key As String) As Integer
        Get
            moCfgMtx.WaitOne()
            Try
                Handle = moHandlesByName.Item(Key)
            Catch ex As Exception
                Handle = 0
            End Try
            moCfgMtx.ReleaseMutex()
        End Get
    End Property

    Public ReadOnly Property KeyFromHandle(ByVal Handle As Integer) As String
        Get
            moCfgMtx.WaitOne()
            Try
                KeyFromHandle = moNamesByHandle.Item(Handle)
            Catch ex As Exception
                KeyFromHandle = ""
            End Try
            moCfgMtx.ReleaseMutex()
        End Get
    End Property

    ''' <summary>
    ''' Looks up handle to name, then name to value. An unknown handle reads as "". Unlike Item, the
    ''' setter never adds: writing to an unknown handle is silently ignored.
    ''' </summary>
    Public Property ItemFromHandle(ByVal Handle As Integer) As String
        Get
            moCfgMtx.WaitOne()
            Try
                ItemFromHandle = moItemsByName.Item(moNamesByHandle.Item(Handle))
            Catch ex As Exception
                ItemFromHandle = ""
            End Try
            moCfgMtx.ReleaseMutex()
        End Get
        Set(ByVal value As String)
            moCfgMtx.WaitOne()
            Try
                moItemsByName.Item(moNamesByHandle.Item(Handle)) = value
            Catch ex As Exception
            End Try
            moCfgMtx.ReleaseMutex()
        End Set
    End Property

End Class
