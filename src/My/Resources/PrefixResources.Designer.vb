Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class MetricPrefix
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Obdedex.MeasurementFramework.MetricPrefix", GetType(MetricPrefix).Assembly)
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
        
        '''<summary>
        '''  Looks up a localized string similar to Atto.
        '''</summary>
        Friend Shared ReadOnly Property Atto() As String
            Get
                Return ResourceManager.GetString("Atto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Centi.
        '''</summary>
        Friend Shared ReadOnly Property Centi() As String
            Get
                Return ResourceManager.GetString("Centi", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Deci.
        '''</summary>
        Friend Shared ReadOnly Property Deci() As String
            Get
                Return ResourceManager.GetString("Deci", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Deka.
        '''</summary>
        Friend Shared ReadOnly Property Deka() As String
            Get
                Return ResourceManager.GetString("Deka", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Exa.
        '''</summary>
        Friend Shared ReadOnly Property Exa() As String
            Get
                Return ResourceManager.GetString("Exa", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Femto.
        '''</summary>
        Friend Shared ReadOnly Property Femto() As String
            Get
                Return ResourceManager.GetString("Femto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Giga.
        '''</summary>
        Friend Shared ReadOnly Property Giga() As String
            Get
                Return ResourceManager.GetString("Giga", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Hekto.
        '''</summary>
        Friend Shared ReadOnly Property Hekto() As String
            Get
                Return ResourceManager.GetString("Hekto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Kilo.
        '''</summary>
        Friend Shared ReadOnly Property Kilo() As String
            Get
                Return ResourceManager.GetString("Kilo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Mega.
        '''</summary>
        Friend Shared ReadOnly Property Mega() As String
            Get
                Return ResourceManager.GetString("Mega", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &quot;Mikro&quot; (in german) also &quot;micro&quot; in international.
        '''</summary>
        Friend Shared ReadOnly Property Micro() As String
            Get
                Return ResourceManager.GetString("Micro", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Milli.
        '''</summary>
        Friend Shared ReadOnly Property Milli() As String
            Get
                Return ResourceManager.GetString("Milli", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Nano.
        '''</summary>
        Friend Shared ReadOnly Property Nano() As String
            Get
                Return ResourceManager.GetString("Nano", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to None.
        '''</summary>
        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Peta.
        '''</summary>
        Friend Shared ReadOnly Property Peta() As String
            Get
                Return ResourceManager.GetString("Peta", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Pico.
        '''</summary>
        Friend Shared ReadOnly Property Pico() As String
            Get
                Return ResourceManager.GetString("Pico", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Tera.
        '''</summary>
        Friend Shared ReadOnly Property Tera() As String
            Get
                Return ResourceManager.GetString("Tera", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Yocto.
        '''</summary>
        Friend Shared ReadOnly Property Yocto() As String
            Get
                Return ResourceManager.GetString("Yocto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Yotta.
        '''</summary>
        Friend Shared ReadOnly Property Yotta() As String
            Get
                Return ResourceManager.GetString("Yotta", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Zepto.
        '''</summary>
        Friend Shared ReadOnly Property Zepto() As String
            Get
                Return ResourceManager.GetString("Zepto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Zetta.
        '''</summary>
        Friend Shared ReadOnly Property Zetta() As String
            Get
                Return ResourceManager.GetString("Zetta", resourceCulture)
            End Get
        End Property
    End Class
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class MetricPrefixSymbol
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Obdedex.MeasurementFramework.MetricPrefixSymbol", GetType(MetricPrefixSymbol).Assembly)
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
        
        '''<summary>
        '''  Looks up a localized string similar to a.
        '''</summary>
        Friend Shared ReadOnly Property Atto() As String
            Get
                Return ResourceManager.GetString("Atto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to c.
        '''</summary>
        Friend Shared ReadOnly Property Centi() As String
            Get
                Return ResourceManager.GetString("Centi", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to d.
        '''</summary>
        Friend Shared ReadOnly Property Deci() As String
            Get
                Return ResourceManager.GetString("Deci", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to da.
        '''</summary>
        Friend Shared ReadOnly Property Deka() As String
            Get
                Return ResourceManager.GetString("Deka", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to E.
        '''</summary>
        Friend Shared ReadOnly Property Exa() As String
            Get
                Return ResourceManager.GetString("Exa", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to f.
        '''</summary>
        Friend Shared ReadOnly Property Femto() As String
            Get
                Return ResourceManager.GetString("Femto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to G.
        '''</summary>
        Friend Shared ReadOnly Property Giga() As String
            Get
                Return ResourceManager.GetString("Giga", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to h.
        '''</summary>
        Friend Shared ReadOnly Property Hekto() As String
            Get
                Return ResourceManager.GetString("Hekto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to k.
        '''</summary>
        Friend Shared ReadOnly Property Kilo() As String
            Get
                Return ResourceManager.GetString("Kilo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to M.
        '''</summary>
        Friend Shared ReadOnly Property Mega() As String
            Get
                Return ResourceManager.GetString("Mega", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to u.
        '''</summary>
        Friend Shared ReadOnly Property Micro() As String
            Get
                Return ResourceManager.GetString("Micro", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to m.
        '''</summary>
        Friend Shared ReadOnly Property Milli() As String
            Get
                Return ResourceManager.GetString("Milli", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to n.
        '''</summary>
        Friend Shared ReadOnly Property Nano() As String
            Get
                Return ResourceManager.GetString("Nano", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .
        '''</summary>
        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to P.
        '''</summary>
        Friend Shared ReadOnly Property Peta() As String
            Get
                Return ResourceManager.GetString("Peta", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to p.
        '''</summary>
        Friend Shared ReadOnly Property Pico() As String
            Get
                Return ResourceManager.GetString("Pico", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to T.
        '''</summary>
        Friend Shared ReadOnly Property Tera() As String
            Get
                Return ResourceManager.GetString("Tera", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to y.
        '''</summary>
        Friend Shared ReadOnly Property Yocto() As String
            Get
                Return ResourceManager.GetString("Yocto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Y.
        '''</summary>
        Friend Shared ReadOnly Property Yotta() As String
            Get
                Return ResourceManager.GetString("Yotta", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to z.
        '''</summary>
        Friend Shared ReadOnly Property Zepto() As String
            Get
                Return ResourceManager.GetString("Zepto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Z.
        '''</summary>
        Friend Shared ReadOnly Property Zetta() As String
            Get
                Return ResourceManager.GetString("Zetta", resourceCulture)
            End Get
        End Property
    End Class
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class TimePrefix
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Obdedex.MeasurementFramework.TimePrefix", GetType(TimePrefix).Assembly)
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
        
        '''<summary>
        '''  Looks up a localized string similar to Atto.
        '''</summary>
        Friend Shared ReadOnly Property Atto() As String
            Get
                Return ResourceManager.GetString("Atto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Centi.
        '''</summary>
        Friend Shared ReadOnly Property Centi() As String
            Get
                Return ResourceManager.GetString("Centi", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Day.
        '''</summary>
        Friend Shared ReadOnly Property Day() As String
            Get
                Return ResourceManager.GetString("Day", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Deci.
        '''</summary>
        Friend Shared ReadOnly Property Deci() As String
            Get
                Return ResourceManager.GetString("Deci", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Femto.
        '''</summary>
        Friend Shared ReadOnly Property Femto() As String
            Get
                Return ResourceManager.GetString("Femto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Hour.
        '''</summary>
        Friend Shared ReadOnly Property Hour() As String
            Get
                Return ResourceManager.GetString("Hour", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Micro.
        '''</summary>
        Friend Shared ReadOnly Property Micro() As String
            Get
                Return ResourceManager.GetString("Micro", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Milli.
        '''</summary>
        Friend Shared ReadOnly Property Milli() As String
            Get
                Return ResourceManager.GetString("Milli", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Minute.
        '''</summary>
        Friend Shared ReadOnly Property Minute() As String
            Get
                Return ResourceManager.GetString("Minute", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Nano.
        '''</summary>
        Friend Shared ReadOnly Property Nano() As String
            Get
                Return ResourceManager.GetString("Nano", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to None.
        '''</summary>
        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Pico.
        '''</summary>
        Friend Shared ReadOnly Property Pico() As String
            Get
                Return ResourceManager.GetString("Pico", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Planck units.
        '''</summary>
        Friend Shared ReadOnly Property PlankUnits() As String
            Get
                Return ResourceManager.GetString("PlankUnits", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SI year.
        '''</summary>
        Friend Shared ReadOnly Property SIYear() As String
            Get
                Return ResourceManager.GetString("SIYear", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Week.
        '''</summary>
        Friend Shared ReadOnly Property Week() As String
            Get
                Return ResourceManager.GetString("Week", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Year.
        '''</summary>
        Friend Shared ReadOnly Property Year() As String
            Get
                Return ResourceManager.GetString("Year", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Yocto.
        '''</summary>
        Friend Shared ReadOnly Property Yocto() As String
            Get
                Return ResourceManager.GetString("Yocto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Zepto.
        '''</summary>
        Friend Shared ReadOnly Property Zepto() As String
            Get
                Return ResourceManager.GetString("Zepto", resourceCulture)
            End Get
        End Property
    End Class
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class TimePrefixSymbol
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Obdedex.MeasurementFramework.TimePrefixSymbol", GetType(TimePrefixSymbol).Assembly)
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
        
        '''<summary>
        '''  Looks up a localized string similar to a.
        '''</summary>
        Friend Shared ReadOnly Property Atto() As String
            Get
                Return ResourceManager.GetString("Atto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to c.
        '''</summary>
        Friend Shared ReadOnly Property Centi() As String
            Get
                Return ResourceManager.GetString("Centi", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to d.
        '''</summary>
        Friend Shared ReadOnly Property Day() As String
            Get
                Return ResourceManager.GetString("Day", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to d.
        '''</summary>
        Friend Shared ReadOnly Property Deci() As String
            Get
                Return ResourceManager.GetString("Deci", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to f.
        '''</summary>
        Friend Shared ReadOnly Property Femto() As String
            Get
                Return ResourceManager.GetString("Femto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to h.
        '''</summary>
        Friend Shared ReadOnly Property Hour() As String
            Get
                Return ResourceManager.GetString("Hour", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to u.
        '''</summary>
        Friend Shared ReadOnly Property Micro() As String
            Get
                Return ResourceManager.GetString("Micro", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to m.
        '''</summary>
        Friend Shared ReadOnly Property Milli() As String
            Get
                Return ResourceManager.GetString("Milli", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to min.
        '''</summary>
        Friend Shared ReadOnly Property Minute() As String
            Get
                Return ResourceManager.GetString("Minute", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to n.
        '''</summary>
        Friend Shared ReadOnly Property Nano() As String
            Get
                Return ResourceManager.GetString("Nano", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .
        '''</summary>
        Friend Shared ReadOnly Property None() As String
            Get
                Return ResourceManager.GetString("None", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to p.
        '''</summary>
        Friend Shared ReadOnly Property Pico() As String
            Get
                Return ResourceManager.GetString("Pico", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to t_0.
        '''</summary>
        Friend Shared ReadOnly Property PlankUnits() As String
            Get
                Return ResourceManager.GetString("PlankUnits", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to a.
        '''</summary>
        Friend Shared ReadOnly Property SIYear() As String
            Get
                Return ResourceManager.GetString("SIYear", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to wk.
        '''</summary>
        Friend Shared ReadOnly Property Week() As String
            Get
                Return ResourceManager.GetString("Week", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to a_j.
        '''</summary>
        Friend Shared ReadOnly Property Year() As String
            Get
                Return ResourceManager.GetString("Year", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to y.
        '''</summary>
        Friend Shared ReadOnly Property Yocto() As String
            Get
                Return ResourceManager.GetString("Yocto", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to z.
        '''</summary>
        Friend Shared ReadOnly Property Zepto() As String
            Get
                Return ResourceManager.GetString("Zepto", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
