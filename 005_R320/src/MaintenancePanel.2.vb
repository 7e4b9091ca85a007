Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports R320.PublicFunctions
Imports PelnoZa.Common
Imports System.Reflection

Partial Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

#Region "SettingsTab"

    ''' <summary>
    ''' Handles the maintenance panel's settings and config tabs. Refresh helpers set a diagnostic
    ''' row's health in ocDiagParams from one loop of _bf315Unit, and each of them overwrites the
    ''' shared moLoop field. Click handlers reset or edit run-time and maintenance timers after an
    ''' OK/Cancel popup or a WinNum entry dialog, then set mbDiagDirty or mbDirty. The two
    ''' maintenance checkboxes add and remove rows in ocDiagParams and oMaintStatus together, with
    ''' their positions kept in oStatus. The activation-key button reads an options file into
    ''' AvaliableOptions, then ValidateKey walks that list through the shared miSelOptIndex field,
    ''' which SerialKey reads, so those calls must run in that order.
    ''' </summary>
    Private Sub RefreshOTMFC(ByVal itemIndex As Object)
        Try
            Dim i As Integer
            Dim dHigh As Double
            Dim dLow As Double
            Dim dVal As Double

            ' The limits and current value are read before the alias check, so a missing loop
            ' throws here and goes to the Catch even when the row would have been skipped.
            i = clsBF315Loop.LoopNumber.GASFLOW
            moLoop = _bf315Unit.Loops(i)
            dHigh = moLoop.SPHighLimit
            dLow = moLoop.SPLowLimit
            dVal = moLoop.CurrValue

            ' A gas-flow loop with an empty alias leaves the row's status untouched.
            If _bf315Unit.Loops(clsBF315Loop.LoopNumber.GASFLOW).AliasName = "" Then
                Exit Sub
            End If
            ' Health is chosen in order: an inactive hwMpuTemp module gives unavailable, then a
            ' value outside [SPLowLimit, SPHighLimit] gives fault, else good; e.g. limits 0 and 50
            ' with a value of 55 gives fault, and a value of exactly 50 gives good.
            If _bf315Unit.HdwModActive(clsBF315Unit.eHwMod.hwMpuTemp) = False Then
                ocDiagParams.Item(CInt(itemIndex)).Status(DiagParameters.eHealth.eUAvailable) 'disable
            ElseIf dVal < dLow Or dVal > dHigh Then
                ocDiagParams.Item(CInt(itemIndex)).Status(DiagParameters.eHealth.eUFault)
            Else
                ocDiagParams.Item(CInt(itemIndex)).Status(DiagParameters.eHealth.eUGood)
            End If
        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                              "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Returns itemIndex advanced by one only when the optical pH loop has a type, so the caller
    ''' can place its next row after it; otherwise the same index comes back.
    ''' </summary>
    Private Function RefreshOpticalPH(ByVal itemIndex As Object) As Object
        Try
            Dim lIndex As Integer = clsBF315Loop.LoopNumber.PHOPTICAL ' added for international demo - optical ph sensor 
            moLoop = _bf315Unit.Loops(lIndex)                       ' added for international demo - optical ph sensor
            If moLoop.LoopType <> clsBF315Loop.LpType.LT_NONE Then
                ocDiagParams.Item(CInt(itemIndex)).Status(moLoop.SensorHealth)
                ' itemIndex is an Object, so this is a late-bound add that returns a new boxed
                ' number; the caller sees the change only through the return value.
                itemIndex += 1
            End If ' added for international demo - optical ph sensor
        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                              "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
        Return itemIndex
    End Function
    ''' <summary>
    ''' Copies the temperature loop's SensorHealth straight onto the given row; a bad index or
    ''' missing loop is only logged.
    ''' </summary>
    Private Sub RefreshTemp(ByVal itemIndex As Object)
        Try
            moLoop = _bf315Unit.Loops(clsBF315Loop.LoopNumber.TEMP)
            ocDiagParams.Item(CInt(itemIndex)).Status(moLoop.SensorHealth)
        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                              "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Same as RefreshTemp, but for the agitation loop.
    ''' </summary>
    Private Sub RefreshAgit(ByVal itemIndex As Object)
        Try
            moLoop = _bf315Unit.Loops(clsBF315Loop.LoopNumber.AGITATION)
            ocDiagParams.Item(CInt(itemIndex)).Status(moLoop.SensorHealth)
        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                              "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds or removes the first maintenance row. The row always sits at index 1, just after the
    ''' row at index 0. ocDiagParams and oMaintStatus get the same Insert/RemoveAt so their
    ''' positions stay paired.
    ''' </summary>
    Private Sub chkMaint1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkMaint1.Click
        Dim dp As DiagParameters

        dp = New DiagParameters(Me)
        Try
            ' A row is added only when it is not already enabled and the box is now checked; any
            ' click while enabled removes it.
            If oStatus.Maint1Enabled = False Then
                If chkMaint1.IsChecked = True Then
                    dp.LpId = clsBF315Loop.LpType.LT_TEMP
                    dp.LpName = LocRM.GetString("gdMAINTENANCE1")
                    dp.IsEnabled = True
                    dp.Status(DiagParameters.eHealth.eUGood)
                    dp.Tag = "MAINTENANCE1"
                    ' Insert(1, ...) needs ocDiagParams to already hold at least one row; with an
                    ' empty list it throws and the Catch logs it before any index is updated.
                    ocDiagParams.Insert(1, dp)
                    Dim maintStat As New MStatus
                    maintStat.Index = 1
                    oMaintStatus.Insert(1, maintStat)
                    oStatus.Maint1Index = 1
                    oStatus.Maint1Enabled = True
                    ' If maintenance 2 currently owns index 1, the new row pushes it down to 2.
                    If oStatus.Maint2Index = 1 Then
                        oStatus.Maint2Index = oStatus.Maint1Index + 1
                    End If
                End If
            Else
                If oStatus.Maint1Enabled Then
                    ocDiagParams.RemoveAt(oStatus.Maint1Index)
                    oMaintStatus.RemoveAt(oStatus.Maint1Index)
                    ' After removal, maintenance 2 moves up one place when it sat after this row,
                    ' e.g. 2 becomes 1; this runs only while chkMaint2 is enabled.
                    If chkMaint2.IsEnabled And (oStatus.Maint2Index > oStatus.Maint1Index) Then
                        oStatus.Maint2Index = oStatus.Maint2Index - 1
                    End If
                    oStatus.Maint1Index = 0
                    oStatus.Maint1Enabled = False
                End If
            End If
            mbDiagDirty = True
            ' IsChecked is a nullable Boolean; its value becomes the agitation loop's
            ' LoopOnTime1Enabled flag whether a row was added or removed.
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.AGITATION).LoopOnTime1Enabled = chkMaint1.IsChecked
        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                              "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Adds or removes the second maintenance row, which always sits right after the first one.
    ''' Unlike chkMaint1, adding does not depend on the box's checked state.
    ''' </summary>
    Private Sub chkMaint2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkMaint2.Click
        Dim dp As DiagParameters

        dp = New DiagParameters(Me)
        Try
            If oStatus.Maint2Enabled = False Then
                dp.LpId = clsBF315Loop.LpType.LT_TEMP
                dp.LpName = LocRM.GetString("gdMAINTENANCE2")
                dp.IsEnabled = True
                dp.Status(DiagParameters.eHealth.eUGood)
                dp.Tag = "MAINTENANCE2"
                ' The row goes to index 2 when maintenance 1 holds index 1, otherwise to index 1.
                If oStatus.Maint1Enabled Then
                    ocDiagParams.Insert(2, dp)
                    Dim maintStat As New MStatus
                    maintStat.Index = 2
                    oMaintStatus.Insert(2, maintStat)
                Else
                    ocDiagParams.Insert(1, dp)
                    Dim maintStat As New MStatus
                    maintStat.Index = 1
                    oMaintStatus.Insert(1, maintStat)
                End If
                ' Gives the right index in both cases because Maint1Index is 0 when maintenance 1
                ' is off (1 as the result) and 1 when it is on (2 as the result).
                oStatus.Maint2Index = oStatus.Maint1Index + 1
                oStatus.Maint2Enabled = True
            Else
                ' Maintenance 1 is never after this row, so its index needs no shift on removal.
                ocDiagParams.RemoveAt(oStatus.Maint2Index)
                oMaintStatus.RemoveAt(oStatus.Maint2Index)
                oStatus.Maint2Index = 0
                oStatus.Maint2Enabled = False
            End If
            mbDiagDirty = True
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.AGITATION).LoopOnTime2Enabled = chkMaint2.IsChecked
        Catch ex As Exception
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                              "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a packed revision from the CPU module's info string: characters 13-14 form the high
    ''' byte and 16-17 the low byte. For example, "02" and "05" give 2 &lt;&lt; 8 + 5 = 517. A
    ''' non-numeric part leaves the prior iFirmwareRev contribution in place.
    ''' </summary>
    Private Function GetFirmwareVer() As Integer
        mFirmwareVer = _bf315Unit.HdwModInfo(clsBF315Unit.eHwMod.hwCPU)
        Dim tstr1 As String = Mid(mFirmwareVer, 13, 2)
        Dim tstr2 As String = Mid(mFirmwareVer, 16, 2)
        If IsNumeric(tstr2) Then iFirmwareRev = Convert.ToInt16(tstr2)
        If IsNumeric(tstr1) Then iFirmwareRev = CShort(iFirmwareRev + (Convert.ToInt16(tstr1) << 8))
        Return iFirmwareRev
    End Function
    ''' <summary>
    ''' Resets the unit run-time counter only after OK. The toggle button stays pressed while the
    ''' popup is open and is released on either answer.
    ''' </summary>
    Private Sub BtnRstRunHrs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstRunHrs.Click
        btnRstRunHrs.IsChecked = True
        If MsgBox(LocRM.GetString("sResetTot"), WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
            ' Storing the current time as UnitRunTime restarts the count from now, so the label is
            ' set straight to 0.0 rather than recomputed.
            _bf315Unit.UnitRunTime = Now
            lblRunTimeVal.Text = Format(0.0, "##0.0")
            ' The alarm state, acknowledge flag and delay timer are set together, as in the other
            ' timer handlers here.
            _bf315Unit.PreMaintAlarmState = 1
            _bf315Unit.DelayTmrAck = 1
            _bf315Unit.DelayTmr = 15
        End If
        btnRstRunHrs.IsChecked = False
    End Sub
    ''' <summary>
    ''' After OK, zeroes the first maintenance on-time total, refreshes its label and re-arms the
    ''' Maint1 alarm state and delay timer.
    ''' </summary>
    Private Sub btnRstMaint1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstMaint1.Click
        btnRstMaint1.IsChecked = True
        If MsgBox(LocRM.GetString("sResetTot"), WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
            _bf315Unit.Loops(0).LoopOnTime1 = CType(0, Double)
            lblMaint1Val.Text = Format(_bf315Unit.Loops(clsBF315Loop.LoopNumber.AGITATION).LoopOnTime1, "##0.0")
            _bf315Unit.Maint1AlarmState = 1
            _bf315Unit.DelayTmr1Ack = 1
            _bf315Unit.DelayTmr1 = 15
            mbDiagDirty = True
        End If
        btnRstMaint1.IsChecked = False
    End Sub
    ''' <summary>
    ''' Same as btnRstMaint1_Click for the agitation loop's second on-time total and its Maint2
    ''' alarm state and timer.
    ''' </summary>
    Private Sub btnRstMaint2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstMaint2.Click
        btnRstMaint2.IsChecked = True
        If MsgBox(LocRM.GetString("sResetTot"), WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.AGITATION).LoopOnTime2 = CType(0, Double)
            lblMaint2Val.Text = Format(_bf315Unit.Loops(clsBF315Loop.LoopNumber.AGITATION).LoopOnTime2, "##0.0")
            _bf315Unit.Maint2AlarmState = 1
            _bf315Unit.DelayTmr2Ack = 1
            _bf315Unit.DelayTmr2 = 15
            mbDiagDirty = True
        End If
        btnRstMaint2.IsChecked = False
    End Sub
    ''' <summary>
    ''' Edits the preventive-maintenance interval, entered in days and stored in UnitPMTime as
    ''' seconds.
    ''' </summary>
    Private Sub BtnPreMaintHrs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPreMaintHrs.Click
        Try
            Dim wn As WinNum = New WinNum(CType(sender, FrameworkElement), False, False)
            ' With PMwDec set, fractions are allowed and the floor is 0.01; otherwise the unit's
            ' own minimum applies.
            If PMwDec Then
                wn.SetLimits(0.01, _bf315Unit.PreMaintMax)
            Else
                wn.SetLimits(_bf315Unit.PreMaintMin, _bf315Unit.PreMaintMax)
            End If

            If wn.ShowDialog() = True Then
                If PMwDec Then
                    ' Example: 1.5 days gives CInt(129600) seconds, and the label shows 129600 /
                    ' 86400 as "1.5".
                    Dim tempTime = CInt(wn.ReturnValue * 86400)
                    _bf315Unit.UnitPMTime = tempTime
                    lblPreMaintVal.Text = Format(_bf315Unit.UnitPMTime / 86400, "##0.0")
                Else
                    ' Whole-day mode rounds the entry first, then scales it, e.g. 3 gives 259200
                    ' seconds and the label "3". A value whose seconds pass the Integer range
                    ' throws OverflowException, which the Catch logs.
                    Dim tempTime = CInt(wn.ReturnValue)
                    tempTime *= 86400
                    _bf315Unit.UnitPMTime = tempTime
                    lblPreMaintVal.Text = Format(_bf315Unit.UnitPMTime / 86400, "##0")
                End If
                _bf315Unit.DelayTmrAck = 1
                _bf315Unit.PreMaintAlarmState = 1
                _bf315Unit.DelayTmr = 15
                mbDiagDirty = True
            End If
            btnPreMaintHrs.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
             "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Edits the first user maintenance interval, entered in hours and stored in UserPMTime1 as
    ''' seconds, e.g. 2.5 hours gives 9000 and the label "2.5".
    ''' </summary>
    Private Sub BtnMaintInt1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMaintInt1.Click
        Try
            Dim wn As WinNum = New WinNum(CType(sender, FrameworkElement), False, False)
            ' The dialog opens with the label's current text as its starting value.
            wn.SetExistingValue(Format(lblUserPMTimer1.Text, "##0.0"), lblUserPMTimer1.Text)
            If PMwDec Then
                wn.SetLimits(0.01, _bf315Unit.UserMaintMax)
            Else
                wn.SetLimits(_bf315Unit.UserMaintMin, _bf315Unit.UserMaintMax)
            End If

            If wn.ShowDialog() = True Then
                If PMwDec Then
                    Dim tempTime = CInt((wn.ReturnValue * 3600))
                    _bf315Unit.UserPMTime1 = tempTime
                    lblUserPMTimer1.Text = Format(_bf315Unit.UserPMTime1 / 3600, "##0.0")
                Else
                    ' Without decimals the entry is rounded to whole hours before the multiply by
                    ' 3600.
                    Dim tempTime = CInt(wn.ReturnValue)
                    tempTime *= 3600
                    _bf315Unit.UserPMTime1 = tempTime
                    lblUserPMTimer1.Text = Format(_bf315Unit.UserPMTime1 / 3600, "##0")
                End If
                ' Only the acknowledge flag and delay timer are re-armed here; the alarm state is
                ' left as it was.
                _bf315Unit.DelayTmr1Ack = 1
                _bf315Unit.DelayTmr1 = 15
                mbDiagDirty = True
            End If
            btnMaintInt1.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
             "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Same as BtnMaintInt1_Click, but for UserPMTime2 and the second delay timer.
    ''' </summary>
    Private Sub BtnMaintInt2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMaintInt2.Click
        Try
            Dim wn As WinNum = New WinNum(CType(sender, FrameworkElement), False, False)
            wn.SetExistingValue(Format(lblUserPMTimer2.Text, "##0.0"), lblUserPMTimer2.Text)
            If PMwDec Then
                wn.SetLimits(0.01, _bf315Unit.UserMaintMax)
            Else
                wn.SetLimits(_bf315Unit.UserMaintMin, _bf315Unit.UserMaintMax)
            End If

            If wn.ShowDialog() = True Then
                If PMwDec Then
                    Dim tempTime = CInt((wn.ReturnValue * 3600))
                    _bf315Unit.UserPMTime2 = tempTime
                    lblUserPMTimer2.Text = Format(_bf315Unit.UserPMTime2 / 3600, "##0.0")
                Else
                    Dim tempTime = CInt(wn.ReturnValue)
                    tempTime *= 3600
                    _bf315Unit.UserPMTime2 = tempTime
                    lblUserPMTimer2.Text = Format(_bf315Unit.UserPMTime2 / 3600, "##0")
                End If
                _bf315Unit.DelayTmr2Ack = 1
                _bf315Unit.DelayTmr2 = 15
                mbDiagDirty = True
            End If
            btnMaintInt2.IsChecked = False
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
             "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try
    End Sub
#End Region
#Region "Config Tab"
#Region "Pump Maint"
    ''' <summary>
    ''' After OK, zeroes this pump's overlay-gas loop on-time and sets its MaintAlarmState to 1; the
    ''' other three pump handlers do the same for their own loops.
    ''' </summary>
    Private Sub BtnRstPump1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstPump1.Click
        btnRstPump1.IsChecked = True
        If MsgBox(LocRM.GetString("sResetTot"), WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.OVLYGAS1).LoopOnTime1 = CType(0, Double)
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.OVLYGAS1).MaintAlarmState = 1
            lblPump1RunTime.Text = Format(0, "##0.0")
            _bf315Unit.DelayTmr2 = 15
        End If
        btnRstPump1.IsChecked = False
    End Sub
    Private Sub BtnRstPump2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstPump2.Click
        btnRstPump2.IsChecked = True
        If MsgBox(LocRM.GetString("sResetTot"), WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.OVLYGAS2).LoopOnTime1 = CType(0, Double)
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.OVLYGAS2).MaintAlarmState = 1
            lblPump2RunTime.Text = Format(0, "##0.0")
            _bf315Unit.DelayTmr2 = 15
        End If
        btnRstPump2.IsChecked = False
    End Sub
    Private Sub BtnRstPump3_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstPump3.Click
        btnRstPump3.IsChecked = True
        If MsgBox(LocRM.GetString("sResetTot"), WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.OVLYGAS3).LoopOnTime1 = CType(0, Double)
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.OVLYGAS3).MaintAlarmState = 1
            lblPump3RunTime.Text = Format(0, "##0.0")
            _bf315Unit.DelayTmr2 = 15
        End If
        btnRstPump3.IsChecked = False
    End Sub
    Private Sub BtnRstPump4_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRstPump4.Click
        btnRstPump4.IsChecked = True
        If MsgBox(LocRM.GetString("sResetTot"), WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.OVLYGAS4).LoopOnTime1 = CType(0, Double)
            _bf315Unit.Loops(clsBF315Loop.LoopNumber.OVLYGAS4).MaintAlarmState = 1
            lblPump4RunTime.Text = Format(0, "##0.0")
            _bf315Unit.DelayTmr2 = 15
        End If
        btnRstPump4.IsChecked = False
    End Sub
    ''' <summary>
    ''' Checking the pump button opens its context menu; each menu option releases the button again.
    ''' </summary>
    Private Sub BtnPump1_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPump1.Checked
        btnPump1.ContextMenu.IsOpen = True
    End Sub
    Private Sub mnuPump1_Closed(ByVal sender As Object,
       ByVal e As System.Windows.RoutedEventArgs) Handles mnuPump1.Closed
    End Sub
    ''' <summary>
    ''' Each option writes a different localized string into txtPump1 and sets mbDirty, the
    ''' config-tab flag, not mbDiagDirty.
    ''' </summary>
    Private Sub MnuP1Opt1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuP1Opt1.Click
        btnPump1.IsChecked = False
        txtPump1.Text = LocRM.GetString("sP0480-1125")
        mbDirty = True
    End Sub
    Private Sub MnuP1Opt2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuP1Opt2.Click
        btnPump1.IsChecked = False
        txtPump1.Text = LocRM.GetString("sP0480-1124")
        mbDirty = True
    End Sub
    Private Sub MnuP1Opt3_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuP1Opt3.Click
        btnPump1.IsChecked = False
        txtPump1.Text = LocRM.GetString("s1390801400")
        mbDirty = True
    End Sub
#End Region
    ''' <summary>
    ''' Copies the checkbox's nullable state into the unit's EnablePMNotify flag.
    ''' </summary>
    Private Sub ChkAutoNotification_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ChkAutoNotification.Click
        _bf315Unit.EnablePMNotify = ChkAutoNotification.IsChecked
    End Sub
    ''' <summary>
    ''' After OK, asks the unit for factory defaults, flags a reboot and deletes the active customer
    ''' vessel file.
    ''' </summary>
    Private Sub btnFactoryReset_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnFactoryReset.Click
        Dim fname As String

        Try
            If MsgBox(LocRM.GetString("sFactoryRst"), WinPopupMsg.MessageType.OKCancel) = MessageBoxResult.OK Then
                btnFactoryReset.IsChecked = False
                _bf315Unit.UnitFactDefault = 1
                btnFactoryReset.IsChecked = False
                MsgBox(LocRM.GetString("sCheckSettings"))
                BF315Unit.RebootUnit = True
                fname = WRITEDRIVE & "Active\" & CustVesselFileName
                ' The delete has its own Try, so a locked or missing-access file is only logged
                ' and does not undo the reset flags set above.
                Try
                    If File.Exists(fname) Then File.Delete(fname)
                Catch ex As Exception
                    EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                     "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
                End Try
            Else
                btnFactoryReset.IsChecked = False
            End If
        Catch ex As Exception
            If debugMsg_Popup Then MsgBox(ex.ToString)
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
             "Method- " & MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Runs in this order: a confirm popup, numeric key entry, loading the options list, key
    ''' validation, and enabling the matched option. It shows a result popup only when validation
    ''' fails.
    ''' </summary>
    Private Sub btnCustomKey_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCustomKey.Click
        Dim sCustomKey As String
        Dim ptTip As Point
        Dim bOKButton As Boolean = False
        Dim strResults As String = "No activation key value entered."

        Dim wn2 As New WinNum(CType(sender, FrameworkElement), False, False)
        Dim wp As New WinPopupMsg With {.Message = LocRM.GetString("sCustKeyMsg"), .OkButton = True, .CanButton = True}
        ' Both popups are placed on screen at an offset from btnSaveAs.
        ptTip = btnSaveAs.PointToScreen(New Point(-320, 10))
        wp.Left = (ptTip.X)
        wp.Top = ptTip.Y
        wp.ShowDialog()

        If wp.Result = MessageBoxResult.Cancel Then
            btnCustomKey.IsChecked = False
            Return
        End If

        'user pressed OK    

        msSelOptItem = ""
        miSelOptIndex = -1
        wn2.SetExistingValue("Presens Cal Param6", "")
        wn2.btnDec.Visibility = Visibility.Hidden
        wn2.btnSign.Visibility = Visibility.Hidden
        ' The key is digits only, because the decimal and sign buttons are hidden and the range is
        ' 0..999999999; AcceptNothing lets an empty entry come back as Nothing, which cancels.
        wn2.SetLimits(0, 999999999)
        wn2.AcceptNothing = True
        wn2.ShowDialog()
        If wn2.ReturnValueNullable Is Nothing Then
            btnCustomKey.IsChecked = False
            Return
        End If
        ' The number is converted to text, so leading zeros are lost: any value below 100000000
        ' gives fewer than nine characters and fails the length check.
        sCustomKey = wn2.ReturnDouble
        btnCustomKey.IsChecked = False

        If sCustomKey IsNot Nothing And sCustomKey.Length = 9 Then
            'use custom option list
            CreateCustomOptionsList()
            strResults = LocRM.GetString("sExpiredInvalid") 'assume the worst and modify it as needed
            ' ValidateKey leaves miSelOptIndex at the matching option, which is why that field is
            ' passed to EnableSelectedOption next.
            bOKButton = ValidateKey(sCustomKey)
            If bOKButton Then
                strResults = LocRM.GetString("sFailActivation") 'assume the worst and modify it as needed
                EnableSelectedOption(miSelOptIndex)
            End If
        Else
            strResults = LocRM.GetString("sExpiredInvalid")
        End If

        If bOKButton = False Then
            Dim wp8 As New WinPopupMsg With {.Message = strResults}
            ptTip = btnSaveAs.PointToScreen(New Point(-320, 10))
            wp8.Left = (ptTip.X)
            wp8.Top = ptTip.Y
            wp8.OkButton = True
            wp8.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Appends every line of BF320Options.txt from the program folder to AvaliableOptions without
    ''' clearing it first, so each call adds the lines again. It returns False once the file is read
    ''' and True when opening or reading throws, after showing the error text.
    ''' </summary>
    Private Function CreateCustomOptionsList() As Boolean
        Dim ReadCustomOptions As Boolean = True
        Dim LineContent As String
        Dim ReadOptionsText As System.IO.StreamReader
        Dim Optionfile As String

        Optionfile = My.Application.Info.DirectoryPath ' put in the file path

        Try

            ReadOptionsText = My.Computer.FileSystem.OpenTextFileReader(Optionfile & "\BF320Options.txt")


            LineContent = ReadOptionsText.ReadLine()
            ' The first ReadLine result is added before the loop tests it, so an empty file adds
            ' one Nothing entry.
            AvaliableOptions.Add(LineContent)
            While LineContent IsNot Nothing

                LineContent = ReadOptionsText.ReadLine()
                If LineContent Is Nothing Then Exit While
                AvaliableOptions.Add(LineContent)
            End While
            ReadCustomOptions = False
        Catch ex As Exception
            MsgBox(ex.Message)
            ReadCustomOptions = True
        End Try

        Return ReadCustomOptions

    End Function

    ''' <summary>
    ''' Tries each option in turn: the For loop uses the field miSelOptIndex as its counter, so
    ''' SerialKey sees the current index. curKey is set before each IsSpecialAccessNumber call, and
    ''' the first True returns at once.
    ''' </summary>
    Public Function ValidateKey(ByVal sUserKey As String) As Boolean
        Dim bRetVal As Boolean = False

        For miSelOptIndex = 0 To AvaliableOptions.Count - 1
            msSelOptItem = AvaliableOptions(miSelOptIndex)
            'get the key serial number, after correcting for custom error
            curKey = SerialKey(msSelOptItem)

            bRetVal = IsSpecialAccessNumber(sUserKey)
            If bRetVal Then Return bRetVal
            bRetVal = bRetVal
        Next
        Return bRetVal
    End Function

    ''' <summary>
    ''' Builds the expected key from today's date, DateOffset and the field miSelOptIndex. The parts
    ''' are: the shifted year, then two digits taken from that year times month times day, then the
    ''' day reversed, then one digit of year times month times day, then the month reversed.
    ''' </summary>
    Public Function SerialKey(ByVal CustOption As String) As String
        Dim str As String, strRet As String

        ' The two digits are the first two of the product's last three; e.g. a product of 12345
        ' gives "345" and then "34".
        str = CStr(Date.Now.Year - DateOffset - miSelOptIndex) + Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(CStr(((Date.Now.Year - DateOffset - miSelOptIndex) * Date.Now.Month * Date.Now.Day)), 3), 2)
        ' A one-digit day is padded with a trailing zero, e.g. 7 gives "70", which matches what
        ' reversing "07" would give; 23 reverses to "32".
        If (Date.Now.Day < 10) Then
            str = str & CStr(Date.Now.Day) & "0"
        Else
            str = str & ReverseText(Date.Now.Day)
        End If
        ' Only the last digit of the full-year product is added.
        str += Microsoft.VisualBasic.Right(CStr(CInt(Date.Now.Year * Date.Now.Month * Date.Now.Day)), 1)

        ' The month gets the same treatment as the day, e.g. 3 gives "30" and 12 gives "21".
        If (Date.Now.Month < 10) Then
            strRet = str & CStr(Date.Now.Month) & "0"
        Else
            strRet = str & ReverseText(Date.Now.Month)
        End If

        strRet = strRet

        Return strRet

    End Function

    ''' <summary>
    ''' Returns the characters of value's text in reverse order, e.g. 23 gives "32"; the result
    ''' starts as Nothing and each character is appended to it.
    ''' </summary>
    Public Function ReverseText(ByVal value As Object) As String
        Dim i As Integer
        Dim strReverse As String

        strReverse = Nothing
        For i = Len(value) To 1 Step -1
            strReverse = strReverse + Mid(CStr(value), i, 1)
        Next i

        Return strReverse
    End Function


#End Region

End Class
