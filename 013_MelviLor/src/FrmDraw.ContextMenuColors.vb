' Provides a context-menu color table that picks a dark or light palette from a flag fixed at
' construction, plus the delegate signatures for the drawing form's events. The table derives from
' ProfessionalColorTable and overrides only menu background, selection, pressed, border and
' separator colors, so every other color still comes from the base table. In dark mode all
' selection and pressed gradient stops return the single MenuItemSelected color, while in light
' mode those gradients come from the base table. The delegates only define signatures and hold no
' behavior.
Imports MelviLor.ModeloGeometria
Imports GalvaRo.Lines
Imports GarmeRen

Partial Public Class FrmDraw
    Inherits Form

#Region "Custom dark ContextMenuStrip"

    ''' <summary>
    ''' Tabla de colores de contextmenu con adaptación al tema claro u oscuro.
    ''' Las demás áreas siguen viendo la paleta profesional normal.
    ''' </summary>
    Private Class ContextMenuColorTable
        Inherits ProfessionalColorTable

        ''' <summary>
        ''' Read-only and set once in the constructor, so changing theme means creating a new table
        ''' instance; every override below branches on it.
        ''' </summary>
        Private ReadOnly _darkMode As Boolean

        Public Sub New(darkMode As Boolean)
            _darkMode = darkMode
            ' Desactivamos UseSystemColors.
            UseSystemColors = False
        End Sub

        ''' <summary>
        ''' Light mode returns SystemColors.Control, so the light background follows the Windows
        ''' system color rather than a fixed value.
        ''' </summary>
        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                If _darkMode Then
                    Return Color.FromArgb(45, 45, 48)       ' dark background
                End If
                Return SystemColors.Control
            End Get
        End Property

        ''' <summary>
        ''' In dark mode this color also feeds every selection and pressed gradient stop below, so
        ''' changing it recolors hover and press highlights together.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                If _darkMode Then
                    Return Color.FromArgb(38, 79, 120)
                End If
                Return Color.FromArgb(214, 236, 250)
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                ' Returning the same color for the begin and end stops makes the dark-mode
                ' highlight a flat fill instead of a gradient.
                If _darkMode Then Return MenuItemSelected
                Return MyBase.MenuItemSelectedGradientBegin
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                If _darkMode Then Return MenuItemSelected
                Return MyBase.MenuItemSelectedGradientEnd
            End Get
        End Property

        ''' <summary>
        ''' Pressed stops reuse the selection color in dark mode, so a pressed item looks the same
        ''' as a hovered one.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                If _darkMode Then Return MenuItemSelected
                Return MyBase.MenuItemPressedGradientBegin
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
            Get
                If _darkMode Then Return MenuItemSelected
                Return MyBase.MenuItemPressedGradientMiddle
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                If _darkMode Then Return MenuItemSelected
                Return MyBase.MenuItemPressedGradientEnd
            End Get
        End Property

        ''' <summary>
        ''' Border drawn around the highlighted item; the dark-mode blue is lighter than the
        ''' light-mode one so it stays visible on the dark background.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                If _darkMode Then
                    Return Color.FromArgb(77, 163, 226)
                End If
                Return Color.FromArgb(0, 122, 204)
            End Get
        End Property

        ''' <summary>
        ''' MenuBorder and SeparatorDark return the same color in each mode.
        ''' </summary>
        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                If _darkMode Then
                    Return Color.FromArgb(90, 90, 94)
                End If
                Return SystemColors.ControlDark
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                If _darkMode Then
                    Return Color.FromArgb(90, 90, 94)
                End If
                Return SystemColors.ControlDark
            End Get
        End Property

        ''' <summary>
        ''' In dark mode this separator line (60,60,64) is darker than SeparatorDark (90,90,94).
        ''' </summary>
        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                If _darkMode Then
                    Return Color.FromArgb(60, 60, 64)
                End If
                Return SystemColors.ControlLightLight
            End Get
        End Property

    End Class

#End Region

#Region "Delegates"

    ''' <summary>
    ''' Several of these delegates take no parameters, so their events signal only that something
    ''' changed and carry no data.
    ''' </summary>
    Public Delegate Sub BenchedSurfaceSelectionCanceledEventHandler(sender As Object, e As EventArgs)
    Public Delegate Sub BenchedSurfaceStartSelectedEventHandler(sender As Object, request As BenchedSurfaceStartRequest)
    Public Delegate Sub EntidadCreadaEventHandler(tipo As GarmeRen.TipoEntidad, groupIndex As Integer)
    Public Delegate Sub LinearGeometryEndedEventHandler()
    Public Delegate Sub LinearGeometryFinishRequestedEventHandler()
    Public Delegate Sub LinearGeometryInformationChangedEventHandler(information As LinearGeometryDrawingInformation)
    Public Delegate Sub LinearGeometryMessageEventHandler(message As String)
    Public Delegate Sub LinearGeometryPreviewChangedEventHandler(sender As FrmDraw, preview As LinearGeometryPreview)
    Public Delegate Sub MeasurementStateChangedEventHandler()
    ''' <summary>
    ''' Passes the world coordinates under the mouse together with the active view type and whether
    ''' the point was snapped.
    ''' </summary>
    Public Delegate Sub MouseWorldChangedEventHandler(x As Double, y As Double, z As Double, tipoVista As TipoVista, snapped As Boolean)
    Public Delegate Sub NoteRequestedEventHandler(position As Point3D)
    Public Delegate Sub PanStateChangedEventHandler()
    Public Delegate Sub RequestClearSelectionEventHandler()
    Public Delegate Sub SectionMessageEventHandler(message As String)
    Public Delegate Sub SectionToolStateChangedEventHandler()
    Public Delegate Sub ViewHistoryChangedEventHandler()
    Public Delegate Sub ViewportInteractionEventHandler()

#End Region
End Class
