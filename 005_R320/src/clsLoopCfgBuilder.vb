' Keeps one control loop's settings as a fixed set of named string values, seeds them from
' defaults and the unit's loop name, and serialises them to an XML fragment. The key set is fixed
' when the object is built. SetItemVal only overwrites existing keys, and GetItemVal returns an
' empty string for unknown ones. CopyValues pulls every key's value from another builder through
' GetItemVal, and ToXmlString writes the current values as one item element per key.
Imports System.IO
Imports System.Xml

Public Class clsLoopCfgBuilder

    ''' <summary>
    ''' Every value is stored as text, including numbers and the "True"/"False" flags, so callers
    ''' convert on read.
    ''' </summary>
    Private moLoopCfg As New Dictionary(Of String, String)
    ''' <summary>
    ''' Becomes part of the XML root element name.
    ''' </summary>
    Private miLpNum As Integer

    ''' <summary>
    ''' The loop name comes from mo315Unit.Loops at index LpNum, and every other key gets a fixed
    ''' default. Adding a key here is the only way it can later be set, read or serialised.
    ''' </summary>
    Public Sub New(ByVal LpNum As Integer, ByVal mo315Unit As clsBF315Unit)
        miLpNum = LpNum
        moLoopCfg.Add("LoopName", mo315Unit.Loops(miLpNum).LpName)
        moLoopCfg.Add("AliasName", "")
        moLoopCfg.Add("LoopType", "-1")
        moLoopCfg.Add("Units", "None")
        moLoopCfg.Add("InputType", "0")
        moLoopCfg.Add("InputModule", "-1")
        moLoopCfg.Add("InputDevice", "-1")
        moLoopCfg.Add("OutputTypeA", "0")
        moLoopCfg.Add("OutputTypeB", "0")
        moLoopCfg.Add("AuxOutType", "0")
        moLoopCfg.Add("OutputAction", "0")
        moLoopCfg.Add("AuxOutAction", "0")
        moLoopCfg.Add("OutputModuleA", "-1")
        moLoopCfg.Add("OutputModuleB", "-1")
        moLoopCfg.Add("OutputADevice", "-1")
        moLoopCfg.Add("OutputBDevice", "-1")
        moLoopCfg.Add("AuxOutputModule", "-1")
        moLoopCfg.Add("AuxOutputDevice", "-1")
        moLoopCfg.Add("mAmp0To20", "False")
        moLoopCfg.Add("OnModeScale", "0")
        moLoopCfg.Add("OutputMult", "100")
        moLoopCfg.Add("NormConst", "100")
        moLoopCfg.Add("PGain", "0")
        moLoopCfg.Add("IGain", "0")
        moLoopCfg.Add("DGain", "0")
        moLoopCfg.Add("DeadBand", "0")
        moLoopCfg.Add("EnableCalibration", "False")
        moLoopCfg.Add("InputOffset", "0")
        moLoopCfg.Add("ZeroStandard", "0")
        moLoopCfg.Add("CalSpanGain", "0")
        moLoopCfg.Add("CalFlowRate", "0")
        moLoopCfg.Add("CascadeFrom", "-1")
        moLoopCfg.Add("CascadeLowLimit", "0")
        moLoopCfg.Add("CascadeHighLimit", "100")
        moLoopCfg.Add("CascadeOffset", "0")
        moLoopCfg.Add("CascadeGain", "1")
        moLoopCfg.Add("CascadeLinearity", "1")
        moLoopCfg.Add("CascadeEnable", "False")
        moLoopCfg.Add("ControlMode", "0")
        moLoopCfg.Add("FilterBand", "0")
        moLoopCfg.Add("FilterGain", "1")
        moLoopCfg.Add("Primary1", "False")
        moLoopCfg.Add("Prime", "False")
        moLoopCfg.Add("PumpAsgn", "0")
        moLoopCfg.Add("PWMPeriod", "0")
        moLoopCfg.Add("PumpMode", "0")
        moLoopCfg.Add("Sensitivity", "0")
        moLoopCfg.Add("DecimalPlaces", "1")
        moLoopCfg.Add("SetpointLowLimit", "0")
        moLoopCfg.Add("SetpointHighLimit", "0")
        moLoopCfg.Add("Setpoint", "0")
        moLoopCfg.Add("Active", "False")
        moLoopCfg.Add("ABSLow", "0")
        moLoopCfg.Add("ABSHigh", "100")
        moLoopCfg.Add("ABSEnable", "False")
        moLoopCfg.Add("ABSAudible", "False")
        moLoopCfg.Add("DEVLow", "5")
        moLoopCfg.Add("DEVHigh", "5")
        moLoopCfg.Add("DEVEnable", "False")
        moLoopCfg.Add("DEVAudible", "False")
        moLoopCfg.Add("AlarmShutDnMask", "0")
        moLoopCfg.Add("ShutDown", "False")
        moLoopCfg.Add("AgitBoostStart", "0")
        moLoopCfg.Add("AgitBoostInc", "0")
        moLoopCfg.Add("SerialDriverFile", "")
        moLoopCfg.Add("SerialDriverPort", "0")
        moLoopCfg.Add("SerialDriverParam", "")
        moLoopCfg.Add("TotalFlow", "0")
        moLoopCfg.Add("SetpointProfile", "")
        moLoopCfg.Add("ProfileEnabled", "False")
        moLoopCfg.Add("NotifyEnabled", "False")
        moLoopCfg.Add("CascadeProfile", "")
        moLoopCfg.Add("CalibratePump", "False")
        moLoopCfg.Add("LoopOnTime1", "0")
        moLoopCfg.Add("LoopOnTime1Enabled", "True")
        moLoopCfg.Add("LoopOnTime2", "0")
        moLoopCfg.Add("LoopOnTime2Enabled", "True")
        moLoopCfg.Add("LoopPMTime", "2000")
        moLoopCfg.Add("CalTemp", "25.0")
        moLoopCfg.Add("EnableTempComp", "False")
        moLoopCfg.Add("CalibrationMode", "0")
    End Sub

    Public Sub SetItemVal(ByVal Item As String, ByVal Value As String)
        Try
            ' Unknown keys are rejected with a message box rather than added, so the key set never
            ' grows after construction.
            If moLoopCfg.ContainsKey(Item) Then
                moLoopCfg.Item(Item) = Value
            Else
                PublicData.MsgBox("No Item - " & Item)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Function GetItemVal(ByVal Item As String) As String
        Try
            ' A missing key throws KeyNotFoundException, which is turned into an empty string.
            GetItemVal = moLoopCfg.Item(Item)
        Catch ex As Exception
            GetItemVal = ""
        End Try
    End Function

    Public Sub CopyValues(ByVal LpCfg As clsLoopCfgBuilder)
        ' ToList takes a snapshot of the keys so values can be reassigned inside the loop;
        ' changing a Dictionary while enumerating its own Keys can invalidate the enumerator. Keys
        ' absent in LpCfg end up as "" through GetItemVal.
        For Each Item As String In moLoopCfg.Keys.ToList()
            moLoopCfg.Item(Item) = LpCfg.GetItemVal(Item)
        Next Item
    End Sub

    ''' <summary>
    ''' Writes one self-closing element such as &lt;item key="Setpoint" value="0" /&gt;.
    ''' </summary>
    Private Sub AddXMLItem(ByVal writer As XmlTextWriter, ByVal key As String, ByVal value As String)
        writer.WriteStartElement("item")
        writer.WriteAttributeString("key", key)
        writer.WriteAttributeString("value", value)
        writer.WriteEndElement()
    End Sub

    Public Function ToXmlString() As String
        Dim MemStream As New MemoryStream
        Dim writer As XmlTextWriter

        writer = New XmlTextWriter(MemStream, System.Text.Encoding.UTF8)
        writer.Formatting = Formatting.Indented
        ' The root name carries the loop number, e.g. LOOP_CONFIG3 for loop 3. No XML declaration
        ' is written, so the result is a fragment.
        writer.WriteStartElement("LOOP_CONFIG" & miLpNum)
        ' Items appear in the dictionary's enumeration order.
        For Each Key As String In moLoopCfg.Keys
            AddXMLItem(writer, Key, moLoopCfg.Item(Key))
        Next
        writer.WriteEndElement()
        ' Flush pushes the buffered XML into MemStream before it is read back.
        writer.Flush()
        Dim objStreamReader As New StreamReader(MemStream)
        ' The writer leaves the stream positioned at its end, so without rewinding ReadToEnd would
        ' return nothing.
        MemStream.Position = 0
        ' The returned text always ends with a CrLf.
        ToXmlString = objStreamReader.ReadToEnd + vbCrLf
    End Function

End Class
