' Shows cascade settings for one clsBF315Unit, with two toggle tabs swapping a single view in row
' 0 of MainGrid. The tab labels come from the CascRes resources in the MainWindow assembly. That
' resource manager is made in the constructor, and the labels are applied on Loaded, which also
' checks the advanced tab so that view appears first. Each Checked handler unchecks the other tab,
' removes any child views already present and adds a newly built one for the same unit.
Imports System.Resources
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class CascadePanel


    Private locCas As ResourceManager

    Dim mo315Unit As clsBF315Unit


    Dim UCBasic As UCBasicCasc = Nothing
    Dim UCAdv As UCUltCasc = Nothing
    Dim UCPro As ProfileControl = Nothing

    Public Sub New(Unit As clsBF315Unit)

        InitializeComponent()
        mo315Unit = Unit

        locCas = New ResourceManager("R320.CascRes", GetType(MainWindow).Assembly)
    End Sub

    ''' <summary>
    ''' Localize this panel
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LocalizeText()
        tabAdvanced.Content = locCas.GetString("sCasc")
        tabProfile.Content = locCas.GetString("sPro")
    End Sub

    Private Sub UCCascade_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LocalizeText()
        tabAdvanced.IsChecked = True
    End Sub

    Private Sub tabAdvanced_Checked(sender As Object, e As RoutedEventArgs) Handles tabAdvanced.Checked
        ' Unchecking the other tab keeps the two tabs mutually exclusive, and it raises Unchecked
        ' rather than Checked, so the handlers do not call each other.
        tabProfile.IsChecked = False


        If UCBasic IsNot Nothing Then
            If MainGrid.Children.Contains(UCBasic) Then
                MainGrid.Children.Remove(UCBasic)
            End If
            UCBasic = Nothing
        End If

        If UCPro IsNot Nothing Then
            If MainGrid.Children.Contains(UCPro) Then
                MainGrid.Children.Remove(UCPro)
            End If
            UCPro = Nothing
        End If

        If UCAdv IsNot Nothing Then MainGrid.Children.Remove(UCAdv)
        ' A fresh view is built on every check, so nothing carries over from an earlier view.
        UCAdv = New UCUltCasc(mo315Unit)
        Grid.SetRow(UCAdv, 0)
        MainGrid.Children.Add(UCAdv)
    End Sub

    Private Sub tabProfile_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tabProfile.Checked
        tabAdvanced.IsChecked = False


        If UCBasic IsNot Nothing Then
            If MainGrid.Children.Contains(UCBasic) Then
                MainGrid.Children.Remove(UCBasic)
            End If
            UCBasic = Nothing
        End If

        If UCAdv IsNot Nothing Then
            If MainGrid.Children.Contains(UCAdv) Then
                MainGrid.Children.Remove(UCAdv)
            End If
            UCAdv = Nothing
        End If

        UCPro = New ProfileControl(mo315Unit)
        Grid.SetRow(UCPro, 0)
        MainGrid.Children.Add(UCPro)
    End Sub

End Class
