' Handles the OPC XML-DA side of a controller unit: it reads hardware module data back from the
' server and queues writes to loop, unit and hardware items. RefreshHardwareGrp does a polled
' refresh of the hardware subscription group and routes each returned value into per-module
' arrays, using a client handle that encodes module number and item type. Probe info XML is handed
' to ParseISMProbeInfo. The Write* methods never talk to the server themselves; under moOPCMutex
' they each append one ItemValue to the shared moWriteItems array and set miWriteDelay. The public
' properties expose connection state and unit settings, and two of their setters also queue a
' write.
Option Strict Off
Option Explicit On

Imports R320
Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.Data
Imports System.Xml
Imports System.Text

Imports System.Windows.Threading
Imports System.Net.Sockets
Imports Microsoft.VisualBasic.DateAndTime

Imports xmldanet
Namespace Global.R320
Partial Public Class clsBF315Unit
    Implements IDisposable
    '=================================================================================================
    '--subs, functions, and data for the clsBF315Unit class specific to OPC operations
    '=================================================================================================
#Region "OPC Routines"
    ''' <summary>
    ''' Refreshes the hardware group and copies each returned value into the module arrays. It does
    ''' nothing unless both the server and the hardware group exist. Any failure or error reply sets
    ''' PollError.
    ''' </summary>
    Private Sub RefreshHardwareGrp()
        ' Or does not short-circuit, so both references are always tested. Either one being
        ' Nothing skips the whole refresh.
        If Not (_server Is Nothing Or moTMFCHdwGrp Is Nothing) Then
            Dim roReq As New xmldanet.xmlda.RequestOptions
            roReq.ReturnErrorText = True
            roReq.ReturnItemPath = False
            roReq.ReturnItemName = True
            roReq.RequestDeadline = DateAdd(DateInterval.Second, 30, DateTime.UtcNow)
            roReq.RequestDeadlineSpecified = False

            ' The refresh is asked for one subscription only, identified by msHdwGrpHandle.
            Dim ciHgHndl(0) As String
            ciHgHndl(0) = msHdwGrpHandle
            'initialize return data object
            Dim srl As xmldanet.xmlda.SubscribePolledRefreshReplyItemList = Nothing
            Dim rlErrs() As xmldanet.xmlda.OPCError = Nothing

            Dim sServerHndls() As String = Nothing
            Dim psriArray() As xmldanet.xmlda.SubscribePolledRefreshReplyItemList = Nothing
            Dim bDrMref As Boolean
            Try
                'do the polled refresh with the server - ignore return LastItem value
                XmlReply = False
                XmlDASvrResponse.Reset()
                _asyncResult = _server.BeginSubscriptionPolledRefresh(roReq, ciHgHndl, Nothing, False, 0, False, AddressOf XmlSvrResponseCallback, _server)

                ' Waits at most 10 seconds for the callback to signal, then ends the call whether
                ' or not the signal came.
                XmlDASvrResponse.WaitOne(10000)
                _server.EndSubscriptionPolledRefresh(_asyncResult, sServerHndls, psriArray, rlErrs, bDrMref)
                ' If XmlReply is still False at this point, a one-entry error array is built so
                ' the check below treats the refresh as failed.
                If XmlReply = False Then
                    rlErrs = New xmldanet.xmlda.OPCError(0) {}
                    rlErrs(0) = New xmldanet.xmlda.OPCError
                End If
                ' An empty error array is turned into Nothing, so only a real error entry counts
                ' as a failure in the test below.
                If (rlErrs IsNot Nothing) AndAlso (rlErrs.Length = 0) Then rlErrs = Nothing
            Catch ex As Exception
                ' An exception while starting or ending the call aborts the refresh before any
                ' value is parsed.
                PollError = True
                Exit Sub
            End Try
            Try
                ' Any server handle returned in this list is taken as a rejected subscription
                ' handle. The event is logged with the current EFT value.
                If Not sServerHndls Is Nothing AndAlso sServerHndls.Count > 0 Then
                    PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Invalid Subscribe handle reading Hdw Cfg at EFT " & _eft)
                    PollError = True
                End If
                ' Values are taken only when no errors came back, and only from the first item
                ' list of the reply.
                If (rlErrs Is Nothing) Then
                    If psriArray.Length > 0 Then
                        srl = psriArray(0)
                    End If
                Else
                    PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Error reading HdwGroup at EFT " & _eft)
                    PollError = True
                End If
            Catch ex As Exception
            End Try
            'parse return data
            If srl IsNot Nothing Then
                ' The client handle packs the module and item type as Md + 256 * It. For example,
                ' handle 1283 gives Md = 1283 Mod 256 = 3 and It = 1283 \ 256 = 5. Each item has
                ' its own Try, so one bad value does not stop the items after it.
                For i = 0 To UBound(srl.Items)
                    Try
                        Dim hndVal As Integer = CInt(srl.Items(i).ClientItemHandle)
                        Dim Md As Integer = hndVal Mod 256
                        Dim It As Integer = hndVal \ 256
                        ' Modules 0–14 go into the per-module arrays. Higher module numbers are
                        ' handled in the Else branch, where only 31 is recognised.
                        If Md < 15 Then
                            Select Case It
                                Case ItemType.HardwareModuleName
                                    msHdwName(Md) = srl.Items(i).Value
                                Case ItemType.HDWMODINFO
                                    msHdwInfo(Md) = srl.Items(i).Value
                                Case ItemType.HardwareModuleType
                                    miHdwType(Md) = srl.Items(i).Value
                                Case ItemType.HDWMODACT
                                    mbHdwAct(Md) = srl.Items(i).Value
                                Case ItemType.HardwareModuleGood
                                    miHdwGood(Md) = srl.Items(i).Value
                                Case ItemType.HDWMODERR
                                    miHdwErr(Md) = srl.Items(i).Value
                                Case ItemType.HardwareModuleTmfc
                                    msHdwTMFC(Md) = srl.Items(i).Value
                                Case ItemType.HardwareTmfcModel
                                    miHdwTMFCModel(Md) = srl.Items(i).Value
                                Case ItemType.HardwareTmfcId
                                    miHdwTMFCDevID(Md) = srl.Items(i).Value
                                Case ItemType.HardwareTmfcTurnDown
                                    mfHdwTMFCTurnDn(Md) = srl.Items(i).Value
                                Case ItemType.HardwareTmfcCalPoint
                                    mfHdwTMFCCalPress(Md) = srl.Items(i).Value
                                ' Select Case uses the first branch that matches. A raw-input type
                                ' lands in column It - HDWRAWIN1, so the eight types map to
                                ' columns 0–7.
                                Case ItemType.HDWRAWIN1 To ItemType.HDWRAWIN1 + 7
                                    miRawInput(Md, It - ItemType.HDWRAWIN1) = srl.Items(i).Value
                                ' Output percentages cover every type from HDWDEV1OUT up to
                                ' NumItemsPerMod, each in column It - HDWDEV1OUT.
                                Case ItemType.HDWDEV1OUT To NumItemsPerMod
                                    mfHdwOutPct(Md, It - ItemType.HDWDEV1OUT) = srl.Items(i).Value
                                ' Sixteen override types, one per device, fill columns 0–15 of
                                ' mlHdwOutOvr.
                                Case ItemType.HardwareDevice1Override To ItemType.HardwareDevice1Override + 15
                                    mlHdwOutOvr(Md, It - ItemType.HardwareDevice1Override) = srl.Items(i).Value
                                Case ItemType.HardwareProbeInfo
                                    ' Probe info XML is parsed only for modules 1 and 9.
                                    If (Md = 1 Or Md = 9) Then ParseISMProbeInfo(Md, srl.Items(i).Value)
                                Case ItemType.HardwareProbeCal
                                    If (Not srl.Items(i).Value Is Nothing And (Md = 1 Or Md = 9)) Then
                                        ' Module 1 sends 8 doubles per probe for 4 probes, so
                                        ' probe 2 uses indices 16–23. Slots 0–2 are stored both as
                                        ' pH/mV values and as offset/slope/pressure. WriteHdwItem
                                        ' later picks which set to send back from the probe
                                        ' template ID. Slot 5 is an OLE Automation date.
                                        Dim dCalTemp As Double() = srl.Items(i).Value
                                        If Md <> 9 Then
                                            For prb = 0 To 3
                                                mfPrbCalpH1(Md, prb) = dCalTemp(prb * 8 + 0)
                                                mfPrbCalmV1(Md, prb) = dCalTemp(prb * 8 + 1)
                                                mfPrbCalpH2(Md, prb) = dCalTemp(prb * 8 + 2)
                                                mfPrbCalmV2(Md, prb) = dCalTemp(prb * 8 + 3)
                                                mfPrbCalTemp(Md, prb) = dCalTemp(prb * 8 + 4)
                                                mdPrbCalDate(Md, prb) = Date.FromOADate(dCalTemp(prb * 8 + 5))
                                                mfPrbCalpAOffset(Md, prb) = dCalTemp(prb * 8 + 0)
                                                mfPrbCalDOSlope(Md, prb) = dCalTemp(prb * 8 + 1)
                                                mfPrbCalPres(Md, prb) = dCalTemp(prb * 8 + 2)
                                                mfPrbMeasTemp(Md, prb) = dCalTemp(prb * 8 + 6)
                                            Next
                                        Else
                                            ' For module 9 the stride per probe comes from the
                                            ' array length. A 60-element array gives NPrb = 15,
                                            ' and a 56-element array gives NPrb = 14.
                                            Dim NPrb As Integer = (UBound(dCalTemp) + 1) \ 4
                                            For prb = 0 To 3
                                                mfOptoDOPhi0Tb(prb) = dCalTemp(prb * NPrb + 0)
                                                mfOptoDOPhi100Tb(prb) = dCalTemp(prb * NPrb + 1)
                                                mfOptoDOPhi0Tref(prb) = dCalTemp(prb * NPrb + 2)
                                                mfOptoDOPhi100Tref(prb) = dCalTemp(prb * NPrb + 3)
                                                mfOptoDOCalTb(prb) = dCalTemp(prb * NPrb + 4)
                                                ' This Try ends the probe's fields at the first
                                                ' index that fails. Fields already assigned keep
                                                ' their new values.
                                                Try
                                                    mdOptoDOCalDate(prb) = Date.FromOADate(dCalTemp(prb * NPrb + 5))
                                                    mfOptoDOCalTm0(prb) = dCalTemp(prb * NPrb + 6)
                                                    mfOptoDOCalTm100(prb) = dCalTemp(prb * NPrb + 7)
                                                    mfOptoDOCalPres(prb) = dCalTemp(prb * NPrb + 8)
                                                    mfOptoDOPhiXTb(prb) = dCalTemp(prb * NPrb + 9)
                                                    mfOptoDOPhiXTref(prb) = dCalTemp(prb * NPrb + 10)
                                                    mfOptoDOTmX(prb) = dCalTemp(prb * NPrb + 11)
                                                    mfOptoDOTbX(prb) = dCalTemp(prb * NPrb + 12)
                                                    mfOptoDOExtStatus(prb) = dCalTemp(prb * NPrb + 13)
                                                Catch ex As Exception
                                                End Try
                                                ' A 15th field, the last calibration error, is read
                                                ' only when each probe block has 15 entries.
                                                If NPrb = 15 Then mfOptoDOLastCalErr(prb) = dCalTemp(prb * NPrb + 14)
                                            Next
                                        End If
                                    End If
                                Case ItemType.HDWPRECAL
                                    ' Only module 8 carries the six Presens calibration constants.
                                    ' Each is narrowed to Single.
                                    If Not srl.Items(i).Value Is Nothing And Md = 8 Then
                                        Dim PresCalConst As Double() = srl.Items(i).Value
                                        mfPresensCalParam1(Md) = CSng(PresCalConst(0))
                                        mfPresensCalParam2(Md) = CSng(PresCalConst(1))
                                        mfPresensCalParam3(Md) = CSng(PresCalConst(2))
                                        mfPresensCalParam4(Md) = CSng(PresCalConst(3))
                                        mfPresensCalParam5(Md) = CSng(PresCalConst(4))
                                        mfPresensCalParam6(Md) = CSng(PresCalConst(5))
                                    End If

                            End Select
                        Else
                            Select Case Md
                                ' Module slot 31 is not a physical module. It carries the
                                ' control-program active flag and the TMFC chosen for operation.
                                Case 31
                                    Select Case It
                                        Case ItemType.HDWMODACT 'control program active state
                                            mbNewTMFCAct = srl.Items(i).Value
                                        Case ItemType.HardwareModuleTmfc 'Selected TMFC for operation
                                            msNewTMFC = srl.Items(i).Value
                                    End Select

                            End Select
                        End If
                    Catch ex As Exception
                    End Try
                Next i
            End If


        End If

    End Sub
    ''' <summary>
    ''' Reads probe identity data from the XML text into the per-probe arrays of one module. The
    ''' current probe index is taken from the enclosing INPUT_DEVICE element, and each empty
    ''' &lt;item key=… value=…/&gt; element then supplies one field.
    ''' </summary>
    Private Sub ParseISMProbeInfo(ByVal ModNum As Integer, ByVal Info As String)
        Dim ItemString As String = ""
        Dim tmpList As New List(Of String)
        Dim j As Integer
        Dim xdoc As XmlTextReader
        Dim bytes As Byte()
        ' The stream created here is replaced inside the Try by one that wraps the UTF-8 bytes of
        ' Info.
        Dim xstream As New MemoryStream
        Try
            bytes = Encoding.UTF8.GetBytes(Info)
            xstream = New MemoryStream(bytes)
            xstream.Position = 0

            xdoc = New XmlTextReader(xstream)
            ' With no resolver set, external resources named in the XML are not fetched.
            xdoc.XmlResolver = Nothing
            While xdoc.Read
                If xdoc.IsStartElement Then
                    ' Only empty elements named "item" carry data. Any non-empty start element
                    ' instead changes the current context in ItemString.
                    If xdoc.IsEmptyElement Then
                        If xdoc.Name = "item" Then
                            Dim key As String = xdoc.GetAttribute("key")
                            Dim Value As String = xdoc.GetAttribute("value")
                            ' Items count only while the most recently opened non-empty element
                            ' was an INPUT_DEVICE element. Items with an empty key are ignored.
                            If ItemString = "INPUT_DEVICE" And key <> "" Then
                                If key = "Model Number" Then
                                    msPrbModNum(ModNum, j) = Value
                                ElseIf key = "Version" Then
                                    msPrbFWVer(ModNum, j) = Value
                                ElseIf key = "Part Number" Then
                                    msPrbPartNum(ModNum, j) = Value
                                ElseIf key = "Serial Number" Then
                                    msPrbSerNum(ModNum, j) = Value
                                ElseIf key = "TemplateID" Then
                                    ' A TemplateID that is not numeric makes CInt throw. The Catch
                                    ' then ends parsing for the whole string.
                                    miPrbTemplateID(ModNum, j) = CInt(Value)
                                End If
                            End If
                        End If
                    Else
                        ' The digit after "INPUT_DEVICE" (character 13) sets the probe index. For
                        ' module 1, INPUT_DEVICE5 gives j = 5 - 4 = 1. For module 9 the digit is
                        ' used as is. The name is then shortened to "INPUT_DEVICE" so the item
                        ' test above matches.
                        ItemString = xdoc.Name
                        If Left(ItemString, 12) = "INPUT_DEVICE" Then
                            If ModNum = 1 Then
                                j = CInt(Mid(ItemString, 13, 1)) - 4
                            ElseIf ModNum = 9 Then
                                j = CInt(Mid(ItemString, 13, 1))
                            End If
                            ItemString = "INPUT_DEVICE"
                        End If
                    End If
                End If
            End While
            xdoc.Close()
            xstream.Dispose()
        Catch ex As Exception
            ' Parse errors are swallowed. Fields already set before the error keep their values.
            ex.ToString()
        End Try
    End Sub
    ''' <summary>
    ''' Gives the loop object for indexes 0–31 and Nothing for any other index.
    ''' </summary>
    Public ReadOnly Property Loops(ByVal Index As Integer) As clsBF315Loop
        Get
            If Index < 0 Or Index > 31 Then
                Return Nothing
            Else
                Return moLoops(Index)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Queues a write of one loop status item. It returns False for a loop outside 0–31 or an item
    ''' type with no mapping, and True otherwise, even if an exception was caught.
    ''' </summary>
    Public Function WriteLoopStatusItem(ByVal LpNum As Integer, ByVal Item As ItemType, ByVal value As Object) As Boolean
        Dim Ndx As Integer
        If (LpNum < 0 Or LpNum > 31) Then Return False
        moOPCMutex.WaitOne()
        Try
            Dim ItmNm As String = ""
            Dim hndl As Integer
            ' Uses the same handle encoding as the refresh. For loop 4 and item type 3 the handle
            ' is 4 + 768 = 772.
            hndl = LpNum + 256 * Item
            If Item = ItemType.AlarmAck Then
                ' The server item name uses a 1-based loop number, so LpNum 0 becomes Loop1.
                ItmNm = msCtrlName & ".Loop" & CStr(LpNum + 1) & ".AckAlarm"
            ElseIf Item = ItemType.Analog Then
                ItmNm = msCtrlName & ".Loop" & CStr(LpNum + 1) & ".AliasName"
            ElseIf Item = ItemType.TempFlag Then
                ItmNm = msCtrlName & ".Loop" & CStr(LpNum + 1) & ".TotalFlow"
            ElseIf Item = ItemType.Mode Then
                ItmNm = msCtrlName & ".Loop" & CStr(LpNum + 1) & ".Mode"
            ElseIf Item = ItemType.LoopTag Then
                ItmNm = msCtrlName & ".Loop" & CStr(LpNum + 1) & ".LoopType"
            ElseIf Item = ItemType.Setpoint Then
                ItmNm = msCtrlName & ".Loop" & CStr(LpNum + 1) & ".SP"
            Else
                ' The mutex has to be released here because this early return skips the release at
                ' the end.
                moOPCMutex.ReleaseMutex()
                Return False
            End If
            ' The queue grows by one element per call, and ReDim Preserve keeps the writes already
            ' queued.
            If (moWriteItems Is Nothing) Then
                ReDim moWriteItems(0)
                Ndx = 0
            Else
                Ndx = UBound(moWriteItems) + 1
                ReDim Preserve moWriteItems(Ndx)
            End If
            moWriteItems(Ndx) = New xmldanet.xmlda.ItemValue
            moWriteItems(Ndx).ItemPath = Nothing
            moWriteItems(Ndx).ItemName = ItmNm
            moWriteItems(Ndx).Value = value
            moWriteItems(Ndx).ClientItemHandle = hndl
            ' This writer sets the delay to 1, while the other writers set it to 2.
            miWriteDelay = 1

        Catch ex As Exception

        End Try
        moOPCMutex.ReleaseMutex()
        Return True
    End Function

    ''' <summary>
    ''' Queues a write of a unit configuration item, but only when ItemName is one of the keys of
    ''' _controlConfig. It returns True only when the write was queued.
    ''' </summary>
    Public Function WriteUnitCfgItem(ByVal ItemName As String, ByVal Value As Object)
        Dim result As Boolean = False
        moOPCMutex.WaitOne()
        Try
            Dim cfgNdx As Integer = -1
            ' Linear search for the key. Its position becomes the client handle with no 256
            ' multiplier, so key 0 gets handle 0.
            For i As Integer = 0 To _controlConfig.Keys.Count - 1
                If ItemName = _controlConfig.Keys(i) Then
                    cfgNdx = i
                    Exit For
                End If
            Next
            If (cfgNdx >= 0) Then
                Dim Ndx As Integer
                If (moWriteItems Is Nothing) Then
                    ReDim moWriteItems(0)
                    Ndx = 0
                Else
                    Ndx = UBound(moWriteItems) + 1
                    ReDim Preserve moWriteItems(Ndx)
                End If
                moWriteItems(Ndx) = New xmldanet.xmlda.ItemValue
                moWriteItems(Ndx).ItemPath = Nothing
                moWriteItems(Ndx).ItemName = msCtrlName & "." & ItemName
                moWriteItems(Ndx).Value = Value
                moWriteItems(Ndx).ClientItemHandle = cfgNdx
                result = True
            End If
            ' The delay is set even when the name was not found and nothing was queued.
            miWriteDelay = 2
        Catch ex As Exception
        End Try
        moOPCMutex.ReleaseMutex()
        Return result
    End Function
    ''' <summary>
    ''' Accepts modules 0–15 and devices 0–15. Turning the override on stores OvPct, and turning it
    ''' off stores -1 through HdwModOutOverride.
    ''' </summary>
    Public Function WriteOutputOverride(ModNum As Integer, Dev As Integer, [Override] As Boolean, Optional OvPct As Single = 0) As Boolean
        If ModNum < 0 Or ModNum >= 16 Then Return False
        If Dev < 0 Or Dev > 15 Then Return False
        If [Override] Then
            Me.HdwModOutOverride(ModNum, Dev) = OvPct
        Else
            Me.HdwModOutOverride(ModNum, Dev) = -1
        End If
        Return True
    End Function
    ''' <summary>
    ''' Queues a write of one hardware item. ModNum must be 0–15 or 31, and the hardware group must
    ''' exist. It returns False when no item name could be built, and True once the item is queued.
    ''' </summary>
    Private Function WriteHdwItem(ByVal ModNum As Integer, ByVal Item As String, ByVal value As Object, Optional ByVal DevNum As Integer = 0) As Object
        Dim Ndx As Integer
        Dim ItmNm As String = ""
        Dim Itm As Integer = 0
        ' Module 31 passes this check, but only "TMFCAsgn" accepts it. The other item names build
        ' nothing usable for it.
        If (ModNum < 0 Or (ModNum >= 16 And ModNum <> 31)) Then Return False
        If (moTMFCHdwGrp Is Nothing) Then Return False
        moOPCMutex.WaitOne()
        Try
            Select Case Item
                Case "TMFCAsgn"
                    If ModNum < 16 Then
                        ItmNm = msCtrlName & ".HdwMod" & CStr(ModNum + 1) & ".TMFCAsgn"
                        Itm = ModNum + 256 * ItemType.HardwareModuleTmfc
                    ElseIf ModNum = 31 Then
                        ' For module 31 the handle stays 0, because Itm is never assigned in this
                        ' branch.
                        ItmNm = msCtrlName & ".NewTMFC.TMFCAsgn"
                    Else
                        GoTo WriteHdwDone
                    End If
                Case "OutOvr"
                    ItmNm = msCtrlName & ".HdwMod" & CStr(ModNum + 1) & ".OutOvr." & "Dev" & CStr(DevNum + 1)
                    ' The override handle uses the device's own item type. For module 2, device 3
                    ' it is 2 + 256 * (HardwareDevice1Override + 3).
                    Itm = ModNum + 256 * (ItemType.HardwareDevice1Override + DevNum)
                    GoTo WriteHdwDone
                ' The caller's value is ignored for this item. The array is rebuilt from the
                ' stored calibration fields of the module.
                Case "PrbCalData" 'need to convert to ISMProbeCalArray
                    If ModNum = 1 Then
                        ' Module 1 writes 6 doubles per probe (24 in total), while the refresh
                        ' reads 8 per probe.
                        Dim NewVal(23) As Double
                        For i As Integer = 0 To 3
                            ' Template IDs 1 and 9 send the pH/mV pair and template 3 sends
                            ' offset/slope/pressure. Any other template leaves slots 0–3 at zero.
                            ' Temperature and date are always sent.
                            If (Me.ProbeTemplateID(ModNum, i + 4) = 1 Or Me.ProbeTemplateID(ModNum, i + 4) = 9) Then
                                NewVal(i * 6 + 0) = mfPrbCalpH1(ModNum, i)
                                NewVal(i * 6 + 1) = mfPrbCalmV1(ModNum, i)
                                NewVal(i * 6 + 2) = mfPrbCalpH2(ModNum, i)
                                NewVal(i * 6 + 3) = mfPrbCalmV2(ModNum, i)
                            ElseIf (Me.ProbeTemplateID(ModNum, i + 4) = 3) Then
                                NewVal(i * 6 + 0) = mfPrbCalpAOffset(ModNum, i)
                                NewVal(i * 6 + 1) = mfPrbCalDOSlope(ModNum, i)
                                NewVal(i * 6 + 2) = mfPrbCalPres(ModNum, i)
                                NewVal(i * 6 + 3) = 0
                            End If
                            NewVal(i * 6 + 4) = mfPrbCalTemp(ModNum, i)
                            NewVal(i * 6 + 5) = mdPrbCalDate(ModNum, i).ToOADate
                        Next
                        'write item name as ISMProbeCalArray, ModNumetc.
                        value = NewVal
                        ItmNm = msCtrlName & ".HdwMod" & CStr(ModNum + 1) & ".ISMProbeCalArray"
                        Itm = ModNum + 256 * ItemType.HardwareProbeCal
                    ElseIf ModNum = 8 Then
                        ' Module 8 sends the six Presens parameters as doubles.
                        Dim NewVal(5) As Double
                        For i As Integer = 0 To 3
                            NewVal(0) = mfPresensCalParam1(ModNum)
                            NewVal(1) = mfPresensCalParam2(ModNum)
                            NewVal(2) = mfPresensCalParam3(ModNum)
                            NewVal(3) = mfPresensCalParam4(ModNum)
                            NewVal(4) = mfPresensCalParam5(ModNum)
                            NewVal(5) = mfPresensCalParam6(ModNum)
                        Next
                        value = NewVal
                        ItmNm = msCtrlName & ".HdwMod" & CStr(ModNum + 1) & ".PresensCalData"
                        Itm = ModNum + 256 * ItemType.HDWPRECAL
                    ElseIf ModNum = 9 Then
                        ' Module 9 writes 14 doubles per probe (56 in total). Slots 12 and 13
                        ' carry mfOptoDOCalValue and mfOptoDOCalAction, not the TbX and status
                        ' fields read by the refresh.
                        Dim NewVal(55) As Double
                        For i As Integer = 0 To 3
                            NewVal(i * 14 + 0) = mfOptoDOPhi0Tb(i)
                            NewVal(i * 14 + 1) = mfOptoDOPhi100Tb(i)
                            NewVal(i * 14 + 2) = mfOptoDOPhi0Tref(i)
                            NewVal(i * 14 + 3) = mfOptoDOPhi100Tref(i)
                            NewVal(i * 14 + 4) = mfOptoDOCalTb(i)
                            NewVal(i * 14 + 5) = mdOptoDOCalDate(i).ToOADate
                            NewVal(i * 14 + 6) = mfOptoDOCalTm0(i)
                            NewVal(i * 14 + 7) = mfOptoDOCalTm100(i)
                            NewVal(i * 14 + 8) = mfOptoDOCalPres(i)
                            NewVal(i * 14 + 9) = mfOptoDOPhiXTb(i)
                            NewVal(i * 14 + 10) = mfOptoDOPhiXTref(i)
                            NewVal(i * 14 + 11) = mfOptoDOTmX(i)
                            NewVal(i * 14 + 12) = mfOptoDOCalValue(i)
                            NewVal(i * 14 + 13) = mfOptoDOCalAction(i)
                        Next
                        'write item name as ISMProbeCalArray, ModNumetc.
                        value = NewVal
                        ItmNm = msCtrlName & ".HdwMod" & CStr(ModNum + 1) & ".ISMProbeCalArray"
                        Itm = ModNum + 256 * ItemType.HardwareProbeCal
                    End If
            End Select
' Every branch, including the GoTo jumps, ends up here. An empty name means the item or module was
' not recognised, so nothing is queued.
WriteHdwDone:
            If ItmNm = "" Then
                ' The mutex has to be released before this early return.
                moOPCMutex.ReleaseMutex()
                Return False
            End If
            If (moWriteItems Is Nothing) Then
                ReDim moWriteItems(0)
                Ndx = 0
            Else
                Ndx = UBound(moWriteItems) + 1
                ReDim Preserve moWriteItems(Ndx)
            End If
            moWriteItems(Ndx) = New xmldanet.xmlda.ItemValue
            moWriteItems(Ndx).ItemPath = Nothing
            moWriteItems(Ndx).ItemName = ItmNm
            moWriteItems(Ndx).Value = value
            moWriteItems(Ndx).ClientItemHandle = Itm
            miWriteDelay = 2
        Catch ex As Exception

        End Try
        moOPCMutex.ReleaseMutex()
        Return True
    End Function

    ''' <summary>
    ''' Queues a write of one loop configuration item. It accepts only loops 0–31 and names that are
    ''' keys of that loop's LoopCfg, and returns True only when the write was queued.
    ''' </summary>
    Public Function WriteLoopCfgItem(ByVal LpNum As Integer, ByVal ItemName As String, ByVal Value As Object)
        Dim Ndx As Integer
        Dim ItmNm As String
        Dim Hndl As Integer
        If LpNum < 0 Or LpNum > 31 Then Return False
        moOPCMutex.WaitOne()
        Dim result As Boolean = False
        Try
            ItmNm = ""
            For i As Integer = 0 To moLoops(LpNum).LoopCfg.Keys.Count - 1
                If ItemName = moLoops(LpNum).LoopCfg.Keys(i) Then
                    ItmNm = msCtrlName & ".Loop" & CStr(LpNum + 1) & ".LpConfig." & ItemName
                    ' The handle joins loop and key position. Loop 2 with key index 5 gives 2 + 5
                    ' * 256 = 1282.
                    Hndl = LpNum + i * 256
                    Exit For
                End If
            Next
            If ItmNm <> "" Then
                If (moWriteItems Is Nothing) Then
                    ReDim moWriteItems(0)
                    Ndx = 0
                Else
                    Ndx = UBound(moWriteItems) + 1
                    ReDim Preserve moWriteItems(Ndx)
                End If
                moWriteItems(Ndx) = New xmldanet.xmlda.ItemValue
                moWriteItems(Ndx).ItemPath = Nothing
                moWriteItems(Ndx).ItemName = ItmNm
                moWriteItems(Ndx).Value = Value
                moWriteItems(Ndx).ClientItemHandle = Hndl
                result = True
            End If
            ' As in WriteUnitCfgItem, the delay is set even when no item matched.
            miWriteDelay = 2
        Catch ex As Exception
        End Try
        moOPCMutex.ReleaseMutex()
        Return result
    End Function
#End Region
#Region "Public Properties for Interface"

    ReadOnly Property Connected() As Boolean
        Get
            Return mbConnected
        End Get
    End Property
    ReadOnly Property ServerActive() As Boolean
        Get
            Return mbServerActive
        End Get
    End Property
    ReadOnly Property CtrlName() As String
        Get
            Return msCtrlName
        End Get
    End Property

    ReadOnly Property SoftwareVersion() As String
        Get
            Return msSoftwareVer
        End Get
    End Property
    ''' <summary>
    ''' The setter updates the field and the _controlConfig entry, then queues a server write of the
    ''' new unit number.
    ''' </summary>
    Property UnitNum() As Integer
        Get
            Return miUnitNum
        End Get
        Set(ByVal value As Integer)
            miUnitNum = value
            _controlConfig("UnitNumber") = CStr(value)
            WriteUnitCfgItem("UnitNumber", value)
        End Set
    End Property
    ''' <summary>
    ''' The three data-log properties below only store their values in fields. None of them queues a
    ''' write.
    ''' </summary>
    Property DLogReadStart() As DateTime
        Get
            Return mdDLogStart
        End Get
        Set(ByVal value As DateTime)
            mdDLogStart = value
        End Set
    End Property
    Property DLogReadEnd() As DateTime
        Get
            Return mdDLogEnd
        End Get
        Set(ByVal value As DateTime)
            mdDLogEnd = value
        End Set
    End Property
    Property DLogReadInterval() As Integer
        Get
            Return miDLogInt
        End Get
        Set(ByVal value As Integer)
            miDLogInt = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores the time and writes it into _controlConfig as text formatted by CStr. It
    ''' then queues a server write of the DateTime value itself.
    ''' </summary>
    Property ServerDateTime() As DateTime
        Get
            Return mdSvrDateTime
        End Get
        Set(ByVal value As DateTime)
            mdSvrDateTime = value
            _controlConfig("ServerDateTime") = CStr(mdSvrDateTime)
            WriteUnitCfgItem("ServerDateTime", mdSvrDateTime)
        End Set
    End Property
    ReadOnly Property EFTStartTime() As DateTime
        Get
            Return mdEFTStart
        End Get
    End Property

    ''' <summary>
    ''' Returns the EFT value stored in _eft. The refresh also puts this value into its log
    ''' messages.
    ''' </summary>
    ReadOnly Property EFT() As Single
        Get
            Return _eft
        End Get
    End Property
#End Region
End Class
End Namespace
