''' <summary>
''' Color table that flattens the professional ToolStrip look to plain system control colors. Every
''' tool strip, menu strip and image margin gradient stop returns Control, so those surfaces paint
''' as one flat tone with no visible gradient. Selected menu items take ControlLight with a
''' ControlDark border, and separators use the same two system colors.
''' </summary>
Public Class Vb6ColorTable
    Inherits ProfessionalColorTable

    Private ReadOnly back As Color = SystemColors.Control
    ''' <summary>
    ''' Only ToolStripGradientEnd reads this field. Because it holds the same Control color as back,
    ''' the tool strip gradient starts and ends on one tone.
    ''' </summary>
    Private ReadOnly back2 As Color = SystemColors.Control
    Private ReadOnly borderCol As Color = SystemColors.ControlDark
    Private ReadOnly hoverCol As Color = SystemColors.ControlLight
    Private ReadOnly pressedCol As Color = SystemColors.ControlDark

    Public Overrides ReadOnly Property ToolStripGradientBegin As Color
        Get
            Return back
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientMiddle As Color
        Get
            Return back
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientEnd As Color
        Get
            Return back2
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientBegin As Color
        Get
            Return back
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd As Color
        Get
            Return back
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return back
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return back
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return back
        End Get
    End Property

    ''' <summary>
    ''' The hover fill and border set here are the colors the professional base renderer reads for
    ''' highlighted menu items.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return hoverCol
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return borderCol
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            Return SystemColors.ControlDark
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return SystemColors.ControlLight
        End Get
    End Property
End Class
