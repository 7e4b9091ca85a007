' Keeps a log of up to 128 alarms in memory and mirrors it to an XML file. ReadFromFile loads
' ALARMn elements, each holding item key/value pairs, into the slot numbered n. CheckForNewAlarm,
' SetAlarmNormal and AcknowledgeAlarm change the slots and then rewrite the whole file through
' WriteToFile, which also raises the controller's AlarmFlag. An alarm counts as active while its
' NormalTime is earlier than its TimeStamp. The constructor test-reads the alarm file and two
' configuration files, deletes any that throws, and logs a "File Corrupt" alarm for it on loop
' number 41, 42 or 43.
Option Explicit On

Public Class clsAlarmLog
    ''' <summary>
    ''' Slots 0 to 127; the slot index becomes the number in the ALARMn element name when written.
    ''' </summary>
    Private moAlarms(127) As clsAlarm
    ''' <summary>
    ''' Index of the next free slot, which is also the count of filled slots from the front; it
    ''' stays at 128 once the log is full.
    ''' </summary>
    Private miPut As Integer = 0
    Private msAlmFile As String
    Private moController As clsB310Controller


    ''' <summary>
    ''' Merges the file into the current slots without clearing them first; sKey holds the name of
    ''' the most recent non-empty start element, so each item is credited to the alarm element that
    ''' encloses it.
    ''' </summary>
    Public Sub ReadFromFile()
        Dim XRdr As Xml.XmlTextReader
        Dim sNam As String, sVal As String
        Dim sKey As String
        Dim i As Integer

        If IO.File.Exists(msAlmFile) Then
            XRdr = New Xml.XmlTextReader(msAlmFile)
            XRdr.XmlResolver = Nothing
            Try
            sKey = ""
            Do While XRdr.Read
                If XRdr.IsStartElement Then
                    If XRdr.IsEmptyElement Then '<item>
                        If XRdr.Name = "item" Then
                            sNam = XRdr.GetAttribute("key")
                            sVal = XRdr.GetAttribute("value")
                            ' Only items inside an ALARM-prefixed element are used; the root
                            ' BF315_ALARMS fails the prefix test. For example, sKey "ALARM12"
                            ' gives slot 12.
                            If Left(sKey, 5) = "ALARM" And sNam <> "" Then
                                i = CInt(Right(sKey, Len(sKey) - 5))
                                If moAlarms(i) Is Nothing Then moAlarms(i) = New clsAlarm
                                ' A value that fails IsNumeric or IsDate is skipped and leaves
                                ' that field at its clsAlarm default; this is how the "none"
                                ' timestamps written by WriteAlarm are read back.
                                If sNam = "LoopNumber" And IsNumeric(sVal) Then
                                    moAlarms(i).SetLpNum(CInt(sVal))
                                ElseIf sNam = "AlarmType" Then
                                    If sVal = "Inp Mod Fail" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_INFAIL)
                                    ElseIf sVal = "Out Mod Fail" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_OUTFAIL)
                                    ElseIf sVal = "Comm Fail" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_CMFAIL)
                                    ElseIf sVal = "ABS High" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_ABSHI)
                                    ElseIf sVal = "ABS Low" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_ABSLO)
                                    ElseIf sVal = "SP DEV High" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_DEVHI)
                                    ElseIf sVal = "SP DEV Low" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_DEVLO)
                                    ElseIf sVal = "Pwr Restored" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_PWR)
                                    ElseIf sVal = "Probe Dry" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_LVLDRY)
                                    ElseIf sVal = "Probe Wet" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_LVLWET)
                                    ElseIf sVal = "File Corrupt" Then
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_FLCRPT)
                                    Else
                                        moAlarms(i).SetAlmType(clsB310Loop.AlarmSource.AL_NONE)
                                    End If
                                ElseIf sNam = "AlarmValue" And IsNumeric(sVal) Then
                                    moAlarms(i).SetAlmVal(CSng(sVal))
                                ElseIf sNam = "Timestamp" And IsDate(sVal) Then
                                    moAlarms(i).SetAlmTime(CDate(sVal))
                                ElseIf sNam = "NormalTimestamp" And IsDate(sVal) Then
                                    moAlarms(i).SetNormalTime(CDate(sVal))
                                ElseIf sNam = "AckTimestamp" And IsDate(sVal) Then
                                    moAlarms(i).SetAckTime(CDate(sVal))
                                End If
                            End If
                        End If
                    Else 'ALARMn
                        sKey = XRdr.Name            'name of current alarm
                    End If
                End If
            Loop
            Finally
                XRdr.Close()
            End Try
            ' i still holds the number of the last alarm item read, and WriteToFile writes slots
            ' in ascending order. For example, if the last element is ALARM5, miPut becomes 6.
            miPut = i + 1
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the file completely, writing only slots that are not Nothing, so gaps in the
    ''' numbering are possible.
    ''' </summary>
    Public Sub WriteToFile()
        Dim XWtr As Xml.XmlTextWriter
        Dim iNdx As Integer

        XWtr = New Xml.XmlTextWriter(msAlmFile, System.Text.Encoding.UTF8)
        XWtr.Formatting = Xml.Formatting.Indented
        XWtr.WriteStartDocument()

        XWtr.WriteStartElement("BF315_ALARMS")
        For iNdx = 0 To 127
            If moAlarms(iNdx) IsNot Nothing Then
                WriteAlarm(XWtr, iNdx, moAlarms(iNdx))
            End If
        Next
        XWtr.WriteEndElement()      '/BF315_ALARMS

        XWtr.WriteEndDocument()
        XWtr.Close()
        ' Tells the controller that the alarm file has changed.
        moController.AlarmFlag = True
    End Sub

    Private Sub WriteAlarm(ByVal wtr As Xml.XmlTextWriter, ByVal Num As Integer, ByVal Alm As clsAlarm)
        ' The element name carries the slot number, which ReadFromFile parses back into an index.
        wtr.WriteStartElement("ALARM" & Num)      'start of one alarm
        ' AddXMLItem takes a String, so numbers and dates are converted implicitly here.
        ' ReadFromFile converts them back with CDate and CSng, so both sides depend on the same
        ' culture settings.
        AddXMLItem(wtr, "LoopNumber", Alm.LpNumber)
        ' These strings must match those that ReadFromFile tests, or the alarm type reloads as
        ' AL_NONE.
        Select Case Alm.AlmType
            Case clsB310Loop.AlarmSource.AL_NONE
                AddXMLItem(wtr, "AlarmType", "Normal")
            Case clsB310Loop.AlarmSource.AL_INFAIL
                AddXMLItem(wtr, "AlarmType", "Inp Mod Fail")
            Case clsB310Loop.AlarmSource.AL_OUTFAIL
                AddXMLItem(wtr, "AlarmType", "Out Mod Fail")
            Case clsB310Loop.AlarmSource.AL_CMFAIL
                AddXMLItem(wtr, "AlarmType", "Comm Fail")
            Case clsB310Loop.AlarmSource.AL_ABSHI
                AddXMLItem(wtr, "AlarmType", "ABS High")
            Case clsB310Loop.AlarmSource.AL_ABSLO
                AddXMLItem(wtr, "AlarmType", "ABS Low")
            Case clsB310Loop.AlarmSource.AL_DEVHI
                AddXMLItem(wtr, "AlarmType", "SP DEV High")
            Case clsB310Loop.AlarmSource.AL_DEVLO
                AddXMLItem(wtr, "AlarmType", "SP DEV Low")
            Case clsB310Loop.AlarmSource.AL_PWR
                AddXMLItem(wtr, "AlarmType", "Pwr Restored")
            Case clsB310Loop.AlarmSource.AL_LVLDRY
                AddXMLItem(wtr, "AlarmType", "Probe Dry")
            Case clsB310Loop.AlarmSource.AL_LVLWET
                AddXMLItem(wtr, "AlarmType", "Probe Wet")
            Case clsB310Loop.AlarmSource.AL_FLCRPT
                AddXMLItem(wtr, "AlarmType", "File Corrupt")
            Case Else
                AddXMLItem(wtr, "AlarmType", "None")
        End Select
        AddXMLItem(wtr, "Timestamp", Alm.TimeStamp)
        AddXMLItem(wtr, "AlarmValue", Alm.Value)
        ' A normal time earlier than the alarm time means the alarm has not returned to normal, so
        ' "none" is stored instead.
        If Alm.NormalTime >= Alm.TimeStamp Then
            AddXMLItem(wtr, "NormalTimestamp", Alm.NormalTime)
        Else
            AddXMLItem(wtr, "NormalTimestamp", "none")
        End If
        ' An acknowledge time earlier than the alarm time means the alarm has not been
        ' acknowledged, so "none" is stored.
        If Alm.AckTime >= Alm.TimeStamp Then
            AddXMLItem(wtr, "AckTimestamp", Alm.AckTime)
        Else
            AddXMLItem(wtr, "AckTimestamp", "none")
        End If
        wtr.WriteEndElement()  'end of alarm
    End Sub

    Private Sub AddXMLItem(ByVal writer As Xml.XmlTextWriter, ByVal key As String, ByVal value As String)
        writer.WriteStartElement("item")
        writer.WriteAttributeString("key", key)
        writer.WriteAttributeString("value", value)
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Returns False without logging when the same loop already has an active alarm of the same
    ''' type. Otherwise it stores the alarm, saves the file and returns True.
    ''' </summary>
    Public Function CheckForNewAlarm(ByVal LpNum As Integer, ByVal AlmType As clsB310Loop.AlarmSource, ByVal Value As Single) As Boolean
        Dim iNdx As Integer
        Dim Alm As clsAlarm

        If IsActiveAlarmInLog(LpNum, AlmType) Then Return False
        Alm = New clsAlarm(LpNum, AlmType, Value)
        ' When the log is full, the oldest alarm in slot 0 is dropped. Slots 1 to 127 shift down
        ' by one, and the new alarm goes into slot 127.
        If miPut < 128 Then
            moAlarms(miPut) = Alm
            miPut += 1
        Else
            For iNdx = 1 To 127
                moAlarms(iNdx - 1) = moAlarms(iNdx)
            Next
            moAlarms(127) = Alm
            miPut = 128
        End If
        WriteToFile()
        Return True
    End Function

    ''' <summary>
    ''' Returns every active alarm of the loop to normal, whatever its type, and writes the file
    ''' only if at least one alarm changed.
    ''' </summary>
    Public Sub SetAlarmNormal(ByVal LpNum As Integer)
        Dim FileChanged As Boolean
        Dim iNdx As Integer

        FileChanged = False
        If miPut = 0 Then Exit Sub
        For iNdx = 0 To miPut - 1
            If moAlarms(iNdx) IsNot Nothing Then
                If moAlarms(iNdx).LpNumber = LpNum And moAlarms(iNdx).NormalTime < moAlarms(iNdx).TimeStamp Then
                    moAlarms(iNdx).SetNormal()
                    FileChanged = True
                End If
            End If
        Next
        If FileChanged Then WriteToFile()
    End Sub

    ''' <summary>
    ''' Acknowledges every unacknowledged alarm of the loop, then writes the file even when nothing
    ''' changed.
    ''' </summary>
    Public Sub AcknowledgeAlarm(ByVal LpNum As Integer)
        Dim iNdx As Integer
        If miPut = 0 Then Exit Sub
        For iNdx = 0 To miPut - 1
            If moAlarms(iNdx) IsNot Nothing Then
                If moAlarms(iNdx).LpNumber = LpNum And moAlarms(iNdx).AckTime < moAlarms(iNdx).TimeStamp Then
                    moAlarms(iNdx).Acknowledge()
                End If
            End If
        Next
        WriteToFile()
    End Sub

    ''' <summary>
    ''' True when the loop already has an alarm of this type that has not returned to normal;
    ''' CheckForNewAlarm uses this to avoid logging duplicates.
    ''' </summary>
    Private Function IsActiveAlarmInLog(ByVal LpNum As Integer, ByVal AlmType As clsB310Loop.AlarmSource) As Boolean
        Dim iNdx As Integer
        If miPut = 0 Then Return False
        For iNdx = 0 To miPut - 1
            If moAlarms(iNdx) IsNot Nothing Then
                If moAlarms(iNdx).LpNumber = LpNum And moAlarms(iNdx).AlmType = AlmType And moAlarms(iNdx).NormalTime < moAlarms(iNdx).TimeStamp Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when an alarm of this loop and type has an AckTime at or after its TimeStamp.
    ''' </summary>
    Private Function IsAckAlarmInLog(ByVal LpNum As Integer, ByVal AlmType As clsB310Loop.AlarmSource) As Boolean
        Dim iNdx As Integer
        If miPut = 0 Then Return False
        For iNdx = 0 To miPut - 1
            If moAlarms(iNdx) IsNot Nothing Then
                If moAlarms(iNdx).LpNumber = LpNum And moAlarms(iNdx).AlmType = AlmType And moAlarms(iNdx).AckTime >= moAlarms(iNdx).TimeStamp Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Does not load the alarm file; ReadFromFile must be called separately. ActiveDir is joined
    ''' directly to the file names, so it needs a trailing path separator.
    ''' </summary>
    Public Sub New(ByVal AlmFileName As String, ByVal ActiveDir As String, ByVal Controller As clsB310Controller)
        Dim i As Integer
        Dim XRdr As Xml.XmlTextReader
        Dim XRdr1 As Xml.XmlTextReader
        Dim XRdr2 As Xml.XmlTextReader

        For i = 0 To 127
            moAlarms(i) = Nothing
        Next
        miPut = 0
        msAlmFile = AlmFileName
        moController = Controller
        If IO.File.Exists(msAlmFile) Then
            Try
                XRdr = New Xml.XmlTextReader(msAlmFile)
                XRdr.XmlResolver = Nothing
                ' Only the first node is read, so only corruption that shows up at the very start
                ' of the file is detected.
                XRdr.Read()
                XRdr.Close()
            Catch ex As Exception
                Try
                    XRdr.Close()
                    XRdr = Nothing
                    ' Deleting the file before logging lets CheckForNewAlarm's WriteToFile create
                    ' a new alarm file in its place.
                    IO.File.Delete(msAlmFile)
                    ' Loop number 41 marks the alarm file. SetAlarmNormal then closes the alarm at
                    ' once, so it stays in the log without remaining active.
                    CheckForNewAlarm(41, clsB310Loop.AlarmSource.AL_FLCRPT, 0)
                    SetAlarmNormal(41)
                Catch ex1 As Exception
                End Try
            End Try
        End If
        If IO.File.Exists(ActiveDir & "TrendParams.xml") Then
            Try
                XRdr1 = New Xml.XmlTextReader(ActiveDir & "TrendParams.xml")
                XRdr1.XmlResolver = Nothing
                XRdr1.Read()
                XRdr1.Close()
            Catch ex As Exception
                Try
                    XRdr1.Close()
                    XRdr1 = Nothing
                    IO.File.Delete(ActiveDir & "TrendParams.xml")
                    ' Loop number 42 marks TrendParams.xml.
                    CheckForNewAlarm(42, clsB310Loop.AlarmSource.AL_FLCRPT, 0)
                    SetAlarmNormal(42)
                Catch ex1 As Exception
                End Try
            End Try
        End If
        If IO.File.Exists(ActiveDir & "CtrlConfig.Cfg") Then
            Try
                XRdr2 = New Xml.XmlTextReader(ActiveDir & "CtrlConfig.Cfg")
                XRdr2.XmlResolver = Nothing
                XRdr2.Read()
                XRdr2.Close()
            Catch ex As Exception
                Try
                    XRdr2.Close()
                    XRdr2 = Nothing
                    IO.File.Delete(ActiveDir & "CtrlConfig.Cfg")
                    ' Loop number 43 marks CtrlConfig.Cfg.
                    CheckForNewAlarm(43, clsB310Loop.AlarmSource.AL_FLCRPT, 0)
                    SetAlarmNormal(43)
                Catch ex2 As Exception
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Empties every slot and rewrites the file with only the empty root element, which also raises
    ''' the controller's AlarmFlag.
    ''' </summary>
    Public Sub Purge()
        Dim i As Integer
        For i = 0 To 127
            moAlarms(i) = Nothing
        Next
        miPut = 0
        WriteToFile()
    End Sub
End Class
