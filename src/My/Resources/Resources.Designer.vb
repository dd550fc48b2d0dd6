Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Public Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SYTATEC.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        Public ReadOnly Property _3G_FL760_Main_V2_FF_100519() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("_3G_FL760_Main_V2_FF_100519", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Public ReadOnly Property _3G_FL760_Sensor_V2_FF_100519() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("_3G_FL760_Sensor_V2_FF_100519", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Public ReadOnly Property CH_01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CH_01", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property CH_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CH_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property CH_03() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CH_03", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property CH_04() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CH_04", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property CH_05() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CH_05", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property CN_01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CN_01", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property CN_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CN_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property CN_03() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CN_03", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property CN_04() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CN_04", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property CN_05() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CN_05", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property download_f() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("download_f", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property download_g() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("download_g", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property EN_01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EN_01", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property EN_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EN_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property EN_03() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EN_03", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property EN_04() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EN_04", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property EN_05() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EN_05", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property FR_01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("FR_01", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property FR_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("FR_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property FR_03() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("FR_03", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property FR_04() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("FR_04", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property FR_05() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("FR_05", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property GE_01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GE_01", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property GE_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GE_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property GE_03() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GE_03", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property GE_04() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GE_04", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property GE_05() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GE_05", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property JA_01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("JA_01", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property JA_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("JA_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property JA_03() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("JA_03", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property JA_04() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("JA_04", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property JA_05() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("JA_05", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property KO_01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("KO_01", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property KO_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("KO_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property KO_03() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("KO_03", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property KO_04() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("KO_04", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property KO_05() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("KO_05", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property PL_01() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PL_01", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property PL_02() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PL_02", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property PL_03() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PL_03", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property PL_04() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PL_04", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property PL_05() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PL_05", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
