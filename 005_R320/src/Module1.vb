' Shared helpers that read a text file into a string and turn a numeric string into display text
' whose decimal places shrink as the magnitude grows. Both catch every exception, show it in a
' modal message box, log it to file when PublicData.EvLogger exists, and return an empty string.
Imports System.IO
Module Module1

    Public Function LoadIniFile(ByVal sFile As String) As String
        LoadIniFile = ""
        Try
            ' Dir returns an empty string when no normal file matches, which triggers only a
            ' notice. The ReadTextFile call below still runs afterwards.
            If Dir(sFile, FileAttribute.Normal) = "" Then
                PublicData.MsgBox("Cannot Load file " & sFile & ".", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Information, "ERROR - LoadConfigFile")
            End If
            ' The result is whatever ReadTextFile returns, and an exception from it is handled by
            ' the Catch.
            LoadIniFile = ReadTextFile(sFile)
        Catch ioEx As Exception
            PublicData.MsgBox(ioEx.Message & vbNewLine & vbNewLine & ioEx.StackTrace, MsgBoxStyle.ApplicationModal Or MsgBoxStyle.Critical, "ERROR:Module1-LoadIniFile")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ioEx.Message & ioEx.StackTrace)
            End If
            Return ""
        End Try
    End Function

#Region " Format for display "
    '    Syntax: AutoFormat(string)
    '    evaluates the string for the the following criteria and
    '    formats string accordingly:
    '    below 1: 4 decimal places
    '    1 to below 10: 2 decimal places
    '    10 to below 100: 1 decimal place
    '    100 and above: no decimal places
    '    a leading sign is added for negative values
    Public Function AutoFormat(ByVal sTemp As String) As String
        Dim sUsed As String
        Dim lSign As Boolean
        Try
            sUsed = ""
            lSign = False
            ' Val parses the leading numeric part, so non-numeric text gives 0 and formats as
            ' "0.0000".
            If Val(sTemp) < 0 Then
                lSign = True
                ' The invariant culture keeps a period as the decimal separator, because Val only
                ' recognises a period when it re-parses sTemp below.
                sTemp = Math.Abs(Val(sTemp)).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            ' Branches test the absolute value. For example, "-3.14159" becomes "3.14159", lands
            ' in the below-10 branch as "3.14", and is returned as "-3.14", while "250.7" rounds
            ' to "251".
            If Val(sTemp) < 1 Then  ' 0.0000
                sUsed = Format(Val(sTemp), "####0.0000")
            ElseIf Val(sTemp) < 10 Then  '1.00
                sUsed = Format(Val(sTemp), "#####0.00")
            ElseIf Val(sTemp) < 100 Then ' 10.0
                sUsed = Format(Val(sTemp), "######0.0")
            Else
                sUsed = Format(Val(sTemp), "#######0") '100+
            End If
            If lSign = True Then
                sUsed = "-" & sUsed
            End If
            AutoFormat = sUsed
        Catch ioEx As Exception
            PublicData.MsgBox(ioEx.Message & vbNewLine & vbNewLine & ioEx.StackTrace, MsgBoxStyle.ApplicationModal Or MsgBoxStyle.Critical, "ERROR:Module1-AutoFormat")
            If PublicData.EvLogger IsNot Nothing Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, ioEx.Message & ioEx.StackTrace)
            End If
            Return ""
        End Try
    End Function

#End Region

End Module
