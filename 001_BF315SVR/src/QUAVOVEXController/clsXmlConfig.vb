' Loads and saves the controller configuration as XML. Self-closing item elements carry key and
' value attributes and are grouped under section elements. ReadCfg fills the shared controller and
' per-loop dictionaries from the active file. It then merges a defaults file, which only adds
' missing controller and loop keys but overwrites factory defaults. Factory-default items in the
' active file are skipped. WriteConfig writes those same dictionaries to a temporary file and then
' swaps it in for the active file, so an error while building the XML leaves the active file
' untouched. goFileMtx guards the file reads, writes, copies and the swap, and goCfgMutex wraps
' each whole WriteConfig.
Namespace QUAVOVEXController
Public Class clsXmlConfig
    Private msFilePath As String
    Private rdr As System.Xml.XmlTextReader = Nothing
    Private xwriter As System.Xml.XmlTextWriter = Nothing
    Private srdr As System.IO.StreamReader
    Private swtr As System.IO.StreamWriter
    Private msTempPath As String
    Private msDefPath As String

    Public Property FilePath() As String
        Get
            Return msFilePath
        End Get
        Set(ByVal value As String)
            msFilePath = value
        End Set
    End Property

    Public Property DefaultPath() As String
        Get
            Return msDefPath
        End Get
        Set(ByVal value As String)
            msDefPath = value
        End Set
    End Property

    Public Sub New(Optional ByVal FilePath As String = "")
        ' The file mutex is shared and created on first use. Every instance therefore locks the
        ' same object.
        If goFileMtx Is Nothing Then
            goFileMtx = New Threading.Mutex
        End If
        msFilePath = FilePath
        ' The temporary file always sits in the Active folder on WRITEDRIVE, whatever FilePath is.
        msTempPath = WRITEDRIVE & "Active\CtrlConfig.tmp"
        msDefPath = ""
    End Sub

    Public Sub ReadCfg()
        Dim Itm As String
        Dim Val As String
        Dim CfgSect As String = ""
        Dim LoopNum As Integer

        goFileMtx.WaitOne()
        Try
            rdr = New System.Xml.XmlTextReader(msFilePath)
            rdr.XmlResolver = Nothing
            ' Every non-empty start element becomes the current section, and only self-closing
            ' item elements are read as values. For example, an item with key SP and value 50
            ' inside LOOP_CONFIG3 is stored in goLoops(3).
            Do While (rdr.Read())
                If (rdr.IsStartElement()) Then
                    If (rdr.IsEmptyElement()) Then
                        If (rdr.Name = "item") Then
                            Itm = rdr.GetAttribute("key")
                            Val = rdr.GetAttribute("value")

                            ' Values from the active file overwrite keys that already exist in
                            ' memory.
                            If (CfgSect = "CONTROLLER_CONFIG") And (Itm <> "") Then
                                If Not gCtrlCfg.ContainsKey(Itm) Then
                                    gCtrlCfg.Add(Itm, Val)
                                Else
                                    gCtrlCfg(Itm) = Val
                                End If
                            ElseIf (CfgSect = "FACTORY_DEFAULTS") And (Itm <> "") Then
                            ElseIf (Left(CfgSect, 11) = "LOOP_CONFIG") And (Itm <> "") Then
                                ' The section name after its first 11 characters is converted to a
                                ' loop index, so LOOP_CONFIG3 gives 3. A non-numeric suffix raises
                                ' an exception that ends the read of this file.
                                LoopNum = Right(CfgSect, Len(CfgSect) - 11)
                                If Not goLoops(LoopNum).LoopConfig.ContainsKey(Itm) Then
                                    goLoops(LoopNum).LoopConfig.Add(Itm, Val)
                                Else
                                    goLoops(LoopNum).LoopConfig.Item(Itm) = Val
                                End If
                            End If
                        End If
                    Else
                        CfgSect = rdr.Name
                    End If
                End If
            Loop
            rdr.Close()
        Catch ex As Exception
            If rdr IsNot Nothing Then rdr.Close()
        End Try

        If msDefPath <> "" Then
            Try
                rdr = New System.Xml.XmlTextReader(msDefPath)
                rdr.XmlResolver = Nothing
                Do While (rdr.Read())
                    If (rdr.IsStartElement()) Then
                        If (rdr.IsEmptyElement()) Then
                            If (rdr.Name = "item") Then
                                Itm = rdr.GetAttribute("key")
                                Val = rdr.GetAttribute("value")

                                ' In the defaults file, controller and loop keys are only added
                                ' when missing, so values from the active file take precedence.
                                If (CfgSect = "CONTROLLER_CONFIG") And (Itm <> "") Then
                                    If Not gCtrlCfg.ContainsKey(Itm) Then
                                        gCtrlCfg.Add(Itm, Val)
                                    End If
                                ElseIf (CfgSect = "FACTORY_DEFAULTS") And (Itm <> "") Then
                                    If Not gFactDef.ContainsKey(Itm) Then
                                        gFactDef.Add(Itm, Val)
                                    Else
                                        gFactDef(Itm) = Val
                                    End If
                                ElseIf (Left(CfgSect, 11) = "LOOP_CONFIG") And (Itm <> "") Then
                                    LoopNum = Right(CfgSect, Len(CfgSect) - 11)
                                    If Not goLoops(LoopNum).LoopConfig.ContainsKey(Itm) Then
                                        goLoops(LoopNum).LoopConfig.Add(Itm, Val)
                                    End If
                                End If
                            End If
                        Else
                            CfgSect = rdr.Name
                        End If
                    End If
                Loop
                rdr.Close()
            Catch ex As Exception
                If rdr IsNot Nothing Then rdr.Close()
            End Try

        End If
        ' The mutex is held across both files, so no write can happen between reading the active
        ' file and reading the defaults file.
        goFileMtx.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Any failure returns an empty string, which looks the same to the caller as an empty file.
    ''' </summary>
    Public Function ReadConfigFile() As String
        Dim Contents As String = ""
        goFileMtx.WaitOne()
        Try
            srdr = New System.IO.StreamReader(msFilePath)
            Contents = srdr.ReadToEnd()
            srdr.Close()
        Catch ex As Exception
            Contents = ""
        End Try
        goFileMtx.ReleaseMutex()

        Return Contents
    End Function

    ''' <summary>
    ''' Replaces the whole file with Content. Errors are silently ignored.
    ''' </summary>
    Public Sub WriteConfigFile(ByVal Content As String)
        goFileMtx.WaitOne()
        Try
            swtr = New System.IO.StreamWriter(msFilePath, False)
            swtr.Write(Content)
            swtr.Flush()
            swtr.Close()
        Catch ex As Exception
        End Try
        goFileMtx.ReleaseMutex()

    End Sub

    Private Sub AddXMLItem(ByVal writer As System.Xml.XmlTextWriter, ByVal key As String, ByVal value As String)
        writer.WriteStartElement("item")
        writer.WriteAttributeString("key", key)
        writer.WriteAttributeString("value", value)
        writer.WriteEndElement()
    End Sub

    'Write system level variables.
    Private Sub WriteSysCfg(ByVal writer As System.Xml.XmlTextWriter)
        writer.WriteStartElement("SYSTEM_CONFIG")

        writer.WriteComment("BF315 controller generated configuration file.")

        ' Now is turned into a string using the current culture's date format.
        AddXMLItem(writer, "Date", Now)
        AddXMLItem(writer, "Version", VERSION)

        writer.WriteEndElement()
    End Sub

    'Write all factory default values
    Private Sub WriteFactDef(ByVal writer As System.Xml.XmlTextWriter)
        Dim ItmVal As String
        Dim Itm As String = ""

        writer.WriteStartElement("FACTORY_DEFAULTS")
        For I As Integer = 0 To gFactDef.Count - 1
            Try
                Itm = gFactDef.Keys(I)
                ItmVal = gFactDef(Itm)
            Catch ex As Exception
                ItmVal = ""
            End Try
            AddXMLItem(writer, Itm, ItmVal)
        Next

        writer.WriteEndElement()
    End Sub

    'Write all Controller Cfg Values.
    Private Sub WriteCtrlCfg(ByVal writer As System.Xml.XmlTextWriter)
        Dim ItmVal As String
        Dim Idx As Integer
        Dim Itm As String = ""

        writer.WriteStartElement("CONTROLLER_CONFIG")
        For I As Integer = 0 To gCtrlCfg.Count - 1
            Try
                Itm = gCtrlCfg.Keys(I)
                ItmVal = gCtrlCfg(Itm)
                ' Only the text before the first "|" is saved, so "a.rcp|x" is written as "a.rcp".
                ' A value with no "|", or with "|" as its first character, is written in full.
                If Itm = "StoredRecipeFile" Then
                    Idx = InStr(ItmVal, "|")
                    If Idx > 1 Then
                        ItmVal = Microsoft.VisualBasic.Left(ItmVal, Idx - 1)
                    End If
                End If
            Catch ex As Exception
                ItmVal = ""
            End Try
            AddXMLItem(writer, Itm, ItmVal)
        Next

        writer.WriteEndElement()
    End Sub

    'Write all loop Cfg values.
    Private Sub WriteLoopCfg(ByVal writer As System.Xml.XmlTextWriter, ByVal LpNum As Integer)
        writer.WriteStartElement("LOOP_CONFIG" & LpNum)
        Try
            Dim Itm As String
            Dim ItmVal As String
            ' If the loop's dictionary cannot be reached, an empty section element is still
            ' written, so the section count stays at one per loop.
            Dim LoopCfg As Dictionary(Of String, String) = goLoops(LpNum).LoopConfig.ItemsByName
            For I As Integer = 0 To LoopCfg.Count - 1
                Try
                    Itm = LoopCfg.Keys(I)
                    ItmVal = LoopCfg.Item(Itm)
                    AddXMLItem(writer, Itm, ItmVal)
                Catch ex As Exception
                    ItmVal = ""
                End Try
            Next
        Catch ex As Exception
        End Try

        writer.WriteEndElement()
    End Sub

    Public Sub WriteConfig()
        goCfgMutex.WaitOne()

        Try
            xwriter = New System.Xml.XmlTextWriter(msTempPath, System.Text.Encoding.UTF8)
            xwriter.Formatting = System.Xml.Formatting.Indented
            xwriter.WriteStartDocument()
            xwriter.WriteStartElement("BF315_CONFIG")

            WriteSysCfg(xwriter)
            WriteFactDef(xwriter)
            WriteCtrlCfg(xwriter)
            ' Each loop index gets its own LOOP_CONFIG section, which matches the suffix that
            ' ReadCfg parses.
            For lp As Integer = 0 To (MAXLOOPS - 1)
                WriteLoopCfg(xwriter, lp)
            Next

            xwriter.WriteEndElement()
            xwriter.WriteEndDocument()

            xwriter.Flush()
            xwriter.Close()

            ' RenameFile takes only a new name, so this loop strips everything up to the last
            ' backslash. For example, D:\Active\Ctrl.xml becomes Ctrl.xml. The temp file is
            ' renamed inside its own folder.
            Dim S As String = msFilePath
            Dim I As Integer = 0

            I = InStr(S, "\")
            While (I > 0)
                S = Microsoft.VisualBasic.Right(S, Len(S) - I)
                I = InStr(S, "\")
            End While

            goFileMtx.WaitOne()
            Try
                ' The delete and rename happen under the file mutex, so readers never see the
                ' moment when the active file is missing.
                My.Computer.FileSystem.DeleteFile(msFilePath)
                My.Computer.FileSystem.RenameFile(msTempPath, S)
                FlushFileToDisk(msFilePath)
            Catch ex As Exception
            End Try
            goFileMtx.ReleaseMutex()

        Catch ex As Exception

        End Try
        ' Because every exception is caught, the config mutex is released whether or not the write
        ' succeeded.
        Call goCfgMutex.ReleaseMutex()
    End Sub

    'Copy a config file and flush the copy to disk.
    Public Sub CfgFileCopy(ByVal SourcePath As String, ByVal DestPath As String)
        ' The copy and flush run under the file mutex. Any error, including one from the copy, is
        ' silently ignored.
        goFileMtx.WaitOne()
        Try
            FileCopy(SourcePath, DestPath)
            FlushFileToDisk(DestPath)
        Catch ex As Exception
        End Try
        goFileMtx.ReleaseMutex()
    End Sub

End Class
End Namespace
