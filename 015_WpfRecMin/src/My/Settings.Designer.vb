Namespace My

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.14.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced),  _
     Global.System.Configuration.SettingsProviderAttribute(GetType(PersistentSettingsProvider))>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Arial")>  _
        Public Property SondeoNameFontFamily() As String
            Get
                Return CType(Me("SondeoNameFontFamily"),String)
            End Get
            Set
                Me("SondeoNameFontFamily") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("8")>  _
        Public Property SondeoNameFontSize() As Double
            Get
                Return CType(Me("SondeoNameFontSize"),Double)
            End Get
            Set
                Me("SondeoNameFontSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property SondeoNameBold() As Boolean
            Get
                Return CType(Me("SondeoNameBold"),Boolean)
            End Get
            Set
                Me("SondeoNameBold") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property SondeoNameItalic() As Boolean
            Get
                Return CType(Me("SondeoNameItalic"),Boolean)
            End Get
            Set
                Me("SondeoNameItalic") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property AlphaWelcomeShown() As Boolean
            Get
                Return CType(Me("AlphaWelcomeShown"),Boolean)
            End Get
            Set
                Me("AlphaWelcomeShown") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property QuickStartRevisionSeen() As Integer
            Get
                Return CType(Me("QuickStartRevisionSeen"),Integer)
            End Get
            Set
                Me("QuickStartRevisionSeen") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property Mostrarlistaentidades() As Boolean
            Get
                Return CType(Me("Mostrarlistaentidades"),Boolean)
            End Get
            Set
                Me("Mostrarlistaentidades") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("320")>  _
        Public Property TreePanelWidth() As Double
            Get
                Return CType(Me("TreePanelWidth"),Double)
            End Get
            Set
                Me("TreePanelWidth") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
        Public Property TreePanelVisible() As Boolean
            Get
                Return CType(Me("TreePanelVisible"),Boolean)
            End Get
            Set
                Me("TreePanelVisible") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("es-ES")>  _
        Public Property Cultura() As String
            Get
                Return CType(Me("Cultura"),String)
            End Get
            Set
                Me("Cultura") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property ToolbarIconSize() As Integer
            Get
                Return CType(Me("ToolbarIconSize"),Integer)
            End Get
            Set
                Me("ToolbarIconSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property DarkMode() As Boolean
            Get
                Return CType(Me("DarkMode"),Boolean)
            End Get
            Set
                Me("DarkMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1643536")>  _
        Public Property View2DBackgroundArgb() As Integer
            Get
                Return CType(Me("View2DBackgroundArgb"),Integer)
            End Get
            Set
                Me("View2DBackgroundArgb") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("-1643536")>  _
        Public Property View3DBackgroundArgb() As Integer
            Get
                Return CType(Me("View3DBackgroundArgb"),Integer)
            End Get
            Set
                Me("View3DBackgroundArgb") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property ShowActiveInTree() As Boolean
            Get
                Return CType(Me("ShowActiveInTree"),Boolean)
            End Get
            Set
                Me("ShowActiveInTree") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property RasterTextureSourceAction() As Integer
            Get
                Return CType(Me("RasterTextureSourceAction"),Integer)
            End Get
            Set
                Me("RasterTextureSourceAction") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
        Public Property DefaultNonGeoreferencedPixelSize() As Double
            Get
                Return CType(Me("DefaultNonGeoreferencedPixelSize"),Double)
            End Get
            Set
                Me("DefaultNonGeoreferencedPixelSize") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("40")>  _
        Public Property LiveMachineSymbolSize() As Integer
            Get
                Return CType(Me("LiveMachineSymbolSize"),Integer)
            End Get
            Set
                Me("LiveMachineSymbolSize") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.WpfRecMin.My.MySettings
            Get
                Return Global.WpfRecMin.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
