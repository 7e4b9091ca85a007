Imports System.Threading
Imports xmldanet.xmlda

Partial Public Class clsBF315Unit : Implements IDisposable

    Private Sub RetryServerConnect()

        Dim iSeconds As Integer = 60
        Dim iRetries As Integer = 0
        ' The loop ends when a stop is requested, or via the Exit Do after a successful connect.
        Do While Not mbStopGrpWrite And Not mbConnected
            Try
                Thread.Sleep(1000)
                iSeconds = iSeconds + 1
                ' iSeconds starts at 60, so the first pass tries at once. While iRetries is below
                ' 3, every one-second tick tries again. After that, a try happens only once
                ' iSeconds climbs back to 30. Example: attempts at about 1 s, 2 s and 3 s (plus
                ' any wait time), then one every 30 s.
                If iSeconds >= 30 Or iRetries < 3 Then  'try a reconnect every 30 seconds
                    iSeconds = 0
                    ' iRetries goes back to 0 only on success, so this reset request is sent once
                    ' per outage, just before the third attempt.
                    If iRetries = 2 Then  'check if IIS reset is necessary
                        PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "SendResetIISReq " & UnitName)
                        SendResetIISReq()
                    End If
                    Dim bConnected As Boolean = False
                    Try
                        ' The previous server object is disposed before a new one is built for the
                        ' same URL.
                        If Not (_server Is Nothing) Then _server.Dispose()
                        _server = Nothing
                        Dim sSvrURL As String = "http://" & IPaddress & "/R320XMLSvr/opcxmldaserver.asmx"
                        _server = New xmldanet.XmlServer(sSvrURL)

                        Dim moSvrStat As xmldanet.xmlda.ServerStatus = Nothing
                        Dim moRsltStat As xmldanet.xmlda.ReplyBase
                        Thread.Sleep(500)
                        ' XmlReply must be False before each Begin call, because the callback
                        ' records only the first reply after a reset.
                        XmlReply = False
                        XmlDASvrResponse.Reset()
                        Dim obj As IAsyncResult = _server.BeginGetStatus("en-us", "0", _
                                                AddressOf Me.XmlSvrResponseCallback, _server)
                        XmlDASvrResponse.WaitOne(10000, True) 'Wait up to 10 seconds for async response
                        moRsltStat = _server.EndGetStatus(obj, moSvrStat)


                        ' And and Or here do not short-circuit, so StatusInfo is read even when
                        ' the URL check fails. If moSvrStat stays Nothing, that read throws and
                        ' the Catch below counts the attempt as failed.
                        If _server.UrlIsValid(sSvrURL) And
                            (moSvrStat.StatusInfo = "Running" Or moSvrStat.StatusInfo = "Started") And _
                                         moRsltStat.ServerState = serverState.running Then
                            bConnected = True
                            iRetries = 0
                        Else
                            bConnected = False
                        End If
                    Catch ex As Exception
                        PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "RetryServerConnect: " & UnitName & " " & ex.ToString)
                        bConnected = False
                    End Try

                    If Not bConnected Then
                        iRetries = iRetries + 1

                        'On Retry failures, set connection event false
                        If mbConnectEventState And iRetries >= 2 Then
                            ' Clients are told of the loss only from the second failed attempt on.
                            ' mbConnectEventState makes this happen once per outage, matching the
                            ' single True event raised in OPCUpdateThread.
                            RaiseEvent ConnectedChanged(GroupNumber, False)
                            mbConnectEventState = False
                        End If
                    Else
                        msCtrlName = "BF315"
                        InitializeCtrlConfig()
                        Dim i As Integer
                        ' The 32 loop objects (indices 0–31) are rebuilt on every connect.
                        ' ClearDataLogs and the data-log parsing depend on all of them existing.
                        For i = 0 To 31
                            moLoops(i) = New clsBF315Loop(i, Me)
                        Next i


                        ' Subscriptions are created before the read flags are raised, and errors
                        ' inside are only logged, so the connect still counts as successful.
                        CreateOPCXMLSubscriptions()
                        '   Set flags to read configuration variables, etc. into client
                        mbReqUnitCfg = True                 'Request Read of Unit Configuration
                        mbReqHdwGrp = True
                        mbReqLoopCfg = True                 'Request Read of Loop Configuration
                        mbReqStatus = True
                        mbReqDLog = True                    'Set flag to update DataLog parameters
                        ' Clearing these flags releases any caller still waiting in ReadConfigFile
                        ' or WriteConfigFile. The read caller gets an empty string, and the write
                        ' caller returns without the file having been written.
                        mbReqWriteCfgFile = False           'Request Write of Unit Config File
                        mbReqReadCfgFile = False            'Request Read of Unit Config File

                        ' Default data-log window: from now to 60 minutes later, interval 5.
                        ' Example: start 10:00, end 11:00.
                        mdDLogStart = Date.Now()
                        mdDLogEnd = Microsoft.VisualBasic.DateAdd(DateInterval.Minute, 60, mdDLogStart)
                        miDLogInt = 5

                        moRetryConnectThread = Nothing
                        PollError = False
                        DataWorker = New System.ComponentModel.BackgroundWorker
                        DataWorker.WorkerSupportsCancellation = True

                        DataWorker.RunWorkerAsync()

                        FillFactoryDefaults()

                        ' mbConnected is never set in this method. It turns True only when the
                        ' poll thread's version read succeeds, so leaving the retry loop here is
                        ' what ends this thread after a good connect.
                        Exit Do
                    End If
                    PollError = False
                End If
            Catch ex As Exception
                PollError = False
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "RetryServerConnect: " & UnitName & " " & ex.ToString)
            End Try
        Loop

    End Sub

    Private Sub CreateOPCXMLSubscriptions()

        'Create OPC XML Subscriptions for Items to be Monitored
        If Not (_server Is Nothing) Then
            Try

                'Create XML group objects for each type of unit data grouping; successively deleting the groups and recreating them as necessary
                'Create a Unit and a TMFC Config (possible hdw change)
                mbServerActive = False
                ' mdLastSubscribe is updated only when all four groups were created without an
                ' exception.
                CreateUnitCfgGroup(msCtrlName)
                CreateLoopCfgGroup(msCtrlName)
                CreateTMFCHdwGroup(msCtrlName)
                CreateLoopStatusGroup(msCtrlName)
                mdLastSubscribe = Date.Now

            Catch ex As Exception
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Subscribe error: " & ex.ToString)

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Every request resets XmlReply and the event before its Begin call. Callers then check
    ''' XmlReply after the wait to tell a reply from a timeout. _asyncResult is replaced with the
    ''' completed result.
    ''' </summary>
    Private Sub XmlSvrResponseCallback(ByVal ar As IAsyncResult)
        'Only the first response of a request is taken
        If Not XmlReply Then
            XmlReply = True
            _asyncResult = ar
            XmlDASvrResponse.Set()
        End If
    End Sub

    Private Sub OPCUpdateThread()
        ' Each pass runs either the write phase or the read phase and then flips bLoopNow, so each
        ' phase runs every other pass (about every 200 ms plus call time).
        Dim bLoopNow As Boolean = True
        Dim dLoopStart As Date = Date.Now


        Do While Not mbStopGrpWrite

            Dim moOpts As xmldanet.xmlda.RequestOptions                                     'Multi-purpose OPC XML DA RequestOptions object
            Dim moRslt As xmldanet.xmlda.ReplyItemList = Nothing                            'XMLDANet.Net4 OPCXMLDA Reply Item List
            Dim moErrs As xmldanet.xmlda.OPCError()                                         'XMLDANet.Net4 OPCXMLDA Error Array
            Dim moReadItemList As xmldanet.xmlda.ReadRequestItemList                        'XML OPC DA Read Request Item List

            ' On a poll error, queued writes are dropped and the connected flag is cleared before
            ' a retry thread is started.
            If PollError Then
                mbServerActive = False
                If Not moWriteItems Is Nothing Then
                    ReDim moWriteItems(0)
                    moWriteItems = Nothing
                End If
                mbConnected = False

                ' Item names are built as msCtrlName & ".Item"; it is set again in
                ' RetryServerConnect before any subscription or request uses it.
                msCtrlName = ""
                moRetryConnectThread = New Thread(AddressOf RetryServerConnect)
                ' The new retry thread loops only while mbStopGrpWrite is False, so it must be
                ' cleared before Start. This thread then exits, and a successful reconnect starts
                ' fresh polling work.
                mbStopGrpWrite = False
                moRetryConnectThread.Start()
                Exit Do

            End If

            Try
                'XML Bulk Write loop synchronization
                'Runs at EFT Interval if EFT time is > 90 seconds; otherwise runs at half that interval
                '   across all units
                If bLoopNow Then
                    ' miWriteDelay counts write-phase passes, and the queued items go out only on
                    ' the pass where it drops from 1 to 0. Example: a value of 3 sends on the
                    ' third write phase, about six passes later.
                    If miWriteDelay > 0 Then
                        miWriteDelay = miWriteDelay - 1
                        If miWriteDelay = 0 Then
                            If Not moWriteItems Is Nothing Then
                                ' The mutex is held for the whole write, including the wait of up
                                ' to 10 seconds. Every exception inside is caught, so the
                                ' ReleaseMutex below is always reached.
                                moOPCMutex.WaitOne()   'Lock the Mutex to gain exclusive right to write to this unit's moWriteItems structure
                                Try
                                    Dim moWrtItemsParam As New xmldanet.xmlda.WriteRequestItemList
                                    moWrtItemsParam.Items = moWriteItems

                                    'Write XML DA Item Request Q to Server
                                    moOpts = New xmldanet.xmlda.RequestOptions
                                    moOpts.ReturnErrorText = True
                                    moOpts.RequestDeadline = DateAdd(DateInterval.Second, 30, Date.UtcNow)
                                    ' With RequestDeadlineSpecified False, the 30-second deadline
                                    ' is left out of the serialized request.
                                    moOpts.RequestDeadlineSpecified = False
                                    moRslt = Nothing
                                    moErrs = Nothing

                                    XmlReply = False
                                    XmlDASvrResponse.Reset()
                                    _asyncResult = _server.BeginWrite(moOpts, moWrtItemsParam, False, _
                                                AddressOf Me.XmlSvrResponseCallback, _server)
                                    XmlDASvrResponse.WaitOne(10000, True) 'Wait up to 10 seconds for async response
                                    _server.EndWrite(_asyncResult, moRslt, moErrs)
                                    ' No callback within the wait means a timeout; a one-element
                                    ' error array makes it count as a failed write.
                                    If Not XmlReply Then
                                        ReDim moErrs(0)
                                        moErrs(0) = New xmldanet.xmlda.OPCError
                                    End If

                                    'Zero length error object treated as null object
                                    If moErrs IsNot Nothing AndAlso moErrs.Length = 0 Then moErrs = Nothing

                                    'Handle null returns from _server.Write()
                                    If moErrs Is Nothing Then
                                        PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.INFO, clsQUAVOVEXEventLogger.LogTargets.FILE, "Write XML succeeded.")
                                        Dim i As Integer
                                        ' The queue is cleared only after a write with no errors.
                                        For i = 0 To moWriteItems.Count - 1
                                            moWriteItems(i) = Nothing
                                        Next i
                                        moWriteItems = Nothing
                                    Else  'Write item request error
                                        Dim sNames As String = ""
                                        Try
                                            Dim i As Integer
                                            For i = 0 To UBound(moWriteItems)
                                                sNames = sNames & moWriteItems(i).ItemName & ", "
                                            Next
                                        Catch ex As Exception
                                        End Try
                                        PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Write XML Items " & sNames & _
                                                                        " failed at EFT " & CStr(_eft))
                                        ' A failed write sends the next pass into the reconnect
                                        ' branch at the top of the loop.
                                        PollError = True            'Forces a retry of write-request so config changes are not lost
                                        mbServerActive = False

                                    End If
                                Catch ex As Exception
                                    PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Write XML items error: " & ex.ToString)
                                    PollError = True
                                End Try
                                moOPCMutex.ReleaseMutex()    'Release the mutex
                            End If
                        End If
                    End If

                    ' A config file write takes priority; a pending data-log update waits for a
                    ' later write phase. While PollError is True this flag stays set; WriteConfigFile
                    ' stops waiting once the next pass starts the retry thread, and a reconnect clears it.
                    If mbReqWriteCfgFile And Not PollError Then   ''' OPC Write the Configuration string to File
                        'Write User specified config file to this Unit; if it takes then a new config is in effect
                        '   After successful write, read back the configration file
                        Dim moWrtItemList2 As New xmldanet.xmlda.WriteRequestItemList
                        moWrtItemList2.Items = New xmldanet.xmlda.ItemValue(0) {}
                        moWrtItemList2.Items(0) = New xmldanet.xmlda.ItemValue
                        moWrtItemList2.Items(0).ItemName = msCtrlName & ".ConfigFile"
                        moWrtItemList2.Items(0).ItemPath = Nothing                      'No item path specified
                        moWrtItemList2.Items(0).Value = msWrtCfgContent
                        Dim moOpts2 As New xmldanet.xmlda.RequestOptions
                        moOpts2.ReturnErrorText = True
                        'XML-DA Server Write function
                        Dim rslt As xmldanet.xmlda.ReplyItemList = Nothing
                        Dim errs As xmldanet.xmlda.OPCError() = Nothing
                        Try
                            'Write XML DA Item Request Q to Server
                            XmlReply = False
                            XmlDASvrResponse.Reset()
                            _asyncResult = _server.BeginWrite(moOpts2, moWrtItemList2, False, AddressOf XmlSvrResponseCallback, _server)
                            XmlDASvrResponse.WaitOne(30000, True) 'Wait up to 30 seconds for async response
                            _server.EndWrite(_asyncResult, rslt, errs)
                            If Not XmlReply Then
                                ReDim errs(0)
                                errs(0) = New OPCError
                            End If

                            'Zero length error object treated as null object
                            If errs IsNot Nothing AndAlso errs.Length = 0 Then errs = Nothing

                            If errs IsNot Nothing Then
                                PublicData.MsgBox(errs(0).Text, WinPopupMsg.MessageType.OK, "Error at Write")
                            End If

                        Catch ex As Exception
                            PublicData.MsgBox(ex.Message, WinPopupMsg.MessageType.OK, "Exception in Write")
                        End Try

                        ' Reset whether or not the write succeeded; this is what lets
                        ' WriteConfigFile return. Failures are reported only through the message
                        ' box.
                        mbReqWriteCfgFile = False               'Reset the config write flag

                    ElseIf mbUpdateDLog And Not PollError Then    'Cfg File Write request delays updates
                        'Write the DLogTime Parameters into the Server
                        Dim moWrtItemList2 As New xmldanet.xmlda.WriteRequestItemList
                        moWrtItemList2.Items = New xmldanet.xmlda.ItemValue(2) {}
                        moWrtItemList2.Items(0) = New xmldanet.xmlda.ItemValue
                        moWrtItemList2.Items(0).ItemName = msCtrlName & ".DLogReadStart"
                        moWrtItemList2.Items(0).ItemPath = Nothing                      'No item path specified
                        moWrtItemList2.Items(0).Value = mdDLogStart
                        moWrtItemList2.Items(1) = New xmldanet.xmlda.ItemValue
                        moWrtItemList2.Items(1).ItemName = msCtrlName & ".DLogReadEnd"
                        moWrtItemList2.Items(1).ItemPath = Nothing                      'No item path specified
                        moWrtItemList2.Items(1).Value = mdDLogEnd
                        moWrtItemList2.Items(2) = New xmldanet.xmlda.ItemValue
                        moWrtItemList2.Items(2).ItemName = msCtrlName & ".DLogReadInterval"
                        moWrtItemList2.Items(2).ItemPath = Nothing                      'No item path specified
                        moWrtItemList2.Items(2).Value = miDLogInt
                        Dim moOpts2 As New xmldanet.xmlda.RequestOptions
                        moOpts2.ReturnErrorText = True
                        'XML-DA Server Write function
                        Dim rslt As xmldanet.xmlda.ReplyItemList = Nothing
                        Dim errs As xmldanet.xmlda.OPCError() = Nothing
                        Try
                            'Write XML DA Item Request Q to Server
                            XmlReply = False
                            XmlDASvrResponse.Reset()
                            _asyncResult = _server.BeginWrite(moOpts2, moWrtItemList2, False, AddressOf XmlSvrResponseCallback, _server)
                            XmlDASvrResponse.WaitOne(30000, True) 'Wait up to 30 seconds for async response
                            _server.EndWrite(_asyncResult, rslt, errs)
                            If Not XmlReply Then
                                ReDim errs(0)
                                errs(0) = New OPCError
                            End If

                            'Zero length error object treated as null object
                            If errs IsNot Nothing AndAlso errs.Length = 0 Then errs = Nothing
                            If errs IsNot Nothing Then
                                PublicData.MsgBox(errs(0).Text, WinPopupMsg.MessageType.OK, "Error at Write DLog Params")
                            End If
                        Catch ex As Exception
                            PublicData.MsgBox(ex.Message, WinPopupMsg.MessageType.OK, "Exception in Write")
                        End Try
                        'This is a 'historical data request' and overrides reading the TMFC hardware config
                        Thread.Sleep(NumItemsPerMod)
                        'Istead read the LOOP update status of the selected TMFC so the new DLogParams take effect
                        If Not msDLogItems Is Nothing Then

                            moReadItemList = New xmldanet.xmlda.ReadRequestItemList
                            ' The array holds UBound + 1 entries, one per data-log item name.
                            moReadItemList.Items = New xmldanet.xmlda.ReadRequestItem(UBound(msDLogItems)) {}
                            Dim i As Integer
                            For i = 0 To UBound(msDLogItems)
                                moReadItemList.Items(i) = New xmldanet.xmlda.ReadRequestItem
                                moReadItemList.Items(i).ItemName = msCtrlName & "." & msDLogItems(i)
                                moReadItemList.Items(i).ItemPath = Nothing                      'No item path specified
                                ' The bare item name is kept as the client handle, so each reply
                                ' item can be matched to its loop and value below.
                                moReadItemList.Items(i).ClientItemHandle = msDLogItems(i)
                            Next i

                            'Read Request Sequence: add Options, read, evaluate errors in outbound message
                            moOpts2 = New xmldanet.xmlda.RequestOptions
                            moOpts2.ReturnErrorText = True
                            rslt = Nothing
                            errs = Nothing
                            Try
                                XmlReply = False
                                XmlDASvrResponse.Reset()
                                _asyncResult = _server.BeginRead(moOpts2, moReadItemList, AddressOf XmlSvrResponseCallback, _server)
                                XmlDASvrResponse.WaitOne(30000, True) 'Wait up to 30 seconds for async response
                                _server.EndRead(_asyncResult, rslt, errs)
                                If Not XmlReply Then
                                    ReDim errs(0)
                                    errs(0) = New OPCError
                                End If
                                'Zero length error object treated as null object
                                If errs IsNot Nothing AndAlso errs.Length = 0 Then errs = Nothing
                                If errs Is Nothing And Not rslt Is Nothing Then  'Read request has posted back Loop Item values to the client
                                    Dim iChan As Integer
                                    Dim l As Integer
                                    For l = 0 To UBound(rslt.Items)
                                        Dim iPos As Integer
                                        Dim sVal As String = rslt.Items(l).ClientItemHandle
                                        'Extract Loop Number and Item Name
                                        iPos = InStr(sVal, ".")
                                        If iPos = 6 Then   '0.0-9999 Phase 0
                                            iChan = CInt(Mid(sVal, 5, 1))
                                            sVal = Microsoft.VisualBasic.Right(sVal, Len(sVal) - 6)
                                        ElseIf iPos = 7 Then 'Single Digit Loop
                                            iChan = CInt(Mid(sVal, 5, 2))
                                            sVal = Microsoft.VisualBasic.Right(sVal, Len(sVal) - 7)
                                        End If
                                        'Post values into the appropriate loop object
                                        If sVal = "PVDataLog" Then
                                            ' Channels are 1-based and moLoops is 0-based; channel
                                            ' 1 maps to moLoops(0).
                                            moLoops(iChan - 1).RefreshPVDataLog(CType(rslt.Items(l).Value, Single()))
                                        ElseIf sVal = "SPDataLog" Then
                                            moLoops(iChan - 1).RefreshSPDataLog(CType(rslt.Items(l).Value, Single()))
                                        End If
                                    Next l
                                End If
                            Catch ex As Exception
                                'No polling error just because item is not there (yet)
                            End Try

                        End If
                        ' Cleared even when the write or read failed, so a failed data-log update
                        ' is not retried by itself.
                        mbUpdateDLog = False                 'Set this to one if History Data Collection is done at client side

                    End If
                    bLoopNow = False
                Else
                    'XML Refresh the 2 Group Read at a rate determined by the user; independent of the group write
                    'Read the server software version string to verify the connection status is active
                    Dim moRInfoList As New xmldanet.xmlda.ReadRequestItemList
                    moRInfoList.Items = New xmldanet.xmlda.ReadRequestItem(0) {}
                    moRInfoList.Items(0) = New xmldanet.xmlda.ReadRequestItem
                    moRInfoList.Items(0).ItemName = msCtrlName & ".SoftwareVersion"
                    moRInfoList.Items(0).ItemPath = Nothing                      'No item path specified
                    Dim moROpts As New xmldanet.xmlda.RequestOptions
                    moROpts.ReturnErrorText = True
                    'XML-DA Server Read function
                    Dim RInfolist As xmldanet.xmlda.ReplyItemList = Nothing
                    Dim Rerrors As xmldanet.xmlda.OPCError() = Nothing
                    Try
                        'Read XML DA Item Request Q from Server
                        XmlReply = False
                        XmlDASvrResponse.Reset()
                        ' The version read is the heartbeat. Any error or empty reply sets
                        ' PollError, and the next pass reconnects.
                        _asyncResult = _server.BeginRead(moROpts, moRInfoList, AddressOf XmlSvrResponseCallback, _server)
                        XmlDASvrResponse.WaitOne(10000, True) 'Wait up to 10 seconds for async response
                        _server.EndRead(_asyncResult, RInfolist, Rerrors)
                        If Not XmlReply Then
                            ReDim Rerrors(0)
                            Rerrors(0) = New OPCError
                        End If
                        'Zero length error object treated as null object
                        If Rerrors IsNot Nothing AndAlso Rerrors.Length = 0 Then Rerrors = Nothing
                        If Not Rerrors Is Nothing Or RInfolist Is Nothing Then
                            PollError = True
                        Else
                            ' This is the only place mbConnected becomes True, and it happens only
                            ' after a reply with no errors.
                            mbConnected = True                      'Only set Connected if Reads are succeeding
                            mbServerActive = True
                            'Send reconnected notice to registered clients
                            '  These events cause registered clients to re-register event handlers
                            '    and cause Alarm Interface to re-subscribe to data
                            If Not mbConnectEventState Then
                                ' Raised once per reconnect; mbConnectEventState stops a repeat on
                                ' every later heartbeat.
                                RaiseEvent ConnectedChanged(GroupNumber, True)
                                mbConnectEventState = True
                            End If
                        End If
                    Catch ex As Exception
                        PollError = True
                    End Try

                    ' Only one of these reads runs per read phase, in this order: config file,
                    ' unit config, loop config, hardware, status. Unlike the file write, the file
                    ' read is not held back by PollError.
                    If mbReqReadCfgFile Then   ''' OPC Read the Configuration string from File
                        'Reconfigures the Unit's tab after a new configuration file has been successfully written
                        moRInfoList.Items = New xmldanet.xmlda.ReadRequestItem(0) {}
                        moRInfoList.Items(0) = New xmldanet.xmlda.ReadRequestItem
                        moRInfoList.Items(0).ItemName = msCtrlName & ".ConfigFile"
                        moRInfoList.Items(0).ItemPath = Nothing                      'No item path specified
                        moROpts = New xmldanet.xmlda.RequestOptions
                        moROpts.ReturnErrorText = True
                        'XML-DA Server Read function
                        RInfolist = Nothing
                        Rerrors = Nothing
                        Try
                            'Read XML DA Item Request Q from Server
                            XmlReply = False
                            XmlDASvrResponse.Reset()
                            _asyncResult = _server.BeginRead(moROpts, moRInfoList, AddressOf XmlSvrResponseCallback, _server)
                            XmlDASvrResponse.WaitOne(30000, True) 'Wait up to 30 seconds for async response
                            _server.EndRead(_asyncResult, RInfolist, Rerrors)
                            If Not XmlReply Then
                                ReDim Rerrors(0)
                                Rerrors(0) = New OPCError
                            End If
                            'Zero length error object treated as null object
                            If Rerrors IsNot Nothing AndAlso Rerrors.Length = 0 Then Rerrors = Nothing
                            If Rerrors Is Nothing And Not RInfolist Is Nothing Then  'should return a CrLf delimited config file as value
                                ' If Value is Nothing, ToString throws and the Catch below returns
                                ' an empty string.
                                msReadCfgContent = RInfolist.Items(0).Value.ToString()
                            Else
                                msReadCfgContent = ""
                            End If
                        Catch ex As Exception
                            msReadCfgContent = ""
                        End Try

                        ' Reset on success or failure; this is what lets ReadConfigFile return.
                        mbReqReadCfgFile = False                'Reset the config read flag

                    ElseIf mbReqUnitCfg Then                      'Read the unit configuration
                        'Poll Error is ignored here; ReadUgroup returns so that HI subscription can proceed
                        ReadUnitConfig()

                        mbReqUnitCfg = False
                        miUCfgReadCount = 0

                    ElseIf mbReqLoopCfg Then                      'Read LOOP Configuration
                        ReadLoopConfig()
                        mbReqLoopCfg = False
                        miLCfgReadCount = 0

                    ElseIf mbReqHdwGrp Then                  'Read Hardware
                        'Request hardware configuration of the TMFCs and the Overlay TMFC once each half day
                        RefreshHardwareGrp()
                        mbReqHdwGrp = False
                        miHdwReadCount = 0

                    ElseIf mbReqStatus Then                      'Read Loop Status
                        'Request to read the current LOOP STATUS
                        RefreshStatus()
                        mbReqStatus = False
                        miStatReadCount = 0

                    End If

                    bLoopNow = True
                End If
            Catch ex As Exception
            End Try

            ' The counters rise on every pass of either phase and reset only when their read runs.
            ' Each read is therefore requested again after 21 passes (about 2.1 s plus call time).
            ' When several are due, they are served one per read phase in the order above.
            miUCfgReadCount += 1
            If miUCfgReadCount > 20 Then mbReqUnitCfg = True
            miLCfgReadCount += 1
            If miLCfgReadCount > 20 Then mbReqLoopCfg = True
            miHdwReadCount += 1
            If miHdwReadCount > 20 Then mbReqHdwGrp = True
            miStatReadCount += 1
            If miStatReadCount > 20 Then mbReqStatus = True

            Thread.Sleep(100)

        Loop

    End Sub

    ''' <summary>
    ''' Needs the 32 loop objects created on connect; before the first connect the entries are
    ''' Nothing.
    ''' </summary>
    Public Sub ClearDataLogs()

        Dim i As Integer
        For i = 0 To 31
            moLoops(i).ClearDataLog()
        Next i

    End Sub

    ''' <summary>
    ''' A new dictionary replaces the old one on each connect, with every key holding Nothing.
    ''' Dictionary.Add throws on a repeated key, so each name must appear only once.
    ''' </summary>
    Private Sub InitializeCtrlConfig()

        'New client variable config tracking; assignment of a null value clears NeedInitialValue flag
        _controlConfig = New Dictionary(Of String, Object)

        'Fill the Ctrl Config table with null values
        _controlConfig.Add("SoftwareVersion", Nothing)
        _controlConfig.Add("UnitNumber", Nothing)
        _controlConfig.Add("IPAddress", Nothing)
        _controlConfig.Add("DLogReadInterval", Nothing)
        _controlConfig.Add("DLogSampleRate", Nothing)

        _controlConfig.Add("UnitType", Nothing)
        _controlConfig.Add("VesselSize", Nothing)
        _controlConfig.Add("VesselType", Nothing)
        _controlConfig.Add("DriveType", Nothing)
        _controlConfig.Add("DriveMotor", Nothing)

        _controlConfig.Add("TempControl", Nothing)
        _controlConfig.Add("ReactorMode", Nothing)
        _controlConfig.Add("ActiveRecipeFile", Nothing)
        _controlConfig.Add("SaveRecipeFile", Nothing)
        _controlConfig.Add("StoredRecipeFile", Nothing)
        _controlConfig.Add("RecipeList", Nothing)

        _controlConfig.Add("GasMixMode", Nothing)
        _controlConfig.Add("OvlyMixMode", Nothing)
        _controlConfig.Add("GasMixPeriod", Nothing)
        _controlConfig.Add("GasOvlyMixPeriod", Nothing)
        _controlConfig.Add("MaxMixFlow", Nothing)
        _controlConfig.Add("MinMixFlow", Nothing)
        _controlConfig.Add("MaxOvlyFlow", Nothing)
        _controlConfig.Add("MinOvlyFlow", Nothing)

        _controlConfig.Add("OverlayMix", Nothing)
        _controlConfig.Add("OverlayTMFC", Nothing)
        _controlConfig.Add("OvlyRange", Nothing)
        _controlConfig.Add("OvlySerialNum", Nothing)

        _controlConfig.Add("GasMixCycleTime", Nothing)
        _controlConfig.Add("GasMixOffTime", Nothing)

        _controlConfig.Add("OITLocked", Nothing)
        _controlConfig.Add("ScaleOption", Nothing)
        _controlConfig.Add("ExhaustHtrOn", Nothing)
        _controlConfig.Add("AuxpHModule", Nothing)
        _controlConfig.Add("RedoxMode", Nothing)
        _controlConfig.Add("OptopHSampleRate", Nothing)

        _controlConfig.Add("TMFCType", Nothing)
        _controlConfig.Add("NumTMFCs", Nothing)
        _controlConfig.Add("SpargeConfig", Nothing)
        _controlConfig.Add("TMFCRange", Nothing)
        _controlConfig.Add("TMFC1SerialNum", Nothing)
        _controlConfig.Add("TMFC2SerialNum", Nothing)
        _controlConfig.Add("TMFC3SerialNum", Nothing)
        _controlConfig.Add("TMFC4SerialNum", Nothing)

        _controlConfig.Add("Reboot", Nothing)
        _controlConfig.Add("EFTStartTime", Nothing)
        _controlConfig.Add("RunBatch", Nothing)
        _controlConfig.Add("EMailServer", Nothing)
        _controlConfig.Add("EMailUser", Nothing)
        _controlConfig.Add("EMailPassword", Nothing)
        _controlConfig.Add("EMailServerPort", Nothing)
        _controlConfig.Add("EMailSender", Nothing)
        _controlConfig.Add("EMailToList", Nothing)
        _controlConfig.Add("EMailSecureLogon", Nothing)
        _controlConfig.Add("SMSToList", Nothing)
        _controlConfig.Add("Level1", Nothing)
        _controlConfig.Add("Level1AlarmMode", Nothing)
        _controlConfig.Add("Level1ShutDnMask", Nothing)
        _controlConfig.Add("Level1Audible", Nothing)
        _controlConfig.Add("Level1Notify", Nothing)
        _controlConfig.Add("Level1AckAlarm", Nothing)
        _controlConfig.Add("Level1Sensitivity", Nothing)
        _controlConfig.Add("Level2", Nothing)
        _controlConfig.Add("Level2AlarmMode", Nothing)
        _controlConfig.Add("Level2ShutDnMask", Nothing)
        _controlConfig.Add("Level2Audible", Nothing)
        _controlConfig.Add("Level2Notify", Nothing)
        _controlConfig.Add("Level2AckAlarm", Nothing)
        _controlConfig.Add("Level2Sensitivity", Nothing)
        _controlConfig.Add("Level3", Nothing)
        _controlConfig.Add("Level3AlarmMode", Nothing)
        _controlConfig.Add("Level3ShutDnMask", Nothing)
        _controlConfig.Add("Level3Audible", Nothing)
        _controlConfig.Add("Level3Notify", Nothing)
        _controlConfig.Add("Level3AckAlarm", Nothing)
        _controlConfig.Add("Level3Sensitivity", Nothing)
        _controlConfig.Add("PurgeAlarmLog", Nothing)
        _controlConfig.Add("UserSerialPorts", Nothing)
        _controlConfig.Add("ClientConnList", Nothing)

        _controlConfig.Add("RefreshConnection", Nothing)

        _controlConfig.Add("HeaterHighLimit", Nothing)
        _controlConfig.Add("HeaterLowLimit", Nothing)
        _controlConfig.Add("HeaterLowReset", Nothing)

        _controlConfig.Add("TrendConfig", Nothing)
        _controlConfig.Add("UnitRunTime", Nothing)

        _controlConfig.Add("EnablePMNotify", Nothing)
        _controlConfig.Add("UnitPMTime", Nothing)
        _controlConfig.Add("UserPMTime1", Nothing)
        _controlConfig.Add("UserPMTime2", Nothing)

        _controlConfig.Add("UnitFactDefault", Nothing)
        _controlConfig.Add("AutoCal100Mode", Nothing)
        _controlConfig.Add("AutoCalZeroMode", Nothing)
        _controlConfig.Add("AutoCalAgitSP", Nothing)
        _controlConfig.Add("AutoCalFlowSP", Nothing)
        _controlConfig.Add("AutoCalTempSP", Nothing)
        _controlConfig.Add("AutoCalFactor", Nothing)
        _controlConfig.Add("AutoCalState", Nothing)
        _controlConfig.Add("AutoCalLpNum", Nothing)
        _controlConfig.Add("AutoCalPolMins", Nothing)

    End Sub

    Public Function ReadConfigFile() As String

        'Sync Read of the Configuration String so it can be saved on the client side
        Dim sCfg As String = ""
        ' Cleared first, so a failed or abandoned read returns an empty string rather than an
        ' older file.
        msReadCfgContent = ""
        ' Blocks the calling thread until the poll thread resets the flag (up to about 30 s for
        ' the read itself); while the unit is offline (a retry thread is running) or polling is
        ' stopped it returns at once. It must not run on the thread executing OPCUpdateThread,
        ' since that thread is the one that resets it.
        mbReqReadCfgFile = True     'Set the config read flag and wait for it to be reset
        Do While mbReqReadCfgFile And Not mbStopGrpWrite And moRetryConnectThread Is Nothing
            Thread.Sleep(100)
        Loop

        sCfg = msReadCfgContent

        Return sCfg
    End Function

    Public Sub WriteConfigFile(ByVal Cfg As String)
        'Sync Write of the Configration String so that it can be saved on the Client Side
        msWrtCfgContent = Cfg
        ' Returns no result. Success is not reported back, and the wait lasts until the poll
        ' thread clears the flag, or ends at once while the unit is offline or polling is stopped
        ' (a reconnect then clears the flag without writing).
        mbReqWriteCfgFile = True
        'Set the config Write flag and wait for it to be reset
        Do While mbReqWriteCfgFile And Not mbStopGrpWrite And moRetryConnectThread Is Nothing
            Thread.Sleep(100)
        Loop

    End Sub

End Class
