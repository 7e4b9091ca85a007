Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class GMRes
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("R320.GMRes", GetType(GMRes).Assembly)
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
        
        Friend Shared ReadOnly Property sGM_3gas() As String
            Get
                Return ResourceManager.GetString("sGM_3gas", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_4gas() As String
            Get
                Return ResourceManager.GetString("sGM_4gas", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_Casc() As String
            Get
                Return ResourceManager.GetString("sGM_Casc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_CascOn() As String
            Get
                Return ResourceManager.GetString("sGM_CascOn", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_Cmb() As String
            Get
                Return ResourceManager.GetString("sGM_Cmb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_DecPl() As String
            Get
                Return ResourceManager.GetString("sGM_DecPl", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_HI() As String
            Get
                Return ResourceManager.GetString("sGM_HI", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_LIM() As String
            Get
                Return ResourceManager.GetString("sGM_LIM", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_LO() As String
            Get
                Return ResourceManager.GetString("sGM_LO", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_Max() As String
            Get
                Return ResourceManager.GetString("sGM_Max", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_Min() As String
            Get
                Return ResourceManager.GetString("sGM_Min", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_Mix() As String
            Get
                Return ResourceManager.GetString("sGM_Mix", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_Off() As String
            Get
                Return ResourceManager.GetString("sGM_Off", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_On() As String
            Get
                Return ResourceManager.GetString("sGM_On", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_OUT() As String
            Get
                Return ResourceManager.GetString("sGM_OUT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_OUTPUT() As String
            Get
                Return ResourceManager.GetString("sGM_OUTPUT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_PV() As String
            Get
                Return ResourceManager.GetString("sGM_PV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_SelMx() As String
            Get
                Return ResourceManager.GetString("sGM_SelMx", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_SP() As String
            Get
                Return ResourceManager.GetString("sGM_SP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_TCmb() As String
            Get
                Return ResourceManager.GetString("sGM_TCmb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sGM_Tot() As String
            Get
                Return ResourceManager.GetString("sGM_Tot", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
