Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class UCPumpGauge
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("R320.UCPumpGauge", GetType(UCPumpGauge).Assembly)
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
        
        Friend Shared ReadOnly Property sAcFlow() As String
            Get
                Return ResourceManager.GetString("sAcFlow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAF() As String
            Get
                Return ResourceManager.GetString("sAF", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAssg() As String
            Get
                Return ResourceManager.GetString("sAssg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCalVal() As String
            Get
                Return ResourceManager.GetString("sCalVal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCascade() As String
            Get
                Return ResourceManager.GetString("sCascade", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCSCD() As String
            Get
                Return ResourceManager.GetString("sCSCD", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFixed() As String
            Get
                Return ResourceManager.GetString("sFixed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sHarv() As String
            Get
                Return ResourceManager.GetString("sHarv", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sLIMITS() As String
            Get
                Return ResourceManager.GetString("sLIMITS", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sLvl1() As String
            Get
                Return ResourceManager.GetString("sLvl1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sLvl2() As String
            Get
                Return ResourceManager.GetString("sLvl2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sLvl3() As String
            Get
                Return ResourceManager.GetString("sLvl3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sMode() As String
            Get
                Return ResourceManager.GetString("sMode", resourceCulture)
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
        
        Friend Shared ReadOnly Property sOutput() As String
            Get
                Return ResourceManager.GetString("sOutput", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPERIOD() As String
            Get
                Return ResourceManager.GetString("sPERIOD", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPrime() As String
            Get
                Return ResourceManager.GetString("sPrime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sScl1() As String
            Get
                Return ResourceManager.GetString("sScl1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSelAssign() As String
            Get
                Return ResourceManager.GetString("sSelAssign", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSelCscd() As String
            Get
                Return ResourceManager.GetString("sSelCscd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSETPOINT() As String
            Get
                Return ResourceManager.GetString("sSETPOINT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTot() As String
            Get
                Return ResourceManager.GetString("sTot", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sType() As String
            Get
                Return ResourceManager.GetString("sType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sVar() As String
            Get
                Return ResourceManager.GetString("sVar", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sVolAdd() As String
            Get
                Return ResourceManager.GetString("sVolAdd", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
