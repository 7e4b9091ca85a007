Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class BF315Resources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("R320.BF315Resources", GetType(BF315Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property _2DO() As String
            Get
                Return ResourceManager.GetString("2DO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _2GAS() As String
            Get
                Return ResourceManager.GetString("2GAS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _3GAS() As String
            Get
                Return ResourceManager.GetString("3GAS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _4GAS() As String
            Get
                Return ResourceManager.GetString("4GAS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _AUTO() As String
            Get
                Return ResourceManager.GetString("AUTO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _DATE() As String
            Get
                Return ResourceManager.GetString("DATE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _DO() As String
            Get
                Return ResourceManager.GetString("DO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _ON() As String
            Get
                Return ResourceManager.GetString("ON", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _SET() As String
            Get
                Return ResourceManager.GetString("SET", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AAH() As String
            Get
                Return ResourceManager.GetString("AAH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AAL() As String
            Get
                Return ResourceManager.GetString("AAL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property aAutoCl() As String
            Get
                Return ResourceManager.GetString("aAutoCl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ABEN() As String
            Get
                Return ResourceManager.GetString("ABEN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ABH() As String
            Get
                Return ResourceManager.GetString("ABH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ABL() As String
            Get
                Return ResourceManager.GetString("ABL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ABS() As String
            Get
                Return ResourceManager.GetString("ABS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ACID() As String
            Get
                Return ResourceManager.GetString("ACID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ACK() As String
            Get
                Return ResourceManager.GetString("ACK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ACKA() As String
            Get
                Return ResourceManager.GetString("ACKA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ACKT() As String
            Get
                Return ResourceManager.GetString("ACKT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ACM() As String
            Get
                Return ResourceManager.GetString("ACM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ACT() As String
            Get
                Return ResourceManager.GetString("ACT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ADDLP() As String
            Get
                Return ResourceManager.GetString("ADDLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ADH() As String
            Get
                Return ResourceManager.GetString("ADH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ADL() As String
            Get
                Return ResourceManager.GetString("ADL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AGIT() As String
            Get
                Return ResourceManager.GetString("AGIT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AGMAN() As String
            Get
                Return ResourceManager.GetString("AGMAN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AHIS() As String
            Get
                Return ResourceManager.GetString("AHIS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AIN() As String
            Get
                Return ResourceManager.GetString("AIN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AIR() As String
            Get
                Return ResourceManager.GetString("AIR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AIRP() As String
            Get
                Return ResourceManager.GetString("AIRP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ALM() As String
            Get
                Return ResourceManager.GetString("ALM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ALMS() As String
            Get
                Return ResourceManager.GetString("ALMS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ALSET() As String
            Get
                Return ResourceManager.GetString("ALSET", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ALSUM() As String
            Get
                Return ResourceManager.GetString("ALSUM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AMT() As String
            Get
                Return ResourceManager.GetString("AMT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AN() As String
            Get
                Return ResourceManager.GetString("AN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AOUT() As String
            Get
                Return ResourceManager.GetString("AOUT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property APR() As String
            Get
                Return ResourceManager.GetString("APR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ARCP() As String
            Get
                Return ResourceManager.GetString("ARCP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ASGN() As String
            Get
                Return ResourceManager.GetString("ASGN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AUD() As String
            Get
                Return ResourceManager.GetString("AUD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AUG() As String
            Get
                Return ResourceManager.GetString("AUG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BASE() As String
            Get
                Return ResourceManager.GetString("BASE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BKSP() As String
            Get
                Return ResourceManager.GetString("BKSP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property C4G() As String
            Get
                Return ResourceManager.GetString("C4G", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CAL() As String
            Get
                Return ResourceManager.GetString("CAL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALB() As String
            Get
                Return ResourceManager.GetString("CALB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALBD() As String
            Get
                Return ResourceManager.GetString("CALBD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALLP() As String
            Get
                Return ResourceManager.GetString("CALLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALM() As String
            Get
                Return ResourceManager.GetString("CALM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALMS() As String
            Get
                Return ResourceManager.GetString("CALMS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALRB() As String
            Get
                Return ResourceManager.GetString("CALRB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALS() As String
            Get
                Return ResourceManager.GetString("CALS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALSP() As String
            Get
                Return ResourceManager.GetString("CALSP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALTS() As String
            Get
                Return ResourceManager.GetString("CALTS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CALZ() As String
            Get
                Return ResourceManager.GetString("CALZ", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CAN() As String
            Get
                Return ResourceManager.GetString("CAN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CAPS() As String
            Get
                Return ResourceManager.GetString("CAPS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CASC() As String
            Get
                Return ResourceManager.GetString("CASC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CASCS() As String
            Get
                Return ResourceManager.GetString("CASCS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CASFR() As String
            Get
                Return ResourceManager.GetString("CASFR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CASTO() As String
            Get
                Return ResourceManager.GetString("CASTO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CC2G() As String
            Get
                Return ResourceManager.GetString("CC2G", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CC3G() As String
            Get
                Return ResourceManager.GetString("CC3G", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CCMC() As String
            Get
                Return ResourceManager.GetString("CCMC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CCMD1() As String
            Get
                Return ResourceManager.GetString("CCMD1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CCMD3() As String
            Get
                Return ResourceManager.GetString("CCMD3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CCMD4() As String
            Get
                Return ResourceManager.GetString("CCMD4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CCMD5() As String
            Get
                Return ResourceManager.GetString("CCMD5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CCOF() As String
            Get
                Return ResourceManager.GetString("CCOF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CCPH() As String
            Get
                Return ResourceManager.GetString("CCPH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CCTM() As String
            Get
                Return ResourceManager.GetString("CCTM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CELL() As String
            Get
                Return ResourceManager.GetString("CELL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CFDEF() As String
            Get
                Return ResourceManager.GetString("CFDEF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CFDEL() As String
            Get
                Return ResourceManager.GetString("CFDEL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CFOVW() As String
            Get
                Return ResourceManager.GetString("CFOVW", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CFRMV() As String
            Get
                Return ResourceManager.GetString("CFRMV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CFSAV() As String
            Get
                Return ResourceManager.GetString("CFSAV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CFUP3() As String
            Get
                Return ResourceManager.GetString("CFUP3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CFUP4() As String
            Get
                Return ResourceManager.GetString("CFUP4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CFUPD() As String
            Get
                Return ResourceManager.GetString("CFUPD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CH() As String
            Get
                Return ResourceManager.GetString("CH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CHTLP() As String
            Get
                Return ResourceManager.GetString("CHTLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CLOSE() As String
            Get
                Return ResourceManager.GetString("CLOSE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CLR() As String
            Get
                Return ResourceManager.GetString("CLR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CMFL() As String
            Get
                Return ResourceManager.GetString("CMFL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CO2() As String
            Get
                Return ResourceManager.GetString("CO2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property COOLB() As String
            Get
                Return ResourceManager.GetString("COOLB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CSET() As String
            Get
                Return ResourceManager.GetString("CSET", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CTSET() As String
            Get
                Return ResourceManager.GetString("CTSET", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CURAL() As String
            Get
                Return ResourceManager.GetString("CURAL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CV() As String
            Get
                Return ResourceManager.GetString("CV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DB() As String
            Get
                Return ResourceManager.GetString("DB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DEC() As String
            Get
                Return ResourceManager.GetString("DEC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DEF() As String
            Get
                Return ResourceManager.GetString("DEF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DEL() As String
            Get
                Return ResourceManager.GetString("DEL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DESC() As String
            Get
                Return ResourceManager.GetString("DESC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DEV() As String
            Get
                Return ResourceManager.GetString("DEV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DISPC() As String
            Get
                Return ResourceManager.GetString("DISPC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DISPH() As String
            Get
                Return ResourceManager.GetString("DISPH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DISPL() As String
            Get
                Return ResourceManager.GetString("DISPL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DO2() As String
            Get
                Return ResourceManager.GetString("DO2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DOP() As String
            Get
                Return ResourceManager.GetString("DOP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DP() As String
            Get
                Return ResourceManager.GetString("DP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DRVS() As String
            Get
                Return ResourceManager.GetString("DRVS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DRY() As String
            Get
                Return ResourceManager.GetString("DRY", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DTIME() As String
            Get
                Return ResourceManager.GetString("DTIME", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DUPCM() As String
            Get
                Return ResourceManager.GetString("DUPCM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DUPLP() As String
            Get
                Return ResourceManager.GetString("DUPLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DVEN() As String
            Get
                Return ResourceManager.GetString("DVEN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DVH() As String
            Get
                Return ResourceManager.GetString("DVH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DVL() As String
            Get
                Return ResourceManager.GetString("DVL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EDLP() As String
            Get
                Return ResourceManager.GetString("EDLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EN() As String
            Get
                Return ResourceManager.GetString("EN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENDOU() As String
            Get
                Return ResourceManager.GetString("ENDOU", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENDSP() As String
            Get
                Return ResourceManager.GetString("ENDSP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERRT() As String
            Get
                Return ResourceManager.GetString("ERRT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EXP() As String
            Get
                Return ResourceManager.GetString("EXP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EXPD() As String
            Get
                Return ResourceManager.GetString("EXPD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EXPL() As String
            Get
                Return ResourceManager.GetString("EXPL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FCO2() As String
            Get
                Return ResourceManager.GetString("FCO2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FEB() As String
            Get
                Return ResourceManager.GetString("FEB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FERM() As String
            Get
                Return ResourceManager.GetString("FERM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FILE() As String
            Get
                Return ResourceManager.GetString("FILE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FLRT() As String
            Get
                Return ResourceManager.GetString("FLRT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FNAME() As String
            Get
                Return ResourceManager.GetString("FNAME", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FNH3() As String
            Get
                Return ResourceManager.GetString("FNH3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FO2() As String
            Get
                Return ResourceManager.GetString("FO2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FOAM() As String
            Get
                Return ResourceManager.GetString("FOAM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FSET() As String
            Get
                Return ResourceManager.GetString("FSET", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GASFL() As String
            Get
                Return ResourceManager.GetString("GASFL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GAUGE() As String
            Get
                Return ResourceManager.GetString("GAUGE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GMX() As String
            Get
                Return ResourceManager.GetString("GMX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GNS() As String
            Get
                Return ResourceManager.GetString("GNS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GOP() As String
            Get
                Return ResourceManager.GetString("GOP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HALM() As String
            Get
                Return ResourceManager.GetString("HALM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HDR() As String
            Get
                Return ResourceManager.GetString("HDR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HEATB() As String
            Get
                Return ResourceManager.GetString("HEATB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HIS() As String
            Get
                Return ResourceManager.GetString("HIS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HISAL() As String
            Get
                Return ResourceManager.GetString("HISAL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HL() As String
            Get
                Return ResourceManager.GetString("HL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HRS() As String
            Get
                Return ResourceManager.GetString("HRS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HSET() As String
            Get
                Return ResourceManager.GetString("HSET", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IDX() As String
            Get
                Return ResourceManager.GetString("IDX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IG() As String
            Get
                Return ResourceManager.GetString("IG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INACT() As String
            Get
                Return ResourceManager.GetString("INACT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INPDV() As String
            Get
                Return ResourceManager.GetString("INPDV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INT() As String
            Get
                Return ResourceManager.GetString("INT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property JAN() As String
            Get
                Return ResourceManager.GetString("JAN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property JUL() As String
            Get
                Return ResourceManager.GetString("JUL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property JUN() As String
            Get
                Return ResourceManager.GetString("JUN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LALM() As String
            Get
                Return ResourceManager.GetString("LALM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LAN1() As String
            Get
                Return ResourceManager.GetString("LAN1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LAN2() As String
            Get
                Return ResourceManager.GetString("LAN2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LAN3() As String
            Get
                Return ResourceManager.GetString("LAN3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LAN4() As String
            Get
                Return ResourceManager.GetString("LAN4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LARGECHRS() As String
            Get
                Return ResourceManager.GetString("LARGECHRS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LD() As String
            Get
                Return ResourceManager.GetString("LD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LDLP() As String
            Get
                Return ResourceManager.GetString("LDLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LDRCP() As String
            Get
                Return ResourceManager.GetString("LDRCP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LIT() As String
            Get
                Return ResourceManager.GetString("LIT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LL() As String
            Get
                Return ResourceManager.GetString("LL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LMTS() As String
            Get
                Return ResourceManager.GetString("LMTS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LNG() As String
            Get
                Return ResourceManager.GetString("LNG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LOCK() As String
            Get
                Return ResourceManager.GetString("LOCK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LPNM() As String
            Get
                Return ResourceManager.GetString("LPNM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LPS() As String
            Get
                Return ResourceManager.GetString("LPS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LT() As String
            Get
                Return ResourceManager.GetString("LT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LV1() As String
            Get
                Return ResourceManager.GetString("LV1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LV2() As String
            Get
                Return ResourceManager.GetString("LV2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LV2D() As String
            Get
                Return ResourceManager.GetString("LV2D", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LV2W() As String
            Get
                Return ResourceManager.GetString("LV2W", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LV3() As String
            Get
                Return ResourceManager.GetString("LV3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LV3D() As String
            Get
                Return ResourceManager.GetString("LV3D", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LV3W() As String
            Get
                Return ResourceManager.GetString("LV3W", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MAIN() As String
            Get
                Return ResourceManager.GetString("MAIN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MAINS() As String
            Get
                Return ResourceManager.GetString("MAINS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MAN() As String
            Get
                Return ResourceManager.GetString("MAN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MAR() As String
            Get
                Return ResourceManager.GetString("MAR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MAXT() As String
            Get
                Return ResourceManager.GetString("MAXT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MAY() As String
            Get
                Return ResourceManager.GetString("MAY", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MFC() As String
            Get
                Return ResourceManager.GetString("MFC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MINS() As String
            Get
                Return ResourceManager.GetString("MINS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MIX() As String
            Get
                Return ResourceManager.GetString("MIX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MODE() As String
            Get
                Return ResourceManager.GetString("MODE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MXCO2() As String
            Get
                Return ResourceManager.GetString("MXCO2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MXM() As String
            Get
                Return ResourceManager.GetString("MXM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MXPCT() As String
            Get
                Return ResourceManager.GetString("MXPCT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property N2() As String
            Get
                Return ResourceManager.GetString("N2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property N2OFF() As String
            Get
                Return ResourceManager.GetString("N2OFF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property N2ON() As String
            Get
                Return ResourceManager.GetString("N2ON", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NHW() As String
            Get
                Return ResourceManager.GetString("NHW", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NM() As String
            Get
                Return ResourceManager.GetString("NM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NO() As String
            Get
                Return ResourceManager.GetString("NO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NODEL() As String
            Get
                Return ResourceManager.GetString("NODEL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NOIO() As String
            Get
                Return ResourceManager.GetString("NOIO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NOLD() As String
            Get
                Return ResourceManager.GetString("NOLD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NONAME() As String
            Get
                Return ResourceManager.GetString("NONAME", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NONE() As String
            Get
                Return ResourceManager.GetString("NONE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NOOUT() As String
            Get
                Return ResourceManager.GetString("NOOUT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NORM() As String
            Get
                Return ResourceManager.GetString("NORM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NOSAV() As String
            Get
                Return ResourceManager.GetString("NOSAV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NOUID() As String
            Get
                Return ResourceManager.GetString("NOUID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NOUPD() As String
            Get
                Return ResourceManager.GetString("NOUPD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NOV() As String
            Get
                Return ResourceManager.GetString("NOV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NRM() As String
            Get
                Return ResourceManager.GetString("NRM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NTMFC() As String
            Get
                Return ResourceManager.GetString("NTMFC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NUMBERS() As String
            Get
                Return ResourceManager.GetString("NUMBERS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NWCFG() As String
            Get
                Return ResourceManager.GetString("NWCFG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property O2() As String
            Get
                Return ResourceManager.GetString("O2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property O2EN() As String
            Get
                Return ResourceManager.GetString("O2EN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OCT() As String
            Get
                Return ResourceManager.GetString("OCT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OFF() As String
            Get
                Return ResourceManager.GetString("OFF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OPMD() As String
            Get
                Return ResourceManager.GetString("OPMD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OUT() As String
            Get
                Return ResourceManager.GetString("OUT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OUTDV() As String
            Get
                Return ResourceManager.GetString("OUTDV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OVGM() As String
            Get
                Return ResourceManager.GetString("OVGM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OVLFL() As String
            Get
                Return ResourceManager.GetString("OVLFL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OVLS() As String
            Get
                Return ResourceManager.GetString("OVLS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OVRLY() As String
            Get
                Return ResourceManager.GetString("OVRLY", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P05() As String
            Get
                Return ResourceManager.GetString("P05", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property P420() As String
            Get
                Return ResourceManager.GetString("P420", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PER() As String
            Get
                Return ResourceManager.GetString("PER", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PFL() As String
            Get
                Return ResourceManager.GetString("PFL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PG() As String
            Get
                Return ResourceManager.GetString("PG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PH() As String
            Get
                Return ResourceManager.GetString("PH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PH2() As String
            Get
                Return ResourceManager.GetString("PH2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PRG() As String
            Get
                Return ResourceManager.GetString("PRG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PRILP() As String
            Get
                Return ResourceManager.GetString("PRILP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PRM() As String
            Get
                Return ResourceManager.GetString("PRM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PRO() As String
            Get
                Return ResourceManager.GetString("PRO", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PUMP() As String
            Get
                Return ResourceManager.GetString("PUMP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PUMP1() As String
            Get
                Return ResourceManager.GetString("PUMP1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PUMP2() As String
            Get
                Return ResourceManager.GetString("PUMP2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PUMP3() As String
            Get
                Return ResourceManager.GetString("PUMP3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PUMPS() As String
            Get
                Return ResourceManager.GetString("PUMPS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PV() As String
            Get
                Return ResourceManager.GetString("PV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PWM() As String
            Get
                Return ResourceManager.GetString("PWM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RAW() As String
            Get
                Return ResourceManager.GetString("RAW", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RCP() As String
            Get
                Return ResourceManager.GetString("RCP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RCPSV() As String
            Get
                Return ResourceManager.GetString("RCPSV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RDLN() As String
            Get
                Return ResourceManager.GetString("RDLN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RDX() As String
            Get
                Return ResourceManager.GetString("RDX", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RED() As String
            Get
                Return ResourceManager.GetString("RED", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property REF() As String
            Get
                Return ResourceManager.GetString("REF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RMV() As String
            Get
                Return ResourceManager.GetString("RMV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RMVLP() As String
            Get
                Return ResourceManager.GetString("RMVLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RNG() As String
            Get
                Return ResourceManager.GetString("RNG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RNTM() As String
            Get
                Return ResourceManager.GetString("RNTM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RSINP() As String
            Get
                Return ResourceManager.GetString("RSINP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RSLP() As String
            Get
                Return ResourceManager.GetString("RSLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RSOUT() As String
            Get
                Return ResourceManager.GetString("RSOUT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RST() As String
            Get
                Return ResourceManager.GetString("RST", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RSTT() As String
            Get
                Return ResourceManager.GetString("RSTT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sAnalog() As String
            Get
                Return ResourceManager.GetString("sAnalog", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sAuto() As String
            Get
                Return ResourceManager.GetString("sAuto", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SAV() As String
            Get
                Return ResourceManager.GetString("SAV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SAVC() As String
            Get
                Return ResourceManager.GetString("SAVC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sBrowse() As String
            Get
                Return ResourceManager.GetString("sBrowse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SCADA() As String
            Get
                Return ResourceManager.GetString("SCADA", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SCAN() As String
            Get
                Return ResourceManager.GetString("SCAN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SCMD() As String
            Get
                Return ResourceManager.GetString("SCMD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sConfGV() As String
            Get
                Return ResourceManager.GetString("sConfGV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sDigital() As String
            Get
                Return ResourceManager.GetString("sDigital", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sDir() As String
            Get
                Return ResourceManager.GetString("sDir", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sDone() As String
            Get
                Return ResourceManager.GetString("sDone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sDrive() As String
            Get
                Return ResourceManager.GetString("sDrive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SDRV() As String
            Get
                Return ResourceManager.GetString("SDRV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SDUPD() As String
            Get
                Return ResourceManager.GetString("SDUPD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SELLP() As String
            Get
                Return ResourceManager.GetString("SELLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SENS() As String
            Get
                Return ResourceManager.GetString("SENS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SEP() As String
            Get
                Return ResourceManager.GetString("SEP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SETS() As String
            Get
                Return ResourceManager.GetString("SETS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SETTINGS() As String
            Get
                Return ResourceManager.GetString("SETTINGS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SETUP() As String
            Get
                Return ResourceManager.GetString("SETUP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SETUPS() As String
            Get
                Return ResourceManager.GetString("SETUPS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SETZ() As String
            Get
                Return ResourceManager.GetString("SETZ", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sFoam() As String
            Get
                Return ResourceManager.GetString("sFoam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sGasF() As String
            Get
                Return ResourceManager.GetString("sGasF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sGroup() As String
            Get
                Return ResourceManager.GetString("sGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sGrpDsp() As String
            Get
                Return ResourceManager.GetString("sGrpDsp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sGrpView1() As String
            Get
                Return ResourceManager.GetString("sGrpView1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sGrpView2() As String
            Get
                Return ResourceManager.GetString("sGrpView2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sHB() As String
            Get
                Return ResourceManager.GetString("sHB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sHiFlo() As String
            Get
                Return ResourceManager.GetString("sHiFlo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SHTDN() As String
            Get
                Return ResourceManager.GetString("SHTDN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sJck() As String
            Get
                Return ResourceManager.GetString("sJck", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sLocal() As String
            Get
                Return ResourceManager.GetString("sLocal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sLoFlo() As String
            Get
                Return ResourceManager.GetString("sLoFlo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sLoop() As String
            Get
                Return ResourceManager.GetString("sLoop", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sMag() As String
            Get
                Return ResourceManager.GetString("sMag", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SMALLCHRS() As String
            Get
                Return ResourceManager.GetString("SMALLCHRS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sMan() As String
            Get
                Return ResourceManager.GetString("sMan", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sMD() As String
            Get
                Return ResourceManager.GetString("sMD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sMix() As String
            Get
                Return ResourceManager.GetString("sMix", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SMPL() As String
            Get
                Return ResourceManager.GetString("SMPL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SNG() As String
            Get
                Return ResourceManager.GetString("SNG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sNo() As String
            Get
                Return ResourceManager.GetString("sNo", resourceCulture)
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

        Friend Shared ReadOnly Property sOptical() As String
            Get
                Return ResourceManager.GetString("sOptical", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sOU() As String
            Get
                Return ResourceManager.GetString("sOU", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sOvMix() As String
            Get
                Return ResourceManager.GetString("sOvMix", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sOvTMFC() As String
            Get
                Return ResourceManager.GetString("sOvTMFC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SP() As String
            Get
                Return ResourceManager.GetString("SP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SPACE() As String
            Get
                Return ResourceManager.GetString("SPACE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SPAR() As String
            Get
                Return ResourceManager.GetString("SPAR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SPH() As String
            Get
                Return ResourceManager.GetString("SPH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SPL() As String
            Get
                Return ResourceManager.GetString("SPL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SPOF() As String
            Get
                Return ResourceManager.GetString("SPOF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SPRG() As String
            Get
                Return ResourceManager.GetString("SPRG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sPV() As String
            Get
                Return ResourceManager.GetString("sPV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SRCP() As String
            Get
                Return ResourceManager.GetString("SRCP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sRemove() As String
            Get
                Return ResourceManager.GetString("sRemove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sRng() As String
            Get
                Return ResourceManager.GetString("sRng", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sServers() As String
            Get
                Return ResourceManager.GetString("sServers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SSET() As String
            Get
                Return ResourceManager.GetString("SSET", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sSetup() As String
            Get
                Return ResourceManager.GetString("sSetup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sSize() As String
            Get
                Return ResourceManager.GetString("sSize", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sSng() As String
            Get
                Return ResourceManager.GetString("sSng", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sSngUse() As String
            Get
                Return ResourceManager.GetString("sSngUse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sSP() As String
            Get
                Return ResourceManager.GetString("sSP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property START() As String
            Get
                Return ResourceManager.GetString("START", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STAT() As String
            Get
                Return ResourceManager.GetString("STAT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sTCtl() As String
            Get
                Return ResourceManager.GetString("sTCtl", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STEMP() As String
            Get
                Return ResourceManager.GetString("STEMP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STER() As String
            Get
                Return ResourceManager.GetString("STER", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STERS() As String
            Get
                Return ResourceManager.GetString("STERS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STGS() As String
            Get
                Return ResourceManager.GetString("STGS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STH() As String
            Get
                Return ResourceManager.GetString("STH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STIME() As String
            Get
                Return ResourceManager.GetString("STIME", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STL() As String
            Get
                Return ResourceManager.GetString("STL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sTMFC() As String
            Get
                Return ResourceManager.GetString("sTMFC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STOU() As String
            Get
                Return ResourceManager.GetString("STOU", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property STSP() As String
            Get
                Return ResourceManager.GetString("STSP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sType() As String
            Get
                Return ResourceManager.GetString("sType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SUM() As String
            Get
                Return ResourceManager.GetString("SUM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SUMSC() As String
            Get
                Return ResourceManager.GetString("SUMSC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUN() As String
            Get
                Return ResourceManager.GetString("sUN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUnit() As String
            Get
                Return ResourceManager.GetString("sUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUnit1() As String
            Get
                Return ResourceManager.GetString("sUnit1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUnit2() As String
            Get
                Return ResourceManager.GetString("sUnit2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUnit3() As String
            Get
                Return ResourceManager.GetString("sUnit3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUnit4() As String
            Get
                Return ResourceManager.GetString("sUnit4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUnit5() As String
            Get
                Return ResourceManager.GetString("sUnit5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUnit6() As String
            Get
                Return ResourceManager.GetString("sUnit6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUnit7() As String
            Get
                Return ResourceManager.GetString("sUnit7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sUnit8() As String
            Get
                Return ResourceManager.GetString("sUnit8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SVAS() As String
            Get
                Return ResourceManager.GetString("SVAS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SVCHG() As String
            Get
                Return ResourceManager.GetString("SVCHG", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sVes() As String
            Get
                Return ResourceManager.GetString("sVes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sView() As String
            Get
                Return ResourceManager.GetString("sView", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SW() As String
            Get
                Return ResourceManager.GetString("SW", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sWait() As String
            Get
                Return ResourceManager.GetString("sWait", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property sYes() As String
            Get
                Return ResourceManager.GetString("sYes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SYN() As String
            Get
                Return ResourceManager.GetString("SYN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SYNB() As String
            Get
                Return ResourceManager.GetString("SYNB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TCP() As String
            Get
                Return ResourceManager.GetString("TCP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TEMP() As String
            Get
                Return ResourceManager.GetString("TEMP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TIME() As String
            Get
                Return ResourceManager.GetString("TIME", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TOT() As String
            Get
                Return ResourceManager.GetString("TOT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TOTSL() As String
            Get
                Return ResourceManager.GetString("TOTSL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TREND() As String
            Get
                Return ResourceManager.GetString("TREND", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TRENDS() As String
            Get
                Return ResourceManager.GetString("TRENDS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TS() As String
            Get
                Return ResourceManager.GetString("TS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TSCAL1() As String
            Get
                Return ResourceManager.GetString("TSCAL1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TSCAL2() As String
            Get
                Return ResourceManager.GetString("TSCAL2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TSCAL3() As String
            Get
                Return ResourceManager.GetString("TSCAL3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TSNC() As String
            Get
                Return ResourceManager.GetString("TSNC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UID() As String
            Get
                Return ResourceManager.GetString("UID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UN() As String
            Get
                Return ResourceManager.GetString("UN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UNITS() As String
            Get
                Return ResourceManager.GetString("UNITS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UNM() As String
            Get
                Return ResourceManager.GetString("UNM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UPD() As String
            Get
                Return ResourceManager.GetString("UPD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UPDRV() As String
            Get
                Return ResourceManager.GetString("UPDRV", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UPF() As String
            Get
                Return ResourceManager.GetString("UPF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property USET() As String
            Get
                Return ResourceManager.GetString("USET", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property USLP() As String
            Get
                Return ResourceManager.GetString("USLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property USRCF() As String
            Get
                Return ResourceManager.GetString("USRCF", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property USRLD() As String
            Get
                Return ResourceManager.GetString("USRLD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property USRLP() As String
            Get
                Return ResourceManager.GetString("USRLP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property USRRM() As String
            Get
                Return ResourceManager.GetString("USRRM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property USRSC() As String
            Get
                Return ResourceManager.GetString("USRSC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UT() As String
            Get
                Return ResourceManager.GetString("UT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VS() As String
            Get
                Return ResourceManager.GetString("VS", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WASH() As String
            Get
                Return ResourceManager.GetString("WASH", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WET() As String
            Get
                Return ResourceManager.GetString("WET", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property YES() As String
            Get
                Return ResourceManager.GetString("YES", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ZM() As String
            Get
                Return ResourceManager.GetString("ZM", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
