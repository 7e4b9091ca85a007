' A WPF settings panel that lets the user assign servers from lstServers to eight numbered unit
' slots (tags 1 to 8), keeping each assignment as a clsBF315Unit in PublicData.ServerUnits keyed
' by slot number. A touch on a slot runs AssignTouchHandler, which may create the unit and copy
' slot 1's notification and date/time settings onto it. It then calls ShowNextUnitBtn to decide
' which slot buttons are visible and UpdateDisplayAssgn to fill captions from ServerUnits and from
' ClientConfig.xml, and finally saves the assignment. The panel also offers a dispatcher-pumping
' DoEvents and a probe that reads a connection list item from an XML-DA server. Most methods catch
' their own exceptions, show them only when debugMsg_Popup is set, and log them to file.
Imports System.IO
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports xmlda = xmldanet.xmlda
Imports System.Xml


Partial Public Class SettingsPanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Builds lstButtons in slot order 1 to 8. ShowNextUnitBtn hides every slot button through this
    ''' list, so the list must exist before that method runs.
    ''' </summary>
    Private Sub AddControls()
        Try
            lstButtons = New List(Of Primitives.ToggleButton)
            lstButtons.Add(btnGV11)
            lstButtons.Add(btnGV12)
            lstButtons.Add(btnGV13)
            lstButtons.Add(btnGV14)
            lstButtons.Add(btnGV21)
            lstButtons.Add(btnGV22)
            lstButtons.Add(btnGV23)
            lstButtons.Add(btnGV24)
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            ' The log entry is written whether or not the popup was shown, and it carries the
            ' method name and the full exception text. The same handler pattern repeats in the
            ' methods below.
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sets every visible caption from the PublicData.LocRM resource manager and also numbers the
    ''' unit text boxes. Captions are replaced on each call, so any text set before this runs is
    ''' overwritten.
    ''' </summary>
    Private Sub LocalizeForm()
        Try
            tbSettings.Header = PublicData.LocRM.GetString("SETTINGS")

            lblEnbSecurity.Content = PublicData.LocRM.GetString("sSysSec")
            lblAutoLogoff.Content = PublicData.LocRM.GetString("sAutoLogoff")
            lblAdmin.Content = PublicData.LocRM.GetString("sAdministrator")
            lblSuper.Content = PublicData.LocRM.GetString("sSupervisor")
            lblOper.Content = PublicData.LocRM.GetString("sOperator")
            btnSSLEn.Content = PublicData.LocRM.GetString("sYes")
            btnTest.Content = PublicData.LocRM.GetString("sTest")

            lblEmail.Content = PublicData.LocRM.GetString("sE-Mail")
            lblSMS.Content = PublicData.LocRM.GetString("sSMS")
            lblIP.Text = PublicData.LocRM.GetString("sIpAdd")
            btnSSLDis.Content = PublicData.LocRM.GetString("sNo")

            lblGV11.Text = PublicData.LocRM.GetString("sUnit1")
            lblGV12.Text = PublicData.LocRM.GetString("sUnit2")
            lblGV13.Text = PublicData.LocRM.GetString("sUnit3")
            lblGV14.Text = PublicData.LocRM.GetString("sUnit4")
            lblGV21.Text = PublicData.LocRM.GetString("sUnit5")
            lblGV22.Text = PublicData.LocRM.GetString("sUnit6")
            lblGV23.Text = PublicData.LocRM.GetString("sUnit7")
            lblGV24.Text = PublicData.LocRM.GetString("sUnit8")
            ' These are the slot numbers 1 to 8. AssignTouchHandler uses its sender's Tag as the
            ' ServerUnits key and as GroupNumber, and AssignUnitName maps the same numbers back to
            ' these boxes, so the tags must stay unique and within that range.
            txtGV11.Tag = 1
            txtGV12.Tag = 2
            txtGV13.Tag = 3
            txtGV14.Tag = 4
            txtGV21.Tag = 5
            txtGV22.Tag = 6
            txtGV23.Tag = 7
            txtGV24.Tag = 8

            lblBrowse.Content = PublicData.LocRM.GetString("sServers")
            txtGV1.Text = PublicData.LocRM.GetString("sGrpView1")
            txtGV2.Text = PublicData.LocRM.GetString("sGrpView2")
            lstServers.IsEnabled = True

            lblDate.Text = PublicData.LocRM.GetString("sDate")
            lblTime.Text = PublicData.LocRM.GetString("sTm")
            mnuJan.Header = PublicData.LocRM.GetString("sJan")
            mnuFeb.Header = PublicData.LocRM.GetString("sFeb")
            mnuMar.Header = PublicData.LocRM.GetString("sMar")
            mnuApr.Header = PublicData.LocRM.GetString("sApr")
            mnuMay.Header = PublicData.LocRM.GetString("sMay")
            mnuJun.Header = PublicData.LocRM.GetString("sJun")
            mnuJul.Header = PublicData.LocRM.GetString("sJul")
            mnuAug.Header = PublicData.LocRM.GetString("sAug")
            mnuSep.Header = PublicData.LocRM.GetString("sSep")
            mnuOct.Header = PublicData.LocRM.GetString("sOct")
            mnuNov.Header = PublicData.LocRM.GetString("sNov")
            mnuDec.Header = PublicData.LocRM.GetString("sDec")

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a touch on a slot; sender is late-bound, so its Text and Tag members are resolved at
    ''' run time. With an empty server list, or no usable selection, the slot is only highlighted.
    ''' If the selected alias already equals the caption, the caption is cleared and ServerUnits is
    ''' left as it is. Otherwise the caption is set, and a unit is created only when neither the
    ''' server nor the slot already has one. Every path that does not throw ends by refreshing the
    ''' buttons and saving the display assignment.
    ''' </summary>
    Private Sub AssignTouchHandler(ByVal sender As Object)
        Dim AliasName As String
        Dim newUnit As clsBF315Unit
        Dim ucUnitExists As Boolean
        Dim kvp As Integer
        Try

            'init vars
            ucUnitExists = False

            If lstServers.Items.Count > 0 Then
                'get the alias name selected in the listbox
                If lstServers.SelectedItem <> "" Then
                    AliasName = lstServers.SelectedItem
                    If AliasName <> "" Then
                        'update the button text
                        If sender.text <> AliasName Then
                            'add to the graphic button caption
                            sender.Text = AliasName

                            'check if we already have a unit created for this server
                            For Each kvp In PublicData.ServerUnits.Keys
                                ' A match with any existing unit blocks a second unit for the same
                                ' server; the caption set above is kept in that case.
                                If PublicData.ServerUnits(kvp).AliasName = lstServers.SelectedItem Then
                                    ucUnitExists = True
                                End If
                            Next

                            'a slot that already holds a unit keeps that unit and its caption
                            If PublicData.ServerUnits.ContainsKey(sender.tag) Then
                                sender.Text = PublicData.ServerUnits(sender.tag).AliasName
                                ucUnitExists = True
                            End If

                            ' Example: slot 3 is touched with "SrvA" selected and ServerUnits
                            ' holds only {1: SrvB}. There is no alias match and no key 3, so a
                            ' unit is created with UnitName sUnit3 and GroupNumber 3, stored under
                            ' key 3, and btnGV13 is unchecked.
                            If Not ucUnitExists Then
                                'create new alarm unit
                                newUnit = New clsBF315Unit(lstServers.SelectedItem, "Quavovex.BF315.1")

                                ' Raised after the unit object is constructed and before it is
                                ' named, numbered or added to ServerUnits.
                                RaiseEvent ChildEvnt(20)

                                'set the alias name
                                newUnit.AliasName = lstServers.SelectedItem

                                'set the Unit Name
                                Select Case sender.tag
                                    Case 1
                                        newUnit.UnitName = PublicData.LocRM.GetString("sUnit1")
                                        btnGV11.IsChecked = False
                                    Case 2
                                        newUnit.UnitName = PublicData.LocRM.GetString("sUnit2")
                                        btnGV12.IsChecked = False
                                    Case 3
                                        newUnit.UnitName = PublicData.LocRM.GetString("sUnit3")
                                        btnGV13.IsChecked = False
                                    Case 4
                                        newUnit.UnitName = PublicData.LocRM.GetString("sUnit4")
                                        btnGV14.IsChecked = False
                                    Case 5
                                        newUnit.UnitName = PublicData.LocRM.GetString("sUnit5")
                                        btnGV21.IsChecked = False
                                    Case 6
                                        newUnit.UnitName = PublicData.LocRM.GetString("sUnit6")
                                        btnGV22.IsChecked = False
                                    Case 7
                                        newUnit.UnitName = PublicData.LocRM.GetString("sUnit7")
                                        btnGV23.IsChecked = False
                                    Case 8
                                        newUnit.UnitName = PublicData.LocRM.GetString("sUnit8")
                                        btnGV24.IsChecked = False
                                End Select
                                ' GroupNumber equals the slot, and UpdateDisplayAssgn uses it to
                                ' route the caption back to this slot. The Add below cannot hit a
                                ' duplicate key because ContainsKey was checked above. Removing
                                ' the server from lstServers stops it from being offered to
                                ' another slot.
                                newUnit.GroupNumber = sender.tag

                                'add this unit to the units hash table
                                PublicData.ServerUnits.Add(sender.tag, newUnit)
                                'now remove the selected item from the listbox
                                lstServers.Items.Remove(lstServers.SelectedItem)

                                'now send unit 1's email/sms settings to the new unit
                                SendNotificationInfo(PublicData.ServerUnits(sender.tag))

                                'send unit 1's date and time settings to the new unit
                                SendDataTime(PublicData.ServerUnits(sender.tag))
                            End If
                        Else
                            ' Touching a slot again with the same server selected clears only the
                            ' caption; the unit stays in ServerUnits.
                            sender.text = ""
                        End If

                    End If
                Else
                    ' A blank selection falls through to highlighting the touched slot without
                    ' creating anything.
                    HighlightSelected(sender.tag)
                End If
            Else
                HighlightSelected(sender.tag)
            End If

            ' Runs on the assign, clear and highlight paths alike, so visibility and captions are
            ' recomputed and saved after every touch.
            Call ShowNextUnitBtn()

            PublicData.SaveDisplayAssgn()

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the e-mail and SMS settings from the slot 1 unit, and only when that unit exists and
    ''' reports Connected; otherwise newUnit is left untouched and nothing is reported. When the new
    ''' unit is slot 1 itself, source and target are the same object.
    ''' </summary>
    Private Sub SendNotificationInfo(ByVal newUnit As clsBF315Unit)
        Try
            If PublicData.ServerUnits.ContainsKey(1) Then
                If PublicData.ServerUnits(1).Connected Then
                    newUnit.EMailSender = PublicData.ServerUnits(1).EMailSender
                    newUnit.EMailServer = PublicData.ServerUnits(1).EMailServer
                    newUnit.EMailServerPort = PublicData.ServerUnits(1).EMailServerPort
                    newUnit.EMailSecureLogon = PublicData.ServerUnits(1).EMailSecureLogon
                    newUnit.EMailUser = PublicData.ServerUnits(1).EMailUser
                    newUnit.EMailPassword = PublicData.ServerUnits(1).EMailPassword
                    newUnit.EMailToList = PublicData.ServerUnits(1).EMailToList

                    newUnit.SMSToList = PublicData.ServerUnits(1).SMSToList
                End If
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Same rule as SendNotificationInfo: the server date/time is taken from slot 1 only if slot 1
    ''' exists and is connected, and nothing happens otherwise.
    ''' </summary>
    Private Sub SendDataTime(ByVal newUnit As clsBF315Unit)
        Try

            If PublicData.ServerUnits.ContainsKey(1) Then
                If PublicData.ServerUnits(1).Connected Then
                    newUnit.ServerDateTime = PublicData.ServerUnits(1).ServerDateTime
                End If
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the assigned slots plus the next free one, which assumes slots are filled from 1
    ''' upward without gaps. If any key is larger than the unit count, that assumption fails, so
    ''' visibility is left as it is and only the captions are refreshed.
    ''' </summary>
    Private Sub ShowNextUnitBtn()
        Dim ServerMax As Int16
        Dim kvp As Integer
        Try
            ServerMax = CShort(PublicData.ServerUnits.Count)

            'set the max veiwable buttons
            For Each kvp In PublicData.ServerUnits.Keys
                ' Example: keys {1, 3} give a count of 2, and 3 > 2, so the method refreshes
                ' captions and exits. Keys {1, 2} pass and go on to the count-based layout.
                If CShort(kvp) > ServerMax Then
                    UpdateDisplayAssgn()
                    Exit Sub
                End If
            Next

            'hide the buttons
            For i As Integer = 0 To lstButtons.Count - 1
                ' Every slot button is hidden first so the Select below only has to turn buttons
                ' on. The second group's label txtGV2 is hidden along with them.
                lstButtons(i).Visibility = Visibility.Hidden
            Next
            txtGV2.Visibility = Visibility.Hidden

            'show the proper amount
            Select Case PublicData.ServerUnits.Count
                ' A count of n shows buttons 1 to n+1. For example, 4 units show btnGV11 to
                ' btnGV14 plus btnGV21 as the next free slot, and the second group's label appears
                ' once any button of that group is shown.
                Case 0
                    btnGV11.Visibility = Visibility.Visible
                Case 1
                    btnGV11.Visibility = Visibility.Visible
                    btnGV12.Visibility = Visibility.Visible
                Case 2
                    btnGV11.Visibility = Visibility.Visible
                    btnGV12.Visibility = Visibility.Visible
                    btnGV13.Visibility = Visibility.Visible
                Case 3
                    btnGV11.Visibility = Visibility.Visible
                    btnGV12.Visibility = Visibility.Visible
                    btnGV13.Visibility = Visibility.Visible
                    btnGV14.Visibility = Visibility.Visible
                Case 4
                    btnGV11.Visibility = Visibility.Visible
                    btnGV12.Visibility = Visibility.Visible
                    btnGV13.Visibility = Visibility.Visible
                    btnGV14.Visibility = Visibility.Visible
                    btnGV21.Visibility = Visibility.Visible
                    txtGV2.Visibility = Visibility.Visible
                Case 5
                    btnGV11.Visibility = Visibility.Visible
                    btnGV12.Visibility = Visibility.Visible
                    btnGV13.Visibility = Visibility.Visible
                    btnGV14.Visibility = Visibility.Visible
                    btnGV21.Visibility = Visibility.Visible
                    btnGV22.Visibility = Visibility.Visible
                    txtGV2.Visibility = Visibility.Visible
                Case 6
                    btnGV11.Visibility = Visibility.Visible
                    btnGV12.Visibility = Visibility.Visible
                    btnGV13.Visibility = Visibility.Visible
                    btnGV14.Visibility = Visibility.Visible
                    btnGV21.Visibility = Visibility.Visible
                    btnGV22.Visibility = Visibility.Visible
                    btnGV23.Visibility = Visibility.Visible
                    txtGV2.Visibility = Visibility.Visible

                ' Seven or more units show all eight buttons; a count above 8 lands here as well.
                Case Else
                    btnGV11.Visibility = Visibility.Visible
                    btnGV12.Visibility = Visibility.Visible
                    btnGV13.Visibility = Visibility.Visible
                    btnGV14.Visibility = Visibility.Visible
                    btnGV21.Visibility = Visibility.Visible
                    btnGV22.Visibility = Visibility.Visible
                    btnGV23.Visibility = Visibility.Visible
                    btnGV24.Visibility = Visibility.Visible
                    txtGV2.Visibility = Visibility.Visible

            End Select

            ' Runs after the layout, and AssignUnitName makes the button of each named slot from 2
            ' to 8 visible, so assigned slots end up shown even if the count-based pass hid them.
            UpdateDisplayAssgn()

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a caption into the text box of slot gNumber. Slot 1's button is disabled, while slots
    ''' 2 to 8 have their buttons made visible. A number outside 1 to 8 matches no case and changes
    ''' nothing.
    ''' </summary>
    Private Sub AssignUnitName(ByVal gNumber As Integer, ByVal name As String)
        Try
            Select Case gNumber
                Case 1
                    txtGV11.Text = name
                    btnGV11.IsEnabled = False
                Case 2
                    txtGV12.Text = name
                    btnGV12.Visibility = Visibility.Visible
                Case 3
                    txtGV13.Text = name
                    btnGV13.Visibility = Visibility.Visible
                Case 4
                    txtGV14.Text = name
                    btnGV14.Visibility = Visibility.Visible

                Case 5
                    txtGV21.Text = name
                    btnGV21.Visibility = Visibility.Visible
                Case 6
                    txtGV22.Text = name
                    btnGV22.Visibility = Visibility.Visible
                Case 7
                    txtGV23.Text = name
                    btnGV23.Visibility = Visibility.Visible
                Case 8
                    txtGV24.Text = name
                    btnGV24.Visibility = Visibility.Visible


            End Select
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Fills slot captions in two passes. First it uses the live units in ServerUnits, routed by
    ''' their GroupNumber. It then uses ClientConfig.xml for slots with no live unit, so live units
    ''' always win over the saved file.
    ''' </summary>
    Private Sub UpdateDisplayAssgn()
        Dim USysConfigFile As String
        Dim ulogindoc As XmlDocument
        Dim unodeList As XmlNodeList
        Dim unode As XmlNode
        Dim unitId As Integer
        Dim unitName As String
        Dim kvp As Integer
        Dim key As Integer
        Dim group As Integer
        Try
            'Set the button names based on the current user setting
            For Each kvp In PublicData.ServerUnits.Keys
                key = kvp
                group = PublicData.ServerUnits(key).GroupNumber
                AssignUnitName(group, PublicData.ServerUnits(key).AliasName)
            Next

            'update the units button captions
            'pulls the data for this form from the ClientConfig.xml file
            USysConfigFile = PublicData.WRITEDRIVE & "Active\" & "ClientConfig.xml"

            ' A missing file is skipped silently, leaving only the captions from the first pass.
            If File.Exists(USysConfigFile) Then
                Try
                    'read the config file to see if we need to create an alarm unit
                    'this keeps the users selected buttons if the user did save prior to closing the application
                    ulogindoc = New XmlDocument()
                    ulogindoc.Load(USysConfigFile)
                    unodeList = ulogindoc.SelectNodes("/Unit_Table/Unit")
                    For Each unode In unodeList
                        ' A non-numeric id makes CInt throw. That lands in the inner Catch, which
                        ' stops processing the remaining Unit nodes.
                        unitId = CInt(unode.Attributes.GetNamedItem("id").Value)
                        ' The unit name is taken by position, from the fourth child node of each
                        ' Unit element, so the element's child order must be kept. Item(3) is
                        ' Nothing when there are fewer than four children, and reading InnerText
                        ' then throws.
                        unitName = unode.ChildNodes.Item(3).InnerText

                        'check if we already have a unit created for this server
                        If Not PublicData.ServerUnits.ContainsKey(unitId) Then
                            AssignUnitName(unitId, unitName)
                        End If
                    Next
                Catch ex As Exception
                    ' Unlike the outer handler, this popup is shown regardless of debugMsg_Popup,
                    ' and the error is not logged.
                    PublicData.MsgBox(ex.ToString, WinPopupMsg.MessageType.OK, Nothing)
                End Try
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the checked icon while the assignment is saved and the confirmation message is shown.
    ''' The unchecked icon is restored only after MsgBox returns.
    ''' </summary>
    Private Sub btnDone_Click(sender As Object, e As EventArgs) Handles btnDone.Click
        Try

            btnDone.IsChecked = True
            btnDone.Content = FindResource("btnCheckOn")
            PublicData.SaveDisplayAssgn()
            PublicData.MsgBox(PublicData.LocRM.GetString("nGrpSaved"), WinPopupMsg.MessageType.OK, Nothing)
            btnDone.IsChecked = False
            btnDone.Content = FindResource("btnCheckOff")
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Lets the UI process pending work in place. A nested dispatcher frame is pushed, and
    ''' ExitFrame is queued at Background priority to end it, so queued work of higher priority,
    ''' such as input and rendering, runs before PushFrame returns.
    ''' </summary>
    Public Sub DoEvents()
        Try
            Dim frame = New System.Windows.Threading.DispatcherFrame()
            System.Windows.Threading.Dispatcher.CurrentDispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New System.Windows.Threading.DispatcherOperationCallback(AddressOf ExitFrame), frame)
            System.Windows.Threading.Dispatcher.PushFrame(frame)
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Setting Continue to False makes the pushed frame's loop end. The Object return type is
    ''' needed to fit DispatcherOperationCallback, and its value is not used.
    ''' </summary>
    Public Function ExitFrame(ByVal f As Object) As Object
        DirectCast(f, System.Windows.Threading.DispatcherFrame).[Continue] = False

        Return Nothing
    End Function


    ''' <summary>
    ''' Reads the single item BF315.ClientConnList from the given XML-DA server. It returns True at
    ''' the first reply item whose value passes the test below and False when none does. Any
    ''' exception, in the read or in the loop, yields False and is not logged.
    ''' </summary>
    Public Function ServerConnectedToQUAVOVEXEquip(svr As xmldanet.XmlServer) As Boolean

        Try
            'reads the client connection list from the server
            Dim options As xmlda.RequestOptions = New xmlda.RequestOptions()
            ' Asks the server to include error text with any per-item errors it returns.
            options.ReturnErrorText = True
            Dim readReply As xmlda.ReplyItemList = Nothing

            Dim errors As xmlda.OPCError()

            Dim readPropertiesRequest As xmlda.ReadRequestItemList

            readPropertiesRequest = New xmlda.ReadRequestItemList()
            ' Upper bound 0, so the request holds exactly one item, filled at index j = 0.
            readPropertiesRequest.Items = New xmlda.ReadRequestItem(0) {}

            Dim j As Int16 = 0
            readPropertiesRequest.Items(j) = New xmlda.ReadRequestItem()
            readPropertiesRequest.Items(j).ItemName = "BF315.ClientConnList"
            readPropertiesRequest.Items(j).ItemPath = Nothing
            errors = Nothing

            ' readReply and errors are passed as output arguments and are filled in by the call.
            svr.Read(options, readPropertiesRequest, readReply, errors)

            For Each p As xmlda.ItemValue In readReply.Items

                If p.Value.ToString = "" = (p.Value IsNot Nothing) Then
                    Return True
                End If

            Next

            Return False

        Catch ex As Exception
            Return False
        End Try

    End Function


End Class
