Imports System.Xml

''' <summary>
''' The controller configuration that the maintenance panel's save job builds with clsControlCfgBuilder.
''' </summary>
Public Class ConfigBuilderTests

    ''' <summary>
    ''' Items set with SetItemVal come out as item elements with key and value attributes; UnitType
    ''' stays first, and a value holding "&lt;" is escaped in the text yet reads back as given.
    ''' </summary>
    <Fact>
    Public Sub ControllerConfigIsWrittenAsKeyValueItems()
        Dim cfg As New clsControlCfgBuilder
        cfg.SetItemVal("VesselSize", "10")
        cfg.SetItemVal("OITLocked", CStr(True))
        cfg.SetItemVal("NewItem", "a<b")

        Dim text As String = cfg.ToXmlString()
        Assert.EndsWith("</CONTROLLER_CONFIG>" & vbCrLf, text)
        Dim doc As New XmlDocument
        ' LoadXml would throw if "a<b" were written raw, so parsing alone checks the escaping.
        doc.LoadXml(text)
        Dim items As XmlNodeList = doc.SelectNodes("/CONTROLLER_CONFIG/item")
        Assert.Equal("UnitType", items(0).Attributes("key").Value)
        Assert.Equal("10", doc.SelectSingleNode("//item[@key='VesselSize']").Attributes("value").Value)
        Assert.Equal("True", cfg.GetItemVal("OITLocked"))
        Assert.Equal("a<b", doc.SelectSingleNode("//item[@key='NewItem']").Attributes("value").Value)
        ' A key that was never set reads back as an empty string.
        Assert.Equal("", cfg.GetItemVal("NoSuchItem"))
    End Sub
End Class

''' <summary>
''' The loop sections of a unit's Active\CONTROLn.CFG ("[01]" header, then Name=Value lines), read with
''' GetString and written with SaveDBValue.
''' </summary>
Public Class ConfigFileTests

    <Fact>
    Public Sub AnAbsentLabelIsNoMatchWhenTheLastLineHasNoCarriageReturn()
        Dim result As String = Nothing
        ' GetString runs on a background thread joined for at most 5 s, so a search that never
        ' ends fails this test instead of hanging the run.
        Dim t As New Threading.Thread(Sub() result = mdlConfiguration.GetString("PGain=1" & vbCrLf & "IGain=2", "DGain"))
        t.IsBackground = True
        t.Start()
        Assert.True(t.Join(5000), "GetString did not return")
        Assert.Equal("No match", result)
    End Sub

    <Fact>
    Public Sub ALabelOnTheLastLineWithoutCarriageReturnGivesItsValue()
        Assert.Equal("2", mdlConfiguration.GetString("PGain=1" & vbCrLf & "IGain=2", "IGain"))
    End Sub

    <Fact>
    Public Sub SavingAFieldChangesThatFieldNotAnEarlierOneContainingItsName()
        ' The folder ends with a separator because the paths below are built by plain
        ' concatenation, such as dir & "Active\CONTROL1.CFG".
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "r320cfg" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(dir & "Active")
        Dim oldDrive As String = PublicData.WRITEDRIVE
        PublicData.WRITEDRIVE = dir
        Try
            ' HighSetpoint comes before Setpoint in section [01], and [02] has its own Setpoint;
            ' saving Setpoint for [01] must turn 37 into 40 and leave 80 and 5 as they were.
            IO.File.WriteAllText(dir & "Active\CONTROL1.CFG", "[01]" & vbCrLf & "HighSetpoint=80" & vbCrLf & "Setpoint=37" & vbCrLf & "[02]" & vbCrLf & "Setpoint=5" & vbCrLf)
            mdlConfiguration.SaveDBValue(1, 1, "Setpoint", "40", False)
            Assert.Equal("[01]" & vbCrLf & "HighSetpoint=80" & vbCrLf & "Setpoint=40" & vbCrLf & "[02]" & vbCrLf & "Setpoint=5" & vbCrLf, IO.File.ReadAllText(dir & "Active\CONTROL1.CFG"))
        Finally
            ' WRITEDRIVE is shared by all tests, so its old value comes back even when an
            ' assertion fails.
            PublicData.WRITEDRIVE = oldDrive
            IO.Directory.Delete(dir, True)
        End Try
    End Sub
End Class
