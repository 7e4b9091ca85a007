Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class CalibRes
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("R320.CalibRes", GetType(CalibRes).Assembly)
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
        
        Friend Shared ReadOnly Property _sElect() As String
            Get
                Return ResourceManager.GetString("sElect", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property s() As String
            Get
                Return ResourceManager.GetString("s", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property s2PtBusy() As String
            Get
                Return ResourceManager.GetString("s2PtBusy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAdj() As String
            Get
                Return ResourceManager.GetString("sAdj", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAdjust() As String
            Get
                Return ResourceManager.GetString("sAdjust", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAgit() As String
            Get
                Return ResourceManager.GetString("sAgit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAllGood() As String
            Get
                Return ResourceManager.GetString("sAllGood", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sAtmosph() As String
            Get
                Return ResourceManager.GetString("sAtmosph", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sBadSlope() As String
            Get
                Return ResourceManager.GetString("sBadSlope", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sC2Span() As String
            Get
                Return ResourceManager.GetString("sC2Span", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCal() As String
            Get
                Return ResourceManager.GetString("sCal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCalAll() As String
            Get
                Return ResourceManager.GetString("sCalAll", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCalD() As String
            Get
                Return ResourceManager.GetString("sCalD", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCalT() As String
            Get
                Return ResourceManager.GetString("sCalT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sClcOK() As String
            Get
                Return ResourceManager.GetString("sClcOK", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sCP() As String
            Get
                Return ResourceManager.GetString("sCP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sDate() As String
            Get
                Return ResourceManager.GetString("sDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sdpH() As String
            Get
                Return ResourceManager.GetString("sdpH", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sDry() As String
            Get
                Return ResourceManager.GetString("sDry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sExtrnVessel() As String
            Get
                Return ResourceManager.GetString("sExtrnVessel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFail() As String
            Get
                Return ResourceManager.GetString("sFail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFinished() As String
            Get
                Return ResourceManager.GetString("sFinished", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sFloRate() As String
            Get
                Return ResourceManager.GetString("sFloRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sHP() As String
            Get
                Return ResourceManager.GetString("sHP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sIdle() As String
            Get
                Return ResourceManager.GetString("sIdle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sIMax() As String
            Get
                Return ResourceManager.GetString("sIMax", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sIMin() As String
            Get
                Return ResourceManager.GetString("sIMin", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sInVessel() As String
            Get
                Return ResourceManager.GetString("sInVessel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sLoops() As String
            Get
                Return ResourceManager.GetString("sLoops", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sLstErr() As String
            Get
                Return ResourceManager.GetString("sLstErr", resourceCulture)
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
        
        Friend Shared ReadOnly Property smBar() As String
            Get
                Return ResourceManager.GetString("smBar", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property smV1() As String
            Get
                Return ResourceManager.GetString("smV1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property smV2() As String
            Get
                Return ResourceManager.GetString("smV2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sNeedZero() As String
            Get
                Return ResourceManager.GetString("sNeedZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sNotStable() As String
            Get
                Return ResourceManager.GetString("sNotStable", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOffset() As String
            Get
                Return ResourceManager.GetString("sOffset", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOK() As String
            Get
                Return ResourceManager.GetString("sOK", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sOptoDOZero() As String
            Get
                Return ResourceManager.GetString("sOptoDOZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sP100() As String
            Get
                Return ResourceManager.GetString("sP100", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property spAOff() As String
            Get
                Return ResourceManager.GetString("spAOff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property spH0() As String
            Get
                Return ResourceManager.GetString("spH0", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property spH1() As String
            Get
                Return ResourceManager.GetString("spH1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property spH2() As String
            Get
                Return ResourceManager.GetString("spH2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPhi0Ref() As String
            Get
                Return ResourceManager.GetString("sPhi0Ref", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPhi0Tb() As String
            Get
                Return ResourceManager.GetString("sPhi0Tb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPhi100Ref() As String
            Get
                Return ResourceManager.GetString("sPhi100Ref", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPhi100Tb() As String
            Get
                Return ResourceManager.GetString("sPhi100Tb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property spHSpan() As String
            Get
                Return ResourceManager.GetString("spHSpan", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property spHZero() As String
            Get
                Return ResourceManager.GetString("spHZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPolar() As String
            Get
                Return ResourceManager.GetString("sPolar", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPolarize() As String
            Get
                Return ResourceManager.GetString("sPolarize", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPrbTmp() As String
            Get
                Return ResourceManager.GetString("sPrbTmp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPres() As String
            Get
                Return ResourceManager.GetString("sPres", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sProc() As String
            Get
                Return ResourceManager.GetString("sProc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPV() As String
            Get
                Return ResourceManager.GetString("sPV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPVCO2() As String
            Get
                Return ResourceManager.GetString("sPVCO2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPVDO() As String
            Get
                Return ResourceManager.GetString("sPVDO", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPVmV() As String
            Get
                Return ResourceManager.GetString("sPVmV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sPVpH() As String
            Get
                Return ResourceManager.GetString("sPVpH", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sRawA() As String
            Get
                Return ResourceManager.GetString("sRawA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sRawC() As String
            Get
                Return ResourceManager.GetString("sRawC", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sRawM() As String
            Get
                Return ResourceManager.GetString("sRawM", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sRawP() As String
            Get
                Return ResourceManager.GetString("sRawP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sReStd() As String
            Get
                Return ResourceManager.GetString("sReStd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSensData() As String
            Get
                Return ResourceManager.GetString("sSensData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSensitivity() As String
            Get
                Return ResourceManager.GetString("sSensitivity", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSetCalDef() As String
            Get
                Return ResourceManager.GetString("sSetCalDef", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSlope() As String
            Get
                Return ResourceManager.GetString("sSlope", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSpan() As String
            Get
                Return ResourceManager.GetString("sSpan", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sSpanErr() As String
            Get
                Return ResourceManager.GetString("sSpanErr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStable() As String
            Get
                Return ResourceManager.GetString("sStable", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStablity() As String
            Get
                Return ResourceManager.GetString("sStablity", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStartAutoCal() As String
            Get
                Return ResourceManager.GetString("sStartAutoCal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStatus() As String
            Get
                Return ResourceManager.GetString("sStatus", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStd() As String
            Get
                Return ResourceManager.GetString("sStd", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sStopAutoCal() As String
            Get
                Return ResourceManager.GetString("sStopAutoCal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTare() As String
            Get
                Return ResourceManager.GetString("sTare", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTb() As String
            Get
                Return ResourceManager.GetString("sTb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTemp() As String
            Get
                Return ResourceManager.GetString("sTemp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTm() As String
            Get
                Return ResourceManager.GetString("sTm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTMPC() As String
            Get
                Return ResourceManager.GetString("sTMPC", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTSFailed() As String
            Get
                Return ResourceManager.GetString("sTSFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sTStable() As String
            Get
                Return ResourceManager.GetString("sTStable", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWait() As String
            Get
                Return ResourceManager.GetString("sWait", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWaiting() As String
            Get
                Return ResourceManager.GetString("sWaiting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sWet() As String
            Get
                Return ResourceManager.GetString("sWet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZAutoCal() As String
            Get
                Return ResourceManager.GetString("sZAutoCal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZCalAll() As String
            Get
                Return ResourceManager.GetString("sZCalAll", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZero() As String
            Get
                Return ResourceManager.GetString("sZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZMethod() As String
            Get
                Return ResourceManager.GetString("sZMethod", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZN2() As String
            Get
                Return ResourceManager.GetString("sZN2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZP() As String
            Get
                Return ResourceManager.GetString("sZP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZPoint() As String
            Get
                Return ResourceManager.GetString("sZPoint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZPrompt() As String
            Get
                Return ResourceManager.GetString("sZPrompt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZRange() As String
            Get
                Return ResourceManager.GetString("sZRange", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZSensHealth() As String
            Get
                Return ResourceManager.GetString("sZSensHealth", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property sZStable() As String
            Get
                Return ResourceManager.GetString("sZStable", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
