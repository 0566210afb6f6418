''' <summary>
''' Dark palette for toolbars and menus. Only the overridden members change; every other color
''' keeps the ProfessionalColorTable default. Vs2022Renderer paints with these colors too.
''' </summary>
Public Class Vs2022ColorTable
    Inherits ProfessionalColorTable

    ' Fondo base del toolbar (similar VS2022)
    Private ReadOnly _back As Color = Color.FromArgb(45, 45, 48)
    ''' <summary>
    ''' This is a shade darker than _back, and ToolStripGradientEnd and all three image-margin
    ''' properties return it.
    ''' </summary>
    Private ReadOnly _back2 As Color = Color.FromArgb(37, 37, 38)

    ' Bordes y hilos (los hay por todas partes)
    Private ReadOnly _border As Color = Color.FromArgb(62, 62, 64)

    ' Estados
    Private ReadOnly _hover As Color = Color.FromArgb(63, 63, 70)
    Private ReadOnly _checked As Color = Color.FromArgb(0, 122, 204)     ' “Blue-ish” VS
    ''' <summary>
    ''' This has the same RGB as _back but is a separate field, so menu strips can be recoloured
    ''' without changing toolbars.
    ''' </summary>
    Private ReadOnly _menuBack As Color = Color.FromArgb(45, 45, 48)

    ''' <summary>
    ''' Begin and Middle share _back. Vs2022Renderer clears the whole strip with this value alone,
    ''' so for strips it paints, this is the only background that shows.
    ''' </summary>
    Public Overrides ReadOnly Property ToolStripGradientBegin As Color
        Get
            Return _back
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientMiddle As Color
        Get
            Return _back
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientEnd As Color
        Get
            Return _back2
        End Get
    End Property

    ''' <summary>
    ''' Begin and End are equal, so any menu-strip gradient drawn from them comes out flat.
    ''' </summary>
    Public Overrides ReadOnly Property MenuStripGradientBegin As Color
        Get
            Return _menuBack
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd As Color
        Get
            Return _menuBack
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return _back2
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return _back2
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return _back2
        End Get
    End Property

    ''' <summary>
    ''' Vs2022Renderer fills selected or pressed menu items with this color.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return _hover
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return _border
        End Get
    End Property

    ''' <summary>
    ''' Both separator tones return _border, so a separator draws as a single flat color with no
    ''' light and dark pair.
    ''' </summary>
    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            Return _border
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return _border
        End Get
    End Property

    ''' <summary>
    ''' Vs2022Renderer fills checked ToolStripButtons with this and tests it before hover, so
    ''' checked wins.
    ''' </summary>
    Public Overrides ReadOnly Property CheckBackground As Color
        Get
            Return _checked
        End Get
    End Property

    ''' <summary>
    ''' Vs2022Renderer uses this for hovered buttons and for any other selected item that reaches
    ''' OnRenderButtonBackground.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonSelectedHighlight As Color
        Get
            Return _hover
        End Get
    End Property

    ''' <summary>
    ''' Pressed buttons share the checked blue.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonPressedHighlight As Color
        Get
            Return _checked
        End Get
    End Property
End Class
