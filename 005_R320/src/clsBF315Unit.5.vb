' Builds and registers a subscription for a controller's loop status over the xmldanet OPC XML-DA
' client: one request list holds 15 signals for each of 32 loops plus three controller-wide items,
' each tagged with a distinct numeric client handle. The subscribe call is started asynchronously,
' and the method then blocks on the shared wait handle XmlDASvrResponse for up to ten seconds
' while the callback XmlSvrResponseCallback completes. The shared flag XmlReply, together with the
' per-item error array, decides the outcome. On success the server's subscription handle is kept
' in msStatGrpHandle, and the request list stays in moStatGrp. _server must already be set, or
' nothing is sent.
Imports System.Threading
Imports xmldanet
Imports xmldanet.xmlda

Partial Public Class clsBF315Unit
  Implements IDisposable

  ' Declare the event handle (a communications flag) and variables that the queue read instance needs.

  Private Function CreateLoopStatusGroup(CtrlName As String) As Boolean
    ' Filled by EndSubscribe with per-item errors; after the normalisation further down, Nothing
    ' is the single success signal.
    Dim Results() As OPCError
    ' Receives the server-side subscription handle; it is kept on success, and used to cancel the
    ' subscription on failure.
    Dim sServerSubHandle As String
    Dim ReturnSubRItmList As SubscribeReplyItemList

    ' With no server proxy the method fails at once and leaves moStatGrp and msStatGrpHandle
    ' untouched.
    If _server Is Nothing Then
      Return False
    End If
    If Not (moStatGrp Is Nothing) Then
      moStatGrp = Nothing
    End If
    ' Every call that gets past the server check builds a fresh list, so moStatGrp reflects the
    ' latest request whether or not that request succeeds.
    moStatGrp = New SubscribeRequestItemList
    ' These list-level settings (no deadband, no buffering, 500 ms sampling) are repeated on every
    ' item below; each *Specified flag must be True or the XML serializer leaves the matching
    ' value out of the request.
    moStatGrp.Deadband = 0.0F
    moStatGrp.DeadbandSpecified = True
    moStatGrp.EnableBuffering = False
    moStatGrp.EnableBufferingSpecified = True
    moStatGrp.RequestedSamplingRate = 500
    moStatGrp.RequestedSamplingRateSpecified = True

    ' The loop and signal counts fix the array layout: 32 * 15 = 480 loop slots, plus 3
    ' controller-wide items, gives 483.
    Dim lNumOfLoops As Int32 = 32
    Dim lNumOfLoopSigs As Int32 = 15
    Dim lItemCnt As Int32 = lNumOfLoops * lNumOfLoopSigs + 3

    ' Indexes run from 0 to 482: loop signals fill 0..479, and the three trailing items take
    ' 480..482.
    ReDim moStatGrp.Items(lItemCnt - 1)

    ' Loop ii (named Loop(ii+1)) owns slots ii*15 through ii*15+14, and a signal at position k
    ' (1..15) lands at ii*15+k-1. For ii = 2 (Loop3) that is slots 30..44, with PV at 30 and
    ' Health at 44. The blocks below fill the positions out of order, but each of the 15 positions
    ' is written exactly once per loop.
    For ii As Integer = 0 To lNumOfLoops - 1
      ' Position 6 (offset 5) holds the loop name. Each signal has its own handle base, spaced 256
      ' apart (PV 256, SP 512, ... Name 1536), and the loop index is added to it. Because ii never
      ' exceeds 31, the ranges cannot overlap, so one handle identifies both signal and loop; for
      ' example, Loop3's Name gets "1538".
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".Name"
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 6 - 1).ClientItemHandle = CStr(ii + 1536)

      ' PV is position 1, so it sits at the first slot of each loop's block (ii*15), with handle
      ' ii+256.
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".PV"
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 1 - 1).ClientItemHandle = CStr(ii + 256)

      ' RawInput takes position 7, with handle base 1792.
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".RawInput"
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 7 - 1).ClientItemHandle = CStr(ii + 1792)

      ' TotalFlow takes position 8, with handle base 2048.
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".TotalFlow"
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 8 - 1).ClientItemHandle = CStr(ii + 2048)

      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".SP"
      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 2 - 1).ClientItemHandle = CStr(ii + 512)

      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".OU"
      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 3 - 1).ClientItemHandle = CStr(ii + 768)

      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".Units"
      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 5 - 1).ClientItemHandle = CStr(ii + 1280)

      ' Mode is position 4. It is written after Units, but the slot arithmetic, not the order of
      ' the statements, decides where each item lands.
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".Mode"
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 4 - 1).ClientItemHandle = CStr(ii + 1024)

      ' AlarmStatus through PVSlope continue the 256-step pattern, with bases 2304 to 3328 at
      ' positions 9 to 13.
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".AlarmStatus"
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 9 - 1).ClientItemHandle = CStr(ii + 2304)

      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".AckAlarm"
      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 10 - 1).ClientItemHandle = CStr(ii + 2560)

      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".AliasName"
      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 11 - 1).ClientItemHandle = CStr(ii + 2816)

      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".LoopType"
      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 12 - 1).ClientItemHandle = CStr(ii + 3072)

      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".PVSlope"
      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 13 - 1).ClientItemHandle = CStr(ii + 3328)

      ' SerialDriverStatus and Health break the 256-step pattern, with bases 52224 and 53248.
      ' Their 32-handle ranges still overlap no other range, and none of the fixed handles below
      ' (6400, 30976, 31232) fall inside any loop range, so all 483 handles are distinct.
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".SerialDriverStatus"
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 14 - 1).ClientItemHandle = CStr(ii + 52224)

      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1) = New SubscribeRequestItem
      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1).ItemName = CtrlName + ".Loop" & ii + 1 & ".Health"
      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1).ItemPath = vbNullString
      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1).Deadband = 0.0F
      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1).DeadbandSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1).EnableBuffering = False
      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1).EnableBufferingSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1).RequestedSamplingRate = 500
      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1).RequestedSamplingRateSpecified = True
      moStatGrp.Items(ii * lNumOfLoopSigs + 15 - 1).ClientItemHandle = CStr(ii + 53248)

    Next

    ' The three controller-wide items fill the last slots (480, 481, 482) with fixed handles that
    ' do not vary by loop.
    moStatGrp.Items(lItemCnt - 3) = New SubscribeRequestItem
    moStatGrp.Items(lItemCnt - 3).ItemName = CtrlName + ".AlarmLog"
    moStatGrp.Items(lItemCnt - 3).ItemPath = vbNullString
    moStatGrp.Items(lItemCnt - 3).Deadband = 0.0F
    moStatGrp.Items(lItemCnt - 3).DeadbandSpecified = True
    moStatGrp.Items(lItemCnt - 3).EnableBuffering = False
    moStatGrp.Items(lItemCnt - 3).EnableBufferingSpecified = True
    moStatGrp.Items(lItemCnt - 3).RequestedSamplingRate = 500
    moStatGrp.Items(lItemCnt - 3).RequestedSamplingRateSpecified = True
    moStatGrp.Items(lItemCnt - 3).ClientItemHandle = CStr(6400)

    moStatGrp.Items(lItemCnt - 2) = New SubscribeRequestItem
    moStatGrp.Items(lItemCnt - 2).ItemName = CtrlName + ".ServerDateTime"
    moStatGrp.Items(lItemCnt - 2).ItemPath = vbNullString
    moStatGrp.Items(lItemCnt - 2).Deadband = 0.0F
    moStatGrp.Items(lItemCnt - 2).DeadbandSpecified = True
    moStatGrp.Items(lItemCnt - 2).EnableBuffering = False
    moStatGrp.Items(lItemCnt - 2).EnableBufferingSpecified = True
    moStatGrp.Items(lItemCnt - 2).RequestedSamplingRate = 500
    moStatGrp.Items(lItemCnt - 2).RequestedSamplingRateSpecified = True
    moStatGrp.Items(lItemCnt - 2).ClientItemHandle = CStr(30976)

    moStatGrp.Items(lItemCnt - 1) = New SubscribeRequestItem
    moStatGrp.Items(lItemCnt - 1).ItemName = CtrlName + ".EFT"
    moStatGrp.Items(lItemCnt - 1).ItemPath = vbNullString
    moStatGrp.Items(lItemCnt - 1).Deadband = 0.0F
    moStatGrp.Items(lItemCnt - 1).DeadbandSpecified = True
    moStatGrp.Items(lItemCnt - 1).EnableBuffering = False
    moStatGrp.Items(lItemCnt - 1).EnableBufferingSpecified = True
    moStatGrp.Items(lItemCnt - 1).RequestedSamplingRate = 500
    moStatGrp.Items(lItemCnt - 1).RequestedSamplingRateSpecified = True
    moStatGrp.Items(lItemCnt - 1).ClientItemHandle = CStr(31232)

    ' Asks the server to echo item names, but not item paths, in its reply; every item path in the
    ' request is empty.
    Dim bmOptions As RequestOptions
    Try
      bmOptions = New RequestOptions
      bmOptions.ReturnItemPath = False
      bmOptions.ReturnItemName = True


      ' Both the flag and the event are cleared before the request starts. This keeps a result or
      ' signal left over from an earlier request from ending the wait early or being taken as this
      ' request's reply.
      XmlReply = False
      ' Resetting the event here, ahead of BeginSubscribe, matters: if it were reset after the
      ' call, a fast callback's signal could be wiped out and the wait would run to its full
      ' timeout.
      XmlDASvrResponse.Reset()
      ' Now we want to subscribe to read server items.
      _asyncResult = _server.BeginSubscribe(bmOptions, moStatGrp, False, 30000, New AsyncCallback(AddressOf XmlSvrResponseCallback), _server)
      ' start an asynchronous call to the service.

      Call XmlDASvrResponse.WaitOne(10000)

      ' The outputs come back through the reference arguments: the reply item list, the per-item
      ' errors and the server's subscription handle.
      _server.EndSubscribe(_asyncResult, ReturnSubRItmList, Results, sServerSubHandle)

      ' If XmlReply is still False, a one-element error array is put in place of whatever
      ' EndSubscribe returned, so the request falls into the failure branch even when the server
      ' reported no errors.
      If XmlReply = False Then
        ReDim Results(0)
        Results(0) = New OPCError
      End If

      ' An empty error array counts the same as no array. After this step, Nothing means success
      ' and anything else means failure.
      If Not Results Is Nothing Then
        If Results.GetLength(0) = 0 Then
          Results = Nothing
        End If
      End If

      ' The subscription handle is stored only on success.
      If Results Is Nothing Then
        msStatGrpHandle = sServerSubHandle
        Return True
      Else
        ' The stored handle is cleared, so it never refers to a subscription that failed.
        msStatGrpHandle = ""
        ' A subscription the server created for a failed request is cancelled so it does not
        ' linger on the server.
        If Not String.IsNullOrEmpty(sServerSubHandle) Then
          _server.SubscriptionCancel(sServerSubHandle, "")
        End If
        Return False
      End If
    Catch ex As Exception
      ' Any exception from building the options, subscribing, or cancelling ends in False. On this
      ' path msStatGrpHandle keeps whatever value it had before the call.
      Return False
    End Try

  End Function


End Class
