' Polls the unit configuration subscription on an XML-DA server once and copies the returned item
' values into _controlConfig. The refresh starts asynchronously, and the method then waits up to
' ten seconds on XmlDASvrResponse before collecting the result. Server exceptions, invalid handles
' and returned errors set PollError instead of being thrown to the caller. The values are written
' and FillCtrlProperties is run while moOPCMutex is held, so both happen as one step for any other
' holder of that mutex.
Option Strict On

Imports System.Threading
Imports System.IO

Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Xml.XPath
Imports System.Linq


Partial Public Class clsBF315Unit : Implements IDisposable
    ''LTSM UnitConfig

    ''In case we have an .Net connection

    Private Sub ReadUnitConfig()
        Dim aOptions As xmldanet.xmlda.RequestOptions
        Dim sSubscribeHandle() As String
        Dim aGrpRefreshReply As xmldanet.xmlda.SubscribePolledRefreshReplyItemList
        Dim aErr() As xmldanet.xmlda.OPCError
        Dim sInvalidHandles() As String = Nothing
        Dim aResponse As xmldanet.xmlda.SubscribePolledRefreshReplyItemList() = Nothing
        Dim bTmp As Boolean

        ' Without both a server and a unit config group the method does nothing, and PollError is
        ' left unchanged.
        If Not _server Is Nothing And Not moUnitCfgGrp Is Nothing Then
            aOptions = New xmldanet.xmlda.RequestOptions()
            aOptions.ReturnErrorText = True
            aOptions.ReturnItemPath = False
            aOptions.ReturnItemName = True
            aOptions.RequestDeadline = DateAdd(DateInterval.Second, 30, DateTime.UtcNow)
            ' With the Specified flag False, the deadline set above is not sent with the request.
            aOptions.RequestDeadlineSpecified = False
            ReDim sSubscribeHandle(0)
            sSubscribeHandle(0) = msUnitCfgHandle
            aGrpRefreshReply = Nothing
            aErr = Nothing
            Try
                ' XmlReply is cleared and the event is reset before the request starts, so the
                ' check after the wait applies only to this request.
                Me.XmlReply = False
                XmlDASvrResponse.Reset()
                _asyncResult = _server.BeginSubscriptionPolledRefresh( _
                    aOptions, _
                    sSubscribeHandle, _
                    DateTime.MinValue, _
                    False, _
                    0, _
                    False, _
                    New AsyncCallback(AddressOf XmlSvrResponseCallback), _
                    _server)
                ' The result of the wait is ignored, so EndSubscriptionPolledRefresh runs even
                ' after a timeout, and XmlReply decides whether a reply counts.
                XmlDASvrResponse.WaitOne(10000)
                _server.EndSubscriptionPolledRefresh(_asyncResult, sInvalidHandles, aResponse, aErr, bTmp)
                If Not XmlReply Then
                    ' A one-element error array sends the code into the error branch below when no
                    ' reply was flagged.
                    ReDim aErr(0)
                    aErr(0) = New xmldanet.xmlda.OPCError()
                End If
                If Not aErr Is Nothing Then
                    ' An empty error array means there were no errors, so it becomes Nothing,
                    ' which the success test further down expects.
                    If aErr.Length = 0 Then
                        aErr = Nothing
                    End If
                End If
            Catch ex As Exception
                ' An exception while starting or ending the refresh leaves _controlConfig
                ' untouched.
                PollError = True
                Exit Sub
            End Try

            Try
                If Not sInvalidHandles Is Nothing AndAlso sInvalidHandles.Count > 0 Then
                    PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, _
                                                 clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                                 "Invalid Subscribe handle reading Unit Cfg at EFT " & _eft)
                    PollError = True
                End If
                If aErr Is Nothing Then
                    ' Only the first reply list is used, matching the single handle sent. None
                    ' comes when no item has changed.
                    If Not aResponse Is Nothing AndAlso aResponse.Length > 0 Then
                        aGrpRefreshReply = aResponse(0)
                    End If
                Else
                    PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, _
                                                 clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                                 "Error reading UnitConfig at EFT " & _eft)
                    PollError = True
                End If
            Catch ex As Exception
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, _
                                             clsQUAVOVEXEventLogger.LogTargets.FILE, _
                                             "Error checking UnitConfig reply at EFT " & _eft & ": " & ex.Message)
                PollError = True
            End Try

            Try
                If Not aGrpRefreshReply Is Nothing Then
                    moOPCMutex.WaitOne()
                    Try
                        Dim iPosReply As Integer
                        Dim iHandleValue As Integer
                        Dim sTag As String

                        For iPosReply = 0 To UBound(aGrpRefreshReply.Items, 1)
                            ' The client handle is used as a zero-based position among
                            ' _controlConfig's keys, so handle "2" updates the value of the third
                            ' key.
                            iHandleValue = CInt(aGrpRefreshReply.Items(iPosReply).ClientItemHandle)
                            sTag = _controlConfig.Keys(iHandleValue)
                            _controlConfig(sTag) = CStr(aGrpRefreshReply.Items(iPosReply).Value)
                        Next
                        ' Runs once, after every returned value has been stored.
                        FillCtrlProperties()
                    Catch ex As Exception

                    End Try
                    ' The mutex is released outside the inner Try, whose empty Catch absorbs loop
                    ' errors, so it is freed even when a handle or value conversion fails.
                    moOPCMutex.ReleaseMutex()
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
