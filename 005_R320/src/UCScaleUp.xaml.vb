Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class ScaleUpControl

#Region " Class Wide Declarations "
    Private Tmr1 As System.Windows.Threading.DispatcherTimer        'Declare a timer
    Private TmrCallback As EventHandler       'Timer callback event
    ''' <summary>
    ''' Set by every input change; the timer tick recomputes and redraws only while it is set.
    ''' </summary>
    Private mbDirty As Boolean = False                              'Screen has changed so redraw

    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    'Declarations for Trend Chart
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    Dim VAxisW As Single              'Width of Vert Axis
    Dim VAxisFont As Single           'Size of the vertical axis font

    'Rectangles that make up the chart
    Dim DVStatic As DrawingVisual     'Container for the static part of the graph

    'Vertical axis
    Dim rectAxis(5) As Rectangle      'Rectangles for the axis
    Dim mcSelectableColors(5) As Color

    'Track bars
    Dim SPMin(4) As Single
    Dim SPMax(4) As Single

    'Time axis
    Dim OutStart As Single = 0.0F
    Dim OutEnd As Single = 1.25F
    Dim PVStrategy As Boolean = True
    Dim GasSLPM As Boolean = True

    ''' <summary>
    ''' Chart axis maxima the user can change; both are saved on unload. minTS and minPV stay 0.
    ''' </summary>
    Dim maxTS As Double = 1.25
    Dim minTS As Double = 0.0
    Dim minPV As Double = 0.0#
    Dim maxPV As Double = 180.0#
    Dim minUsrVol As Double = 0.05       'Minimum working volume for user defined scaleup size
    Dim maxUsrVol As Double = 5000.0#     'Maximum working volume for user defined scaleup size

    Private Structure ScaleUpStructure
        Dim vesselName As String
        Dim MinWV As Double
        Dim MaxWV As Double
        Dim MinRPM As Double
        Dim MaxRPM As Double
        Dim Np As Double
        Dim ImpDia As Double
    End Structure                                                       'Column definition
    Dim newScaleUpStructure As ScaleUpStructure
    Private Structure ScaleUpHeaderStruct
        Dim vesselName As String
        Dim MinWV As String
        Dim MaxWV As String
        Dim MinRPM As String
        Dim MaxRPM As String
        Dim Np As String
        Dim ImpDia As String
    End Structure
    Dim strucScaleUpData() As ScaleUpStructure                          'For collecting data from system related xml settings file
    ''' <summary>
    ''' Vessel (1 to 3) whose menu was opened last.
    ''' </summary>
    Dim userIdx As Integer
    Dim ScaleupHeader As ScaleUpHeaderStruct                            'Structure to hold header of scaleup data
    ''' <summary>
    ''' Index 0 is a blank placeholder and data file rows follow from index 1. vessel1ImpDia and
    ''' vesselNp are kept at the same indexes and hold the editable diameter and Np for every
    ''' row, not only vessel 1's.
    ''' </summary>
    Dim ScaleupLimits As New List(Of ScaleUpStructure)                  'Structure to hold minimum and maximum values for each vessel
    Dim vessel1Menu As New List(Of MenuItem)                            'Holds items for context menu #1
    Dim Vessel2Menu As New List(Of MenuItem)                            'Holds items for context menu #2
    Dim Vessel3Menu As New List(Of MenuItem)                            'Holds items for context menu #3

    ''' <summary>
    ''' The one stored speed setpoint for vessel 1 in both strategies. Its tip speed and P/V are
    ''' derived from it on every refresh, and tip speed or P/V entries are turned back into this
    ''' value.
    ''' </summary>
    Dim RPM1 As Double         'Agitation rate for vessel #1
    ''' <summary>
    ''' Recomputed from RPM1 on every refresh, so a PV1 restored from file is replaced by the
    ''' value RPM1 gives.
    ''' </summary>
    Dim PV1 As Double          'P/V for vessel #1
    Dim wkVol1 As Double       'Working volume for vessel #1
    Dim wkVol2 As Double       'Working volume for vessel #2
    Dim wkVol3 As Double       'Working volume for vessel #3
    Dim Diameter1 As Double    'Impeller diameter for vessel #1
    Dim V2Diameter As Double    'Impeller diameter for vessel #2
    Dim V3Diameter As Double    'Impeller diameter for vessel #3
    Dim V2nP As Double
    Dim V3nP As Double
    ''' <summary>
    ''' V1Sel, V2Sel and V3Sel are ScaleupLimits indexes taken from the menu item Tag.
    ''' </summary>
    Dim V1Sel As Integer                                            'Vessel menu selection index
    Dim V2Sel As Integer
    Dim V3Sel As Integer
    Dim UserDefMnuIndex As Integer                                  'Menu item that stores user defined space
    Dim ClrMnuIndex As Integer                                      'Index into contex menu list where text is cleared
    ''' <summary>
    ''' Always in SLPM, whatever unit is shown.
    ''' </summary>
    Dim GasFlow1 As Double = 0.0#                                        '(Gas flow rate vessel #1)  
    Dim goalTS As Double                                            'Used to create scale up line for given tip speed
    Dim goalPV As Double                                            'Used to create scale up line for given PV
    Dim vessel1ImpDia As New ArrayList()
    Dim vesselNp As New ArrayList

    Dim exePath As String
    Dim actPath As String
    Dim TipSpd As Double
    Dim RPM As Double
    Dim PV As Double
    Dim max As Double
    Dim min As Double
    Dim x As Double
    Dim y As Double
#End Region

    Public Sub New(Unit As clsBF315Unit)
        MyBase.New()

        exePath = My.Application.Info.DirectoryPath                     'Get path to current exe
        actPath = "D:\Active"

        max = 300
        min = 0
        Me.InitializeComponent()

        TmrCallback = AddressOf Tmr_Tick
        ' This interval is replaced in Loaded (0.1 s) and again by the first tick (1 s). The
        ' first refresh therefore comes shortly after load, and later changes show within
        ' about a second.
        Tmr1 = New System.Windows.Threading.DispatcherTimer(TimeSpan.FromSeconds(0.05), System.Windows.Threading.DispatcherPriority.Normal, TmrCallback, Me.Dispatcher)

        'Create the outer framework of the graphs
        'These are rectangles that do not change so we
        'do them once and once only

        'Trend axis
        DVStatic = New DrawingVisual
        ' AddVisualChild together with the two overrides in Visual Tree Management makes
        ' DVStatic part of the visual tree; without them its drawing is never rendered.
        Me.AddVisualChild(DVStatic)
        Me.AddLogicalChild(DVStatic)

        'Read scaleup data from file
        ReadScaleUpData()
    End Sub

    ''' <summary>
    ''' Order matters here. Menus come first, since UserDefMnuIndex and ClrMnuIndex are read
    ''' from their item counts. Defaults follow, then the saved settings, so those override the
    ''' defaults.
    ''' </summary>
    Private Sub UCScaleUp_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Tmr1.Interval = TimeSpan.FromSeconds(0.1)                               'Set the interval at run time
        Tmr1.Start()

        'Localize text
        LocalizeText()

        'Create menu items
        CreateVesselMenus()

        Dim mItem As New MenuItem

        'Defaults for a user defined vessel
        newScaleUpStructure.vesselName = mItem.Header
        newScaleUpStructure.ImpDia = 80.0#                      'Impeller diameter
        newScaleUpStructure.MaxWV = maxUsrVol
        newScaleUpStructure.Np = 2.8
        newScaleUpStructure.MinWV = minUsrVol
        newScaleUpStructure.MinRPM = 10.0#
        newScaleUpStructure.MaxRPM = 500.0#

        'Indexes into the context menus
        UserDefMnuIndex = mnuVessel1Items.Items.Count                           'Get index into context menu that holds new value
        ClrMnuIndex = mnuVessel2Items.Items.Count                               'Used to clear menu items for vessels 2 and 3
        ' Vessels 2 and 3 start with the diameter and Np of the row at UserDefMnuIndex.
        V2Diameter = vessel1ImpDia.Item(UserDefMnuIndex)            'Update variable to hold value
        V3Diameter = vessel1ImpDia.Item(UserDefMnuIndex)            'Update variable to hold value
        V2nP = vesselNp.Item(UserDefMnuIndex)                       'Update variable to hold value
        V3nP = vesselNp.Item(UserDefMnuIndex)                       'Update variable to hold value

        'Update UI elements
        RefreshGasFlow(GasSLPM)
        ' Defaults that remain when ScaleUpCfg.xml does not exist or lacks a key.
        V1Sel = 3
        ' A vessel 2 or 3 selection at ClrMnuIndex or above means no vessel. RefreshScreen
        ' then blanks its values and the chart leaves it out.
        V2Sel = ClrMnuIndex
        V3Sel = ClrMnuIndex
        GasFlow1 = 10.0#


        'Default colors used in scaleup charts
        '--------------------------------------------------------------
        mcSelectableColors(0) = Colors.Black                        'Chart color for the vertical axis
        mcSelectableColors(1) = Colors.Red                          'Chart color for vessel 1
        mcSelectableColors(2) = Colors.Blue                         'Chart color for vessel 2
        mcSelectableColors(3) = Colors.DarkGreen                    'Chart color for vessel 3
        mcSelectableColors(4) = Colors.Black                        'Goal color line

        'Read selection data from file
        ReadScaleupSelection()

        ' The saved settings read just above override the defaults set earlier in this method.
        ' mbDirty makes the next timer tick run the first refresh and chart draw.
        mbDirty = True

    End Sub

    ''' <summary>
    ''' Writes the current settings to ScaleUpCfg.xml under actPath on every unload, replacing
    ''' the previous file. Numbers pass through Format, so RPM1 loses its fraction (119.4 is
    ''' saved as 119) and volumes keep two decimals.
    ''' </summary>
    Private Sub UCScaleUp_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded

        'Store settings in local directory

        Dim xmlWriterSettings As New Xml.XmlWriterSettings()

        Try
            xmlWriterSettings.Indent = True
            ' Indent and NewLineOnAttributes put whitespace nodes between elements, which the
            ' extra reads in ReadScaleupSelection depend on.
            xmlWriterSettings.NewLineOnAttributes = True


            'Create directory if it doesn't already exist
            If Not System.IO.Directory.Exists(actPath) Then
                System.IO.Directory.CreateDirectory(actPath)
            End If

            'Create a new xml writer for settings file
            Dim xmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(actPath + "\ScaleUpCfg.xml", xmlWriterSettings)


            'Write UI settings
            '-----------------------------------------------
            xmlWriter.WriteStartDocument()
            xmlWriter.WriteStartElement("SCALEUP_PARAMS")

            'Current vessel settings
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "Vessel1")
            ' Vessels are saved by name rather than index, so reordering the data file keeps
            ' the selection as long as names stay the same. A blank vessel 2 or 3 is saved
            ' under the name of the row at ClrMnuIndex.
            xmlWriter.WriteAttributeString("value", ScaleupLimits(V1Sel).vesselName)
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "Vessel2")
            xmlWriter.WriteAttributeString("value", ScaleupLimits(V2Sel).vesselName)
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "Vessel3")
            xmlWriter.WriteAttributeString("value", ScaleupLimits(V3Sel).vesselName)
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "RPM1")
            xmlWriter.WriteAttributeString("value", Format(RPM1, "##0"))
            xmlWriter.WriteEndElement()

            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "Strategy")
            If PVStrategy Then
                xmlWriter.WriteAttributeString("value", "P/V")
            Else
                xmlWriter.WriteAttributeString("value", "TipSpeed")
            End If
            xmlWriter.WriteEndElement()

            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "PV1")
            xmlWriter.WriteAttributeString("value", Format(PV1, "##0.00"))
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "GasUnits")
            If GasSLPM Then
                xmlWriter.WriteAttributeString("value", "SLPM")
            Else
                xmlWriter.WriteAttributeString("value", "SLPH")
            End If
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "GasFlow1")
            xmlWriter.WriteAttributeString("value", Format(GasFlow1, "##0.000"))
            xmlWriter.WriteEndElement()

            'Settings determined by the searching algorithm
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "User1ImpDia")
            ' Only the diameter and Np of vessel 1's current row are saved; edits made to
            ' other rows of vessel1ImpDia do not persist.
            xmlWriter.WriteAttributeString("value", Format(vessel1ImpDia(V1Sel), "##0.0"))
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "User2ImpDia")
            xmlWriter.WriteAttributeString("value", Format(V2Diameter, "##0.0"))
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "User3ImpDia")
            xmlWriter.WriteAttributeString("value", Format(V3Diameter, "##0.0"))
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "User1WVol")
            xmlWriter.WriteAttributeString("value", Format(wkVol1, "##0.00"))
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "User2WVol")
            xmlWriter.WriteAttributeString("value", Format(wkVol2, "##0.00"))
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "User3WVol")
            xmlWriter.WriteAttributeString("value", Format(wkVol3, "##0.00"))
            xmlWriter.WriteEndElement()

            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "User1Np")
            xmlWriter.WriteAttributeString("value", Format(vesselNp(V1Sel), "##0.00"))
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "User2Np")
            xmlWriter.WriteAttributeString("value", Format(V2nP, "##0.00"))
            xmlWriter.WriteEndElement()
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "User3Np")
            xmlWriter.WriteAttributeString("value", Format(V3nP, "##0.00"))
            xmlWriter.WriteEndElement()

            'Graph limits
            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "UserMaxPV")
            xmlWriter.WriteAttributeString("value", Format(maxPV, "##0.0"))
            xmlWriter.WriteEndElement()

            xmlWriter.WriteStartElement("item")
            xmlWriter.WriteAttributeString("key", "UserMaxTS")
            xmlWriter.WriteAttributeString("value", Format(maxTS, "##0.00"))
            xmlWriter.WriteEndElement()

            xmlWriter.WriteEndElement()

            xmlWriter.WriteEndDocument()
            xmlWriter.Flush()
            xmlWriter.Close()

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Restores what the unload handler saved. If ScaleUpCfg.xml does not exist, the defaults
    ''' from Loaded stay.
    ''' </summary>
    Private Sub ReadScaleupSelection()

        'Reads scale up settings file & load values
        Try

            'Read the scaling file for last configured settings
            '-------------------------------------------------------------------------
            If My.Computer.FileSystem.FileExists(actPath + "\ScaleUpCfg.xml") Then

                Using xmlReader As Xml.XmlReader = Xml.XmlReader.Create(actPath + "\ScaleUpCfg.xml")
                Dim key As String
                Dim value As String
                Dim index As Integer

                While (xmlReader.Read())
                    If xmlReader.NodeType = Xml.XmlNodeType.Element AndAlso xmlReader.Name = "item" Then
                        key = xmlReader.GetAttribute("key")

                        'General scaleup settings
                        '------------------------
                        If key = "Vessel1" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            For index = 0 To ScaleupLimits.Count - 1
                                ' Vessels are restored by exact name match against the data
                                ' file rows. If no row has the saved name, the selection keeps
                                ' the default set in Loaded.
                                If value = ScaleupLimits(index).vesselName Then
                                    V1Sel = index
                                    Exit For
                                End If
                            Next index
                        End If
                        If key = "Vessel2" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            For index = 0 To ScaleupLimits.Count - 1
                                If value = ScaleupLimits(index).vesselName Then
                                    V2Sel = index
                                    Exit For
                                End If
                            Next index
                        End If
                        If key = "Vessel3" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            For index = 0 To ScaleupLimits.Count - 1
                                If value = ScaleupLimits(index).vesselName Then
                                    V3Sel = index
                                    Exit For
                                End If
                            Next index
                        End If
                        ' Assigning the attribute string to a Double converts it with the
                        ' current culture, which matches the Format call that wrote it. A
                        ' value that does not convert throws, and the catch below ends the
                        ' read, so every key after it keeps its default.
                        If key = "RPM1" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            RPM1 = value
                        End If


                        ' Any value other than P/V selects the tip speed strategy.
                        If key = "Strategy" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            If value = "P/V" Then
                                PVStrategy = True
                                radPV.IsChecked = True
                            Else
                                PVStrategy = False
                                radPV.IsChecked = False
                            End If
                        End If

                        If key = "PV1" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            PV1 = value
                        End If

                        ' Any value other than SLPM selects SLPH.
                        If key = "GasUnits" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            If value = "SLPM" Then
                                GasSLPM = True
                                radSLPM.IsChecked = True
                            Else
                                GasSLPM = False
                                radSLPM.IsChecked = False
                            End If
                        End If

                        If key = "GasFlow1" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            GasFlow1 = value
                        End If

                        ' vessel1ImpDia is indexed by V1Sel, so the Vessel1 item must come
                        ' before User1ImpDia for the diameter to land on the restored vessel.
                        ' The unload handler writes them in that order.
                        If key = "User1ImpDia" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            vessel1ImpDia(V1Sel) = CDbl(value)
                        End If
                        If key = "User2ImpDia" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            V2Diameter = value
                        End If
                        If key = "User3ImpDia" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            V3Diameter = value
                        End If
                        If key = "User1WVol" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            wkVol1 = value
                        End If

                        If key = "User2WVol" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            wkVol2 = value
                        End If

                        If key = "User3WVol" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            wkVol3 = value
                        End If

                        ' Same ordering rule as User1ImpDia: Vessel1 must already have set
                        ' V1Sel.
                        If key = "User1Np" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            vesselNp(V1Sel) = CDbl(value)
                        End If

                        If key = "User2Np" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            V2nP = value
                        End If

                        If key = "User3Np" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            V3nP = value
                        End If

                        If key = "UserMaxPV" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            maxPV = value
                        End If
                        If key = "UserMaxTS" Then
                            'Get value
                            value = xmlReader.GetAttribute("value")

                            'Stash it where it belongs
                            maxTS = value
                        End If
                        ' Each branch reads one more node after the one just handled. This
                        ' depends on the indented layout written at unload, where every
                        ' element is followed by a whitespace node. In a file without that
                        ' whitespace, the extra read would skip every other item.
                        xmlReader.Read()
                    Else
                        xmlReader.Read()
                    End If
                End While
                xmlReader.Close()
                End Using
            End If

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Menus for all three vessels are built from ScaleupLimits starting at index 1, because
    ''' index 0 is the blank placeholder added by ReadScaleUpData. Each item's Tag holds its
    ''' ScaleupLimits index, so V1Sel, V2Sel and V3Sel are list indexes, not menu positions.
    ''' </summary>
    Private Sub CreateVesselMenus()

        'Create context menus for vessel 1 selection button
        If ScaleupLimits.Count > 0 Then
            ' After the loop, the vessel 1 menu loses the item at position 18. It therefore
            ' needs at least 19 items, or RemoveAt throws and the rest of Loaded is skipped.
            ' Menus 2 and 3 keep every entry. With 19 data rows, ScaleupLimits.Count is 20,
            ' position 18 holds index 19, and that last row can then only be picked for
            ' vessels 2 and 3.
            For index As Integer = 1 To ScaleupLimits.Count - 1
                AddVesselMenus(index)                                               'Add new menu item 
            Next
        End If

        'Get rid of the last item. We will replace it with 
        'user defined settings
        mnuVessel1Items.Items.RemoveAt(18)

    End Sub

    Private Sub AddVesselMenus(ByRef index As Integer)

        'Vessel menu item
        '----------------------------------------------------------
        Dim mItem As New MenuItem
        Dim mItem2 As New MenuItem
        Dim mItem3 As New MenuItem

        mItem.Name = "Menu1_" + index.ToString
        mItem.Header = ScaleupLimits(index).vesselName
        mItem.FontSize = 16
        mItem.Style = Me.FindResource("HollMenuItemStyle")
        mItem.Tag = index.ToString
        AddHandler mItem.Click, AddressOf mnuVessel1Sel_Click
        mnuVessel1Items.Items.Add(mItem)

        mItem2.Name = "Menu2_" + index.ToString
        mItem2.Header = ScaleupLimits(index).vesselName
        mItem2.FontSize = 16
        mItem2.Style = Me.FindResource("HollMenuItemStyle")
        mItem2.Tag = index.ToString
        AddHandler mItem2.Click, AddressOf mnuVessel1Sel_Click
        mnuVessel2Items.Items.Add(mItem2)

        mItem3.Name = "Menu3_" + index.ToString
        mItem3.Header = ScaleupLimits(index).vesselName
        mItem3.FontSize = 16
        mItem3.Style = Me.FindResource("HollMenuItemStyle")
        mItem3.Tag = index.ToString
        AddHandler mItem3.Click, AddressOf mnuVessel1Sel_Click
        mnuVessel3Items.Items.Add(mItem3)
    End Sub

    ''' <summary>
    ''' One handler serves all three vessel menus. userIdx, set by the button's Checked handler
    ''' before the menu opens, says which vessel the pick is for.
    ''' </summary>
    Private Sub mnuVessel1Sel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        'This generic handler handles the menu items for all
        'three vessels selection buttons


        'Select menu for button #1
        Dim idx1 As Integer = V1Sel
        Dim idx2 As Integer = V2Sel
        Dim idx3 As Integer = V3Sel

        Select Case userIdx
            Case 1
                ' Tag holds the ScaleupLimits index as a string and is converted to Integer on
                ' assignment.
                V1Sel = sender.tag
                ' Working volume is reset to the new vessel's MaxWV only when the selection
                ' changed and is not a blank entry, so reselecting the same vessel keeps the
                ' user's volume.
                If V1Sel <> idx1 And V1Sel < ClrMnuIndex Then
                    wkVol1 = ScaleupLimits(V1Sel).MaxWV
                End If

            Case 2
                V2Sel = sender.tag
                ' Vessel 2 takes copies of the row's diameter and Np, so later edits to
                ' V2Diameter or V2nP leave vessel1ImpDia and vesselNp unchanged. Vessel 1
                ' needs no copy, since it reads those lists at V1Sel directly.
                V2Diameter = vessel1ImpDia(V2Sel)
                V2nP = vesselNp(V2Sel)

                If V2Sel <> idx2 And V2Sel < ClrMnuIndex Then
                    wkVol2 = ScaleupLimits(V2Sel).MaxWV
                End If

            Case 3
                V3Sel = sender.tag
                V3Diameter = vessel1ImpDia(V3Sel)
                V3nP = vesselNp(V3Sel)

                If V3Sel <> idx3 And V3Sel < ClrMnuIndex Then
                    wkVol3 = ScaleupLimits(V3Sel).MaxWV
                End If


        End Select
        mbDirty = True

    End Sub

#Region "Visual Tree Management"
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    'Declarations of Trend Chart Visual Children
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            'Return the number of base children plus the static visual
            Return MyBase.VisualChildrenCount + 1
        End Get
    End Property

    ''' <summary>
    ''' DVStatic is exposed as the last visual child, after those the base class knows, so it
    ''' renders above the layout content. VisualChildrenCount and this method must agree on that
    ''' one extra slot; valid indexes run from 0 to MyBase.VisualChildrenCount.
    ''' </summary>
    Protected Overrides Function GetVisualChild(ByVal Index As Integer) As Visual
        'This method provides access to the static visual

        If Index > MyBase.VisualChildrenCount Then
            Throw New System.ArgumentException("index")
        End If

        If Index = MyBase.VisualChildrenCount Then
            ' Index is our last child, return the static visual.
            Return DVStatic

        Else
            ' Index is within the number of child elements the
            ' base class was aware of, return that child.
            Return MyBase.GetVisualChild(Index)
        End If

    End Function

#End Region

    Private Sub LocalizeText()
        'Routine to localize the text

        'Labels on the main UI and the graph
        '--------------------------------------------------------------
        lblScaleUp.Text = PublicData.LocRM.GetString("suSCS")
        lblVesselSize.Text = PublicData.LocRM.GetString("suVS")
        lblImpelerDiameter.Text = PublicData.LocRM.GetString("suID")
        lblnP.Text = PublicData.LocRM.GetString("suNP")
        lblAgitation.Text = PublicData.LocRM.GetString("suAGITSPEED")
        lblTipSpeed.Text = PublicData.LocRM.GetString("suTS")
        lblPV1.Text = PublicData.LocRM.GetString("suPV")
        lblVolume.Text = PublicData.LocRM.GetString("suVOLUME")
        lblGasFlow.Text = PublicData.LocRM.GetString("suGS")
        lblFlowRate.Text = PublicData.LocRM.GetString("suFR")
        lblVVM.Text = PublicData.LocRM.GetString("suVVM")
        lblImpelerDiameter.Text = PublicData.LocRM.GetString("suIM")
        btnMaxY.Content = PublicData.LocRM.GetString("suMYAXIS")
        btnMaxX.Content = PublicData.LocRM.GetString("suMXAXIS")
    End Sub

    ''' <summary>
    ''' Recomputes vessels 2 and 3 from vessel 1 for the current strategy and writes every
    ''' label. It also writes back the clamped RPM1, PV1 and working volumes, so those fields
    ''' hold in-range values afterwards. Any exception is logged and the rest of the refresh is
    ''' skipped for that tick.
    ''' </summary>
    Private Sub RefreshScreen()
        'Refresh UI controls

        'Vessel # 1 is always enabled
        '---------------------------------------------------------
        Dim ROUV As Double
        Dim ROU As Double
        Dim ROU2 As Double
        Dim ROU3 As Double

        Dim PVW2 As Double
        Dim PVW3 As Double

        Dim RPM2 As Double
        Dim RPM3 As Double

        Dim tipSpd2 As Double
        Dim tipSpd3 As Double

        Try
            'Vessel selection and Volume control display
            '----------------------------------------------
            If V1Sel < UserDefMnuIndex Then                             'Diameter settings come from a table for these vessel sizes
                btnV1Diameter.IsEnabled = False
                btnV1Np.IsEnabled = False
            Else
                btnV1Diameter.IsEnabled = True
                btnV1Np.IsEnabled = True
            End If

            lblWV1.IsEnabled = True
            btnV1.Text = ScaleupLimits(V1Sel).vesselName                'Name of vessel 1
            btnV1Diameter.Content = Format(vessel1ImpDia(V1Sel), "##0.0")           'Diameter of impeller 1
            btnV1Np.Content = Format(vesselNp(V1Sel), "##0.00")         'Np

            'Limit range check
            If wkVol1 > ScaleupLimits(V1Sel).MaxWV Then
                wkVol1 = ScaleupLimits(V1Sel).MaxWV
            ElseIf wkVol1 < ScaleupLimits(V1Sel).MinWV Then
                wkVol1 = ScaleupLimits(V1Sel).MinWV
            End If
            ' Display precision drops as volume grows: two decimals below 5, one below 50,
            ' none above. For example, 3.456 shows 3.46, 12.34 shows 12.3 and 250.4 shows 250.
            If wkVol1 < 5.0# Then
                lblWV1.Content = Format(wkVol1, "##0.00")                           'Working volume for vessel 1
            ElseIf wkVol1 < 50.0# Then
                lblWV1.Content = Format(wkVol1, "##0.0") 'Working volume for vessel 1
            Else
                lblWV1.Content = Format(wkVol1, "##0") 'Working volume for vessel 1
            End If

            'Select Strategy
            If PVStrategy Then
                btnPV.IsEnabled = True
                btnRPM.IsEnabled = True
                btnTS1.IsEnabled = False
            Else
                btnPV.IsEnabled = False
                btnRPM.IsEnabled = True
                btnTS1.IsEnabled = True
            End If

            btnGasFlow.IsEnabled = True
            btnV2.Text = ScaleupLimits(V2Sel).vesselName
            btnV3.Text = ScaleupLimits(V3Sel).vesselName


            ' Index 0 is the blank placeholder row and indexes from ClrMnuIndex up mean no
            ' vessel, so only 1..ClrMnuIndex-1 show values.
            If V2Sel < 1 Or V2Sel >= ClrMnuIndex Then           'Selected vessel hasn't been specified
                btnV2Diameter.Content = ""                      'Impeller diameter
                btnV2Np.Content = ""                         'Np
                lblWV2.Content = ""
            Else                                                'Selected vessel is in the list
                btnV2Diameter.Content = Format(V2Diameter, "##0.0")       'Impeller diameter
                btnV2Np.Content = Format(V2nP, "##0.00")        'Np value

                'Limit range check
                If wkVol2 > ScaleupLimits(V2Sel).MaxWV Then
                    wkVol2 = ScaleupLimits(V2Sel).MaxWV
                ElseIf wkVol2 < ScaleupLimits(V2Sel).MinWV Then
                    wkVol2 = ScaleupLimits(V2Sel).MinWV
                End If
                If wkVol2 < 5.0# Then
                    lblWV2.Content = Format(wkVol2, "##0.00")        'Working volume
                ElseIf wkVol2 < 50.0# Then
                    lblWV2.Content = Format(wkVol2, "##0.0")        'Working volume
                Else
                    lblWV2.Content = Format(wkVol2, "##0")        'Working volume
                End If
            End If

            'Disable stuff if vessel is blank
            If V2Sel >= ClrMnuIndex Then
                btnV2Diameter.IsEnabled = False                 'Impeller diameter
                btnV2Np.IsEnabled = False                    'NP
                btnV2Diameter.Content = ""                      'Impeller diameter
                btnV2Np.Content = ""                            'NP

            Else
                bVesselSize2.IsEnabled = True                   'Vessel selection button

                ' Same rule as vessel 1: table rows lock diameter and Np.
                If V2Sel < UserDefMnuIndex Then                 'Indicates a solid impeller
                    btnV2Diameter.IsEnabled = False             'Impeller diameter
                    btnV2Np.IsEnabled = False               'NP
                Else                                            'Defined impeller selected
                    btnV2Diameter.IsEnabled = True              'Impeller diameter
                    btnV2Np.IsEnabled = True                'NP
                End If
            End If


            If V3Sel < 1 Or V3Sel >= ClrMnuIndex Then           'Not in the table? Must be user scaleup setting
                btnV3Np.Content = ""                            'NP
                lblWV3.Content = ""
                lblVVM3.Content = ""
            Else
                btnV3Diameter.Content = Format(V3Diameter, "##0.0")            'Impeller diameter
                btnV3Np.Content = Format(V3nP, "##0.00")            'Np value

                'Limit range check
                If wkVol3 > ScaleupLimits(V3Sel).MaxWV Then
                    wkVol3 = ScaleupLimits(V3Sel).MaxWV
                ElseIf wkVol3 < ScaleupLimits(V3Sel).MinWV Then
                    wkVol3 = ScaleupLimits(V3Sel).MinWV
                End If
                If wkVol3 < 5.0# Then
                    lblWV3.Content = Format(wkVol3, "##0.00")  'Working volume
                ElseIf wkVol3 < 50.0# Then
                    lblWV3.Content = Format(wkVol3, "##0.0")  'Working volume
                Else
                    lblWV3.Content = Format(wkVol3, "##0")  'Working volume
                End If
            End If

            'Disable stuff if vessel is not a preset option
            If V3Sel >= ClrMnuIndex Then
                btnV3Diameter.IsEnabled = False             'Impeller diameter
                btnV3Np.IsEnabled = False                   'Np
                btnV3Diameter.Content = ""                  'Impeller diameter
                btnV3Np.Content = ""                        'Np
            Else
                bVesselSize3.IsEnabled = True               'Vessel selection button

                ' Same rule as vessel 1: table rows lock diameter and Np.
                If V3Sel < UserDefMnuIndex Then             'Indicates a solid impeller
                    btnV3Diameter.IsEnabled = False         'Impeller diameter
                    btnV3Np.IsEnabled = False               'Np
                Else
                    btnV3Diameter.IsEnabled = True          'Impeller diameter
                    btnV3Np.IsEnabled = True
                End If
            End If


            'Inputs for strategy
            If Not PVStrategy Then                                      'Using tip speed as the scale up parameter
                ' RPM1 is clamped to the selected vessel's MinRPM..MaxRPM before anything is
                ' derived from it, so a restored or converted setpoint outside the range is
                ' corrected here.
                If RPM1 > ScaleupLimits(V1Sel).MaxRPM Then
                    RPM1 = ScaleupLimits(V1Sel).MaxRPM
                ElseIf RPM1 < ScaleupLimits(V1Sel).MinRPM Then
                    RPM1 = ScaleupLimits(V1Sel).MinRPM
                End If
                ' The P/V computed below is Np * 1000 * N^3 * D^5 divided by wkVol/1000, with
                ' 1000 as the liquid density in kg/m^3, giving W/m^3. Example: Np 2.8, 120
                ' RPM, 80 mm and 2 L give 2.8 * 1000 * 8 * 3.2768e-6 = 0.0734 W, and 0.0734 /
                ' 0.002 = 36.7 W/m^3.
                btnRPM.Content = Format(RPM1, "##0") 'Agitation rate selected
                ' Tip speed is pi * N * D, with N = RPM/60 in rev/s and D = diameter/1000,
                ' diameters being held in mm. Example: 120 RPM on an 80 mm impeller gives 2 *
                ' 3.14159 * 0.08 = 0.503 m/s.
                ROUV = RPM1 / 60.0# * 3.14159 * (vessel1ImpDia(V1Sel) / 1000.0#) 'Tip speed (actual)

                'Display widgets for setpoints
                '-----------------------------------------------------------------------------------------
                btnTS1.Content = Format(ROUV, "##0.00")

                'Calculate
                '--------------------------------------------------------------------------------
                'Calculate PV
                PV1 = (Math.Pow(RPM1 / 60.0#, 3.0#) * vesselNp(V1Sel) * 1000.0# * Math.Pow(vessel1ImpDia(V1Sel) / 1000.0#, 5.0#)) / (wkVol1 / 1000.0#)

                'Set slider position & value
                btnPV.Content = Format(PV1, "##0.00")

                'Vessel #2
                '-------------------------------------------------------------------------------------------
                If V2Sel >= 1 And V2Sel < ClrMnuIndex Then                          'Calculate tip speed, agitation rate & PVW for vessel 2
                    ' Matching tip speed means RPM2 = tip speed * 60 / (pi * D2). Example:
                    ' 0.503 m/s on a 200 mm impeller needs 48.0 RPM.
                    RPM2 = ROUV * 60.0# / (3.14159 * (V2Diameter / 1000.0#))   'Agitation rate required
                    ' A result outside vessel 2's RPM limits is clamped and its tip speed gets
                    ' the bkRed brush, since vessel 2 then cannot match vessel 1.
                    If RPM2 > ScaleupLimits(V2Sel).MaxRPM Then        'If result out of range
                        RPM2 = ScaleupLimits(V2Sel).MaxRPM            'Limit to bounds
                        lblTipSpeed2.Foreground = Me.FindResource("bkRed")
                    ElseIf RPM2 < ScaleupLimits(V2Sel).MinRPM Then
                        RPM2 = ScaleupLimits(V2Sel).MinRPM
                        lblTipSpeed2.Foreground = Me.FindResource("bkRed")
                    Else
                        tipSpd2 = ROUV                                  'Tip speed of vessel 1
                        lblTipSpeed2.Foreground = Me.FindResource("mAnthrazit")
                    End If

                    'Recalculate ts based on actual agitation
                    tipSpd2 = RPM2 / 60.0# * 3.14159 * (V2Diameter / 1000.0#) 'Tip speed

                    'Calculate PVW based on actual agitation rate used
                    PVW2 = ((Math.Pow(RPM2 / 60.0#, 3.0#) * V2nP * 1000.0# * (Math.Pow(V2Diameter / 1000.0#, 5.0#))) / (wkVol2 / 1000.0#))

                    'VSD2 
                    lblPVW2.Foreground = Me.FindResource("mAnthrazit")
                    ' Tip speed and PVW for vessel 2 are computed from the clamped RPM2, so
                    ' the shown values are those the vessel can reach. A demand of 600 RPM on
                    ' a vessel limited to 500 shows the tip speed at 500 RPM.
                    lblPVW2.Content = Format(PVW2, "##0.00")                    'PVW
                    lblRPM2.Content = Format(RPM2, "##0")                       'Agitation rate
                    lblTipSpeed2.Content = Format(tipSpd2, "##0.00")           'Tip speed

                    lblWV2.IsEnabled = True
                Else                                                    'Not previously handled above
                    lblRPM2.Content = ""
                    lblTipSpeed2.Content = ""
                    lblPVW2.Content = ""
                    lblWV2.IsEnabled = False
                End If

                'Vessel 3
                '-------------------------------------------------------------------------------------------
                If V3Sel >= 1 And V3Sel < ClrMnuIndex Then
                    ' Same calculation as vessel 2, using vessel 3's diameter, Np and working
                    ' volume.
                    RPM3 = ROUV * 60.0# / (3.14159 * (V3Diameter / 1000.0#))
                    If RPM3 > ScaleupLimits(V3Sel).MaxRPM Then
                        RPM3 = ScaleupLimits(V3Sel).MaxRPM
                        lblTipSpeed3.Foreground = Me.FindResource("bkRed")
                    ElseIf RPM3 < ScaleupLimits(V3Sel).MinRPM Then
                        RPM3 = ScaleupLimits(V3Sel).MinRPM
                        lblTipSpeed3.Foreground = Me.FindResource("bkRed")
                    Else
                        tipSpd3 = ROUV
                        lblTipSpeed3.Foreground = Me.FindResource("mAnthrazit")
                    End If
                    tipSpd3 = RPM3 / 60.0# * 3.14159 * (V3Diameter / 1000.0#)
                    PVW3 = ((Math.Pow(RPM3 / 60.0#, 3.0#) * V3nP * 1000.0# * (Math.Pow(V3Diameter / 1000.0#, 5.0#))) / (wkVol3 / 1000.0#)) 'PVW

                    'VSD3

                    lblPVW3.Foreground = Me.FindResource("mAnthrazit")
                    lblPVW3.Content = Format(PVW3, "##0.00") 'PVW
                    lblRPM3.Content = Format(RPM3, "##0")   'Agitation rate
                    lblTipSpeed3.Content = Format(tipSpd3, "##0.00") 'Tip speed
                    lblWV3.IsEnabled = True
                Else

                    lblRPM3.Content = ""
                    lblTipSpeed3.Content = ""
                    lblPVW3.Content = ""
                    lblWV3.IsEnabled = False

                End If
            ElseIf (PVStrategy And btnPV.IsEnabled) Then           'PVW strategy used
                'Modify RPM to stay within vessel bounds
                If RPM1 > ScaleupLimits(V1Sel).MaxRPM Then
                    RPM1 = ScaleupLimits(V1Sel).MaxRPM
                ElseIf RPM1 < ScaleupLimits(V1Sel).MinRPM Then
                    RPM1 = ScaleupLimits(V1Sel).MinRPM
                End If
                btnRPM.Content = Format(RPM1, "##0") 'Agitation rate selected
                ROUV = RPM1 / 60.0# * 3.14159 * (vessel1ImpDia(V1Sel) / 1000.0#) 'Tip speed (actual)

                'Display widgets for setpoints
                '-----------------------------------------------------------------------------------------
                btnTS1.Content = Format(ROUV, "##0.00")


                'Calculate
                '--------------------------------------------------------------------------------
                'Calculate PV
                PV1 = (Math.Pow(RPM1 / 60.0#, 3.0#) * vesselNp(V1Sel) * 1000.0# * Math.Pow(vessel1ImpDia(V1Sel) / 1000.0#, 5.0#)) / (wkVol1 / 1000.0#)

                'Set slider position & value
                btnPV.Content = Format(PV1, "##0.00")

                If V2Sel >= 1 And V2Sel < ClrMnuIndex Then                                            'Calculate tip speed, agitation rate & PVW for vessel 2
                    'Calculate based on P/V value
                    If V2Sel < ClrMnuIndex Then RPM2 = 60.0# * CubedRoot(PV1 * (wkVol2 / 1000.0#) / (V2nP * 1000.0# * (Math.Pow(V2Diameter / 1000.0#, 5.0#))))  'Agitation rate required
                    ' In this strategy the P/V label takes the bkRed brush when the speed is
                    ' clamped, because P/V is the quantity being matched.
                    If RPM2 > ScaleupLimits(V2Sel).MaxRPM Then
                        'If result out of range
                        RPM2 = ScaleupLimits(V2Sel).MaxRPM                                        'Limit to bounds
                        lblPVW2.Foreground = Me.FindResource("bkRed")
                    ElseIf RPM2 < ScaleupLimits(V2Sel).MinRPM Then
                        RPM2 = ScaleupLimits(V2Sel).MinRPM
                        lblPVW2.Foreground = Me.FindResource("bkRed")
                    Else
                        tipSpd2 = ROUV
                        lblPVW2.Foreground = Me.FindResource("mAnthrazit")
                    End If

                    If V2Sel < ClrMnuIndex Then
                        tipSpd2 = RPM2 / 60.0# * 3.14159 * (V2Diameter / 1000.0#)
                        ROU2 = ((Math.Pow(RPM2 / 60.0#, 3.0#) * V2nP * 1000.0# * (Math.Pow(V2Diameter / 1000.0#, 5.0#))) / (wkVol2 / 1000.0#)) 'PVW2
                    End If

                    ' The tip speed label always gets the normal brush here; only the matched
                    ' quantity is flagged.
                    lblTipSpeed2.Foreground = Me.FindResource("mAnthrazit")
                    lblPVW2.Content = Format(ROU2, "##0.00")                            'PVW
                    lblRPM2.Content = Format(RPM2, "##0")                               'Agitation rate
                    lblTipSpeed2.Content = Format(tipSpd2, "##0.00")                    'Tip speed
                    lblWV2.IsEnabled = True
                Else

                    lblRPM2.Content = ""
                    lblTipSpeed2.Content = ""
                    lblPVW2.Content = ""
                    lblWV2.IsEnabled = False
                End If

                ' Same calculation as vessel 2, using vessel 3's values.
                If V3Sel >= 1 And V3Sel < ClrMnuIndex Then
                    If V3Sel < ClrMnuIndex Then RPM3 = 60.0# * CubedRoot(PV1 * (wkVol3 / 1000.0#) / (V3nP * 1000.0# * (Math.Pow(V3Diameter / 1000.0#, 5.0#)))) 'Agitation rate required
                    'Based on PVW
                    'Limit Range
                    If RPM3 > ScaleupLimits(V3Sel).MaxRPM Then
                        RPM3 = ScaleupLimits(V3Sel).MaxRPM
                        lblPVW3.Foreground = Me.FindResource("bkRed")
                    ElseIf RPM3 < ScaleupLimits(V3Sel).MinRPM Then
                        RPM3 = ScaleupLimits(V3Sel).MinRPM
                        lblPVW3.Foreground = Me.FindResource("bkRed")
                    Else
                        tipSpd3 = ROUV
                        lblPVW3.Foreground = Me.FindResource("mAnthrazit")
                    End If
                    If V3Sel < ClrMnuIndex Then
                        tipSpd3 = RPM3 / 60.0# * 3.14159 * (V3Diameter / 1000.0#)
                        ROU3 = ((Math.Pow(RPM3 / 60.0#, 3.0#) * V3nP * 1000.0# * (Math.Pow(V3Diameter / 1000.0#, 5.0#))) / (wkVol3 / 1000.0#)) 'PVW
                    End If
                    lblPVW3.Content = Format(ROU3, "##0.00")
                    lblRPM3.Content = Format(RPM3, "##0")                    'Agitation rate
                    lblTipSpeed3.Foreground = Me.FindResource("mAnthrazit")
                    lblTipSpeed3.Content = Format(tipSpd3, "##0.00")          'Tip speed
                    lblWV3.IsEnabled = True
                Else
                    lblRPM3.Content = ""
                    lblTipSpeed3.Content = ""
                    lblPVW3.Content = ""
                    lblWV3.IsEnabled = False
                End If
            End If

            'Gas flow - SLPM or SLPH 
            If GasSLPM And btnGasFlow.IsEnabled Then
                If GasFlow1 >= 1000.0# Then
                    btnGasFlow.Content = Format(GasFlow1, "#000") 'Gas flow vessel 1
                ElseIf GasFlow1 >= 100.0# Then
                    btnGasFlow.Content = Format(GasFlow1, "#00.0") 'Gas flow vessel 1
                ElseIf GasFlow1 >= 10.0# Then
                    btnGasFlow.Content = Format(GasFlow1, "#0.00") 'Gas flow vessel 1
                Else
                    btnGasFlow.Content = Format(GasFlow1, "#0.000") 'Gas flow vessel 1
                End If


                'Gas scaleup
                ROU = GasFlow1 / wkVol1                                             'VVM for vessel 1
                lblVVM1.Content = ROU.ToString("F4")

                If V2Sel >= 1 And V2Sel < ClrMnuIndex Then               'Gas flow & VVM for vessel 2
                    ROU2 = ROU * wkVol2                                 'Gas flow vessel 2
                    ROUV = ROU
                    If ROU2 >= 1000.0# Then
                        lblGas2.Content = Format(ROU2, "#000")
                    ElseIf ROU2 >= 100.0# Then
                        lblGas2.Content = Format(ROU2, "#00.0")
                    ElseIf ROU2 >= 10.0# Then
                        lblGas2.Content = Format(ROU2, "#0.00")
                    Else
                        lblGas2.Content = Format(ROU2, "#0.000")
                    End If
                    lblVVM2.Content = ROUV.ToString("F4")
                Else
                    lblGas2.Content = ""
                    lblVVM2.Content = ""
                End If

                If V3Sel >= 1 And V3Sel < ClrMnuIndex Then               'Gas flow & VVM for vessel 3
                    ROU3 = ROU * wkVol3
                    ROUV = ROU
                    If ROU3 >= 1000.0# Then
                        lblGas3.Content = Format(ROU3, "#000")
                    ElseIf ROU3 >= 100.0# Then
                        lblGas3.Content = Format(ROU3, "#00.0")
                    ElseIf ROU3 >= 10.0# Then
                        lblGas3.Content = Format(ROU3, "#0.00")
                    Else
                        lblGas3.Content = Format(ROU3, "#0.000")
                    End If

                    lblVVM3.Content = ROUV.ToString("F4")
                Else
                    lblGas3.Content = ""
                    lblVVM3.Content = ""
                End If
            ElseIf Not GasSLPM And btnGasFlow.IsEnabled Then            'Units are SLPH
                Dim GF As Double = GasFlow1
                If GF >= 1000.0# Then
                    btnGasFlow.Content = Format(GF, "#000")
                ElseIf GF >= 100.0# Then
                    btnGasFlow.Content = Format(GF, "#00.0")
                ElseIf GF >= 10.0# Then
                    btnGasFlow.Content = Format(GF, "#0.00")
                Else
                    btnGasFlow.Content = Format(GF, "#0.000")
                End If

                ' The shown SLPH value is the stored SLPM flow times 60; 10 SLPM shows as
                ' 600.0.
                btnGasFlow.Content = Format(GasFlow1 * 60.0#, "##0.0") 'Gas flow vessel 1


                'Gas scaleup
                ROU = GasFlow1 / wkVol1                                             'VVM for vessel 1
                lblVVM1.Content = ROU.ToString("F4")

                If V2Sel >= 1 And V2Sel < ClrMnuIndex Then               'Gas flow & VVM for vessel 2
                    ' In SLPH mode a vessel's flow is VVM * 60 * working volume: 2.0 VVM in 50
                    ' L gives 6000 SLPH. VVM itself stays per minute in both unit modes.
                    ROU2 = ROU * 60.0# * wkVol2                                 'Gas flow vessel 2
                    If ROU2 >= 1000.0# Then
                        lblGas2.Content = Format(ROU2, "#000")
                    ElseIf ROU2 >= 100.0# Then
                        lblGas2.Content = Format(ROU2, "#00.0")
                    ElseIf ROU2 >= 10.0# Then
                        lblGas2.Content = Format(ROU2, "#0.00")
                    Else
                        lblGas2.Content = Format(ROU2, "#0.000")
                    End If

                    ROUV = ROU
                    lblVVM2.Content = ROUV.ToString("F4")
                Else
                    lblGas2.Content = ""
                    lblVVM2.Content = ""
                End If

                If V3Sel >= 1 And V3Sel < ClrMnuIndex Then               'Gas flow & VVM for vessel 3
                    ROU3 = ROU * 60.0# * wkVol3
                    If ROU3 >= 1000.0# Then
                        lblGas3.Content = Format(ROU3, "#000")
                    ElseIf ROU3 >= 100.0# Then
                        lblGas3.Content = Format(ROU3, "#00.0")
                    ElseIf ROU3 >= 10.0# Then
                        lblGas3.Content = Format(ROU3, "#0.00")
                    Else
                        lblGas3.Content = Format(ROU3, "#0.000")
                    End If
                    ROUV = ROU
                    lblVVM3.Content = ROUV.ToString("F4")
                Else
                    lblGas3.Content = ""
                    lblVVM3.Content = ""
                End If
            End If

            'Modify goal settings
            goalPV = PV1
            goalTS = RPM1 / 60.0# * 3.14159 * (vessel1ImpDia(V1Sel) / 1000.0#) 'Tip speed (actual)

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try

    End Sub

#Region "Trend Chart"
    ''' <summary>
    ''' All recalculation and drawing happen here rather than in the input handlers. Handlers
    ''' only change fields and set mbDirty, so several changes within one tick give one redraw.
    ''' </summary>
    Private Sub Tmr_Tick(sender As Object, e As EventArgs)
        'Screen and chart updates are controlled by the timer.

        Tmr1.Interval = TimeSpan.FromSeconds(1)

        If mbDirty Then
            ' Ticks that arrive while the control is not loaded leave mbDirty set, so the work
            ' is done once it is loaded again.
            If Me.IsLoaded Then
                ' RefreshScreen must run first: it clamps the inputs and sets goalPV, goalTS
                ' and the working volume labels that DrawStaticGraph reads.
                RefreshScreen()
                DrawStaticGraph()
                ' mbDirty is cleared even when DrawStaticGraph returned early because the
                ' control was not visible; that chart then waits for the next change.
                mbDirty = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' userIdx must be set before the menu opens, because the shared click handler reads it.
    ''' </summary>
    Private Sub bVesselSize1_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles bVesselSize1.Checked
        'Setup parameters for vessel size 1 selected

        userIdx = 1
        mnuVessel1Items.IsOpen = True

    End Sub

    ''' <summary>
    ''' Closing the menu by any means unchecks the button, so the next press raises Checked
    ''' again and reopens the menu.
    ''' </summary>
    Private Sub mnuVesselSize1_Closed(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuVessel1Items.Closed
        bVesselSize1.IsChecked = False
    End Sub

    Private Sub bVesselSize2_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles bVesselSize2.Checked
        'Setup parameters for vessel size 2 selected

        userIdx = 2
        mnuVessel2Items.IsOpen = True
    End Sub

    Private Sub mnuVesselSize2_Closed(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuVessel2Items.Closed
        bVesselSize2.IsChecked = False
    End Sub

    Private Sub bVesselSize3_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles bVesselSize3.Checked
        'Setup parameters for vessel size 3 selected

        userIdx = 3
        mnuVessel3Items.IsOpen = True
    End Sub

    Private Sub mnuVesselSize3_Closed(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuVessel3Items.Closed
        bVesselSize3.IsChecked = False
    End Sub


    ''' <summary>
    ''' Rebuilds the panel layout and redraws the whole chart into DVStatic: grid, axes, one
    ''' trace per selected vessel and the goal line. RenderOpen replaces the previous drawing,
    ''' so each call must draw everything.
    ''' </summary>
    Sub DrawStaticGraph()
        'Static part of the graph - has to be redrawn on resizing and configuration changes

        Dim cGraph As Integer           'How many graphs are used in the screen
        Dim meval As Double


        'First add the main framework as this part doesn't change
        Try

            'Create screen elements and redraw trend graph
            If Me.Visibility <> Windows.Visibility.Visible Then Exit Sub
            cGraph = 1

            pnlTrend.BeginInit()
            rectTAxis.Height = 20.0#                    'Set bottom axis height

            'Vertical axis width
            VAxisW = 40.0!

            'Establish font size for axis
            VAxisFont = 12.0!

            Dim pnWidth As Single = pnlTrend.ActualWidth
            'Remove previous graph rectangles
            pnlTrend.Children.Clear()

            'Re-insert top level graph

            pnlTrend.Children.Add(pnlGraph)


            'Create rectangle that forms the graph - this can change with time
            rectGraph.Width = pnWidth - VAxisW * cGraph
            ' Graph height is what remains of the panel after the header and axis rectangles.
            rectGraph.Height = pnlTrend.ActualHeight - rectTAxis.ActualHeight - rectHeader.ActualHeight

            Dim j As Integer = 0
            'Add the axis rectangles first so they are at the bottom of the visual tree
            For i = 0 To 0
                rectAxis(i) = New Rectangle()
                rectAxis(i).Width = VAxisW
                rectAxis(i).Fill = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
                ' The axis rectangle is inserted before pnlGraph so it sits left of the graph
                ' in the horizontal panel; DrawVerticalAxis reads its screen position.
                pnlTrend.Children.Insert(j, rectAxis(i)) 'Insert into panel
                j += 1 'Increment insertion point
            Next
            pnlTrend.EndInit()
            pnlTrend.InvalidateArrange()
            ' UpdateLayout forces a layout pass now, because the drawing routines below read
            ' ActualWidth, ActualHeight and screen positions that would otherwise still
            ' reflect the old layout.
            pnlTrend.UpdateLayout()

            'Now add the grid and vertical axis
            Dim dc As DrawingContext = DVStatic.RenderOpen

            'Draw grid lines
            DrawGridLines(dc)

            'Draw vertical axis
            j = 0
            DrawVerticalAxis(dc, j, 0)

            DrawOutputAxis(dc)

            Dim vSel As Integer = V1Sel

            ' Traces are drawn only when vessel 1 has a selection. Vessels 2 and 3 are added
            ' when their selection is below ClrMnuIndex.
            If V1Sel < ClrMnuIndex Then                                         'Vessel 1 has a selection
                For i = 1 To 3                                                      'Plot each selected vessel
                    Select Case i
                        Case 1
                            vSel = V1Sel
                            ' The trace uses the volume as shown on the label, so it follows
                            ' the display rounding; 12.34 shown as 12.3 plots as 12.3.
                            meval = lblWV1.Content

                        Case 2
                            vSel = V2Sel
                            If vSel < ClrMnuIndex Then
                                meval = lblWV2.Content
                            End If

                        Case 3
                            vSel = V3Sel
                            If vSel < ClrMnuIndex Then
                                meval = lblWV3.Content
                            End If
                    End Select
                    If vSel < ClrMnuIndex Then DrawTrace(dc, i, vSel, meval)
                Next
            End If

            'Plots the target curve regardless of the strategy selected/unselected
            If V1Sel >= 1 And V1Sel < ScaleupLimits.Count Then
                If Not PVStrategy Then

                    'Note that vessel 1 is always defined so goal is set vessel #1 & params used for the grph
                    PlotGoalTS(dc)
                Else

                    PlotGoalPV(dc)

                End If
            End If

            ' Close commits the drawing to DVStatic.
            dc.Close()
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Draws 7 horizontal lines (6 bands) and 6 vertical lines (5 bands) over rectGraph. Points
    ''' are worked out in screen coordinates and then mapped into this control's space, because
    ''' DVStatic draws in the control's coordinates while the grid must match rectGraph.
    ''' </summary>
    Private Sub DrawGridLines(dc As DrawingContext)

        Dim PG As New Pen(Brushes.LightGray, 1)     'Default Pen for gridlines
        PG.DashStyle = DashStyles.Dash

        Dim p1 As Windows.Point
        Dim p2 As Windows.Point

        'Grid line calculations
        'Rectangle that contains the graph
        Dim tlgraph As Windows.Point = rectGraph.PointToScreen(New Windows.Point(0, 0))
        Dim brgraph As Windows.Point = rectGraph.PointToScreen(New Windows.Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
        Dim yGap As Single = (brgraph.Y - tlgraph.Y) / 6   'Use channel zero for both axis
        Dim xGap As Single = (brgraph.X - tlgraph.X) / 5   'Use channel zero for both axis

        ' The 0.5 guideline makes WPF snap the 1-pixel lines to whole device pixels, so they
        ' do not spread across two pixel rows.
        Dim Off As Single = 0.5F

        'Guidelines set
        Dim GlidesX As New GuidelineSet
        GlidesX.GuidelinesX.Add(Off)
        GlidesX.GuidelinesY.Add(Off)
        dc.PushGuidelineSet(GlidesX)

        'Horizontal grid lines
        For i = 0 To 6
            'Transform all the points to the screen so they align perfectly on the visual
            p1.X = tlgraph.X
            p1.Y = tlgraph.Y + (yGap * i)

            p2.X = brgraph.X
            p2.Y = p1.Y

            p1 = Me.PointFromScreen(p1)     'Transform to the visuals coordinates
            p2 = Me.PointFromScreen(p2)
            dc.DrawLine(PG, p1, p2)
        Next i

        'Vertical grid lines
        For i = 0 To 5
            p1.Y = tlgraph.Y
            p1.X = tlgraph.X + (xGap * i)

            p2.Y = brgraph.Y
            p2.X = p1.X

            p1 = Me.PointFromScreen(p1)     'Transform to the visuals coordinates
            p2 = Me.PointFromScreen(p2)
            dc.DrawLine(PG, p1, p2)
        Next i
        ' Pops the guideline set pushed above; pushes and pops must pair on the shared
        ' DrawingContext.
        dc.Pop()
    End Sub

    ''' <summary>
    ''' Draws the P/V axis inside rectAxis(GIdx): the axis line, 7 ticks with their values, and
    ''' the P/V and W/m^3 caption above the graph.
    ''' </summary>
    Private Sub DrawVerticalAxis(dc As DrawingContext, Pos As Integer, GIdx As Integer)

        Dim pg As New Pen(New SolidColorBrush(mcSelectableColors(GIdx)), 1)           'Default Pen for gridlines

        Dim p1 As Windows.Point
        Dim p2 As Windows.Point
        Dim p3 As Windows.Point

        'Grid line calculations
        'Rectangle that contains the graph
        Dim tlgraph As Windows.Point = rectGraph.PointToScreen(New Windows.Point(0, 0))
        Dim brgraph As Windows.Point = rectGraph.PointToScreen(New Windows.Point(0, rectGraph.ActualHeight))

        'Rectangle that contains this axis
        Dim tlaxis As Windows.Point = rectAxis(GIdx).PointToScreen(New Windows.Point(0, 0))
        Dim xPos As Single = tlaxis.X               'Axis top left corner screen coord in device units
        Dim yGap As Single = (brgraph.Y - tlgraph.Y) / 6

        'Draw the vertical axis
        p1.X = xPos + VAxisW - 5
        p2.X = xPos + VAxisW - 5
        p1.Y = tlgraph.Y          'From above bottom of axis  
        p2.Y = brgraph.Y            'To top of axis


        'Grid lines for this axis
        Const N As Integer = 1
        Dim t As FormattedText

        Dim Off As Single = 0.5F               'Offset to catch the entire line

        'Guidelines set
        Dim GlidesX As New GuidelineSet
        GlidesX.GuidelinesX.Add(Off)
        GlidesX.GuidelinesY.Add(Off)
        dc.PushGuidelineSet(GlidesX)

        'Draw the axis
        'Transform all the points to the screen so they align perfectly on the visual
        p1 = Me.PointFromScreen(p1)     'Transform to the visuals coordinates
        p2 = Me.PointFromScreen(p2)
        dc.DrawLine(pg, p1, p2)

        'Need to draw grid lines + axis values
        For i = 0 To 6
            'Draw grid line
            p1.X = xPos + VAxisW - 10
            p2.X = xPos + VAxisW - 6
            p1.Y = tlgraph.Y + (yGap * i)
            p2.Y = p1.Y

            'Draw axis value
            p3.X = tlaxis.X + 2
            p3.Y = p1.Y - 6
            p1 = Me.PointFromScreen(p1)     'Transform to the visuals coordinates
            p2 = Me.PointFromScreen(p2)
            dc.DrawLine(pg, p1, p2)

            'Draw the text
            Dim SPGap As Single = SPMin(GIdx) + (SPMax(GIdx) - SPMin(GIdx)) / 6.0F * (6 - i)

            'New range
            SPGap = (0.0#) + ((maxPV) - (0.0#)) / 6.0F * (6 - i)

            ' Tick i shows maxPV * (6 - i) / 6 with one decimal, from top to bottom; with
            ' maxPV 180 that is 180.0, 150.0 and so on down to 0.0.
            Dim str As String = SPGap.ToString("F" & N)
            t = New FormattedText(str, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, New SolidColorBrush(Colors.Black))
            dc.DrawText(t, Me.PointFromScreen(p3))
        Next i

        'Draw tag for the vertical axis - PV/V indicates power per unit volume
        p3.Y = tlgraph.Y - 32.0#
        Dim str2 As String = "P/V"
        t = New FormattedText(str2, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, New SolidColorBrush(Colors.Black))
        dc.DrawText(t, Me.PointFromScreen(p3))

        p3.Y = tlgraph.Y - 20.0#
        Dim str3 As String = "W/m^3"
        t = New FormattedText(str3, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, New SolidColorBrush(Colors.Black))
        dc.DrawText(t, Me.PointFromScreen(p3))


        dc.Pop()
    End Sub

    ''' <summary>
    ''' Labels the tip speed axis under the graph with a caption and values at each fifth of
    ''' OutStart..maxTS. With maxTS 1.25 they read 0.00, 0.25, 0.50, 0.75 and 1.00, with 1.25 at
    ''' the right edge.
    ''' </summary>
    Private Sub DrawOutputAxis(dc As DrawingContext)

        Dim p1 As Windows.Point

        'Grid line calculations
        'Rectangle that contains the graph
        Dim tlgraph As Windows.Point = rectGraph.PointToScreen(New Windows.Point(0, rectGraph.ActualHeight))
        Dim brgraph As Windows.Point = rectGraph.PointToScreen(New Windows.Point(rectGraph.ActualWidth, rectGraph.ActualHeight))
        Dim xInc As Single = (brgraph.X - tlgraph.X) / 5
        ' This local shadows the class field VAxisFont, so this axis always uses 12.
        Dim VAxisFont As Single

        VAxisFont = 12

        'Tip Speed
        Dim FONT As Brush = New SolidColorBrush(Color.FromArgb(255, 61, 61, 63))
        Dim t As FormattedText = New FormattedText(PublicData.LocRM.GetString("suTS"), Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, FONT)
        p1.X = tlgraph.X + rectGraph.ActualWidth / 2.0# - 28.0#
        p1.Y = tlgraph.Y + 18.0#
        dc.DrawText(t, Me.PointFromScreen(p1))

        Dim str As String = Format(OutStart, "##0.00")
        t = New FormattedText(str, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, FONT)
        p1.X = tlgraph.X - 10.0#
        p1.Y = tlgraph.Y + 5
        dc.DrawText(t, Me.PointFromScreen(p1))

        str = Format(maxTS, "##0.00")
        t = New FormattedText(str, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, FONT)
        p1.X = brgraph.X - 32.0#
        p1.Y = brgraph.Y + 5
        dc.DrawText(t, Me.PointFromScreen(p1))

        str = Format(CSng((OutStart) + ((maxTS) - (OutStart)) * 1 / 5.0F), "##0.00")
        t = New FormattedText(str, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, FONT)
        p1.X = tlgraph.X + xInc * 1 - 10.0#
        p1.Y = tlgraph.Y + 5
        dc.DrawText(t, Me.PointFromScreen(p1))

        str = Format(CSng((OutStart) + ((maxTS) - (OutStart)) * 2 / 5.0F), "##0.00")
        t = New FormattedText(str, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, FONT)
        p1.X = tlgraph.X + xInc * 2 - 10.0#
        p1.Y = tlgraph.Y + 5
        dc.DrawText(t, Me.PointFromScreen(p1))

        str = Format(CSng((OutStart) + ((maxTS) - (OutStart)) * 3 / 5.0F), "##0.00")
        t = New FormattedText(str, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, FONT)
        p1.X = tlgraph.X + xInc * 3 - 10.0#
        p1.Y = tlgraph.Y + 5
        dc.DrawText(t, Me.PointFromScreen(p1))

        str = Format(CSng((OutStart) + ((maxTS) - (OutStart)) * 4 / 5.0F), "##0.00")
        t = New FormattedText(str, Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight, New Typeface("Arial"), VAxisFont, FONT)
        p1.X = tlgraph.X + xInc * 4 - 10.0#
        p1.Y = tlgraph.Y + 5
        dc.DrawText(t, Me.PointFromScreen(p1))


    End Sub

    ''' <summary>
    ''' Plots one vessel's curve as 200 short segments across the tip speed range, each drawn
    ''' from the previous point. Points above maxPV are skipped.
    ''' </summary>
    Private Sub DrawTrace(ByVal dc As DrawingContext, ByVal i As Integer, ByVal vSel As Integer, ByVal wkVol As Double)
        'Plots PVW vs. Agitation rate

        Dim pg As New Pen(New SolidColorBrush(mcSelectableColors(i)), 1)           'Default Pen for gridlines
        Dim p1 As Windows.Point
        Dim p2 As Windows.Point
        Dim tlgraph As Windows.Point
        Dim wCont As Single
        Dim hCont As Single
        Dim p0 As Windows.Point


        Dim nP As Double            'Power number of the selected impeller
        Dim traceDia As Double      'Impeller diameter of the selected vessel (mm)


        'Grid line calculations
        'Rectangle that contains the graph
        tlgraph = rectGraph.PointToScreen(New Windows.Point(0, 0))
        wCont = rectGraph.ActualWidth          'Width of the rectangle that contains the visual
        hCont = rectGraph.ActualHeight         'Height of the rectangle that contains the visual

        Dim val As Double

        Dim ROUV As Double
        Dim MaxRange As Double
        Try

            'Start with a point on the lower left-hand corner of the graph
            '--------------------------------------------------------------
            p0.X = 0.0F
            p0.Y = -1.0F                'We need to add the axis min to the vertical position   - 1 used to catch lines draw on lowest axis
            ' The first segment starts at the bottom-left corner of the graph.
            p0.Y = hCont                'Replace the minimum value with the lowest point on the scaled graph

            Select Case i
                Case 1                              'Get np for vessel 1
                    nP = vesselNp.Item(vSel)        'Get the power number for the selected impeller
                    traceDia = vessel1ImpDia.Item(vSel)
                Case 2                              'Get np for vessel 2
                    nP = V2nP
                    traceDia = V2Diameter
                Case 3
                    nP = V3nP
                    traceDia = V3Diameter
            End Select


            'Use 200 points for the plot
            '----------------------------------------------------
            For x = 0 To 199
                ' The loop counter x is the class field x, not a local.
                ROUV = x / 200.0

                'Find volume
                MaxRange = maxTS - minTS
                ' Step x samples tip speed at minTS + (maxTS - minTS) * x / 200; with maxTS
                ' 1.25, step 80 gives 0.5 m/s. The last step is 199, so the curve ends one
                ' step short of maxTS.
                TipSpd = minTS + ((maxTS - minTS) * (x / 200.0#))

                'Find RPM
                RPM = (TipSpd * 60.0#) / (3.14159 * (traceDia / 1000.0#))
                ROUV = Math.Pow(RPM / 60.0#, 3.0#)
                MaxRange = Math.Pow(ScaleupLimits(vSel).ImpDia, 5.0#)
                val = (ROUV * nP * 1000.0# * Math.Pow(traceDia / 1000.0#, 5.0#)) / (wkVol / 1000.0#)

                'Calculate PV
                PV = (Math.Pow(RPM / 60.0#, 3.0#) * nP * 1000.0# * Math.Pow(traceDia / 1000.0#, 5.0#)) / (wkVol / 1000.0#)

                'Skip points above the graph range
                If PV > maxPV Then Continue For

                'Map the two ranges together
                p2.X = (x * wCont) / 200.0#

                '...map the input range to the pen range for each axis
                PV = (val - minPV) * hCont / (maxPV - minPV)
                p2.Y = hCont - (PV)

                'Translate to control coordinates
                If p2.Y >= 0.0# Then            'Don't bother if not on the screen (for max lims)
                    p1 = Me.PointFromScreen(tlgraph + p0)
                    p2 = Me.PointFromScreen(tlgraph + p2)
                    dc.DrawLine(pg, p1, p2)         'Plot from graph origin to calculated value for this axis
                End If

                p0.X = p2.X
                p0.Y = p2.Y
            Next x

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a vertical line at goalTS scaled over minTS..maxTS. Example: goalTS 0.5 with maxTS
    ''' 1.25 on a graph 500 wide lands 200 from the left edge.
    ''' </summary>
    Private Sub PlotGoalTS(dc As DrawingContext)
        'Adds graphs based on the desired goal set point
        '-------------------------------------------------

        Dim pg As New Pen(New SolidColorBrush(mcSelectableColors(4)), 2)       'Pen for the goal curve
        Dim p2 As Windows.Point
        Dim tlgraph As Windows.Point
        Dim wCont As Single
        Dim hCont As Single
        Dim p0 As Windows.Point
        Dim val As Double

        'Plot the goal curve
        '----------------------------------------------------------------
        Try
            'Grid line calculations
            'Rectangle that contains the graph
            tlgraph = rectGraph.PointToScreen(New Windows.Point(0, 0))
            wCont = rectGraph.ActualWidth          'Width of the rectangle that contains the visual
            hCont = rectGraph.ActualHeight         'Height of the rectangle that contains the visual

            p0.Y = -1.0F         'We need to add the axis min to the vertical position   - 1 used to catch lines draw on lowest axis

            'X coordinate is same for both
            val = wCont * (goalTS - (minTS)) / ((maxTS) - (minTS))
            p0.X = val                    'Top point

            'p2 is the bottom point
            p2.X = val
            p2.Y = hCont

            'We need to map out input to output range for this axis
            p0 = Me.PointFromScreen(tlgraph + p0)
            p2 = Me.PointFromScreen(tlgraph + p2)
            dc.DrawLine(pg, p0, p2)                                 'Plot the line from graph origin to calculated value for this axis

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a horizontal line at goalPV, measured from the top as hCont * (maxPV - goalPV) /
    ''' (maxPV - minPV). Example: goalPV 36.7, maxPV 180 and a height of 400 give 318.4.
    ''' </summary>
    Private Sub PlotGoalPV(dc As DrawingContext)
        'Adds graphs based on the desired goal set point
        '-------------------------------------------------

        Dim pg As New Pen(New SolidColorBrush(mcSelectableColors(4)), 2)       'Pen for the goal curve
        Dim p2 As Windows.Point
        Dim tlgraph As Windows.Point
        Dim wCont As Single
        Dim hCont As Single
        Dim p0 As Windows.Point
        Dim val As Double

        'Plot the goal curve
        '----------------------------------------------------------------
        Try
            'Grid line calculations
            'Rectangle that contains the graph
            tlgraph = rectGraph.PointToScreen(New Windows.Point(0, 0))
            wCont = rectGraph.ActualWidth          'Width of the rectangle that contains the visual
            hCont = rectGraph.ActualHeight         'Height of the rectangle that contains the visual

            'Y coordinate is the same for both
            p0.X = 0.0F                 'Left side

            p0.Y = hCont                'Bottom: remember lower range = bottom of visual

            val = hCont * (maxPV - (goalPV)) / ((maxPV) - (minPV))
            p0.Y = val

            p2.X = wCont                 'Right side
            p2.Y = val


            'We need to map out input to output range for this axis
            p0 = Me.PointFromScreen(tlgraph + p0)
            p2 = Me.PointFromScreen(tlgraph + p2)
            dc.DrawLine(pg, p0, p2)                                 'Plot the line across the graph at the goal value

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub
#End Region

#Region "Button Click Events"

#Region "Click Events"
    'Button click handlers
    '----------------------------------------------------------------
    Private Sub BtnSetPoint_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRPM.Click

        Try
            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(btnRPM.Content, "##0"), btnRPM.Content)
            win.SetLimits(ScaleupLimits(V1Sel).MinRPM, ScaleupLimits(V1Sel).MaxRPM)
            ' ShowDialog returns a nullable Boolean; If treats Nothing like False, so only a
            ' confirmed entry changes RPM1.
            If win.ShowDialog() Then
                RPM1 = win.ReturnValue
                mbDirty = True
            End If
            ' The buttons are ToggleButtons; unchecking them here makes them look released
            ' after the dialog, whether or not a value was entered.
            btnRPM.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnTipSpeed1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnTS1.Click

        Try
            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(btnTS1.Content, "##0.00"), btnTS1.Content)
            win.SetLimits(0.0#, 5.0#)
            If win.ShowDialog() Then
                ' The entered tip speed is turned back into RPM1. Example: 0.5 m/s on an 80 mm
                ' impeller gives 119.4 RPM. It is not clamped here; RefreshScreen limits it to
                ' the vessel's RPM range.
                RPM1 = (win.ReturnValue * 60.0#) / (3.14159 * (vessel1ImpDia.Item(V1Sel) / 1000.0#))
                btnTS1.Content = Format(RPM1, "##0.00")
                btnTS1.Content = Format(win.ReturnValue, "##0.00")
                mbDirty = True
            End If
            btnTS1.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnPVW_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnPV.Click

        Try
            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(btnPV.Content, "##0.00"), btnPV.Content)
            win.SetLimits(0.0#, 500.0#)

            If win.ShowDialog() Then
                ' Inverts the power formula for vessel 1; 36.7 W/m^3 in 2 L with Np 2.8 and 80
                ' mm gives 120 RPM. The result is clamped, so the shown P/V after the next
                ' refresh can differ from the entry.
                RPM1 = 60.0# * CubedRoot(((win.ReturnValue * (wkVol1 / 1000.0#)) / (vesselNp(V1Sel) * 1000.0# * (Math.Pow((vessel1ImpDia(V1Sel) / 1000.0#), 5.0#)))))
                If RPM1 > ScaleupLimits(V1Sel).MaxRPM Then
                    'If result out of range
                    RPM1 = Me.ScaleupLimits(V1Sel).MaxRPM                                     'Limit to bounds
                ElseIf RPM1 < ScaleupLimits(V1Sel).MinRPM Then
                    RPM1 = ScaleupLimits(V1Sel).MinRPM
                End If
                mbDirty = True

            End If
            btnPV.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub


    Private Sub BtnV1Diameter_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnV1Diameter.Click
        'Changes the impeller diameter for vessel 1
        '---------------------------------------------------------
        Try

            Dim win As New WinNum(sender, False, False)
            Dim mn As Double
            Dim mx As Double

            win.SetExistingValue(Format(btnGasFlow.Content, "##0.000"), btnV1Diameter.Content)
            ' A user-defined row allows diameters down to 1 mm and table rows down to 20 mm;
            ' both stop at 2000 mm.
            If V1Sel = UserDefMnuIndex Then
                mn = 1.0
                mx = 2000.0
            Else
                mn = 20.0
                mx = 2000.0
            End If
            win.SetLimits(mn, mx)

            If win.ShowDialog() Then

                ' This writes into the shared list, so the change also applies when vessel 2
                ' or 3 later picks the same row.
                vessel1ImpDia(V1Sel) = win.ReturnValue

                mbDirty = True
            End If
            btnV1Diameter.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnV2Diameter_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnV2Diameter.Click
        'Changes the impeller diameter for vessel 2
        '---------------------------------------------------------
        Try

            Dim win As New WinNum(sender, False, False)
            Dim mn As Double
            Dim mx As Double

            win.SetExistingValue(Format(btnGasFlow.Content, "##0.000"), btnV2Diameter.Content)
            If V2Sel = UserDefMnuIndex Then
                mn = 1.0
                mx = 2000.0
            Else
                mn = 20.0
                mx = 2000.0
            End If
            win.SetLimits(mn, mx)

            If win.ShowDialog() Then
                ' Only vessel 2's copy changes; the row in vessel1ImpDia keeps its value.
                V2Diameter = win.ReturnValue
                mbDirty = True
            End If
            btnV2Diameter.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnV3Diameter_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnV3Diameter.Click
        'Changes the impeller diameter for vessel 3
        '---------------------------------------------------------
        Try

            Dim win As New WinNum(sender, False, False)
            Dim mn As Double
            Dim mx As Double

            win.SetExistingValue(Format(btnGasFlow.Content, "##0.000"), btnV3Diameter.Content)


            If V3Sel = UserDefMnuIndex Then
                mn = 1.0
                mx = 2000.0
            Else
                mn = 20.0
                mx = 2000.0
            End If
            win.SetLimits(mn, mx)

            If win.ShowDialog() Then
                V3Diameter = win.ReturnValue
                mbDirty = True
            End If
            btnV3Diameter.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub


    Private Sub BtnV1Np_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnV1Np.Click

        Try

            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(btnV1Np.Content, "##0.00"), btnV1Np.Content)
            ' The entry dialog is given 0.5..10 as the Np range.
            win.SetLimits(0.5, 10.0)
            If win.ShowDialog() Then
                vesselNp(V1Sel) = win.ReturnValue
                mbDirty = True
            End If
            btnV1Np.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnV2Np_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnV2Np.Click

        Try

            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(btnV2Np.Content, "##0.00"), btnV2Np.Content)
            win.SetLimits(0.5, 10.0)
            If win.ShowDialog() Then
                V2nP = win.ReturnValue
                mbDirty = True
            End If
            btnV2Np.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnV3Np_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnV3Np.Click

        Try

            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(btnV3Np.Content, "##0.00"), btnV3Np.Content)
            win.SetLimits(0.5, 10.0)
            If win.ShowDialog() Then
                V3nP = win.ReturnValue
                mbDirty = True
            End If
            btnV3Np.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnVolume1_CLick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles lblWV1.Click

        Try
            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(lblWV1.Content, "##0.00"), lblWV1.Content)
            win.SetLimits(Me.ScaleupLimits(V1Sel).MinWV, Me.ScaleupLimits(V1Sel).MaxWV)
            If win.ShowDialog() Then
                ' The entry is rounded to two decimals through the label before it is stored,
                ' so wkVol1 never holds more precision than shown. Vessels 2 and 3 store the
                ' entry unrounded.
                lblWV1.Content = Format(win.ReturnValue, "##0.00")
                wkVol1 = lblWV1.Content
                mbDirty = True
            End If
            lblWV1.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnVolume2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles lblWV2.Click

        Try
            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(lblWV2.Content, "##0.0"), lblWV2.Content)
            win.SetLimits(Me.ScaleupLimits(V2Sel).MinWV, Me.ScaleupLimits(V2Sel).MaxWV)
            If win.ShowDialog() Then
                lblWV2.Content = win.ReturnValue
                wkVol2 = lblWV2.Content
                mbDirty = True
            End If
            lblWV2.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnVolume3_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles lblWV3.Click

        Try
            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(lblWV3.Content, "##0.0"), lblWV3.Content)
            win.SetLimits(Me.ScaleupLimits(V3Sel).MinWV, Me.ScaleupLimits(V3Sel).MaxWV)
            If win.ShowDialog() Then
                lblWV3.Content = win.ReturnValue
                wkVol3 = lblWV3.Content
                mbDirty = True
            End If
            lblWV3.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnFlowRate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnGasFlow.Click

        Try
            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue(Format(btnGasFlow.Content, "##0.000"), btnGasFlow.Content)

            win.SetLimits(0.0#, 20000.0)
            If win.ShowDialog() Then
                ' Entries in SLPH are divided by 60 so GasFlow1 stays in SLPM; 600 SLPH is
                ' stored as 10.
                If GasSLPM = False Then     'Change units
                    GasFlow1 = win.ReturnValue / 60.0#
                Else
                    GasFlow1 = win.ReturnValue
                End If
                mbDirty = True
            End If
            btnGasFlow.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnMaxY_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnMaxY.Click

        Try
            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue("", Format(maxPV, "##0.0"))

            ' The Y axis maximum is given the range 25..500 W/m^3 and is saved on unload as
            ' UserMaxPV.
            win.SetLimits(25.0#, 500.0)
            If win.ShowDialog() Then
                maxPV = win.ReturnValue
                mbDirty = True
            End If
            btnMaxY.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub

    Private Sub BtnMaxX_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnMaxX.Click

        Try
            Dim win As New WinNum(sender, False, False)
            win.SetExistingValue("", Format(maxTS, "##0.0"))

            ' The X axis maximum is given the range 1..5 and is saved on unload as UserMaxTS.
            win.SetLimits(1.0#, 5.0)
            If win.ShowDialog() Then
                maxTS = win.ReturnValue
                mbDirty = True
            End If
            btnMaxX.IsChecked = False

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Sub
#End Region

#Region "Strategy Selection"

    ''' <summary>
    ''' radPV and radTipSpeed are CheckBoxes used as a radio pair. Each Checked or Unchecked
    ''' handler sets PVStrategy, and UpdateStrategySel sets both boxes to match. Events raised
    ''' before the boxes are loaded are ignored.
    ''' </summary>
    Private Sub RadPV_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radPV.Checked
        'User selects P/V strategy
        '---------------------------------------------------------------------------

        If radPV.IsLoaded = False Then Exit Sub
        PVStrategy = True
        UpdateStrategySel(PVStrategy)

    End Sub

    Private Sub RadPV_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radPV.Unchecked
        'User deselects P/V strategy
        '---------------------------------------------------------------------------

        If radPV.IsLoaded = False Then Exit Sub
        PVStrategy = False
        UpdateStrategySel(PVStrategy)

    End Sub

    Private Sub RadTipSpeed_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radTipSpeed.Checked
        'User selects Tip speed strategy
        '---------------------------------------------------------------------------
        If radTipSpeed.IsLoaded = False Then Exit Sub
        PVStrategy = False
        UpdateStrategySel(PVStrategy)

    End Sub

    Private Sub RadTipSpeed_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radTipSpeed.Unchecked
        'User deselects Tip speed strategy
        '---------------------------------------------------------------------------
        If radPV.IsLoaded = False Then Exit Sub
        PVStrategy = True
        UpdateStrategySel(PVStrategy)

    End Sub

    ''' <summary>
    ''' Setting IsChecked raises the other box's handler, which comes back here with the same
    ''' PVStrategy. That second pass sets each box to the value it already has, which raises no
    ''' further event, so the recursion stops.
    ''' </summary>
    Private Sub UpdateStrategySel(ByVal bVal As Boolean)
        'Based on setting flag between PV and TipSpeed controls

        If PVStrategy Then
            radPV.IsChecked = True
            radTipSpeed.IsChecked = False
            mbDirty = True
        Else
            radPV.IsChecked = False
            radTipSpeed.IsChecked = True
            mbDirty = True
        End If


    End Sub
#End Region

#Region "Units Selection"
    ''' <summary>
    ''' True checks SLPM and unchecks SLPH; False does the reverse.
    ''' </summary>
    Private Sub RefreshGasFlow(ByVal bVal As Boolean)

        'Based on setting flag between SLPM and SLPH flags
        '------------------------------------------------------
        radSLPM.IsChecked = bVal
        radSLPH.IsChecked = Not bVal

    End Sub

    ''' <summary>
    ''' SLPM and SLPH act as a radio pair: unchecking one checks the other, so one unit is
    ''' always selected and GasSLPM always follows radSLPM.
    ''' </summary>
    Private Sub RadSLPM_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radSLPM.Checked
        'User selects SLPM
        '---------------------------------------------------------------------------

        If radSLPM.IsLoaded = False Then Exit Sub
        radSLPM.IsChecked = True
        radSLPH.IsChecked = False
        GasSLPM = radSLPM.IsChecked
        mbDirty = True

    End Sub

    Private Sub RadSLPM_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radSLPM.Unchecked
        'User deselects SLPM
        '---------------------------------------------------------------------------

        If radSLPM.IsLoaded = False Then Exit Sub
        radSLPH.IsChecked = True
        radSLPM.IsChecked = False
        GasSLPM = radSLPM.IsChecked
        mbDirty = True

    End Sub

    Private Sub RadSLPH_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radSLPH.Checked
        'User selects SLPH
        '---------------------------------------------------------------------------

        If radSLPH.IsLoaded = False Then Exit Sub
        radSLPM.IsChecked = False
        radSLPH.IsChecked = True
        GasSLPM = radSLPM.IsChecked
        mbDirty = True

    End Sub

    Private Sub RadSLPH_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles radSLPH.Unchecked
        'User deselects SLPH
        '---------------------------------------------------------------------------

        If radSLPH.IsLoaded = False Then Exit Sub
        radSLPM.IsChecked = True
        radSLPH.IsChecked = False
        GasSLPM = radSLPM.IsChecked
        mbDirty = True

    End Sub
#End Region

#End Region

#Region "Support Functions"

    ''' <summary>
    ''' Reads the vessel table. The first line is a header of seven comma-separated fields. Each
    ''' following line gives name, MinWV, MaxWV, MinRPM, MaxRPM, Np and ImpDia in that order.
    ''' </summary>
    Private Sub ReadScaleUpData()
        'Read scale up data file
        '------------------------------
        Dim line As String
        Dim items As String()

        Dim sr As System.IO.StreamReader = Nothing
        Try
            sr = System.IO.File.OpenText("d:\Active\ScaleUpData.txt")
            If sr.Peek <> -1 Then
                line = sr.ReadLine()                                'Read data line
                items = line.Split(","c)
                ScaleupHeader.vesselName = items(0)
                ScaleupHeader.MinWV = items(1)
                ScaleupHeader.MaxWV = items(2)
                ScaleupHeader.MinRPM = items(3)
                ScaleupHeader.MaxRPM = items(4)
                ScaleupHeader.Np = items(5)
                ScaleupHeader.ImpDia = items(6)
            End If

            'Create space for the user defined limits. These will be added
            'at the start of the list
            newScaleUpStructure.vesselName = ""                 'Name of vessel
            newScaleUpStructure.MinWV = 0.0#                    'Minimum working volume
            newScaleUpStructure.MaxWV = 0.0#                    'Maximum working volume
            newScaleUpStructure.MinRPM = 0.0#                   'Minimum agitation rate
            newScaleUpStructure.MaxRPM = 0.0#                   'Maximum agitation rate
            newScaleUpStructure.Np = 0.0#                       'Power number
            newScaleUpStructure.ImpDia = 0.0#                   'Impeller diameter
            ' This all-zero row is index 0, so file rows start at index 1 and index 0 stands
            ' for no vessel in RefreshScreen.
            ScaleupLimits.Add(newScaleUpStructure)              'Add user defined settings to list
            vessel1ImpDia.Add(newScaleUpStructure.ImpDia)
            vesselNp.Add(newScaleUpStructure.Np)
            line = sr.ReadLine()
            ' ReadLine returns Nothing at end of file, and VB compares Nothing equal to "", so
            ' the loop ends at end of file as well as at the first blank line.
            While line <> ""
                'Extract data & store in a structure to extract data for chart
                items = line.Split(","c)
                newScaleUpStructure.vesselName = items(0)                 'Name of vessel
                ' Fields convert with the current culture. A row with fewer than seven fields
                ' or a number that does not convert throws, and the catch keeps only the rows
                ' read before it.
                newScaleUpStructure.MinWV = items(1)                    'Minimum working volume
                newScaleUpStructure.MaxWV = items(2)                    'Maximum working volume
                newScaleUpStructure.MinRPM = items(3)                   'Minimum agitation rate
                newScaleUpStructure.MaxRPM = items(4)                   'Maximum agitation rate
                newScaleUpStructure.Np = items(5)                       'Power number
                newScaleUpStructure.ImpDia = items(6)                   'Impeller diameter
                ScaleupLimits.Add(newScaleUpStructure)                  'Add vessel settings to list
                ' The three lists must grow together so one index addresses the same vessel in
                ' each.
                vessel1ImpDia.Add(newScaleUpStructure.ImpDia)
                vesselNp.Add(newScaleUpStructure.Np)
                line = sr.ReadLine()
            End While

        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Sub

    Private Sub doVolumeDiaDlg(ByVal vNum As Integer)
        'Set the window data for each work
        'volume.
        '----------------------------------------------------

        Select Case userIdx
            Case 1
                lblWV1.Content = Format(ScaleupLimits(vNum).MaxWV, "##0.00")

            Case 2
                lblWV2.Content = Format(ScaleupLimits(vNum).MaxWV, "##0.00")

            Case 3
                lblWV3.Content = Format(ScaleupLimits(vNum).MaxWV, "##0.00")

        End Select

    End Sub

    ''' <summary>
    ''' Returns dNum raised to 1/3. A negative, infinite or NaN argument (a zero Np or diameter
    ''' gives infinity) makes CDec throw; the error is logged and the function returns 0, which
    ''' RefreshScreen and BtnPVW_Click then raise to the vessel's MinRPM.
    ''' </summary>
    Private Function CubedRoot(ByVal dNum As Double) As Double
        'Calculate the cubed root of a number
        Dim val As Double

        Try
            val = CDec(dNum ^ (1.0# / 3.0#))

            Return val
        Catch ex As Exception
            If PublicData.debugMsg_Popup Then PublicData.MsgBox(ex.ToString)
            PublicData.EvLogger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE, "Method- " + System.Reflection.MethodBase.GetCurrentMethod.Name + " - " + ex.ToString)
        End Try
    End Function
#End Region
End Class
