' Polls an OPC XML-DA server for one controller unit and its 32 loops. Two methods build
' subscriptions for unit-wide and per-loop configuration items, and two methods poll subscriptions
' and copy the returned values into the loop objects. Every server call uses the same handshake:
' clear XmlReply and reset XmlDASvrResponse, begin the asynchronous call with
' XmlSvrResponseCallback, wait up to 10 seconds, end the call, and if XmlReply is still False,
' make a one-element error array. Because _asyncResult, XmlReply and XmlDASvrResponse are shared
' fields, only one request at a time can go through this handshake. Client item handles carry the
' loop index in the low byte and a parameter code or key position above it, and the writes into
' the loops are done while holding moOPCMutex.
Option Strict Off
Option Explicit On

Imports System.Management
Imports System.Threading
Imports System.IO

Partial Public Class clsBF315Unit
    Implements IDisposable

#Region "Class Data"

#Region "OPC"
    'Subscribe Group for general status data:

    'Subscribe Group for single-time configuration data:

    'Subscribe Group for loop configuration data:
#End Region

#Region "Unit Object Data"
#End Region

#End Region

#Region "Methods"
    ''' <summary>
    ''' Polls the status subscription named by msStatGrpHandle and routes each returned value, by
    ''' its client handle, to a loop setter or a unit field. It does nothing unless both _server and
    ''' moStatGrp are set. No failure is thrown to the caller; failures set PollError to True, and
    ''' this method never sets it back to False.
    ''' </summary>
    Private Sub RefreshStatus()
        Dim objError As xmldanet.xmlda.ReplyBase
        Dim ReqOptions As xmldanet.xmlda.RequestOptions
        Dim HndList() As String
        Dim RetHndList() As String
        Dim ReplyItemList() As xmldanet.xmlda.SubscribePolledRefreshReplyItemList
        Dim poError() As xmldanet.xmlda.OPCError
        Dim DataItem As xmldanet.xmlda.SubscribePolledRefreshReplyItemList
        Dim FromCacheFlag As Boolean

        Dim iDataItem As Integer
        Dim iParam As Integer
        Dim lHandle As Integer

        If (_server IsNot Nothing And moStatGrp IsNot Nothing) Then
            Try
                ReqOptions = New xmldanet.xmlda.RequestOptions
                With ReqOptions
                    .ReturnErrorText = True
                    .ReturnItemPath = False
                    .ReturnItemName = True
                    ' A 30-second deadline is computed, but because RequestDeadlineSpecified is
                    ' False it is not sent with the request.
                    .RequestDeadline = DateAdd(DateInterval.Second, 30.0#, DateTime.UtcNow)
                    .RequestDeadlineSpecified = False
                End With

                ReDim HndList(0)
                HndList(0) = msStatGrpHandle

                DataItem = Nothing
                poError = Nothing
                Try
                    XmlReply = False
                    XmlDASvrResponse.Reset()
                    ' The sixth argument, True, is the XML-DA ReturnAllItems flag, so every item
                    ' in the subscription comes back, not only the changed ones. The unspecified
                    ' hold time and zero wait time ask for an immediate answer.
                    _asyncResult = _server.BeginSubscriptionPolledRefresh(ReqOptions, HndList, DateTime.MinValue, False, 0, True, New AsyncCallback(AddressOf XmlSvrResponseCallback), _server)
                    ' The result of the wait is not checked. End is called either way, and
                    ' XmlReply decides afterwards whether the reply is used.
                    XmlDASvrResponse.WaitOne(10000)
                    objError = _server.EndSubscriptionPolledRefresh(_asyncResult, RetHndList, ReplyItemList, poError, FromCacheFlag)
                    If XmlReply Then
                        If (objError Is Nothing) Then PollError = True
                    Else
                        ' If no reply was flagged within the wait, a single empty OPCError is made
                        ' so that the code below takes the error path.
                        ReDim poError(0)
                        poError(0) = New xmldanet.xmlda.OPCError
                    End If
                    ' An empty error array counts the same as none, so only a non-empty list marks
                    ' a failure.
                    If poError IsNot Nothing Then If poError.Length = 0 Then poError = Nothing
                Catch xx As Exception
                    ' If Begin or End throws, the method leaves without touching any loop data.
                    PollError = True
                    Exit Sub
                End Try

                Try
                    ' RetHndList returns the subscription handles the server did not recognise.
                    ' Any entry means msStatGrpHandle is no longer valid on the server.
                    If Not RetHndList Is Nothing AndAlso RetHndList.Count > 0 Then
                        PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Invalid Subscribe handle reading status at EFT " & _eft)
                        PollError = True
                    End If

                    If (poError Is Nothing) Then
                        ' Only one subscription handle was sent, so only the first reply list is
                        ' used.
                        If ReplyItemList.Length > 0 Then DataItem = ReplyItemList(0)
                    Else
                        PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Error reading LoopStatus at EFT " & _eft)
                        PollError = True
                    End If
                Catch x As Exception
                End Try

                ' No data, whether from an error or an empty reply, also counts as a poll error.
                If Not (DataItem Is Nothing) Then
                    'Process Data:
                    moOPCMutex.WaitOne()
                    Try
                    For ix As Integer = 0 To UBound(DataItem.Items)
                        Try
                            lHandle = DataItem.Items(ix).ClientItemHandle
                            ' Decodes the handle: the low byte is the loop index and the rest is
                            ' the parameter code. For example, handle 515 gives iDataItem = 515
                            ' Mod 256 = 3 and iParam = 515 \ 256 = 2, so the value refreshes the
                            ' setpoint of Loops(3).
                            iDataItem = lHandle Mod 256
                            iParam = lHandle \ 256

                            ' Parameter codes not listed below are ignored without any message.
                            Select Case iParam
                                Case 1
                                    Loops(iDataItem).SetCurrValue(DataItem.Items(ix).Value)
                                Case 2
                                    Loops(iDataItem).RefreshSetpoint(DataItem.Items(ix).Value)
                                Case 3
                                    Loops(iDataItem).SetOutPcnt(DataItem.Items(ix).Value)
                                    ' For gas loops, the output percent is also copied to the
                                    ' unit-level CO2, N2 or O2 field, chosen by OutputADevice 0, 1
                                    ' or 2. Any other device number updates only the loop.
                                    If Loops(iDataItem).LoopType = clsBF315Loop.LpType.LT_GAS Then
                                        If Loops(iDataItem).OutputADevice = 0 Then
                                            mfCO2Out = DataItem.Items(ix).Value
                                        ElseIf Loops(iDataItem).OutputADevice = 1 Then
                                            mfN2Out = DataItem.Items(ix).Value
                                        ElseIf Loops(iDataItem).OutputADevice = 2 Then
                                            mfO2Out = DataItem.Items(ix).Value
                                        End If
                                    End If
                                Case 6
                                    Loops(iDataItem).RefreshLpName(DataItem.Items(ix).Value)
                                Case 5
                                    Loops(iDataItem).RefreshUnits(DataItem.Items(ix).Value)
                                Case 4
                                    Loops(iDataItem).RefreshControlMode(DataItem.Items(ix).Value)
                                Case 7
                                    Loops(iDataItem).SetRawInput(DataItem.Items(ix).Value)
                                Case 8
                                    Loops(iDataItem).SetPumpTotalFlow(DataItem.Items(ix).Value)
                                Case 9
                                    Loops(iDataItem).SetAlarmStatus(DataItem.Items(ix).Value)
                                Case 10
                                    Loops(iDataItem).SetAlarmAck(DataItem.Items(ix).Value)
                                Case 11
                                    Loops(iDataItem).RefreshAliasName(DataItem.Items(ix).Value)
                                Case 12
                                    Loops(iDataItem).SetLoopType(DataItem.Items(ix).Value)
                                Case 13
                                    Loops(iDataItem).SetPVSlope(DataItem.Items(ix).Value)
                                ' Codes 25, 121 and 122 are unit-wide, so the loop index in their
                                ' handle is not used.
                                Case 25
                                    msAlarmLog = DataItem.Items(ix).Value
                                Case 121
                                    ' CDate throws on a value that is not a date. The per-item
                                    ' handler catches it, so only this item is lost.
                                    mdSvrDateTime = CDate(DataItem.Items(ix).Value)
                                Case 122
                                    ' _eft is overwritten from the server here, and later log
                                    ' messages in this method report it.
                                    _eft = DataItem.Items(ix).Value
                                Case 204
                                    Loops(iDataItem).SetSerialDriverStatus(DataItem.Items(ix).Value)
                                Case 208
                                    Loops(iDataItem).SensorHealth = DataItem.Items(ix).Value
                            End Select
                        Catch x As Exception
                            ' A failing item is shown in a popup, and the loop goes on with the
                            ' next item, so one bad value does not stop the others.
                            PublicData.MsgBox(x.ToString, WinPopupMsg.MessageType.OK, Nothing)
                        End Try
                    Next ix
                    Finally
                        ' The release sits in Finally, so the mutex is freed even if something
                        ' escapes the per-item handler.
                        moOPCMutex.ReleaseMutex()
                    End Try
                Else
                    PollError = True
                End If

            Catch x As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates the unit configuration subscription with one item per key of _controlConfig, named
    ''' CtrlName.key, whose client handle is the key's position. It returns True and stores the
    ''' server's subscription handle in msUnitCfgHandle only when the server answered in time with
    ''' no errors. Otherwise it clears the handle and returns False.
    ''' </summary>
    Private Function CreateUnitCfgGroup(ByVal CtrlName As String) As Boolean
        Dim objError As xmldanet.xmlda.ReplyBase
        Dim poReply As xmldanet.xmlda.SubscribeReplyItemList
        Dim ReqOptions As xmldanet.xmlda.RequestOptions
        Dim RetHndList As String
        Dim poError() As xmldanet.xmlda.OPCError
        Dim lItemCount As Integer

        'Unit Settings:
        If _server Is Nothing Then Return False

        If Not (moUnitCfgGrp Is Nothing) Then
            ' Only the local request list is replaced; this method makes no server call for a
            ' subscription built from the old list.
            moUnitCfgGrp = Nothing
        End If
        moUnitCfgGrp = New xmldanet.xmlda.SubscribeRequestItemList
        ' A deadband of 0 reports any change, the sampling rate is 2000 ms and buffering is off.
        ' Each item below repeats the same settings.
        moUnitCfgGrp.Deadband = 0.0#
        moUnitCfgGrp.DeadbandSpecified = True
        moUnitCfgGrp.EnableBuffering = False
        moUnitCfgGrp.EnableBufferingSpecified = True
        moUnitCfgGrp.RequestedSamplingRate = 2000
        moUnitCfgGrp.RequestedSamplingRateSpecified = True

        lItemCount = _controlConfig.Keys.Count()
        ' With no keys, lItemCount is 0, and ReDim to -1 gives an empty item array.
        ReDim moUnitCfgGrp.Items(lItemCount - 1)
        For ixif As Integer = 0 To lItemCount - 1
            moUnitCfgGrp.Items(ixif) = New xmldanet.xmlda.SubscribeRequestItem
            moUnitCfgGrp.Items(ixif).ItemName = CtrlName & "." & _controlConfig.Keys(ixif)
            moUnitCfgGrp.Items(ixif).ItemPath = vbNullString
            moUnitCfgGrp.Items(ixif).Deadband = 0.0#
            moUnitCfgGrp.Items(ixif).DeadbandSpecified = True
            moUnitCfgGrp.Items(ixif).EnableBuffering = False
            moUnitCfgGrp.Items(ixif).EnableBufferingSpecified = True
            moUnitCfgGrp.Items(ixif).RequestedSamplingRate = 2000
            moUnitCfgGrp.Items(ixif).RequestedSamplingRateSpecified = True
            ' The handle equals the key's position, so the third key gets handle 2.
            moUnitCfgGrp.Items(ixif).ClientItemHandle = ixif
        Next ixif

        Try
            ReqOptions = New xmldanet.xmlda.RequestOptions
            With ReqOptions
                .ReturnItemPath = False
                .ReturnItemName = True
            End With

            XmlReply = False
            XmlDASvrResponse.Reset()
            ' False is ReturnValuesOnReply, so no values come back with the subscribe reply. 30000
            ' is the subscription ping rate in milliseconds.
            _asyncResult = _server.BeginSubscribe(ReqOptions, moUnitCfgGrp, False, 30000, New AsyncCallback(AddressOf XmlSvrResponseCallback), _server)
            XmlDASvrResponse.WaitOne(10000)  'Server needs to reply within 10 seconds
            objError = _server.EndSubscribe(_asyncResult, poReply, poError, RetHndList)

            If Not XmlReply Then
                ReDim poError(0)
                poError(0) = New xmldanet.xmlda.OPCError
            End If
            If poError IsNot Nothing Then If poError.Length = 0 Then poError = Nothing

            If poError Is Nothing Then
                ' For Subscribe, RetHndList is the single server subscription handle. Later polls
                ' send it back to the server.
                msUnitCfgHandle = RetHndList
                Return True
            Else
                msUnitCfgHandle = ""
                ' A subscription the server created for a failed request is cancelled.
                If Not String.IsNullOrEmpty(RetHndList) Then _server.SubscriptionCancel(RetHndList, "")
                Return False
            End If
        Catch x As Exception
            ' Any exception, including one from EndSubscribe, is reported only as False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the loop configuration subscription covering 32 loops, with one item per LoopCfg key
    ''' for each loop. The key count is taken from loop 0, and keys are taken by position from each
    ''' loop, so every loop needs at least that many keys in a matching order. Failure is handled as
    ''' in CreateUnitCfgGroup, but the handle goes to msLpCfgGrpHandle.
    ''' </summary>
    Private Function CreateLoopCfgGroup(ByVal CtrlName As String) As Boolean
        Dim lItemCount As Integer
        Dim objError As xmldanet.xmlda.ReplyBase
        Dim poReply As xmldanet.xmlda.SubscribeReplyItemList
        Dim ReqOptions As xmldanet.xmlda.RequestOptions
        Dim RetHndList As String
        Dim poError() As xmldanet.xmlda.OPCError

        'Loop Settings:
        If _server Is Nothing Then Return False

        If Not (moLoopCfgGrp Is Nothing) Then
            moLoopCfgGrp = Nothing
        End If

        moLoopCfgGrp = New xmldanet.xmlda.SubscribeRequestItemList
        moLoopCfgGrp.Deadband = 0.0#
        moLoopCfgGrp.DeadbandSpecified = True
        moLoopCfgGrp.EnableBuffering = False
        moLoopCfgGrp.EnableBufferingSpecified = True
        moLoopCfgGrp.RequestedSamplingRate = 2000
        moLoopCfgGrp.RequestedSamplingRateSpecified = True

        lItemCount = moLoops(0).LoopCfg.Keys.Count()
        ' There are 32 times lItemCount items, laid out loop by loop: the item index is iLpNum *
        ' lItemCount + ix. With 5 keys, loop 2's first item is at index 10.
        ReDim moLoopCfgGrp.Items((lItemCount * 32) - 1)
        For iLpNum As Integer = 0 To 31
            For ix As Integer = 0 To lItemCount - 1
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix) = New xmldanet.xmlda.SubscribeRequestItem
                ' & binds more loosely than +, so iLpNum + 1 is added first and the names run from
                ' Loop1 to Loop32.
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix).ItemName = CtrlName & ".Loop" & iLpNum + 1 & ".LpConfig." & moLoops(iLpNum).LoopCfg.Keys(ix)
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix).ItemPath = vbNullString
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix).Deadband = 0.0#
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix).DeadbandSpecified = True
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix).EnableBuffering = False
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix).EnableBufferingSpecified = True
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix).RequestedSamplingRate = 2000
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix).RequestedSamplingRateSpecified = True
                ' Packs the loop index into the low byte and the key position above it, matching
                ' the decoding in ReadLoopConfig. Loop 4 with key 2 gives 4 + 256 * 2 = 516.
                moLoopCfgGrp.Items(iLpNum * lItemCount + ix).ClientItemHandle = iLpNum + 256 * ix
            Next ix
        Next iLpNum

        Try
            ReqOptions = New xmldanet.xmlda.RequestOptions
            With ReqOptions
                .ReturnItemPath = False
                .ReturnItemName = True
            End With

            XmlReply = False
            XmlDASvrResponse.Reset()
            ' Uses the same ReturnValuesOnReply and ping-rate arguments as the unit configuration
            ' subscribe.
            _asyncResult = _server.BeginSubscribe(ReqOptions, moLoopCfgGrp, False, 30000, New AsyncCallback(AddressOf XmlSvrResponseCallback), _server)
            XmlDASvrResponse.WaitOne(10000)  'Server needs to reply within 10 seconds
            objError = _server.EndSubscribe(_asyncResult, poReply, poError, RetHndList)

            If Not XmlReply Then
                ReDim poError(0)
                poError(0) = New xmldanet.xmlda.OPCError
            End If
            If poError IsNot Nothing Then If poError.Length = 0 Then poError = Nothing

            If poError Is Nothing Then
                msLpCfgGrpHandle = RetHndList
                Return True
            Else
                ' The handle is cleared, so a later ReadLoopConfig sends an empty handle that the
                ' server will not recognise.
                msLpCfgGrpHandle = ""
                ' A subscription the server created for a failed request is cancelled.
                If Not String.IsNullOrEmpty(RetHndList) Then _server.SubscriptionCancel(RetHndList, "")
                Return False
            End If
        Catch x As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Polls the loop configuration subscription from CreateLoopCfgGroup and writes each value, as
    ''' a string, into the matching loop's LoopCfg entry. Afterwards it rebuilds the properties of
    ''' each loop that received any value. Unlike RefreshStatus, it needs only _server and never
    ''' looks at objError.
    ''' </summary>
    Private Sub ReadLoopConfig()
        Dim ReqOptions As xmldanet.xmlda.RequestOptions
        Dim HndList() As String
        Dim RetHndList() As String
        Dim ReplyItemList() As xmldanet.xmlda.SubscribePolledRefreshReplyItemList
        Dim DataItem As xmldanet.xmlda.SubscribePolledRefreshReplyItemList
        Dim poError() As xmldanet.xmlda.OPCError
        Dim objError As xmldanet.xmlda.ReplyBase
        Dim FromCacheFlag As Boolean
        Dim iDataItem As Integer
        Dim iParam As Integer
        Dim lHandle As Integer
        Dim sKey As String

        If (_server IsNot Nothing) Then
            ReqOptions = New xmldanet.xmlda.RequestOptions
            With ReqOptions
                .ReturnErrorText = True
                .ReturnItemPath = False
                .ReturnItemName = True
                .RequestDeadline = DateAdd(DateInterval.Second, 30.0#, DateTime.UtcNow)
                .RequestDeadlineSpecified = False
            End With

            ReDim HndList(0)
            HndList(0) = msLpCfgGrpHandle

            DataItem = Nothing
            poError = Nothing
            Try
                XmlReply = False
                XmlDASvrResponse.Reset()
                ' ReturnAllItems is False here, so only the items changed since the previous poll
                ' are expected back. An unchanged configuration therefore produces no updates.
                _asyncResult = _server.BeginSubscriptionPolledRefresh(ReqOptions, HndList, DateTime.MinValue, False, 0, False, New AsyncCallback(AddressOf XmlSvrResponseCallback), _server)
                XmlDASvrResponse.WaitOne(10000)
                objError = _server.EndSubscriptionPolledRefresh(_asyncResult, RetHndList, ReplyItemList, poError, FromCacheFlag)
                If Not XmlReply Then
                    ReDim poError(0)
                    poError(0) = New xmldanet.xmlda.OPCError
                End If
                If poError IsNot Nothing Then If poError.Length = 0 Then poError = Nothing
            Catch xx As Exception
                PollError = True
                Exit Sub
            End Try

            Try
                ' Any handle the server rejects, for example one left empty after a failed
                ' CreateLoopCfgGroup, is logged and marks PollError.
                If Not RetHndList Is Nothing AndAlso RetHndList.Count > 0 Then
                    PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Invalid Subscribe handle reading Loop Cfg at EFT " & _eft)
                    PollError = True
                End If

                If (poError Is Nothing) Then
                    If ReplyItemList.Length > 0 Then DataItem = ReplyItemList(0)
                Else
                    PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Error reading LoopConfig at EFT " & _eft)
                    PollError = True
                End If
            Catch x As Exception
            End Try

            Try
                If Not (DataItem Is Nothing) Then
                    ' Records which of the 32 loops received at least one value, so
                    ' FillLoopProperties runs once per changed loop rather than once per item.
                    Dim bLoopsChanged(31) As Boolean
                    For ix As Integer = 0 To 31
                        bLoopsChanged(ix) = False
                    Next
                    'Process Data:
                    moOPCMutex.WaitOne()
                    Try
                        For ix As Integer = 0 To UBound(DataItem.Items)
                            lHandle = DataItem.Items(ix).ClientItemHandle
                            iDataItem = lHandle Mod 256
                            iParam = lHandle \ 256

                            ' The high part of the handle is a key position, and the key is found
                            ' by that position. LoopCfg.Keys must keep the order they had when the
                            ' subscription was built.
                            sKey = moLoops(iDataItem).LoopCfg.Keys(iParam)
                            moLoops(iDataItem).LoopCfg(sKey) = CStr(DataItem.Items(ix).Value)
                            bLoopsChanged(iDataItem) = True
                        Next ix
                        For ix As Integer = 0 To 31
                            ' Loops that received nothing in this poll keep their current
                            ' properties.
                            If bLoopsChanged(ix) Then moLoops(ix).FillLoopProperties()
                        Next
                    Catch x As Exception
                    End Try
                    ' The catch above swallows any error, so this release always runs. An error
                    ' partway through skips the remaining items and every FillLoopProperties call.
                    moOPCMutex.ReleaseMutex()
                End If
            Catch x As Exception
            End Try
        End If
    End Sub
#End Region

End Class
