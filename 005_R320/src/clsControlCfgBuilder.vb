' Holds the controller configuration as string key/value pairs, seeded with fixed defaults.
' Callers read and overwrite values by name. ToXmlString writes the current set as an indented XML
' document, one item element per pair under a CONTROLLER_CONFIG root, so values changed through
' SetItemVal appear in its next output.
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class clsControlCfgBuilder
    ''' <summary>
    ''' Every setting is stored as text, including numbers and True/False flags, and callers must
    ''' convert values themselves.
    ''' </summary>
    private _controlConfig As Dictionary(Of string,string)

    public Sub New()
        ' Dictionary.Add throws on a repeated key, so each seeded name must appear only once in
        ' this list.
        _controlConfig = new Dictionary(Of String, String)
        _controlConfig.Add("UnitType","3")
        _controlConfig.Add("UnitName","BF315")
        _controlConfig.Add("UnitNumber","1")
        _controlConfig.Add("IPAddress","")
        _controlConfig.Add("VesselSize","5")
        _controlConfig.Add("VesselType","Autoclavable")
        _controlConfig.Add("DriveType","Direct")
        _controlConfig.Add("DriveMotor","ESM60A")
        _controlConfig.Add("TempControl","Jacketed")
        _controlConfig.Add("ReactorMode","Cell Cuture")
        _controlConfig.Add("GasMixMode","5")
        _controlConfig.Add("OvlyMixMode","5")
        _controlConfig.Add("ActiveRecipeFile","")
        _controlConfig.Add("SaveRecipeFile","")
        _controlConfig.Add("RecipeList","")
        _controlConfig.Add("StoredRecipeFile","")
        _controlConfig.Add("MaxMixFlow","7.5")
        _controlConfig.Add("MinMixFlow","0.04")
        _controlConfig.Add("MaxOvlyFlow","5.0")
        _controlConfig.Add("MinOvlyFlow","0.04")
        _controlConfig.Add("OverlayMix","True")
        _controlConfig.Add("OverlayTMFC","False")
        _controlConfig.Add("GasMixPeriod","2000")
        _controlConfig.Add("GasOvlyMixPeriod","2000")
        _controlConfig.Add("GasMixCycleTime","120")
        _controlConfig.Add("GasMixOffTime","0")
        _controlConfig.Add("TMFCType","Burkert")
        _controlConfig.Add("TMFC1SerialNum","00000000")
        _controlConfig.Add("TMFC2SerialNum","00000000")
        _controlConfig.Add("TMFC3SerialNum","00000000")
        _controlConfig.Add("TMFC4SerialNum","00000000")
        _controlConfig.Add("OvlySerialNum","00000000")
        _controlConfig.Add("OITLocked","False")
        _controlConfig.Add("ScaleOption","False")
        _controlConfig.Add("ExhaustHtrOn","False")
        _controlConfig.Add("AuxpHModule","False")
        _controlConfig.Add("RedoxMode","False")
        _controlConfig.Add("OptopHSampleRate","30")
        _controlConfig.Add("DatalogSampleRate","30")
        _controlConfig.Add("EFTStartTime","0")
        _controlConfig.Add("RunBatch","False")
        _controlConfig.Add("EMailServer","")
        _controlConfig.Add("EMailUser","")
        _controlConfig.Add("EMailPassword","")
        _controlConfig.Add("EMailServerPort","0")
        _controlConfig.Add("EMailSecureLogon","False")
        _controlConfig.Add("EMailSender","")
        _controlConfig.Add("EMailToList","")
        _controlConfig.Add("SMSToList","")
        _controlConfig.Add("Level1AlarmMode","Off")
        _controlConfig.Add("Level2AlarmMode","Off")
        _controlConfig.Add("Level3AlarmMode","Off")
        _controlConfig.Add("Level1ShutDnMask","0")
        _controlConfig.Add("Level2ShutDnMask","0")
        _controlConfig.Add("Level3ShutDnMask","0")
        _controlConfig.Add("Level1Audible","False")
        _controlConfig.Add("Level2Audible","False")
        _controlConfig.Add("Level3Audible","False")
        _controlConfig.Add("Level1Notify","False")
        _controlConfig.Add("Level2Notify","False")
        _controlConfig.Add("Level3Notify","False")
        _controlConfig.Add("Level1Sensitivity","50")
        _controlConfig.Add("Level2Sensitivity","50")
        _controlConfig.Add("Level3Sensitivity","50")
        _controlConfig.Add("HeaterHighLimit","")
        _controlConfig.Add("HeaterLowLimit","")
        _controlConfig.Add("HeaterLowReset","")
        _controlConfig.Add("UnitRunTime","0")
        _controlConfig.Add("EnablePMNotify","False")
        _controlConfig.Add("UnitPMTime","31536000")
        _controlConfig.Add("UserPMTime1","31536000")
        _controlConfig.Add("UserPMTime2","31536000")
        _controlConfig.Add("UnitFactDefault","0")
        _controlConfig.Add("AutoCalZeroMode","N2")
        _controlConfig.Add("AutoCal100Mode","InVessel")
        _controlConfig.Add("AutoCalLpNum","-1")
        _controlConfig.Add("AutoCalPolMins","360")
        _controlConfig.Add("AutoCalState","0")
        _controlConfig.Add("AutoCalFactor","0.1")
        _controlConfig.Add("AutoCalAgitSP","25")
        _controlConfig.Add("AutoCalFlowSP","5")
        _controlConfig.Add("AutoCalTempSP","25")
    End Sub

    ''' <summary>
    ''' A name that is not present returns "". This looks the same as the seeded empty values such
    ''' as IPAddress, so a caller cannot tell a missing setting from a blank one.
    ''' </summary>
    Public Function GetItemVal(ByVal ItemName As String) As String
        If _controlConfig.ContainsKey(ItemName) Then
            return _controlConfig.Item(ItemName)
        Else
            return ""
        End If
    End Function

    Public Sub SetItemVal(ByVal Item As String,ByVal Value As String)
        Try
            ' The Dictionary indexer setter adds a name that is not present instead of failing, so
            ' unknown items join the XML output. The only case that throws is a Nothing key, and
            ' that call is silently ignored.
            _controlConfig.Item(Item) = Value
        Catch ex As Exception
            'Eat any exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes one element of the form item key="…" value="…". The writer escapes the attribute
    ''' values, so quotes and ampersands in passwords or lists stay valid XML.
    ''' </summary>
    Private Sub AddXMLItem(ByVal writer As XmlTextWriter, ByVal key As String, ByVal value As String)
        writer.WriteStartElement("item")
        writer.WriteAttributeString("key",key)
        writer.WriteAttributeString("value",value)
        writer.WriteEndElement()
    End Sub

    Public Function ToXmlString() As String
        dim ostream as new MemoryStream()
        ' UTF-8 text goes into memory. WriteStartDocument is never called, so no XML declaration
        ' is written.
        dim textWriter as XmlTextWriter = New XmlTextWriter(ostream,System.Text.Encoding.UTF8)
        textWriter.Formatting = Formatting.Indented
        textWriter.WriteStartElement("CONTROLLER_CONFIG")
        For Each K In _controlConfig.Keys
            addXMLItem(textWriter,K,_controlConfig.Item(K))
        Next
        textWriter.WriteEndElement()
        ' The writer buffers output, so it must be flushed before the stream is rewound. Otherwise
        ' the reader would miss the tail of the document.
        textWriter.Flush()
        ostream.Position = 0
        ' The whole stream is read back from position 0 and a CR-LF is appended to the returned
        ' text.
        return New StreamReader(ostream).ReadToEnd() & ControlChars.CrLf
    End Function


End Class
