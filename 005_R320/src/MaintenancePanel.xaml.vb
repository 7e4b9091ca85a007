Option Strict On
Option Explicit On
Imports System.Windows.Threading
Imports System.Windows.Controls

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated>
Partial Public Class MaintenancePanel
    Inherits UserControl

    ''' <summary>
    ''' Single keeps about seven significant digits, so a value stored here and compared for
    ''' equality with a Double can differ in the last places.
    ''' </summary>
    Dim VSize As Single
    ''' <summary>
    ''' This is the value Windows reports for a removable drive, so it must stay 2 for any
    ''' comparison against a drive type from the system. A Const is shared by all instances, and
    ''' each use gets the literal value.
    ''' </summary>
    Const DRIVE_REMOVABLE As Integer = 2

    ''' <summary>
    ''' Collection(Of T) raises no change notifications, unlike ObservableCollection(Of T), so a
    ''' grid bound to it does not see items added or removed later until its view is refreshed.
    ''' </summary>
    Dim ocDiagParams As System.Collections.ObjectModel.Collection(Of DiagParameters)
    ''' <summary>
    ''' Object fields such as this one and the collections around it are Nothing until assigned, so
    ''' any code that reads them must run after they are created.
    ''' </summary>
    Dim oStatus As DiagnosticsStatus
    Dim oMaintStatus As System.Collections.ObjectModel.Collection(Of MStatus)
    ''' <summary>
    ''' A ListCollectionView sorts, filters and groups on top of its source without changing the
    ''' source, so an item edited in place moves to its new sorted position only after Refresh or a
    ''' commit through the view.
    ''' </summary>
    Dim lcvDiagParams As System.Windows.Data.ListCollectionView
    Dim mFirmwareVer As String
    Dim moLoop As clsBF315Loop

    Friend WithEvents btnYear As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtYear As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnMonth As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuMonth As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuJan As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuFeb As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuMar As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuApr As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuMay As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuJun As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuJul As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuAug As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuSep As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuOct As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuNov As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuDec As Global.System.Windows.Controls.MenuItem
    Friend WithEvents txtMonth As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnHour As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtHour As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnMinute As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtMinute As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnSetDate As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnCanDate As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblDateCan As Global.System.Windows.Controls.TextBlock
    Friend WithEvents pnlRecipe As Global.System.Windows.Controls.Grid
    Friend WithEvents canRecipe As Global.System.Windows.Controls.Canvas
    Friend WithEvents btnLoadDef As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtLoadDef As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnDelete As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtDelete As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnCopy As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtCopy As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnLoad As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtLoad As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnSaveAs As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtSaveAs As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnSave As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtSave As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lstUSBRcp As Global.System.Windows.Controls.ListBox
    Friend WithEvents lblUSB As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lstUnitRcp As Global.System.Windows.Controls.ListBox
    Friend WithEvents lblRcpUnit As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblActRcp As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnActRcp As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtActRcp As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tabSystem As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents tabSoftware As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents tabRecipe As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents tabDiagnostic As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents tabService As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents pnlSystem As Global.System.Windows.Controls.Grid
    Friend WithEvents btnVesselType As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuVesselType As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuAutoClavable As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuSingleUse As Global.System.Windows.Controls.MenuItem
    Friend WithEvents lblVesselType As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnVesselSize As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuVesselSize As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents Size1LItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size1FItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size25LItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size3FItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnu5Micro As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size5PItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size5LItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size7LItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnu10Micro As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size10LItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size10FItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size14LItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size40LItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size50C20SlpmItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size3HtItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Size10HtItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents lblVesselSize As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnMotor As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuMotor As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents Esm60AItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Esm80CItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents Esm80AItem As Global.System.Windows.Controls.MenuItem
    Friend WithEvents txtMotorType As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblMotorType As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnTempControl As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuTempControl As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuJacketed As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuSSDish As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuHeatBlanket As Global.System.Windows.Controls.MenuItem
    Friend WithEvents txtTempControl As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblTempControl As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnDrive As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuDrive As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuDirect As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuMagnetic As Global.System.Windows.Controls.MenuItem
    Friend WithEvents txtDriveType As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblDriveType As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnVolume As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuVolume As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuVolYes As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuVolNo As Global.System.Windows.Controls.MenuItem
    Friend WithEvents lblVolume As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblVessel As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnTMFCs As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuTMFCs As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnu1TMFC As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnu3TMFC As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnu4TMFC As Global.System.Windows.Controls.MenuItem
    Friend WithEvents txtTMFCs As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblTMFCs As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnRange As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuRange As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuRng20 As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuRng1 As Global.System.Windows.Controls.MenuItem
    Friend WithEvents txtRange As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblRange As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnOvlyTMFC As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtOvlyTMFC As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblOvlyTMFC As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnOvlyRng As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents txtOvlyRng As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblOvlyRng As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblGasFlow As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnSensor1 As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuSensor1 As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents lblSensor1 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblSens1 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnSensor2 As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuSensor2 As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents txtExP2Asgn As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblExP2Asgn As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnPump4 As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuPump4 As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuP4No As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuP4Yes As Global.System.Windows.Controls.MenuItem
    Friend WithEvents txtPump4 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblPump4 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnPump1 As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnuPump1 As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuP1Opt1 As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuP1Opt2 As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuP1Opt3 As Global.System.Windows.Controls.MenuItem
    Friend WithEvents txtPump1 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblPump1 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btn4P100 As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents mnu4P100 As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuP100No As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuP100Yes As Global.System.Windows.Controls.MenuItem
    Friend WithEvents txt4P100 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lbl4PAsgn As Global.System.Windows.Controls.TextBlock
    Friend WithEvents btnSavSet As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgSavSet As Global.System.Windows.Controls.Image
    Friend WithEvents btnSavOn As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgSavOn As Global.System.Windows.Controls.Image
    Friend WithEvents btnSavOff As Global.System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgSavOff As Global.System.Windows.Controls.Image
    Friend WithEvents lblISM1A As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblISM1B As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblISM2A As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblISM2B As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblISM3A As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblISM3B As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblISM4A As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblISM4B As Global.System.Windows.Controls.TextBlock
    Friend WithEvents pnlHardware As Global.System.Windows.Controls.Grid
    Friend WithEvents _10D_setup_hardware As Global.System.Windows.Controls.Canvas
    Friend WithEvents Hardware As Global.System.Windows.Controls.Canvas
    Friend WithEvents SCADA As Global.System.Windows.Controls.Canvas
    ''' <summary>
    ''' A Shape with no Fill takes mouse hits only on its stroke, so clicks inside an unfilled
    ''' Rectangle or Path pass through to whatever lies beneath.
    ''' </summary>
    Friend WithEvents rectTCP As Global.System.Windows.Shapes.Rectangle
    Friend WithEvents canProtocol As Global.System.Windows.Controls.Canvas
    Friend WithEvents Protocol As Global.System.Windows.Shapes.Path
    Friend WithEvents txtQUAVOVEXModbus As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEthernet As Global.System.Windows.Controls.TextBlock
    Friend WithEvents mnuDHCP As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents mnuDHCPYes As Global.System.Windows.Controls.MenuItem
    Friend WithEvents mnuDHCPNo As Global.System.Windows.Controls.MenuItem

    ''' <summary>
    ''' WPF's InitializeComponent sets this flag after the first load and returns early once it is
    ''' True, so the XAML is parsed only once per instance. It starts as False.
    ''' </summary>
    Private _contentLoaded As Boolean
End Class
