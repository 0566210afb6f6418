Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("MelviLor.Resources", GetType(Resources).Assembly)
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
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property _3d() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3d", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property _3d_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3d_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property _3d_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3d_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property _3d_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3d_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property _3d_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("3d_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arbol() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arbol", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arbol_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arbol_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arbol_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arbol_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arbol_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arbol_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property arbol_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arbol_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkabj() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkabj", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkabj_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkabj_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkabj_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkabj_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkabj_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkabj_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkabj_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkabj_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkact() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkact", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkact_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkact_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkact_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkact_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkact_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkact_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkact_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkact_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkad() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkad", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkad_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkad_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkad_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkad_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkad_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkad_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkad_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkad_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkarr() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkarr", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkarr_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkarr_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkarr_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkarr_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkarr_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkarr_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkarr_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkarr_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkcfg() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkcfg", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkcfg_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkcfg_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkcfg_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkcfg_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkcfg_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkcfg_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkcfg_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkcfg_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkdin() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkdin", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkdin_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkdin_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkdin_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkdin_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkdin_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkdin_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkdin_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkdin_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkedit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkedit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkedit_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkedit_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkedit_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkedit_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkedit_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkedit_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkedit_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkedit_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkfiltro() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkfiltro", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkfiltro_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkfiltro_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkfiltro_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkfiltro_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkfiltro_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkfiltro_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkfiltro_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkfiltro_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkin() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkin", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkin_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkin_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkin_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkin_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkin_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkin_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkin_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkin_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkinf() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkinf", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkinf_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkinf_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkinf_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkinf_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkinf_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkinf_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkinf_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkinf_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkopen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkopen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkopen_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkopen_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkopen_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkopen_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkopen_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkopen_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkopen_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkopen_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkout() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkout", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkout_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkout_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkout_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkout_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkout_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkout_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkout_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkout_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkpie() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkpie", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkpie_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkpie_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkpie_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkpie_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkpie_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkpie_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkpie_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkpie_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkquita() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkquita", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkquita_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkquita_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkquita_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkquita_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkquita_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkquita_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blkquita_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blkquita_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blksavesel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blksavesel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blksavesel_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blksavesel_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blksavesel_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blksavesel_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blksavesel_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blksavesel_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property blksavesel_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("blksavesel_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property borrat() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("borrat", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property borrat_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("borrat_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property borrat_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("borrat_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property borrat_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("borrat_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property borrat_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("borrat_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property capas() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("capas", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property capas_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("capas_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property capas_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("capas_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property capas_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("capas_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property capas_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("capas_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property centro() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("centro", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property centro_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("centro_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property centro_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("centro_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property centro_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("centro_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property centro_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("centro_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cortat3consup() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cortat3consup", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cortat3consup_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cortat3consup_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cortat3consup_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cortat3consup_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cortat3consup_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cortat3consup_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cortat3consup_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cortat3consup_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desplaza() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desplaza", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desplaza_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desplaza_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desplaza_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desplaza_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desplaza_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desplaza_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property desplaza_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("desplaza_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property dib1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dib1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property div() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("div", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property div_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("div_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property div_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("div_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property div_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("div_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property div_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("div_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property empts1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("empts1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property empts1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("empts1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property empts1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("empts1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property empts1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("empts1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property empts1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("empts1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enbar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enbar", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enbar_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enbar_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enbar_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enbar_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enbar_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enbar_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enbar_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enbar_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property engeo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("engeo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property engeo_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("engeo_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property engeo_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("engeo_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property engeo_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("engeo_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property engeo_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("engeo_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enlin() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enlin", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enlin_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enlin_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enlin_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enlin_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enlin_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enlin_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enlin_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enlin_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enpts() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enpts", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enpts_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enpts_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enpts_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enpts_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enpts_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enpts_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property enpts_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("enpts_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ensup() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ensup", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ensup_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ensup_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ensup_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ensup_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ensup_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ensup_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ensup_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ensup_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ent3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ent3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ent3_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ent3_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ent3_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ent3_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ent3_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ent3_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ent3_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ent3_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property envol() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("envol", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property envol_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("envol_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property envol_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("envol_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property envol_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("envol_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property envol_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("envol_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property factorvol() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("factorvol", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property factorvol_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("factorvol_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property factorvol_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("factorvol_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property factorvol_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("factorvol_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property factorvol_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("factorvol_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fflotas() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fflotas", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fflotas_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fflotas_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fflotas_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fflotas_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fflotas_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fflotas_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property fflotas_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fflotas_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geo_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geo_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geo_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geo_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geo_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property geoima1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("geoima1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro2_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro2_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro2_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro2_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro2_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro2_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property giro2_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("giro2_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property grid() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("grid", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property grid_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("grid_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property grid_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("grid_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property grid_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("grid_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property grid_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("grid_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridh() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridh", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridh_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridh_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridh_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridh_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridh_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridh_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridh_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridh_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridno() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridno", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridno_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridno_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridno_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridno_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridno_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridno_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridno_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridno_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridv() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridv", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridv_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridv_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridv_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridv_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridv_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridv_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gridv_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gridv_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gvivi() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gvivi", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gvivi_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gvivi_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gvivi_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gvivi_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gvivi_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gvivi_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property gvivi_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gvivi_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property imag() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("imag", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property imag_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("imag_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property imag_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("imag_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property imag_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("imag_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property imag_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("imag_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property limites() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("limites", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property limites_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("limites_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property limites_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("limites_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property limites_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("limites_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property limites_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("limites_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborra() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborra", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborra_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborra_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborra_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborra_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborra_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborra_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborra_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborra_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborvs() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborvs", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborvs_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborvs_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborvs_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborvs_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborvs_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborvs_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linborvs_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linborvs_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lindiv() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lindiv", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lindiv_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lindiv_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lindiv_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lindiv_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lindiv_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lindiv_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lindiv_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lindiv_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linedit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linedit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linedit_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linedit_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linedit_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linedit_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linedit_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linedit_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linedit_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linedit_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linfilligual() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linfilligual", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linfilligual_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linfilligual_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linfilligual_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linfilligual_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linfilligual_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linfilligual_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linfilligual_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linfilligual_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linlist() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linlist", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linlist_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linlist_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linlist_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linlist_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linlist_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linlist_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linlist_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linlist_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linmovver() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linmovver", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linmovver_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linmovver_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linmovver_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linmovver_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linmovver_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linmovver_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linmovver_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linmovver_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linopen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linopen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linopen_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linopen_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linopen_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linopen_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linopen_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linopen_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linopen_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linopen_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsave() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsave", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsave_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsave_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsave_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsave_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsave_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsave_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsave_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsave_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsavef() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsavef", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsavef_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsavef_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsavef_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsavef_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsavef_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsavef_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsavef_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsavef_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsubir() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsubir", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsubir_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsubir_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsubir_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsubir_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsubir_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsubir_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property linsubir_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("linsubir_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property listr1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("listr1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property listr1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("listr1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property listr1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("listr1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property listr1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("listr1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property listr1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("listr1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lupa() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lupa", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lupa_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lupa_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lupa_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lupa_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lupa_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lupa_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property lupa_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("lupa_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property masmenos() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("masmenos", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property masmenos_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("masmenos_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property masmenos_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("masmenos_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property masmenos_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("masmenos_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property masmenos_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("masmenos_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ne() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ne", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ne_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ne_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ne_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ne_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ne_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ne_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ne_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ne_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property nota() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nota", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property nota_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nota_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property nota_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nota_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property nota_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nota_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property nota_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("nota_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacota1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacota1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaacotai1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaacotai1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablk() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablk", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablk_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablk_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablk_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablk_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablk_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablk_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablk_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablk_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablkf() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablkf", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablkf_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablkf_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablkf_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablkf_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablkf_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablkf_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notablkf_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notablkf_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaborra() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaborra", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaborra_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaborra_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaborra_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaborra_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaborra_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaborra_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaborra_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaborra_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaedit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaedit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaedit_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaedit_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaedit_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaedit_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaedit_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaedit_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaedit_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaedit_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notalay() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notalay", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notalay_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notalay_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notalay_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notalay_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notalay_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notalay_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notalay_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notalay_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaopen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaopen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaopen_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaopen_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaopen_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaopen_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaopen_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaopen_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notaopen_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notaopen_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notap() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notap", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notap_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notap_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notap_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notap_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notap_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notap_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notap_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notap_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notapendi() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notapendi", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notapendi_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notapendi_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notapendi_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notapendi_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notapendi_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notapendi_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notapendi_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notapendi_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notason() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notason", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notason_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notason_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notason_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notason_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notason_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notason_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notason_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notason_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notav() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notav", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notav_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notav_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notav_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notav_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notav_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notav_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property notav_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("notav_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property opencapa() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("opencapa", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property opencapa_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("opencapa_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property opencapa_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("opencapa_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property opencapa_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("opencapa_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property opencapa_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("opencapa_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property openlinf() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("openlinf", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property openlinf_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("openlinf_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property openlinf_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("openlinf_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property openlinf_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("openlinf_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property openlinf_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("openlinf_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property por() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("por", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property por_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("por_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property por_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("por_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property por_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("por_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property por_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("por_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property print() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property print_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property print_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property print_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property print_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("print_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborra() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborra", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborra_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborra_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborra_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborra_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborra_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborra_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborra_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborra_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsborraun1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsborraun1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptscopy() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptscopy", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptscopy_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptscopy_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptscopy_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptscopy_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptscopy_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptscopy_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptscopy_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptscopy_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint3_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint3_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint3_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint3_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint3_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint3_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint3_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint3_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint31() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint31", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint31_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint31_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint31_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint31_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint31_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint31_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdelint31_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdelint31_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt3_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt3_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt3_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt3_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt3_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt3_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt3_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt3_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt31() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt31", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt31_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt31_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt31_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt31_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt31_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt31_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsdeloutt31_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsdeloutt31_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptslista() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptslista", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptslista_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptslista_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptslista_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptslista_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptslista_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptslista_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptslista_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptslista_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsopen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsopen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsopen_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsopen_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsopen_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsopen_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsopen_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsopen_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsopen_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsopen_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsrecorta() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsrecorta", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsrecorta_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsrecorta_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsrecorta_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsrecorta_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsrecorta_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsrecorta_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsrecorta_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsrecorta_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptssave() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptssave", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptssave_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptssave_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptssave_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptssave_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptssave_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptssave_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptssave_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptssave_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptstocsv1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptstocsv1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsvercolor1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsvercolor1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsverdata() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsverdata", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsverdata_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsverdata_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsverdata_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsverdata_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsverdata_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsverdata_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ptsverdata_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ptsverdata_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pv() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pv", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pv_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pv_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pv_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pv_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pv_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pv_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property pv_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pv_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redo_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redo_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redo_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redo_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redo_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redraw() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redraw", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redraw_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redraw_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redraw_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redraw_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redraw_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redraw_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property redraw_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("redraw_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render1_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render1_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render1_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render1_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render1_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render1_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property render1_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("render1_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property renderrmprodraw() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("renderrmprodraw", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property renderrmprodraw_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("renderrmprodraw_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property renderrmprodraw_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("renderrmprodraw_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property renderrmprodraw_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("renderrmprodraw_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property renderrmprodraw_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("renderrmprodraw_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrsave() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrsave", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrsave_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrsave_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrsave_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrsave_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrsave_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrsave_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrsave_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrsave_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxcopy() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxcopy", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxcopy_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxcopy_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxcopy_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxcopy_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxcopy_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxcopy_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxcopy_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxcopy_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxopen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxopen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxopen_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxopen_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxopen_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxopen_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxopen_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxopen_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxopen_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxopen_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxpaste() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxpaste", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxpaste_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxpaste_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxpaste_20() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxpaste_20", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxpaste_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxpaste_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property rmrxpaste_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rmrxpaste_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sec() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sec", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property secdin() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("secdin", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property solt3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("solt3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sonact() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sonact", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sonacttodos() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sonacttodos", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sonad() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sonad", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sonbar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sonbar", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sonbard() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sonbard", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sonbari() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sonbari", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sonborra() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sonborra", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property soncfg() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("soncfg", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property soncfgbar() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("soncfgbar", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property soncfglit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("soncfglit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sonopen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sonopen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property sonsavesel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sonsavesel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property supborra() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("supborra", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property supborvs() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("supborvs", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property supedit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("supedit", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property suplist() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("suplist", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property supmovver() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("supmovver", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property supopen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("supopen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property supsave() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("supsave", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property t3borra() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("t3borra", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property t3borratodo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("t3borratodo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property t3borraun() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("t3borraun", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property t3lista() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("t3lista", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property t3open() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("t3open", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property t3save() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("t3save", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tbsec1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbsec1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tbsec2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbsec2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tbsec3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbsec3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tbsec4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbsec4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property tbsec5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("tbsec5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property todo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("todo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property totopen() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("totopen", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property totsave() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("totsave", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property undo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("undo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property undoblk() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("undoblk", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property undosec() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("undosec", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property vb6_icons() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("vb6_icons", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property wins() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("wins", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ze() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ze", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property zn() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zn", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property zoomt() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zoomt", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property zzmenos() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zzmenos", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
