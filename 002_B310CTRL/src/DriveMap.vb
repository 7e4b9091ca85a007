''' <summary>
''' Where the drives C:\ and D:\ that the code names lie: the appSettings "DriveC" and "DriveD" of
''' the program's .exe.config give a folder (relative to the working folder, the run folder); without
''' the setting the drive itself is used, as on the unit.
''' </summary>
Public Module DriveMap
    Public Function DrivePath(ByVal Drive As String) As String
        Dim sPath As String = System.Configuration.ConfigurationManager.AppSettings("Drive" & Left(Drive, 1))
        If String.IsNullOrEmpty(sPath) Then Return Drive
        sPath = System.IO.Path.GetFullPath(sPath)
        If Not sPath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then sPath &= System.IO.Path.DirectorySeparatorChar
        Return sPath
    End Function
End Module
