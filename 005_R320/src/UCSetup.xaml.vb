' Handles two maintenance tasks: checking a nine-digit date-coded access number that must be at
' most seven days old, and turning on an option by rewriting a vessel XML file under
' PublicData.WRITEDRIVE. EnableSelectedOption calls BioBlu50c20Enabled, which writes one Unit
' entry per PublicData.ServerUnits key. Only when that write does not fail does it set
' PublicData.BioBlu50c20SLPM and call VesselTypeChanged.
Imports System.Data.SqlClient


Partial Public Class MaintenancePanel
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Added to the two-digit year prefix to get the full year, so a prefix of 64 gives 2024.
    ''' </summary>
    Private Const DateOffset As Integer = 1960

    Private Function IsSpecialAccessNumber(ByVal SerNum As String) As Boolean
        'Check if its a special access number
        Dim isValid As Boolean = True
        If Len(SerNum) <> 9 Then Return False
        If Not IsNumeric(SerNum) Then Return False

        Dim year As Integer = CInt(Left(SerNum, 2))
        ' The digits are scrambled: month comes from digit 9 (tens) and digit 8 (ones), day from
        ' digit 6 (tens) and digit 5 (ones), and the three-digit check from digits 3-4 followed by
        ' digit 7.
        Dim month As Integer = CInt(Right(SerNum, 1)) * 10 + CInt(Mid(SerNum, 8, 1))
        Dim day As Integer = CInt(Mid(SerNum, 6, 1)) * 10 + CInt(Mid(SerNum, 5, 1))
        Dim check As Integer = CInt(Mid(SerNum, 3, 2)) * 10 + CInt(Mid(SerNum, 7, 1))

        ' Example: 649630050 gives year 64, month 5, day 3, so 64*3*5 = 960, which matches check
        ' 960 (digits "96" and "0").
        Dim calc As Integer = ((year Mod 100) * day * month) Mod 1000
        If calc <> check Then Return False

        'Special Access code must be no older than 7 days
        Dim enUs As New System.Globalization.CultureInfo("en-us")
        ' Builds a year/month/day string such as "2024/05/03" and parses it with en-US rules.
        Dim conv_date As DateTime = Convert.ToDateTime(Format(year + DateOffset, "00") & "/" & Format(month, "00") & "/" & Format(day, "00"), enUs)

        ' Counts days from the encoded date to now, so a future date or one more than 7 days old
        ' fails.
        Dim ageDays As Long = DateDiff(DateInterval.Day, conv_date, Now)
        If ageDays < 0 Or ageDays > 7 Then
            isValid = False
        End If
        Return isValid
    End Function

    ''' <summary>
    ''' Returns True only when the selected option could not be enabled, and False for an option
    ''' value with no case.
    ''' </summary>
    Private Function EnableSelectedOption(ByVal iSelOption As Integer) As Boolean
        EnableSelectedOption = False

        Select Case iSelOption
            Case 0 ' Enable BioBlu50c20 Start
                EnableSelectedOption = BioBlu50c20Enabled()
                ' BioBlu50c20Enabled returns False on success, so the flag and the vessel-type
                ' update happen only after the file was written.
                If Not EnableSelectedOption Then
                    PublicData.BioBlu50c20SLPM = True
                    VesselTypeChanged()
                End If
        End Select

    End Function

    ''' <summary>
    ''' Returns True when writing fails, not when the option is enabled.
    ''' </summary>
    Private Function BioBlu50c20Enabled() As Boolean
        BioBlu50c20Enabled = False

        Try
            Dim writeFile As String = PublicData.WRITEDRIVE & "Active\BioBLU50c20Vessel.xml"

            ' Creates the file with an empty Custom_Vessel root so the Load below always has a
            ' document to read.
            If Not System.IO.File.Exists(writeFile) Then
                Dim setting As New System.Xml.XmlWriterSettings()
                setting.Indent = True
                Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(writeFile, setting)
                    writer.WriteStartDocument() 'Write Declaration 
                    writer.WriteStartElement("Custom_Vessel")
                    writer.WriteEndElement()
                    writer.WriteEndDocument()
                End Using
            End If

            Dim xmlDoc As New System.Xml.XmlDocument()
            ' With no resolver, external references in the file are not fetched.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(writeFile)

            ' Clears the root's children and attributes so each save replaces all Unit entries.
            xmlDoc.DocumentElement.RemoveAll()

            For Each iUnit As Integer In PublicData.ServerUnits.Keys
                Dim unit As clsBF315Unit = PublicData.ServerUnits(iUnit)

                Dim xmlAttribute As System.Xml.XmlAttribute = xmlDoc.CreateAttribute("id") 'Assigning Attributes
                xmlAttribute.Value = CStr(iUnit)

                If PublicData.ServerUnits(iUnit).Connected = True Then
                    ' Records the dictionary key as the unit number on connected units only.
                    PublicData.ServerUnits(iUnit).UnitNum = iUnit
                End If

                Dim xmlElement_VesselType As System.Xml.XmlElement = xmlDoc.CreateElement("VesselType")
                Dim xmlElement_VesselSize As System.Xml.XmlElement = xmlDoc.CreateElement("VesselSize")
                Dim xmlElement_DriveMotor As System.Xml.XmlElement = xmlDoc.CreateElement("Motor")
                Dim xmlElement_TempControl As System.Xml.XmlElement = xmlDoc.CreateElement("TempControl")
                Dim xmlElement_DriveType As System.Xml.XmlElement = xmlDoc.CreateElement("Drive")

                ' Every unit gets the same vessel type and size from the text boxes.
                xmlElement_VesselType.AppendChild(xmlDoc.CreateTextNode(txtVesselType.Text))
                xmlElement_VesselSize.AppendChild(xmlDoc.CreateTextNode(txtVesselSize.Text))
                xmlElement_DriveMotor.AppendChild(xmlDoc.CreateTextNode(unit.DriveMotor))
                xmlElement_TempControl.AppendChild(xmlDoc.CreateTextNode(unit.TempControl))
                xmlElement_DriveType.AppendChild(xmlDoc.CreateTextNode(unit.DriveType))

                Dim xmlElement_ROOT_Vessel As System.Xml.XmlElement = xmlDoc.CreateElement("Unit")
                xmlElement_ROOT_Vessel.Attributes.Append(xmlAttribute)
                xmlElement_ROOT_Vessel.AppendChild(xmlElement_VesselType)
                xmlElement_ROOT_Vessel.AppendChild(xmlElement_VesselSize)
                xmlElement_ROOT_Vessel.AppendChild(xmlElement_DriveMotor)
                xmlElement_ROOT_Vessel.AppendChild(xmlElement_TempControl)
                xmlElement_ROOT_Vessel.AppendChild(xmlElement_DriveType)

                ' Prepending places each new unit first, so the file lists units in reverse key
                ' order.
                xmlDoc.DocumentElement.PrependChild(xmlElement_ROOT_Vessel) 'Place it inside the document
            Next

            xmlDoc.Save(writeFile)


        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod().Name & " - " & ex.ToString)
            ' Any failure, including a bad path or malformed XML, is logged and reported to the
            ' caller as True.
            BioBlu50c20Enabled = True
        End Try
    End Function


End Class
