' Lets the user edit an IP address, subnet mask and default gateway that are kept together in the
' one field msIPString as "IP|mask|gateway". Each of the three button handlers remembers
' msIPString, has EditIPString edit one field, and turns the matching label red when the stored
' string changed. EditIPString splits the string, shows a WinKbd dialog with the current field,
' checks that the reply is a dotted four-part address with each part from 0 to 255, then rebuilds
' the string and updates the matching text box.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.IO.Ports
Imports System.Timers
Imports System.Net
Imports System.Management
Imports System.Windows

Partial Public Class SettingsPanel
    Inherits System.Windows.Controls.UserControl

    '-------------------------------------------------------------------------------
    '- IP/Subnet/Gateway VARIABLES
    '-------------------------------------------------------------------------------

    '-------------------------------------------------------------------------------
    '- CONTROLS
    '-------------------------------------------------------------------------------

    '-------------------------------------------------------------------------------
    '- EVENTS
    '-------------------------------------------------------------------------------

    Private Sub btnIP_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnIP.Click

        Try

            ' The snapshot must be taken before the call, because EditIPString writes msIPString
            ' directly and returns nothing.
            Dim sOldIPString As String = msIPString
            EditIPString("IP")

            ' The label turns red after EditIPString returns, only if it stored a changed value.
            ' Errors inside it are caught there and do not reach this Catch.
            If msIPString <> sOldIPString Then lblIP.Foreground = FindResource("bkRed")
            ' Unchecking the toggle returns the button to its normal state whether the edit was
            ' stored, cancelled or rejected.
            btnIP.IsChecked = False

        Catch ex As Exception

            If debugMsg_Popup = True Then MsgBox(ex.ToString())
            ' The error goes to the file event log with the method name, and it appears as a popup
            ' only when debugMsg_Popup is set.
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString())

        End Try

    End Sub

    ''' <summary>
    ''' Param picks which field is edited: "IP", "MSK", or anything else for the gateway.
    ''' </summary>
    Private Sub EditIPString(Param As String)

        Dim str As String
        Dim IPstr As String
        Dim comppos As Integer

        Dim MSKstr As String
        Dim DGstr As String

        Dim sNewString As String

        Dim substr As String
        Dim itmp As Integer
        Dim isSubstrNumeric As Boolean

        Try


            str = msIPString
            IPstr = ""
            MSKstr = ""
            DGstr = ""

            comppos = InStr(str, "|")
            ' A string with no "|" or with "|" first goes whole into IPstr, and both later
            ' fields start empty.
            If comppos > 1 Then
                IPstr = Left(str, comppos - 1)         ' grab the first part of the string
                str = Right(str, Len(str) - comppos)     ' remove first part into another variable

                comppos = InStr(str, "|")                    ' look for the next separator
                ' IPstr ends up holding the first field, MSKstr the second and DGstr the third:
                ' the fields for IP, MSK and the gateway.
                If comppos > 0 Then
                    MSKstr = Left(str, comppos - 1)       ' grab the first part of the separated string
                    DGstr = Right(str, Len(str) - comppos)  ' remove first part into another variable
                Else
                    MSKstr = str
                    DGstr = ""
                End If

            Else
                IPstr = str
                MSKstr = ""
                DGstr = ""
            End If

            '--- POPUP THE KEYBOARD
            Dim kbd As WinKbd
            ' Each dialog opens with the field's current value from the split above.
            If Param = "IP" Then
                kbd = New WinKbd("IP Address", IPstr, WinKbd.KeyboardMode.VALUE)
            Else
                If Param = "MSK" Then
                    kbd = New WinKbd("Subnet Mask", MSKstr, WinKbd.KeyboardMode.VALUE)
                Else
                    kbd = New WinKbd("Default Gateway", DGstr, WinKbd.KeyboardMode.VALUE)
                End If
            End If

            ' On cancel msIPString is left as it was, so the caller sees no change and keeps the
            ' label colour.
            If kbd.ShowDialog() = False Then Exit Sub

            Dim response As String = kbd.ReturnValue

            '--- CHECK I AM GETTING A VALID IP ADDRESS
            str = response
            comppos = InStr(str, ".")
            If comppos > 1 Then
                substr = Left(str, comppos - 1)
                If IsNumeric(substr) = True Then
                    ' With Option Strict Off the string is converted to Integer implicitly. A
                    ' numeric part too large for Integer throws here, and the Catch below logs it
                    ' without storing anything.
                    itmp = substr
                    If itmp >= 0 And itmp < 256 Then
                        str = Right(str, Len(str) - comppos)
                        comppos = InStr(str, ".")
                        If comppos > 1 Then
                            substr = Left(str, comppos - 1)
                            If IsNumeric(substr) = True Then
                                itmp = substr
                                If itmp >= 0 And itmp < 256 Then
                                    str = Right(str, Len(str) - comppos)
                                    comppos = InStr(str, ".")
                                    If comppos > 1 Then
                                        substr = Left(str, comppos - 1)
                                        If IsNumeric(substr) = True Then
                                            itmp = substr
                                            If itmp >= 0 And itmp < 256 Then
                                                substr = Right(str, Len(str) - comppos)
                                                ' The last part must contain no further dot, so
                                                ' "1.2.3.4.5" is rejected.
                                                If IsNumeric(substr) = True And InStr(substr, ".") = 0 Then
                                                    itmp = substr
                                                    If itmp >= 0 And itmp < 256 Then
                                                        isSubstrNumeric = True
                                                    Else
                                                        isSubstrNumeric = False
                                                    End If
                                                Else
                                                    isSubstrNumeric = False
                                                End If
                                            Else
                                                isSubstrNumeric = False
                                            End If
                                        Else
                                            isSubstrNumeric = False
                                        End If
                                    Else
                                        isSubstrNumeric = False
                                    End If
                                Else
                                    isSubstrNumeric = False
                                End If
                            Else
                                isSubstrNumeric = False
                            End If
                        End If
                    Else
                        isSubstrNumeric = False
                    End If
                Else
                    isSubstrNumeric = False
                End If
            Else
                isSubstrNumeric = False
            End If

            If isSubstrNumeric = False Then
                ' A rejected reply shows this message, and msIPString, the text boxes and
                ' mbUpdateIP are all left unchanged.
                MsgBox("Enter a valid dotted IP Address.", WinPopupMsg.MessageType.OK, Nothing)
            Else
                If Param = "IP" Then
                    sNewString = response & "|" & MSKstr & "|" & DGstr
                Else
                    If Param = "MSK" Then
                        sNewString = IPstr & "|" & response & "|" & DGstr
                    Else
                        sNewString = IPstr & "|" & MSKstr & "|" & response
                    End If
                End If

                msIPString = sNewString

                ' Only the exact values "IP", "MSK" and "DG" update a text box; any other Param
                ' changes only the stored gateway.
                If Param = "IP" Then
                    txtIP.Text = response
                Else
                    If Param = "MSK" Then
                        txtMSK.Text = response
                    Else
                        If Param = "DG" Then
                            txtDG.Text = response
                        End If
                    End If
                End If

                ' Cleared each time a valid value is stored, whether or not it differs from the
                ' old one.
                mbUpdateIP = False
            End If

        Catch ex As Exception
            If debugMsg_Popup = True Then MsgBox(ex.ToString())
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString())
        End Try

    End Sub

    Private Sub btnDG_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnDG.Click

        Try

            ' As in btnIP_Click, the comparison after the call is the only sign that a new gateway
            ' was stored.
            Dim sOldIPString As String = msIPString
            EditIPString("DG")

            If msIPString <> sOldIPString Then lblDG.Foreground = FindResource("bkRed")
            ' Reset after every outcome, as for the IP button.
            btnDG.IsChecked = False

        Catch ex As Exception

            If debugMsg_Popup = True Then MsgBox(ex.ToString())
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString())

        End Try

    End Sub

    Private Sub btnMSK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnMSK.Click

        Try

            ' Same pattern for the subnet mask: remember msIPString, edit, then compare.
            Dim sOldIPString As String = msIPString
            EditIPString("MSK")

            If msIPString <> sOldIPString Then lblMSK.Foreground = FindResource("bkRed")
            ' Reset after every outcome, as for the other two buttons.
            btnMSK.IsChecked = False

        Catch ex As Exception

            If debugMsg_Popup = True Then MsgBox(ex.ToString())
            EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString())

        End Try

    End Sub

End Class
