Imports System.Windows.Threading
Imports System.Math

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class AnalogIoPanel
    Inherits System.Windows.Controls.UserControl

#Region " DECLARATIONS "
    ''' <summary>
    ''' DispatcherTimer raises Tick on the dispatcher thread, so tick handlers may touch the
    ''' controls below directly. A slow handler stalls the whole screen until it returns.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' This has the EventHandler signature that DispatcherTimer.Tick expects, so it can be attached
    ''' to and detached from _refreshTimer with AddHandler and RemoveHandler.
    ''' </summary>
    Private TmrCallback As EventHandler
    ''' <summary>
    ''' An Integer field starts at 0 until it is set.
    ''' </summary>
    Private miUnitNum As Integer
    Private miTimerDelay As Integer
#End Region

    ''' <summary>
    ''' This WithEvents field has the type of this same class. It is Nothing until assigned, so
    ''' Handles clauses on UCService fire only for the instance stored here. Assigning another
    ''' instance moves those handlers to it.
    ''' </summary>
    Friend WithEvents UCService As AnalogIoPanel
    Friend WithEvents MainGrid As System.Windows.Controls.Grid
    ''' <summary>
    ''' Four tab toggles pair by name with four panels: tabPumps with pnlPumps, tabGas with
    ''' pnlGasMix, tabDigOut with pnlDigOut, and tabAnOut with pnlAnOut. A new tab needs both a
    ''' toggle and a panel.
    ''' </summary>
    Friend WithEvents tabPumps As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents tabGas As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents tabDigOut As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents tabAnOut As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents pnlPumps As System.Windows.Controls.Grid
    Friend WithEvents lblPump1 As System.Windows.Controls.TextBlock
    Friend WithEvents lblPump2 As System.Windows.Controls.TextBlock
    Friend WithEvents lblPump3 As System.Windows.Controls.TextBlock
    Friend WithEvents lblPump4 As System.Windows.Controls.TextBlock
    Friend WithEvents lblPump5 As System.Windows.Controls.TextBlock
    Friend WithEvents lblPump6 As System.Windows.Controls.TextBlock
    Friend WithEvents lblStir As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' These four images are shared across the pump panel. Each rotating row also has its own
    ''' imgClk and imgCCW images, declared next to its Clk and CCW buttons.
    ''' </summary>
    Friend WithEvents RotCCWOn As System.Windows.Controls.Image
    Friend WithEvents RotCCWOff As System.Windows.Controls.Image
    Friend WithEvents RotClkOn As System.Windows.Controls.Image
    Friend WithEvents RotClkOff As System.Windows.Controls.Image
    ''' <summary>
    ''' Pumps 1 to 4 each have Rls, Fix, Var, Clk, CCW, On, Off and Out buttons. Pumps 5 and 6 and
    ''' the agitator (btnAg*) have only Rls, Out, Clk and CCW. Code that walks all six pumps must
    ''' not expect Fix, Var, On or Off fields for 5 and 6.
    ''' </summary>
    Friend WithEvents btnP1Rls As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnFix1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnVar1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnClk1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgClk1 As System.Windows.Controls.Image
    Friend WithEvents btnCCW1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgCCW1 As System.Windows.Controls.Image
    Friend WithEvents btnOn1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOff1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOut1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnP2Rls As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnFix2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnVar2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnClk2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgClk2 As System.Windows.Controls.Image
    Friend WithEvents btnCCW2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgCCW2 As System.Windows.Controls.Image
    Friend WithEvents btnOn2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOff2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOut2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnP3Rls As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnFix3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnVar3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnClk3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgClk3 As System.Windows.Controls.Image
    Friend WithEvents btnCCW3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgCCW3 As System.Windows.Controls.Image
    Friend WithEvents btnOn3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOff3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOut3 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnP4Rls As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnFix4 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnVar4 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnClk4 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgClk4 As System.Windows.Controls.Image
    Friend WithEvents btnCCW4 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgCCW4 As System.Windows.Controls.Image
    Friend WithEvents btnOn4 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOff4 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOut4 As System.Windows.Controls.Primitives.ToggleButton
    ''' <summary>
    ''' Pump 5 has no Fix, Var, On or Off button. Only the four controls declared here exist for it.
    ''' </summary>
    Friend WithEvents btnP5Rls As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOut5 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnClk5 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgClk5 As System.Windows.Controls.Image
    Friend WithEvents btnCCW5 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgCCW5 As System.Windows.Controls.Image
    Friend WithEvents btnP6Rls As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnOut6 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnClk6 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgClk6 As System.Windows.Controls.Image
    Friend WithEvents btnCCW6 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgCCW6 As System.Windows.Controls.Image
    ''' <summary>
    ''' The agitator row follows the reduced pattern of pumps 5 and 6, with no Fix, Var, On or Off
    ''' button.
    ''' </summary>
    Friend WithEvents btnAgRls As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAgOut As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAgClk As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgAgClk As System.Windows.Controls.Image
    Friend WithEvents btnAgCCW As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgAgCCW As System.Windows.Controls.Image
    ''' <summary>
    ''' Each supply or measurement row has a lbl caption and a txt value. Add or remove them in
    ''' pairs.
    ''' </summary>
    Friend WithEvents lbl24V As System.Windows.Controls.TextBlock
    Friend WithEvents lbl12V As System.Windows.Controls.TextBlock
    Friend WithEvents lblMtr As System.Windows.Controls.TextBlock
    Friend WithEvents lblExP1 As System.Windows.Controls.TextBlock
    Friend WithEvents lblExP2 As System.Windows.Controls.TextBlock
    Friend WithEvents txt24V As System.Windows.Controls.TextBlock
    Friend WithEvents txt12V As System.Windows.Controls.TextBlock
    Friend WithEvents txtMtr As System.Windows.Controls.TextBlock
    Friend WithEvents txtExP1 As System.Windows.Controls.TextBlock
    Friend WithEvents txtExP2 As System.Windows.Controls.TextBlock
    Friend WithEvents pnlGasMix As System.Windows.Controls.Grid
    Friend WithEvents lblOvly As System.Windows.Controls.TextBlock
    Friend WithEvents lblTMFC1 As System.Windows.Controls.TextBlock
    Friend WithEvents lblTMFC2 As System.Windows.Controls.TextBlock
    Friend WithEvents lblTMFC3 As System.Windows.Controls.TextBlock
    Friend WithEvents lblTMFC4 As System.Windows.Controls.TextBlock
    Friend WithEvents lblTMFC5 As System.Windows.Controls.TextBlock
    Friend WithEvents lblSAir As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Flow controllers 1 to 5 each have R, SP, On and Off buttons. The SAir row has R, On and Off
    ''' but no SP button. The IntT, MaxT, SWRev and TDR columns stop at 5 and have no SAir entry.
    ''' </summary>
    Friend WithEvents btnTMFC1R As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC5R As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC1SP As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC2SP As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC3SP As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC4SP As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC5SP As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC5On As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC5Off As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC1On As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnTMFC1Off As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblIntT As System.Windows.Controls.TextBlock
    Friend WithEvents lblIntT1 As System.Windows.Controls.TextBlock
    Friend WithEvents lblIntT2 As System.Windows.Controls.TextBlock
    Friend WithEvents lblIntT3 As System.Windows.Controls.TextBlock
    Friend WithEvents lblIntT4 As System.Windows.Controls.TextBlock
    Friend WithEvents lblIntT5 As System.Windows.Controls.TextBlock
    Friend WithEvents lblMaxT As System.Windows.Controls.TextBlock
    Friend WithEvents lblMaxT1 As System.Windows.Controls.TextBlock
    Friend WithEvents lblMaxT2 As System.Windows.Controls.TextBlock
    Friend WithEvents lblMaxT3 As System.Windows.Controls.TextBlock
    Friend WithEvents lblMaxT4 As System.Windows.Controls.TextBlock
    Friend WithEvents lblMaxT5 As System.Windows.Controls.TextBlock
    Friend WithEvents lblSWRev As System.Windows.Controls.TextBlock
    Friend WithEvents lblSWRev1 As System.Windows.Controls.TextBlock
    Friend WithEvents lblSWRev2 As System.Windows.Controls.TextBlock
    Friend WithEvents lblSWRev3 As System.Windows.Controls.TextBlock
    Friend WithEvents lblSWRev4 As System.Windows.Controls.TextBlock
    Friend WithEvents lblSWRev5 As System.Windows.Controls.TextBlock
    Friend WithEvents lblTurnDn As System.Windows.Controls.TextBlock
    Friend WithEvents lblTDR1 As System.Windows.Controls.TextBlock
    Friend WithEvents lblTDR2 As System.Windows.Controls.TextBlock
    Friend WithEvents lblTDR3 As System.Windows.Controls.TextBlock
    Friend WithEvents lblTDR4 As System.Windows.Controls.TextBlock
    Friend WithEvents lblTDR5 As System.Windows.Controls.TextBlock
    Friend WithEvents pnlDigOut As System.Windows.Controls.Grid
    ''' <summary>
    ''' Digital output fields carry their channel number in the name, and only channels 0 to 3 and
    ''' 12 to 20 are declared. Each channel has a label plus R, On and Off buttons. Keep all four
    ''' names in step when a channel is added or renumbered.
    ''' </summary>
    Friend WithEvents lblOut0 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut1 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut2 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut3 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut12 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut13 As System.Windows.Controls.TextBlock
    Friend WithEvents lblOut14 As System.Windows.Controls.TextBlock
    Friend WithEvents btnROut0 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAIn4 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAIn4Min As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAIn4Max As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblAnIn5 As System.Windows.Controls.TextBlock
    Friend WithEvents btnAIn5 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAIn5Min As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAIn5Max As System.Windows.Controls.Primitives.ToggleButton
    ''' <summary>
    ''' The pH and DO rows are numbered from 1, while the AIn rows are numbered from 0.
    ''' </summary>
    Friend WithEvents lblAnpH1 As System.Windows.Controls.TextBlock
    Friend WithEvents btnAnpH1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAnpH1Min As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAnpH1Max As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblAnDO1 As System.Windows.Controls.TextBlock
    Friend WithEvents btnAnDO1 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAnDO1Min As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAnDO1Max As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblAnpH2 As System.Windows.Controls.TextBlock
    Friend WithEvents btnAnpH2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAnpH2Min As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAnpH2Max As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents lblAnDO2 As System.Windows.Controls.TextBlock
    Friend WithEvents btnAnDO2 As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAnDO2Min As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnAnDO2Max As System.Windows.Controls.Primitives.ToggleButton
    ''' <summary>
    ''' CircT is the only input row without a number in its name.
    ''' </summary>
    Friend WithEvents lblCircT As System.Windows.Controls.TextBlock
    Friend WithEvents btnCircT As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnCircTMin As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents btnCircTMax As System.Windows.Controls.Primitives.ToggleButton

End Class
