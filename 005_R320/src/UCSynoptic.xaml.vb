' Shows a live overview of one unit's control loops as grouped tiles, each with a toggle button, a
' units label and a process value, plus level indicators, an exhaust-heater button and an animated
' impeller. The constructor fills three parallel lists whose index i matches BF315Unit.Loops(i),
' waits briefly on the unit's RequestStatus flag, hides tiles for loops without an alias, draws
' once and creates two dispatcher timers. Once the control is loaded, the status timer redraws
' whenever RequestStatus is False and then sets it True again. The first connected redraw reruns
' the tile setup and slows polling from 10 ms to 1 s, and unloading stops both timers and resets
' this cycle. Presses on tiles raise GaugeEvnt with the loop number or ChildEvnt with the unit,
' depending on SingleView, the user's privilege level and the OIT lock list.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class SynopticView

#Region "page Level variables"

    ''' <summary>
    ''' Created in the constructor with a 10 ms interval but started only by the Loaded handler.
    ''' Update_Status raises the interval to 1000 ms after the first connected refresh, and the
    ''' Unloaded handler puts it back to 10 ms.
    ''' </summary>
    Dim dpTimer As DispatcherTimer         'Timer that runs for updating the displayed status
    ''' <summary>
    ''' Runs only while loop 0 is not in manual mode. Each 100 ms tick shows the next of eight
    ''' impeller frames, so one full turn takes 800 ms.
    ''' </summary>
    Dim ImpTimer As DispatcherTimer         'Timer that rotates the impeller image

    ''' <summary>
    ''' Set once in the constructor through the BF315Unit property, and every redraw reads its Loops
    ''' collection by index 0 to 23. With fewer loops the indexing throws, so the redraw is cut
    ''' short and the error is logged.
    ''' </summary>
    Dim mo315Unit As clsBF315Unit          'Unit being monitored
    ''' <summary>
    ''' Decides the control's role. When False, the labels are narrowed to 18 points, pump units
    ''' read the ML/Ms resource, HasBorder draws a border and any press raises ChildEvnt. When True,
    ''' a permitted user's tile press raises GaugeEvnt instead.
    ''' </summary>
    Dim mbSingleView As Boolean      'True if the form is the main screen, false if not

    ''' <summary>
    ''' lstButtons, lstTxtUn and lstTxtPV are parallel lists: AddControls fills each with 24 entries
    ''' in the same order. Index i in all three, in BF315Unit.Loops(i) and in the Select Case of
    ''' SetupControls therefore means the same loop, and adding or reordering a tile means changing
    ''' all of them together.
    ''' </summary>
    Dim lstButtons As List(Of System.Windows.Controls.Primitives.ToggleButton) 'List of On/Off buttons in all parent UC views
    Dim lstTxtUn As List(Of System.Windows.Controls.TextBlock) 'List of units on buttons in all parent UC views
    Dim lstTxtPV As List(Of System.Windows.Controls.TextBlock) 'List of PV values in buttom sin all UC views

    ''' <summary>
    ''' Lifecycle counter: 0 before Loaded or after Unloaded, 1 once loaded and waiting for the
    ''' first connected refresh, and 2 after that refresh has rerun Init and slowed dpTimer.
    ''' Update_Status acts only on the value 1, so each load triggers the re-setup once.
    ''' </summary>
    Dim frmloaded As Integer = 0 'loaded counter to restart dp timer and clear PV value box
    Dim mHasBorder As Boolean     'Does control have a border?
    ''' <summary>
    ''' Index of the next impeller frame to show, 0 through 7, advanced and wrapped by ImpRoation.
    ''' It is not reset when ImpTimer stops, so the animation resumes from the frame where it
    ''' stopped.
    ''' </summary>
    Dim ImpState As Integer = 0
#End Region

    ''' <summary>
    ''' Raised with the displayed unit in two cases: when the control is pressed in a non-single
    ''' view, or when a tile press in the single view is not allowed to open a gauge (see
    ''' TouchHandler).
    ''' </summary>
    Event ChildEvnt(ByVal unit As clsBF315Unit)

    ''' <summary>
    ''' Raised only by TouchHandler in the single view, carrying the unit and the loop number of the
    ''' pressed tile.
    ''' </summary>
    Event GaugeEvnt(ByVal unit As clsBF315Unit, ByVal LpNum As clsBF315Loop.LoopNumber)

#Region "Properties"

    'sets UC to have a border
    Public Property HasBorder As Boolean
        Get
            Return mHasBorder
        End Get
        Set(ByVal sb As Boolean)
            mHasBorder = sb

            ' Only the non-single view is changed; in the single view the setter stores the flag
            ' and leaves BorderBrush and BorderThickness as they are. The thickness is 3 in both
            ' branches, so switching the flag changes only the color and the content keeps its
            ' size and position.
            If mHasBorder = True Then

                If SingleView = False Then 'Viewer, border set by detail Viewer, dont add a border
                    ' FindResource looks the key up through this control, its ancestors and the
                    ' application resources, and throws if mBlue cannot be found.
                    Me.BorderBrush = Me.FindResource("mBlue")
                    Me.BorderThickness = New Thickness(3, 3, 3, 3)
                End If

            Else
                If SingleView = False Then 'Viewer, border set by detail Viewer, dont add a border
                    Me.BorderBrush = Brushes.Transparent
                    Me.BorderThickness = New Thickness(3, 3, 3, 3)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The constructor sets this before any other setup. LocalizeUC reads it only once, during
    ''' construction, so changing it afterwards does not resize labels that were already sized.
    ''' </summary>
    Public Property SingleView() As Boolean 'True if the form is the main screen, false if not
        Get
            Return mbSingleView
        End Get
        Set(ByVal Value As Boolean)
            mbSingleView = Value
        End Set
    End Property

    'unit being displayed in UC
    Public Property BF315Unit As clsBF315Unit
        Get
            Return mo315Unit
        End Get
        Set(ByVal Value As clsBF315Unit)
            ' Replacing the unit only swaps the reference. Values and button captions follow on
            ' the next Update_Status, but tile visibility changes only on the next Init.
            mo315Unit = Value
        End Set
    End Property


#End Region

#Region "Search Methods"

    ''' <summary>
    ''' Fills the static section titles and the level button captions from the PublicData.LocRM
    ''' resources. It must run after AddControls because it walks lstTxtUn and lstTxtPV; if those
    ''' are still Nothing, the loop throws and the error is caught and logged. In the non-single
    ''' view both label lists get font size 18 and width 57, while the single view keeps the sizes
    ''' from the markup.
    ''' </summary>
    Private Sub LocalizeUC()
        Try
            'All the field titles in the template

            txtAgitation.Text = PublicData.LocRM.GetString("sAgititation")

            txtOverlay.Text = PublicData.LocRM.GetString("sOverlay")

            txtPumps.Text = PublicData.LocRM.GetString("PUMP")

            txtSensors.Text = PublicData.LocRM.GetString("sSensors")

            txtSparge.Text = PublicData.LocRM.GetString("sSparge")

            txtTemperature.Text = PublicData.LocRM.GetString("sTemperature")

            txtVolume.Text = PublicData.LocRM.GetString("sDispVolume")

            ' Only the captions of the level buttons are set here; their checked state is set by
            ' Update_Status from Level1 to Level3.
            btnLvl1.Content = PublicData.LocRM.GetString("sLevel1")
            btnLvl2.Content = PublicData.LocRM.GetString("sLevel2")
            btnLvl3.Content = PublicData.LocRM.GetString("sLevel3")

            For i As Integer = 0 To lstTxtUn.Count - 1

                If SingleView = False Then
                    lstTxtUn(i).FontSize = 18
                    lstTxtUn(i).Width = 57
                End If
            Next

            For i As Integer = 0 To lstTxtPV.Count - 1

                If SingleView = False Then
                    lstTxtPV(i).FontSize = 18
                    lstTxtPV(i).Width = 57
                End If
            Next
        Catch ex As Exception

            ' Every handler in this class uses the same error path. It shows a popup of the full
            ' exception only when PublicData.debugMsg_Popup is set, then writes an ERR entry with
            ' the method's name to the log file, and the method returns without rethrowing.
            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the three lists in loop-index order: agitation 0, temperature 1, sensors 2 to 5,
    ''' pumps 6 to 11, volume 12, sparge 13 to 17, overlay 18 to 22 and the fifth sensor 23. Here
    ''' btnS1 to btnS4 are sensor buttons and btnSp1 to btnSp5 are sparge buttons. Among the
    ''' viewboxes, by contrast, vbSen* are sensors and vbS* are sparge.
    ''' </summary>
    Private Sub AddControls()
        Try
            ' New lists are created on each call, so calling AddControls again replaces the lists
            ' rather than adding duplicate entries.
            lstButtons = New List(Of System.Windows.Controls.Primitives.ToggleButton)

            lstButtons.Add(btnAgit)
            lstButtons.Add(btnTemp)
            lstButtons.Add(btnS1)
            lstButtons.Add(btnS2)
            lstButtons.Add(btnS3)
            lstButtons.Add(btnS4)
            lstButtons.Add(btnP1)
            lstButtons.Add(btnP2)
            lstButtons.Add(btnP3)
            lstButtons.Add(btnP4)
            lstButtons.Add(btnP5)
            lstButtons.Add(btnP6)
            lstButtons.Add(btnVol)
            lstButtons.Add(btnSp1)
            lstButtons.Add(btnSp2)
            lstButtons.Add(btnSp3)
            lstButtons.Add(btnSp4)
            lstButtons.Add(btnSp5)
            lstButtons.Add(btnO1)
            lstButtons.Add(btnO2)
            lstButtons.Add(btnO3)
            lstButtons.Add(btnO4)
            lstButtons.Add(btnO5)
            ' btnS5 is appended last, so the fifth sensor is index 23 rather than sitting next to
            ' the other sensors; the unit and PV lists follow the same order.
            lstButtons.Add(btnS5)

            lstTxtUn = New List(Of System.Windows.Controls.TextBlock)

            lstTxtUn.Add(txtAgitUn)
            lstTxtUn.Add(txtTempUn)
            lstTxtUn.Add(txtS1Un)
            lstTxtUn.Add(txtS2Un)
            lstTxtUn.Add(txtS3Un)
            lstTxtUn.Add(txtS4Un)
            lstTxtUn.Add(txtP1Un)
            lstTxtUn.Add(txtP2Un)
            lstTxtUn.Add(txtP3Un)
            lstTxtUn.Add(txtP4Un)
            lstTxtUn.Add(txtP5Un)
            lstTxtUn.Add(txtP6Un)
            lstTxtUn.Add(txtVolUn)
            lstTxtUn.Add(txtSp1Un)
            lstTxtUn.Add(txtSp2Un)
            lstTxtUn.Add(txtSp3Un)
            lstTxtUn.Add(txtSp4Un)
            lstTxtUn.Add(txtSp5Un)
            lstTxtUn.Add(txtO1Un)
            lstTxtUn.Add(txtO2Un)
            lstTxtUn.Add(txtO3Un)
            lstTxtUn.Add(txtO4Un)
            lstTxtUn.Add(txtO5Un)
            lstTxtUn.Add(txtS5Un)

            lstTxtPV = New List(Of System.Windows.Controls.TextBlock)

            lstTxtPV.Add(txtAgitPV)
            lstTxtPV.Add(txtTempPV)
            lstTxtPV.Add(txtS1PV)
            lstTxtPV.Add(txtS2PV)
            lstTxtPV.Add(txtS3PV)
            lstTxtPV.Add(txtS4PV)
            lstTxtPV.Add(txtP1PV)
            lstTxtPV.Add(txtP2PV)
            lstTxtPV.Add(txtP3PV)
            lstTxtPV.Add(txtP4PV)
            lstTxtPV.Add(txtP5PV)
            lstTxtPV.Add(txtP6PV)
            lstTxtPV.Add(txtVolPV)
            lstTxtPV.Add(txtSp1PV)
            lstTxtPV.Add(txtSp2PV)
            lstTxtPV.Add(txtSp3PV)
            lstTxtPV.Add(txtSp4PV)
            lstTxtPV.Add(txtSp5PV)
            lstTxtPV.Add(txtO1PV)
            lstTxtPV.Add(txtO2PV)
            lstTxtPV.Add(txtO3PV)
            lstTxtPV.Add(txtO4PV)
            lstTxtPV.Add(txtO5PV)
            lstTxtPV.Add(txtS5PV)

        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Resets every tile and group panel to Visible, then collapses the tile of each loop whose
    ''' AliasName is Nothing or empty, since VB's = treats the two alike for strings. Finally it
    ''' collapses any group panel whose tiles are all collapsed. Starting from Visible each time
    ''' lets a later Init show a tile again once its loop has gained an alias.
    ''' </summary>
    Private Sub SetupControls()
        Try
            vbAgit.Visibility = Visibility.Visible
            vbTemp.Visibility = Visibility.Visible
            vbSen1.Visibility = Visibility.Visible
            vbSen2.Visibility = Visibility.Visible
            vbSen3.Visibility = Visibility.Visible
            vbSen4.Visibility = Visibility.Visible
            vbP1.Visibility = Visibility.Visible
            vbP2.Visibility = Visibility.Visible
            vbP3.Visibility = Visibility.Visible
            vbP4.Visibility = Visibility.Visible
            vbP5.Visibility = Visibility.Visible
            vbP6.Visibility = Visibility.Visible
            vbVol.Visibility = Visibility.Visible
            vbS1.Visibility = Visibility.Visible
            vbS2.Visibility = Visibility.Visible
            vbS3.Visibility = Visibility.Visible
            vbS4.Visibility = Visibility.Visible
            vbS5.Visibility = Visibility.Visible
            vbO1.Visibility = Visibility.Visible
            vbO2.Visibility = Visibility.Visible
            vbO3.Visibility = Visibility.Visible
            vbO4.Visibility = Visibility.Visible
            vbO5.Visibility = Visibility.Visible
            vbSen5.Visibility = Visibility.Visible
            vbOverlay.Visibility = Visibility.Visible
            vbSparge.Visibility = Visibility.Visible
            vbPumps.Visibility = Visibility.Visible
            vbSensors.Visibility = Visibility.Visible
            ' vbExhHtr is made Visible on every Init, and Update_Status hides it again for vessels
            ' that are not Single-Use.
            vbExhHtr.Visibility = Visibility.Visible

            'Hides buttons that have no name (they were assigned an alias name of "")
            For i = 0 To lstButtons.Count - 1
                ' Captions are set from LpName here and again on every Update_Status.
                lstButtons(i).Content = BF315Unit.Loops(i).LpName

                If BF315Unit.Loops(i).AliasName = Nothing Then
                    ' The case number is the list index, so each case must name the viewbox at the
                    ' same position as the button in AddControls. For example, index 13 is btnSp1
                    ' and collapses vbS1, and index 2 is btnS1 and collapses vbSen1.
                    Select Case i
                        Case 0
                            vbAgit.Visibility = Visibility.Collapsed
                        Case 1
                            vbTemp.Visibility = Visibility.Collapsed
                        Case 2
                            vbSen1.Visibility = Visibility.Collapsed
                        Case 3
                            vbSen2.Visibility = Visibility.Collapsed
                        Case 4
                            vbSen3.Visibility = Visibility.Collapsed
                        Case 5
                            vbSen4.Visibility = Visibility.Collapsed
                        Case 6
                            vbP1.Visibility = Visibility.Collapsed
                        Case 7
                            vbP2.Visibility = Visibility.Collapsed
                        Case 8
                            vbP3.Visibility = Visibility.Collapsed
                        Case 9
                            vbP4.Visibility = Visibility.Collapsed
                        Case 10
                            vbP5.Visibility = Visibility.Collapsed
                        Case 11
                            vbP6.Visibility = Visibility.Collapsed
                        Case 12
                            vbVol.Visibility = Visibility.Collapsed
                        Case 13
                            vbS1.Visibility = Visibility.Collapsed
                        Case 14
                            vbS2.Visibility = Visibility.Collapsed
                        Case 15
                            vbS3.Visibility = Visibility.Collapsed
                        Case 16
                            vbS4.Visibility = Visibility.Collapsed
                        Case 17
                            vbS5.Visibility = Visibility.Collapsed
                        Case 18
                            vbO1.Visibility = Visibility.Collapsed
                        Case 19
                            vbO2.Visibility = Visibility.Collapsed
                        Case 20
                            vbO3.Visibility = Visibility.Collapsed
                        Case 21
                            vbO4.Visibility = Visibility.Collapsed
                        Case 22
                            vbO5.Visibility = Visibility.Collapsed
                        Case 23
                            vbSen5.Visibility = Visibility.Collapsed
                        Case Else
                    End Select
                End If
            Next

            'hides overlay stack panel if all buttons are collapsed
            If vbO1.Visibility = Visibility.Collapsed And vbO2.Visibility = Visibility.Collapsed And vbO3.Visibility = Visibility.Collapsed And vbO4.Visibility = Visibility.Collapsed And vbO5.Visibility = Visibility.Collapsed Then
                vbOverlay.Visibility = Visibility.Collapsed
            End If

            'hides sparge stack panel if all buttons are collapsed
            If vbS1.Visibility = Visibility.Collapsed And vbS2.Visibility = Visibility.Collapsed And vbS3.Visibility = Visibility.Collapsed And vbS4.Visibility = Visibility.Collapsed And vbS5.Visibility = Visibility.Collapsed Then
                vbSparge.Visibility = Visibility.Collapsed
            End If

            'hides pumps stack panel if all buttons are collapsed
            If vbP1.Visibility = Visibility.Collapsed And vbP2.Visibility = Visibility.Collapsed And vbP3.Visibility = Visibility.Collapsed And vbP4.Visibility = Visibility.Collapsed And vbP5.Visibility = Visibility.Collapsed And vbP6.Visibility = Visibility.Collapsed Then
                vbPumps.Visibility = Visibility.Collapsed
            End If

            'hides sensor stack panel if all buttons are collapsed
            If vbSen1.Visibility = Visibility.Collapsed And vbSen2.Visibility = Visibility.Collapsed And vbSen3.Visibility = Visibility.Collapsed And vbSen4.Visibility = Visibility.Collapsed And vbSen5.Visibility = Visibility.Collapsed Then
                vbSensors.Visibility = Visibility.Collapsed
            End If

        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub


#End Region


    ' Handles the initialization of controls on startup.
    Public Sub New(ByVal unit As clsBF315Unit, ByVal SingleViewl As Boolean) 'sets dataview on startup

        ' This call is required by the designer.
        InitializeComponent()   'Initialize all field of variables in XAML screen

        ' The unit and the role are stored first because every later step reads them.
        BF315Unit = unit

        SingleView = SingleViewl

        ' AddControls must come before Init, Update_Status and LocalizeUC, which all index the
        ' lists it creates.
        AddControls()

        Dim counter As Integer

        ' Waits while the unit's RequestStatus flag is True, sleeping one second per pass on the
        ' calling thread. The counter reaches 6 after six passes, so the wait gives up after about
        ' six seconds, logs a DEBUG entry and carries on with whatever data the unit holds.
        While BF315Unit.RequestStatus 'Waits until complete reply is ready

            counter += 1

            System.Threading.Thread.Sleep(1000)

            If counter > 5 Then
                PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.DEBUG, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - Synoptic screen waiting on refreshstatus property.")
                counter = 0
                Exit While
            End If

        End While

        ' Init runs here before either timer exists; it touches only controls and BF315Unit, so it
        ' does not need them.
        Init()

        ' ImpTimer must exist before the first Update_Status, because that call starts or stops it
        ' depending on loop 0's control mode.
        ImpTimer = New DispatcherTimer   'Sets up the picture to rotate on screen
        ImpTimer.Interval = TimeSpan.FromMilliseconds(100)
        AddHandler ImpTimer.Tick, AddressOf ImpRoation    'Timer that rotates the impeller image

        ' This first draw runs with frmloaded at 0, so it skips the re-Init branch. That also
        ' keeps it from touching dpTimer, which is only created a few lines below.
        Update_Status() 'Draws data onto the tank in the default unit

        ' Update_Status never changes the section titles or the label sizes set here, so
        ' localizing after the first draw overwrites nothing it wrote.
        LocalizeUC()

        ' The 10 ms interval makes the first refresh after Loaded happen almost at once; the timer
        ' is started only by the Loaded handler.
        dpTimer = New DispatcherTimer
        dpTimer.Interval = TimeSpan.FromMilliseconds(10)
        AddHandler dpTimer.Tick, AddressOf Timer_Tick

        ' The first Update_Status may have started ImpTimer if loop 0 is not in manual mode.
        ' Stopping it here keeps the impeller still until a redraw after Loaded starts it again.
        ImpTimer.Stop()    'Stops the systems rotation

    End Sub
    'Handles the rotation of the impeller 
    Private Sub ImpRoation()


        Try

            ' Each tick loads the frame for ImpState from the relative path dependencies/ImpN.png,
            ' where N is ImpState plus 1, then advances ImpState. For example, ImpState 7 shows
            ' Imp8.png and wraps to 0.
            Select Case ImpState

                Case 0
                    ImgImpeller.Source = New BitmapImage(New Uri("dependencies/Imp1.png", UriKind.Relative))
                Case 1
                    ImgImpeller.Source = New BitmapImage(New Uri("dependencies/Imp2.png", UriKind.Relative))
                Case 2
                    ImgImpeller.Source = New BitmapImage(New Uri("dependencies/Imp3.png", UriKind.Relative))
                Case 3
                    ImgImpeller.Source = New BitmapImage(New Uri("dependencies/Imp4.png", UriKind.Relative))
                Case 4
                    ImgImpeller.Source = New BitmapImage(New Uri("dependencies/Imp5.png", UriKind.Relative))
                Case 5
                    ImgImpeller.Source = New BitmapImage(New Uri("dependencies/Imp6.png", UriKind.Relative))
                Case 6
                    ImgImpeller.Source = New BitmapImage(New Uri("dependencies/Imp7.png", UriKind.Relative))
                Case 7
                    ImgImpeller.Source = New BitmapImage(New Uri("dependencies/Imp8.png", UriKind.Relative))

            End Select

            If ImpState < 7 Then
                ImpState = ImpState + 1
            Else
                ImpState = 0
            End If

        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try


    End Sub
    ''' <summary>
    ''' Called from the constructor, and again from Update_Status on the first connected refresh
    ''' after each load, so tile visibility follows alias changes made between loads.
    ''' </summary>
    Private Sub Init()  'Runs most of the needed initial commands

        SetupControls()

    End Sub

    Public Sub ChangeUnitUpdate(ByVal NewUnit As Integer)

    End Sub
    ''' <summary>
    ''' Refreshes only when the unit's RequestStatus flag is False, then sets it True to ask for new
    ''' data. This class never sets the flag back to False, so ticks do nothing until the unit
    ''' clears it.
    ''' </summary>
    Private Sub Timer_Tick()    'Handles the timer tick event

        If Not BF315Unit.RequestStatus Then
            Update_Status()
            BF315Unit.RequestStatus = True
        End If

    End Sub

    ''' <summary>
    ''' Redraws everything from BF315Unit, but only while the unit reports Connected. Otherwise the
    ''' display keeps its last values and frmloaded stays at 1, so the re-Init and the switch to a 1
    ''' s interval wait for the first connected tick.
    ''' </summary>
    Private Sub Update_Status()         'General update of all displayed data

        Try

            If BF315Unit.Connected Then

                If frmloaded = 1 Then
                    Init()

                    frmloaded = frmloaded + 1
                    ' Slows polling after the first refresh. The Unloaded handler restores 10 ms,
                    ' so a later load again refreshes quickly.
                    dpTimer.Interval = TimeSpan.FromMilliseconds(1000)
                End If

                For i = 0 To lstTxtUn.Count - 1

                    ' Units are looked up by their upper-case text as a resource key; for example,
                    ' a Units value of rpm is looked up as RPM. GetString returns Nothing for a
                    ' missing key, which = treats as equal to an empty string, so units without a
                    ' resource entry are shown as received.
                    If PublicData.LocRM.GetString(mo315Unit.Loops(i).Units.ToUpper) = "" Or i >= 24 Then
                        lstTxtUn(i).Text = mo315Unit.Loops(i).Units
                    Else
                        lstTxtUn(i).Text = PublicData.LocRM.GetString(mo315Unit.Loops(i).Units.ToUpper) 'Display the value in the localized language
                    End If

                    ' Indexes 6 to 11 are the six pumps. In the non-single view their label is
                    ' replaced by the ML/Ms resource text, whatever units the loop reports.
                    If (i >= 6 And i <= 11) And SingleView = False Then
                        lstTxtUn(i).Text = PublicData.LocRM.GetString("ML/Ms") 'Display the value in the localized language
                    End If

                Next

                For i = 0 To lstTxtPV.Count - 1
                    ' The format string is built from the loop's DecimalPlaces. For example,
                    ' DecimalPlaces 2 gives F2, so a CurrValue of 37.456 shows as 37.46, formatted
                    ' with the current culture.
                    lstTxtPV(i).Text = BF315Unit.Loops(i).CurrValue.ToString("F" & BF315Unit.Loops(i).DecimalPlaces)
                Next


                For i = 0 To lstButtons.Count - 1

                    ' Captions are refreshed from LpName on each pass, so a renamed loop appears
                    ' on the next redraw without a new Init.
                    lstButtons(i).Content = BF315Unit.Loops(i).LpName

                    ' A loop in manual mode shows unchecked, and any other mode shows checked.
                    ' Loop 0 also drives the impeller: manual stops ImpTimer, any other mode
                    ' starts it, and the impeller viewbox is shown in both cases.
                    If BF315Unit.Loops(i).ControlMode = clsBF315Loop.ContMode.CM_MANUAL Then
                        lstButtons(i).IsChecked = False

                        If i = 0 Then
                            ImpTimer.Stop()
                            vbImpeller.Visibility = Visibility.Visible
                        End If

                    Else
                        lstButtons(i).IsChecked = True

                        If i = 0 Then
                            ImpTimer.Start()
                            vbImpeller.Visibility = Visibility.Visible
                        End If

                    End If

                    ' An active alarm overrides the on/off state: IsChecked = Nothing puts the
                    ' toggle button in its indeterminate third state, whatever the control mode
                    ' was.
                    If BF315Unit.Loops(i).AlarmStatus <> clsBF315Loop.AlarmSource.AL_NONE Then

                        lstButtons(i).IsChecked = Nothing

                    End If

                Next

                ' Level1 is a plain two-state indicator.
                If BF315Unit.Level1 = True Then
                    btnLvl1.IsChecked = True
                Else
                    btnLvl1.IsChecked = False
                End If

                ' Level2 and Level3 use three states. They are unchecked when the level is False,
                ' checked when it is True and its alarm mode is exactly the text Off, and
                ' indeterminate when it is True with any other alarm mode.
                If BF315Unit.Level2 = True Then
                    If BF315Unit.Level2AlarmMode = "Off" Then
                        btnLvl2.IsChecked = True
                    Else
                        btnLvl2.IsChecked = Nothing
                    End If
                Else
                    btnLvl2.IsChecked = False
                End If

                If BF315Unit.Level3 = True Then
                    If BF315Unit.Level3AlarmMode = "Off" Then
                        btnLvl3.IsChecked = True
                    Else
                        btnLvl3.IsChecked = Nothing
                    End If
                Else
                    btnLvl3.IsChecked = False
                End If

                ' Only a VesselType of exactly Single-Use shows the exhaust heater, with content
                ' taken from the btnExhOn or btnExhOff resource. Other types get Hidden, which
                ' keeps the tile's space in the layout, unlike the Collapsed used in
                ' SetupControls.
                If BF315Unit.VesselType = "Single-Use" Then 'hides the exh htr on reusuable vessels

                    If BF315Unit.ExhaustHtrOn = True Then

                        btnExhHtr.Content = Me.FindResource("btnExhOn")

                    Else

                        btnExhHtr.Content = Me.FindResource("btnExhOff")

                    End If

                Else

                    vbExhHtr.Visibility = Visibility.Hidden

                End If

            End If

        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

#Region "Action Handlers"


    ''' <summary>
    ''' GaugeEvnt is raised only in the single view, and only when the current privilege level is
    ''' not SUNDRYPERSN and PublicData.OITLocked is empty. In every other case, including the
    ''' non-single view, the press raises ChildEvnt with just the unit.
    ''' </summary>
    Private Sub TouchHandler(ByVal LpNum As clsBF315Loop.LoopNumber)

        Try

            If SingleView = True And PublicData.CurrentPrivilegeLevel <> USERLEVELS.SUNDRYPERSN And PublicData.OITLocked.Count = 0 Then
                RaiseEvent GaugeEvnt(BF315Unit, LpNum)
            Else
                RaiseEvent ChildEvnt(BF315Unit)
            End If

        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Each tile handler below passes one LoopNumber to TouchHandler; the value is chosen by the
    ''' viewbox, not by the list index.
    ''' </summary>
    Private Sub vbSen1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbSen1.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.SENSOR1)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbSen2_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbSen2.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.SENSOR2)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbSen3_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbSen3.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.SENSOR3)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbSen4_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbSen4.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.SENSOR4)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The fifth sensor tile passes PHOPTICAL rather than a numbered sensor value, and it sits at
    ''' index 23 in the lists.
    ''' </summary>
    Private Sub vbSen5_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbSen5.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.PHOPTICAL)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Pump tiles vbP1 to vbP6 pass PUMP1 to PUMP6 and sit at list indexes 6 to 11.
    ''' </summary>
    Private Sub vbP1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbP1.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.PUMP1)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbP2_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbP2.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.PUMP2)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbP3_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbP3.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.PUMP3)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbP4_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbP4.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.PUMP4)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbP5_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbP5.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.PUMP5)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbP6_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbP6.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.PUMP6)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbTemp_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbTemp.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.TEMP)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbVol_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbVol.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.VOLUME)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The agitation tile is list index 0, the loop whose control mode also drives the impeller
    ''' animation.
    ''' </summary>
    Private Sub vbAgit_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbAgit.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.AGITATION)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Overlay tiles are shifted by one: vbO1 passes OVLYFLOW, and vbO2 to vbO5 pass OVLYGAS1 to
    ''' OVLYGAS4.
    ''' </summary>
    Private Sub vbO1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbO1.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.OVLYFLOW)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    Private Sub vbO2_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbO2.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.OVLYGAS1)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub vbO3_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbO3.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.OVLYGAS2)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub vbO4_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbO4.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.OVLYGAS3)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub vbO5_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbO5.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.OVLYGAS4)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Sparge tiles follow the same shift: vbS1 passes GASFLOW, and vbS2 to vbS5 pass GASFLOW1 to
    ''' GASFLOW4.
    ''' </summary>
    Private Sub vbS1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbS1.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.GASFLOW)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub vbS2_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbS2.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.GASFLOW1)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub vbS3_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbS3.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.GASFLOW2)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub vbS4_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbS4.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.GASFLOW3)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub
    Private Sub vbS5_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles vbS5.MouseDown
        Try
            TouchHandler(clsBF315Loop.LoopNumber.GASFLOW4)
        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Starts status polling with frmloaded now at 1, so the first connected tick reruns Init and
    ''' moves to the 1 s interval. If Loaded is raised again without an Unloaded in between,
    ''' frmloaded goes past 1 and that re-Init is skipped.
    ''' </summary>
    Private Sub UCSynoptic_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        frmloaded = frmloaded + 1
        dpTimer.Start()
    End Sub

    ''' <summary>
    ''' Handles the tunnelling PreviewMouseDown, so in the non-single view it runs before the tile's
    ''' own MouseDown handler. There, a press anywhere on the control, not only on a tile, raises
    ''' ChildEvnt. In the single view it does nothing, and tile presses go through TouchHandler
    ''' alone.
    ''' </summary>
    Private Sub UCSynoptic_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown

        Try

            If SingleView = False Then
                RaiseEvent ChildEvnt(BF315Unit)
            End If

        Catch ex As Exception

            If PublicData.debugMsg_Popup Then
                PublicData.MsgBox(ex.ToString)
            End If

            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " & System.Reflection.MethodBase.GetCurrentMethod.Name & " - " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Stops both timers and restores the 10 ms interval and frmloaded 0, so the next Loaded
    ''' repeats the quick first refresh and the re-Init. BF315Unit.RequestStatus is left unchanged.
    ''' </summary>
    Private Sub UCSynoptic_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        dpTimer.Stop()
        dpTimer.Interval = TimeSpan.FromMilliseconds(10)
        ImpTimer.Stop()
        frmloaded = 0
    End Sub

End Class
