Partial Public Class GasMixPanel
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents imgCO2Casc As System.Windows.Controls.Image

    Friend WithEvents txtCO2Casc As System.Windows.Controls.TextBlock

    Friend WithEvents btnCO2Mix As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnGasSP As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtGasSP As System.Windows.Controls.TextBlock

    Friend WithEvents lblGasSP As System.Windows.Controls.TextBlock

    Friend WithEvents btnAirSP As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtAirSP As System.Windows.Controls.TextBlock

    Friend WithEvents lblAirSP As System.Windows.Controls.TextBlock

    Friend WithEvents btnO2SP As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtO2SP As System.Windows.Controls.TextBlock

    Friend WithEvents lblO2SP As System.Windows.Controls.TextBlock

    Friend WithEvents btnN2SP As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtN2SP As System.Windows.Controls.TextBlock

    Friend WithEvents lblN2SP As System.Windows.Controls.TextBlock

    Friend WithEvents btnCO2SP As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtCO2SP As System.Windows.Controls.TextBlock

    Friend WithEvents lblCO2SP As System.Windows.Controls.TextBlock

    Friend WithEvents Decimal_Places As System.Windows.Controls.TextBlock

    Friend WithEvents btnDecPlaces0 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtDecPlaces0 As System.Windows.Controls.TextBlock

    Friend WithEvents btnDecPlaces1 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtDecPlaces1 As System.Windows.Controls.TextBlock

    Friend WithEvents btnDecPlaces2 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtDecPlaces2 As System.Windows.Controls.TextBlock

    Friend WithEvents btnDecPlaces3 As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtDecPlaces3 As System.Windows.Controls.TextBlock

    Friend WithEvents lblMix As System.Windows.Controls.TextBlock

    Friend WithEvents btn4Gas As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btn3Gas As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnO2Enrh As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtO2Enrh As System.Windows.Controls.TextBlock

    Friend WithEvents btnN2Enrh As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtN2Enrh As System.Windows.Controls.TextBlock

    Friend WithEvents lblCombFlow As System.Windows.Controls.TextBlock

    Friend WithEvents lblCombFlow2 As System.Windows.Controls.TextBlock

    Friend WithEvents btnCmbMin As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtCmbMin As System.Windows.Controls.TextBlock

    Friend WithEvents lblCmbMin As System.Windows.Controls.TextBlock

    Friend WithEvents btnCmbMax As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtCmbMax As System.Windows.Controls.TextBlock

    Friend WithEvents lblCmbMax As System.Windows.Controls.TextBlock

    Friend WithEvents btnCmbTot As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents txtCmbTot As System.Windows.Controls.TextBlock

    Friend WithEvents lblCmbTot As System.Windows.Controls.TextBlock

    Friend WithEvents imgCscOff As System.Windows.Controls.Image

    Friend WithEvents imgCscOn As System.Windows.Controls.Image

    Friend WithEvents imgRstOn As System.Windows.Controls.Image

    Friend WithEvents imgRstOff As System.Windows.Controls.Image

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/R320;component/ucgasmixg.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

End Class
