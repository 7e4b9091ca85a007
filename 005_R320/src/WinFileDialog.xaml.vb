' Lets the user pick a removable drive and a CSV file name, then hands the full path back to the
' caller. On load it builds a drive menu, takes the first matching drive as the current folder and
' lists its *.csv files. Picking another drive reloads that list. Choosing a listed file, or
' typing a name on the on-screen keyboard, fills the file box. OK joins drive, name and ".csv"
' into sPath, which until then holds only the current drive.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class WinFileDialog
    Inherits Window

    ''' <summary>
    ''' Starts True, so closing the window any way other than OK reports a cancel.
    ''' </summary>
    Private mbCancel As Boolean = True
    Const DRIVE_REMOVABLE As Integer = 2
    Const DRIVE_FIXED As Integer = 3
    Private sPath As String = ""

#Region "PROPERTIES"
    Public ReadOnly Property FilePath As String
        Get
            Return (sPath)
        End Get
    End Property
#End Region


    Private LocTR As System.Resources.ResourceManager
    Private PopupTarget As UIElement


#Region "METHODEN"

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' If either box is empty, the click does nothing and the dialog stays open.
        If txtFile.Text <> "" And txtDrive.Text <> "" Then
            Dim sName As String = txtFile.Text
            ' Everything from the first dot on is dropped: drive "E:\" with "log.old.txt" gives
            ' "E:\log.csv". A name without a dot, or one starting with a dot (iPos = 1), is kept
            ' whole.
            Dim iPos As Integer = InStr(sName, ".")
            If iPos > 1 Then       'Name ist nicht leer
                sName = Microsoft.VisualBasic.Left(sName, iPos - 1)
            End If
            ' No separator is added, so the drive text must end in a backslash, as the "E:\"
            ' strings from GetLogicalDrives do.
            sName = txtDrive.Text + sName + ".csv"
            sPath = sName
            mbCancel = False
            Me.Close()
        End If
    End Sub

    Private Sub btnCan_Click(sender As Object, e As RoutedEventArgs) Handles btnCan.Click
        mbCancel = True
        Me.Close()
    End Sub

    Public ReadOnly Property Cancel As Boolean
        Get
            Return (mbCancel)
        End Get
    End Property


    '*************************************
    '*
    '*      Alle Laufwerke bestimmen
    '*
    '*************************************
    Private Sub FillDrives()
        Dim sDrive As String
        Dim myMenuItem As MenuItem

        Try
            Dim drives As String() = _
              System.IO.Directory.GetLogicalDrives()
            ' The menu is rebuilt on every call, so each item gets exactly one Click handler.
            mnuDrive.Items.Clear()          'erst mal leeren
            For Each sDrive In drives       'Menüeinträge bauen
                ' Only drives reported as type 2 are offered, and A:, C: and D: are always left
                ' out.
                If PublicData.GetDriveType(sDrive) = DRIVE_REMOVABLE And _
                    sDrive <> "C:\" And sDrive <> "D:\" And _
                    sDrive <> "A:\" Then
                    myMenuItem = New MenuItem
                    myMenuItem.Header = sDrive
                    myMenuItem.Style = FindResource("TelroliaMenuItemStyle")
                    myMenuItem.Height = 40
                    mnuDrive.Items.Add(myMenuItem)          'Menüeinträge einhängen
                    AddHandler myMenuItem.Click, AddressOf DriveMenu_Click         'Signal
                    ' Only the first match becomes the default, and only while no path is set, so
                    ' reopening the menu keeps the current choice.
                    If sPath = "" Then
                        txtDrive.Text = sDrive
                        sPath = sDrive
                    End If
                End If
            Next
        Catch exp As Exception
            PublicData.MsgBox(exp.Message + vbCrLf + vbCrLf + exp.StackTrace, _
                   WinPopupMsg.MessageType.OK, "ERROR:File-FillDrives")
        End Try
    End Sub


    Private Sub DriveMenu_Click(sender As Object, e As RoutedEventArgs)
        ' Header holds the drive string set in FillDrives.
        txtDrive.Text = sender.Header
        btnDrive.IsChecked = False
        FillLst(txtDrive.Text)          'Directory füllen
    End Sub


    Private Sub FillLst(ByVal sDir As String)
        Dim bFound As Boolean = True
        Dim sName As String = ""
        Dim sFile As String = ""
        Try
            lstFiles.Items.Clear()
            sPath = sDir            'für weitere Benutzung speichern
            ' With an empty sDir, because no drive matched, the pattern "*.csv" is relative.
            sFile = sDir + "*.csv"
            Try     'finde alle behandelten Dateien
                ' Dir with a pattern starts the search; each later Dir() without arguments returns
                ' the next match, and an empty string ends it.
                sName = Dir(sFile, FileAttribute.Normal)            'erste Datei
                If Len(sName) = 0 Then  'nix gefunden
                    bFound = False
                Else
                    lstFiles.Items.Add(sName)           'listbox füllen
                End If
                Do Until Not bFound '    alle Dateien des Verzeichnisses auflisten
                    sName = Dir()       'laust Dir weitere
                    If Len(sName) = 0 Then  'nix gefunden
                        bFound = False
                    Else
                        lstFiles.Items.Add(sName)
                    End If
                Loop
            Catch exp As Exception
            End Try
        Catch exp As Exception
            PublicData.MsgBox(exp.Message, WinPopupMsg.MessageType.OK, "ERROR:Directory")
        End Try

    End Sub
#End Region

#Region "EVENTS"
    Private Sub WinFileDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Labels come from the "R320.UCTrend" resources in MainWindow's assembly.
        LocTR = New System.Resources.ResourceManager("R320.UCTrend",
                                      GetType(MainWindow).Assembly)
        lblDrive.Text = LocTR.GetString("sDrives")
        lblFile.Text = LocTR.GetString("sFile")
        txtFile.Text = ""
        FillDrives()            'Laufwerke bestimmen
        ' This must follow FillDrives, which sets sPath to the default drive.
        FillLst(sPath)          'Directory füllen
    End Sub

    Private Sub btnDrive_Click(sender As Object, e As RoutedEventArgs) Handles btnDrive.Click
        ' The menu opens only when the toggle becomes checked; picking a drive or closing the menu
        ' unchecks it again.
        If btnDrive.IsChecked Then     'Menü einhängen
            FillDrives()
            mnuDrive.PlacementTarget = btnDrive
            PopupTarget = mnuDrive.PlacementTarget
            mnuDrive.IsOpen = True
        End If

    End Sub

    Private Sub lstFiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstFiles.SelectionChanged
        ' Clearing the list raises this event with index -1, which is ignored.
        If lstFiles.SelectedIndex <> -1 Then
            txtFile.Text = lstFiles.SelectedItem
        End If

    End Sub

    Private Sub btnFile_Click(sender As Object, e As RoutedEventArgs) Handles btnFile.Click
        Dim wTg As String
        If btnFile.IsChecked Then
            Dim winKeybd As New WinKbd(LocTR.GetString("sExpFile"), "", WinKbd.KeyboardMode.VALUE)
            winKeybd.ShowDialog()
            wTg = winKeybd.ReturnValue
            ' Nothing means the keyboard input was not accepted, so the old text stays.
            If Not IsNothing(wTg) Then          'eingabe soll übernommen werden
                txtFile.Text = wTg
            End If
            ' Unchecked here so the next click opens the keyboard again.
            btnFile.IsChecked = False
        End If

    End Sub

    Private Sub mnuDrive_Closed(sender As Object, e As RoutedEventArgs) Handles mnuDrive.Closed
        btnDrive.IsChecked = False
    End Sub

#End Region

End Class
