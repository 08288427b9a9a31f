Option Strict On
Option Explicit On


<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
 Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
Friend Class strings
    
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
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("MWHYDROGEIOS.strings", GetType(strings).Assembly)
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property
    
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set
            resourceCulture = value
        End Set
    End Property
    
    Friend Shared ReadOnly Property _Step() As String
        Get
            Return ResourceManager.GetString("_Step", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Basin() As String
        Get
            Return ResourceManager.GetString("Basin", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property byarea() As String
        Get
            Return ResourceManager.GetString("byarea", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property bypercent() As String
        Get
            Return ResourceManager.GetString("bypercent", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property calchrus() As String
        Get
            Return ResourceManager.GetString("calchrus", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property changetodaily() As String
        Get
            Return ResourceManager.GetString("changetodaily", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property changetosub() As String
        Get
            Return ResourceManager.GetString("changetosub", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property choosefinishday() As String
        Get
            Return ResourceManager.GetString("choosefinishday", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property choosestartday() As String
        Get
            Return ResourceManager.GetString("choosestartday", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property chooseweathersources() As String
        Get
            Return ResourceManager.GetString("chooseweathersources", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property chooseweatherstations() As String
        Get
            Return ResourceManager.GetString("chooseweatherstations", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property choosewgn() As String
        Get
            Return ResourceManager.GetString("choosewgn", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property creatingslope() As String
        Get
            Return ResourceManager.GetString("creatingslope", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Done() As String
        Get
            Return ResourceManager.GetString("Done", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property Elevation() As String
        Get
            Return ResourceManager.GetString("Elevation", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property enterfinishyear() As String
        Get
            Return ResourceManager.GetString("enterfinishyear", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property enterrainfallexp() As String
        Get
            Return ResourceManager.GetString("enterrainfallexp", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property enterstartyear() As String
        Get
            Return ResourceManager.GetString("enterstartyear", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property finishearlierstart() As String
        Get
            Return ResourceManager.GetString("finishearlierstart", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property hrus() As String
        Get
            Return ResourceManager.GetString("hrus", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property hrusformedin() As String
        Get
            Return ResourceManager.GetString("hrusformedin", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property HYDROGEIOS() As System.Drawing.Bitmap
        Get
            Dim obj As Object = ResourceManager.GetObject("HYDROGEIOS", resourceCulture)
            Return CType(obj,System.Drawing.Bitmap)
        End Get
    End Property
    
    Friend Shared ReadOnly Property landusealreadyused() As String
        Get
            Return ResourceManager.GetString("landusealreadyused", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property loadingslope() As String
        Get
            Return ResourceManager.GetString("loadingslope", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property multiplehrus() As String
        Get
            Return ResourceManager.GetString("multiplehrus", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property mwfilter() As String
        Get
            Return ResourceManager.GetString("mwfilter", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noawd() As String
        Get
            Return ResourceManager.GetString("noawd", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nodatafile() As String
        Get
            Return ResourceManager.GetString("nodatafile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nodb() As String
        Get
            Return ResourceManager.GetString("nodb", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nofindtopology() As String
        Get
            Return ResourceManager.GetString("nofindtopology", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nofolder() As String
        Get
            Return ResourceManager.GetString("nofolder", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nonumberparse() As String
        Get
            Return ResourceManager.GetString("nonumberparse", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noopenbasinsgrid() As String
        Get
            Return ResourceManager.GetString("noopenbasinsgrid", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noopend8() As String
        Get
            Return ResourceManager.GetString("noopend8", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noopenfilled() As String
        Get
            Return ResourceManager.GetString("noopenfilled", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noopennetworkshapefile() As String
        Get
            Return ResourceManager.GetString("noopennetworkshapefile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noopenslope() As String
        Get
            Return ResourceManager.GetString("noopenslope", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nooutletslayer() As String
        Get
            Return ResourceManager.GetString("nooutletslayer", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nopetfile() As String
        Get
            Return ResourceManager.GetString("nopetfile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nosave() As String
        Get
            Return ResourceManager.GetString("nosave", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nosavedefault() As String
        Get
            Return ResourceManager.GetString("nosavedefault", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nosplitdata() As String
        Get
            Return ResourceManager.GetString("nosplitdata", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nosplitdelete() As String
        Get
            Return ResourceManager.GetString("nosplitdelete", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nostreamlinkfield() As String
        Get
            Return ResourceManager.GetString("nostreamlinkfield", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noswated() As String
        Get
            Return ResourceManager.GetString("noswated", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nothingtosave() As String
        Get
            Return ResourceManager.GetString("nothingtosave", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property notpositive() As String
        Get
            Return ResourceManager.GetString("notpositive", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noutmcont() As String
        Get
            Return ResourceManager.GetString("noutmcont", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noutmquotes() As String
        Get
            Return ResourceManager.GetString("noutmquotes", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noutmzone() As String
        Get
            Return ResourceManager.GetString("noutmzone", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nowatershedlayer() As String
        Get
            Return ResourceManager.GetString("nowatershedlayer", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noweatherdatafile() As String
        Get
            Return ResourceManager.GetString("noweatherdatafile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noweatherfile() As String
        Get
            Return ResourceManager.GetString("noweatherfile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property noweathertable() As String
        Get
            Return ResourceManager.GetString("noweathertable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nowgnfile() As String
        Get
            Return ResourceManager.GetString("nowgnfile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property nowgntable() As String
        Get
            Return ResourceManager.GetString("nowgntable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property openinggrids() As String
        Get
            Return ResourceManager.GetString("openinggrids", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property percenttotal() As String
        Get
            Return ResourceManager.GetString("percenttotal", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property projin() As String
        Get
            Return ResourceManager.GetString("projin", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property projproj() As String
        Get
            Return ResourceManager.GetString("projproj", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property readingdb() As String
        Get
            Return ResourceManager.GetString("readingdb", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property readmaps() As String
        Get
            Return ResourceManager.GetString("readmaps", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property readprevious() As String
        Get
            Return ResourceManager.GetString("readprevious", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property savedto() As String
        Get
            Return ResourceManager.GetString("savedto", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property saveedit() As String
        Get
            Return ResourceManager.GetString("saveedit", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectarealimit() As String
        Get
            Return ResourceManager.GetString("selectarealimit", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectdem() As String
        Get
            Return ResourceManager.GetString("selectdem", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectfinishday() As String
        Get
            Return ResourceManager.GetString("selectfinishday", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectlandusefile() As String
        Get
            Return ResourceManager.GetString("selectlandusefile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectlandusetable() As String
        Get
            Return ResourceManager.GetString("selectlandusetable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectlandusethreshold() As String
        Get
            Return ResourceManager.GetString("selectlandusethreshold", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectname() As String
        Get
            Return ResourceManager.GetString("selectname", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectslopethreshold() As String
        Get
            Return ResourceManager.GetString("selectslopethreshold", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectsoilfile() As String
        Get
            Return ResourceManager.GetString("selectsoilfile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectsoiltable() As String
        Get
            Return ResourceManager.GetString("selectsoiltable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectsoilthreshold() As String
        Get
            Return ResourceManager.GetString("selectsoilthreshold", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectstartday() As String
        Get
            Return ResourceManager.GetString("selectstartday", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectweatherfile() As String
        Get
            Return ResourceManager.GetString("selectweatherfile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectweathertable() As String
        Get
            Return ResourceManager.GetString("selectweathertable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectwgnfile() As String
        Get
            Return ResourceManager.GetString("selectwgnfile", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property selectwgntable() As String
        Get
            Return ResourceManager.GetString("selectwgntable", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property setutm() As String
        Get
            Return ResourceManager.GetString("setutm", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property singlehru() As String
        Get
            Return ResourceManager.GetString("singlehru", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property singlelss() As String
        Get
            Return ResourceManager.GetString("singlelss", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property startcheck() As String
        Get
            Return ResourceManager.GetString("startcheck", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property subbasins() As String
        Get
            Return ResourceManager.GetString("subbasins", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property swatfail() As String
        Get
            Return ResourceManager.GetString("swatfail", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property swatinputwritten() As String
        Get
            Return ResourceManager.GetString("swatinputwritten", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property swatsuccess() As String
        Get
            Return ResourceManager.GetString("swatsuccess", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property thresholdtoohigh() As String
        Get
            Return ResourceManager.GetString("thresholdtoohigh", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property txtfilter() As String
        Get
            Return ResourceManager.GetString("txtfilter", resourceCulture)
        End Get
    End Property
    
    Friend Shared ReadOnly Property wgnfilter() As String
        Get
            Return ResourceManager.GetString("wgnfilter", resourceCulture)
        End Get
    End Property
End Class
