Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class CascRes
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("R320.CascRes", GetType(CascRes).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property sAction() As String
            Get
                Return ResourceManager.GetString("sAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAdv() As String
            Get
                Return ResourceManager.GetString("sAdv", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAgit() As String
            Get
                Return ResourceManager.GetString("sAgit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBack() As String
            Get
                Return ResourceManager.GetString("sBack", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBasic() As String
            Get
                Return ResourceManager.GetString("sBasic", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCasc() As String
            Get
                Return ResourceManager.GetString("sCasc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCascFrom() As String
            Get
                Return ResourceManager.GetString("sCascFrom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCascOn() As String
            Get
                Return ResourceManager.GetString("sCascOn", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCascTo() As String
            Get
                Return ResourceManager.GetString("sCascTo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCascUsed() As String
            Get
                Return ResourceManager.GetString("sCascUsed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCfmDel() As String
            Get
                Return ResourceManager.GetString("sCfmDel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sDelRow() As String
            Get
                Return ResourceManager.GetString("sDelRow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sDOCasc() As String
            Get
                Return ResourceManager.GetString("sDOCasc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sDupOP() As String
            Get
                Return ResourceManager.GetString("sDupOP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sEFT() As String
            Get
                Return ResourceManager.GetString("sEFT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sEFTFormat() As String
            Get
                Return ResourceManager.GetString("sEFTFormat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sEndOU() As String
            Get
                Return ResourceManager.GetString("sEndOU", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sEndSP() As String
            Get
                Return ResourceManager.GetString("sEndSP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sESP() As String
            Get
                Return ResourceManager.GetString("sESP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFrom() As String
            Get
                Return ResourceManager.GetString("sFrom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGasFl() As String
            Get
                Return ResourceManager.GetString("sGasFl", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGasFlw() As String
            Get
                Return ResourceManager.GetString("sGasFlw", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sMode() As String
            Get
                Return ResourceManager.GetString("sMode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sMore() As String
            Get
                Return ResourceManager.GetString("sMore", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sNone() As String
            Get
                Return ResourceManager.GetString("sNone", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sO2() As String
            Get
                Return ResourceManager.GetString("sO2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sO2N2Casc() As String
            Get
                Return ResourceManager.GetString("sO2N2Casc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sO2N2OvLp() As String
            Get
                Return ResourceManager.GetString("sO2N2OvLp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOff() As String
            Get
                Return ResourceManager.GetString("sOff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOn() As String
            Get
                Return ResourceManager.GetString("sOn", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOPLim1() As String
            Get
                Return ResourceManager.GetString("sOPLim1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOPLim2() As String
            Get
                Return ResourceManager.GetString("sOPLim2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOutPct() As String
            Get
                Return ResourceManager.GetString("sOutPct", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPre() As String
            Get
                Return ResourceManager.GetString("sPre", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPrePro() As String
            Get
                Return ResourceManager.GetString("sPrePro", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPro() As String
            Get
                Return ResourceManager.GetString("sPro", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sProActive() As String
            Get
                Return ResourceManager.GetString("sProActive", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sProOn() As String
            Get
                Return ResourceManager.GetString("sProOn", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPrv() As String
            Get
                Return ResourceManager.GetString("sPrv", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sRamp() As String
            Get
                Return ResourceManager.GetString("sRamp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSelLp() As String
            Get
                Return ResourceManager.GetString("sSelLp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSelRow() As String
            Get
                Return ResourceManager.GetString("sSelRow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSelToLp() As String
            Get
                Return ResourceManager.GetString("sSelToLp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSP() As String
            Get
                Return ResourceManager.GetString("sSP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSPs() As String
            Get
                Return ResourceManager.GetString("sSPs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStartSP() As String
            Get
                Return ResourceManager.GetString("sStartSP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStep() As String
            Get
                Return ResourceManager.GetString("sStep", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStOU() As String
            Get
                Return ResourceManager.GetString("sStOU", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSTSP() As String
            Get
                Return ResourceManager.GetString("sSTSP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTmPro() As String
            Get
                Return ResourceManager.GetString("sTmPro", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTo() As String
            Get
                Return ResourceManager.GetString("sTo", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
