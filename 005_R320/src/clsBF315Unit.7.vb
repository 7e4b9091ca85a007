' Subscribes, through the xmldanet OPC XML-DA client, to the hardware-module values of one
' controller as a single subscription, and keeps the server's subscription handle in
' msHdwGrpHandle when that works. CreateTMFCHdwGroup builds the request in the class field
' moTMFCHdwGrp and sends it with BeginSubscribe. It then blocks on the class's XmlDASvrResponse
' event until XmlSvrResponseCallback signals or the wait runs out, and finishes the call with
' EndSubscribe. The XmlReply flag and that event are shared with the callback, so both are reset
' before the request goes out. Each item carries a client handle that packs its item type and
' module index into one number.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Threading.ManualResetEvent
Imports xmldanet

Partial Public Class clsBF315Unit
    Implements IDisposable

#Region " REGION 1 - Class Scope Declarations"

    '==========================================================================================
    ' Class Scope Declarations. 
    '******************************************************************************************


#End Region

#Region " REGION 25 - TMFC Hardware Queries"

    ''' <summary>
    ''' Returns True only when the server answers with no errors. After an error reply
    ''' msHdwGrpHandle is set to an empty string, while the early return and the exception path
    ''' leave it unchanged. CtrlName is the prefix of every item name, as in CtrlName.HdwMod1.Name.
    ''' </summary>
    Private Function CreateTMFCHdwGroup(ByVal CtrlName As String) As Boolean

        ' Without a server nothing is built, and the previous request list stays in moTMFCHdwGrp.
        If _server Is Nothing Then Return False
        Dim Reply As xmlda.SubscribeReplyItemList
        Dim Errors() As xmlda.OPCError = Nothing
        Dim sServerSubHandle As String

        ' Any earlier request list is dropped and replaced; a server subscription made from it is
        ' not cancelled here.
        If moTMFCHdwGrp IsNot Nothing Then moTMFCHdwGrp = Nothing

        ' The group settings (deadband 0, buffering off, 2000 ms sampling) are repeated on every
        ' item below. Following the .NET XML serialization pattern, a value whose Specified flag
        ' is False is left out of the request.
        moTMFCHdwGrp = New xmlda.SubscribeRequestItemList
        moTMFCHdwGrp.Deadband = 0
        moTMFCHdwGrp.DeadbandSpecified = True
        moTMFCHdwGrp.EnableBuffering = False
        moTMFCHdwGrp.EnableBufferingSpecified = True
        moTMFCHdwGrp.RequestedSamplingRate = 2000
        moTMFCHdwGrp.RequestedSamplingRateSpecified = True
        ' Bound 811 gives 812 slots. Each of the 15 modules adds 11 single items, 16 OutPct, 16
        ' OutOvr, 8 RawInp and 3 probe or calibration items, 54 in all. That makes 15 × 54 = 810,
        ' plus the two NewTMFC items, for 812. Adding an item without raising this bound throws
        ' IndexOutOfRangeException, which is outside the Try and so reaches the caller.
        moTMFCHdwGrp.Items = New xmlda.SubscribeRequestItem(811) {}

        ' nCurItm is the next free slot and runs on across modules, so the items of module index k
        ' start at slot k × 54.
        Dim nCurItm As Integer = 0
        Dim quavoVex As Integer = 0
        ' quavoVex is the zero-based module index; item names use quavoVex + 1, HdwMod1 to
        ' HdwMod15.
        While quavoVex < 15

            ' Eleven scalar items per module follow; they differ only in the name suffix and in
            ' the ItemType used in the handle.
            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            ' Names join CtrlName, the one-based module number and a field, so for quavoVex 0 this
            ' is CtrlName.HdwMod1.Name.
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".Name"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            ' Handle = module index + item type × 256. The index is at most 14 here, so it stays
            ' below 256: handle \ 256 gives back the item type and handle Mod 256 gives the index.
            ' For example, HdwMod3 has index 2, so its Name handle is 2 + HardwareModuleName ×
            ' 256.
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareModuleName * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".Info"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HDWMODINFO * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".Type"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareModuleType * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".Active"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HDWMODACT * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".GoodCount"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareModuleGood * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".ErrCount"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HDWMODERR * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".TMFCAsgn"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareModuleTmfc * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".TMFCModelNumber"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareTmfcModel * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".TMFCDeviceID"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareTmfcId * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".TMFCTurndownRatio"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareTmfcTurnDown * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".TMFCCalPressure"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareTmfcCalPoint * 256)
            nCurItm += 1

            ' Sixteen output-percentage items per module, named Dev1 to Dev16. Their type is
            ' HDWDEV1OUT + dv, so device n uses the type n - 1 places after HDWDEV1OUT.
            For dv As Integer = 0 To 15
                moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
                moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".OutPct.Dev" & CStr(dv + 1)
                moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
                moTMFCHdwGrp.Items(nCurItm).Deadband = 0
                moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
                moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
                moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
                moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
                moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
                moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + (ItemType.HDWDEV1OUT + dv) * 256)
                nCurItm += 1
            Next

            ' Sixteen override items are built the same way, counting up from
            ' HardwareDevice1Override.
            For dv As Integer = 0 To 15
                moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
                moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".OutOvr.Dev" & CStr(dv + 1)
                moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
                moTMFCHdwGrp.Items(nCurItm).Deadband = 0
                moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
                moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
                moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
                moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
                moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
                moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + (ItemType.HardwareDevice1Override + dv) * 256)
                nCurItm += 1
            Next

            ' Only eight raw inputs per module, Dev1 to Dev8, with types counting up from
            ' HDWRAWIN1.
            For dv As Integer = 0 To 7
                moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
                moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".RawInp.Dev" & CStr(dv + 1)
                moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
                moTMFCHdwGrp.Items(nCurItm).Deadband = 0
                moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
                moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
                moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
                moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
                moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
                moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + (ItemType.HDWRAWIN1 + dv) * 256)
                nCurItm += 1
            Next


            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".ISMProbeInfo"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            ' For this item alone the deadband is not specified, so its 0 is not sent, unlike
            ' every other item in the request.
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = False
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareProbeInfo * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            ' ISMProbeCalArray and then PresensCalData close each module's block; together with
            ' ISMProbeInfo they are the last three of the 54 items.
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".ISMProbeCalArray"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HardwareProbeCal * 256)
            nCurItm += 1

            moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
            moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".HdwMod" & CStr(quavoVex + 1) & ".PresensCalData"
            moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
            moTMFCHdwGrp.Items(nCurItm).Deadband = 0
            moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
            moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
            moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
            moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
            moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(quavoVex + ItemType.HDWPRECAL * 256)
            nCurItm += 1

            ' The module index advances only after all 54 items of the module are filled, and the
            ' loop ends once HdwMod15 (index 14) is done.
            quavoVex += 1

        End While


        ' Two controller-level NewTMFC items follow the loop. They reuse the types HDWMODACT and
        ' HardwareModuleTmfc but put 31 in the low part of the handle, so they cannot be confused
        ' with modules 0 to 14.
        moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
        moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".NewTMFC.Active"
        moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
        moTMFCHdwGrp.Items(nCurItm).Deadband = 0
        moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
        moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
        moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
        moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
        moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
        moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(ItemType.HDWMODACT * 256 + 31)
        nCurItm += 1


        moTMFCHdwGrp.Items(nCurItm) = New xmlda.SubscribeRequestItem
        moTMFCHdwGrp.Items(nCurItm).ItemName = CtrlName & ".NewTMFC.TMFCAsgn"
        moTMFCHdwGrp.Items(nCurItm).ItemPath = Nothing
        moTMFCHdwGrp.Items(nCurItm).Deadband = 0
        moTMFCHdwGrp.Items(nCurItm).DeadbandSpecified = True
        moTMFCHdwGrp.Items(nCurItm).EnableBuffering = False
        moTMFCHdwGrp.Items(nCurItm).EnableBufferingSpecified = True
        moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRate = 2000
        moTMFCHdwGrp.Items(nCurItm).RequestedSamplingRateSpecified = True
        moTMFCHdwGrp.Items(nCurItm).ClientItemHandle = CStr(ItemType.HardwareModuleTmfc * 256 + 31)
        nCurItm += 1


        ' Reply items are asked to carry their item names but not their item paths.
        Dim Options As New xmldanet.xmlda.RequestOptions
        Options.ReturnItemPath = False
        Options.ReturnItemName = True

        Try

            ' XmlReply is cleared and the event is reset before BeginSubscribe, so a flag or
            ' signal left over from an earlier request cannot pass for this reply. _server is
            ' passed as the async state object.
            XmlReply = False
            XmlDASvrResponse.Reset()
            _asyncResult = _server.BeginSubscribe(Options, moTMFCHdwGrp, False, 30000,
                             AddressOf XmlSvrResponseCallback, _server)

            ' WaitOne returns after at most 10000 ms whether or not the callback has signalled.
            ' Its result is not checked, so EndSubscribe runs either way, and XmlReply is what
            ' tells the two cases apart.
            XmlDASvrResponse.WaitOne(10000)
            ' EndSubscribe fills Reply, Errors and sServerSubHandle through its out parameters. An
            ' exception here or in BeginSubscribe lands in the Catch below.
            _server.EndSubscribe(_asyncResult, Reply, Errors, sServerSubHandle)
            ' If XmlReply is still False, a single placeholder error is created, so the check
            ' after the Try treats the call as failed even when EndSubscribe reported no errors.
            If Not XmlReply Then
                Errors = New xmlda.OPCError(0) {}
                Errors(0) = New xmlda.OPCError
            End If

        Catch ex As Exception
            ' The full exception text is logged to file at DEBUG level, and False is returned
            ' without touching msHdwGrpHandle.
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE,
                        "In CreateTMFCHardwareGroup: " & ex.ToString)
            Return False
        End Try


        ' An empty error array counts the same as no array, so only a non-empty Errors means
        ' failure.
        If Errors IsNot Nothing AndAlso Errors.Length = 0 Then Errors = Nothing
        ' On success the server's subscription handle from EndSubscribe is stored in
        ' msHdwGrpHandle for this request list.
        If Errors Is Nothing Then
            msHdwGrpHandle = sServerSubHandle
            Return True
        Else
            ' After a failed reply the stored handle is emptied even if the server returned one;
            ' that returned handle is used only for the cancel below.
            msHdwGrpHandle = ""
            ' A subscription the server created for a failed request is cancelled.
            If Not String.IsNullOrEmpty(sServerSubHandle) Then _server.SubscriptionCancel(sServerSubHandle, "")
            Return False
        End If

    End Function

#End Region

End Class
