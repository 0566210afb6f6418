Imports GalvaRo
Imports GarmeRen

''' <summary>
''' Ajustes editables del mallado para un eje.
''' </summary>
Public Class AxisGridSettings

    ''' <summary>
    ''' Controla si el mallado se dibuja o no.
    ''' </summary>
    Public Property Visible As Boolean = True

    ''' <summary>
    ''' Origen del mallado determinado automáticamente a partir del contenido.
    ''' </summary>
    Public Property AutoOrigin As Boolean = True

    ''' <summary>
    ''' Origen del mallado definido manualmente por el usuario.
    ''' </summary>
    Public Property Origin As Double

    ''' <summary>
    ''' Separación del mallado determinada automáticamente a partir de la anchura visible.
    ''' </summary>
    Public Property AutoStep As Boolean = True

    ''' <summary>
    ''' Separación del mallado definida manualmente por el usuario.
    ''' </summary>
    Public Property [Step] As Double = 0

End Class

''' <summary>
''' Ajustes editables del mallado planimétrico.
''' </summary>
Public Class GridSettings

    ''' <summary>
    ''' Each axis gets its own instance, so editing one axis does not change another.
    ''' </summary>
    Public Property X As New AxisGridSettings()

    Public Property Y As New AxisGridSettings()

    Public Property Z As New AxisGridSettings()

    ''' <summary>
    ''' Color
    ''' </summary>
    Public Property LineColor As System.Int32 = System.Drawing.Color.LightGray.ToArgb()

    ''' <summary>
    ''' Calidad de Línea
    ''' </summary>
    Public Property LineDashStyle As Drawing2D.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid

    ''' <summary>
    ''' Grosor del mallado
    ''' </summary>
    Public Property LineWidth As Single = 1

    ''' <summary>
    ''' Mostrar etiquetas
    ''' </summary>
    Public Property ShowLabels As System.Boolean = True

    ''' <summary>
    ''' Color de las etiquetas
    ''' </summary>
    Public Property LabelColor As System.Int32 = System.Drawing.Color.Gray.ToArgb()

    ''' <summary>
    ''' Nombre de la fuente al imprimir etiquetas
    ''' </summary>
    Public Property LabelFontName As System.String = "Segoe UI"

    ''' <summary>
    ''' Tamaño de la fuente al imprimir etiquetas
    ''' </summary>
    Public Property LabelFontSize As System.Single = 10

    ''' <summary>
    ''' Copia la separación de los tres ejes desde otros ajustes, tras validarla.
    ''' </summary>
    Public Sub ApplySpacingFrom(source As GridSettings)

        ' Only AutoStep and Step are copied. Visible, AutoOrigin and Origin of this instance keep
        ' their values.
        Dim targets = New AxisGridSettings() {X, Y, Z}
        Dim sources = New AxisGridSettings() {source.X, source.Y, source.Z}

        ' All three axes are validated before any is copied, so a rejected axis leaves every
        ' target axis unchanged. Only a manual step is checked, and an axis with AutoStep on
        ' copies its Step as it is.
        For Each axis In sources
            If Not axis.AutoStep Then
                If Not IsFinite(axis.Step) OrElse axis.Step <= 0 Then
                    Throw New ArgumentException("La separación debe ser un número positivo y finito.")
                End If
            End If
        Next

        For axis_index = 0 To 2
            targets(axis_index).AutoStep = sources(axis_index).AutoStep
            targets(axis_index).Step = sources(axis_index).Step
        Next
    End Sub

    ''' <summary>
    ''' Because this is an iterator, the checks below run when the sequence is enumerated, not when
    ''' the function is called. Each value is computed as first + n * spacing, so rounding errors do
    ''' not add up over many lines.
    ''' </summary>
    Public Shared Iterator Function LineCoordinates(first As Double, last As Double, spacing As Double) As IEnumerable(Of Double)

        ' Invalid input gives an empty sequence instead of an exception.
        If IsFinite(first) = False OrElse IsFinite(last) = False OrElse IsFinite(spacing) = False OrElse spacing <= 0 Then

            Return
        End If

        Const MAXIMUM_LINE_COUNT = 2000

        Dim line_count = (last - first) / spacing

        ' A reversed range or more than 2000 steps also yields nothing. Because the count is
        ' capped before CInt, that conversion cannot overflow. Up to 2001 values, for n = 0 to
        ' 2000, can be returned.
        If IsFinite(line_count) = False OrElse line_count < 0 OrElse line_count > MAXIMUM_LINE_COUNT Then Return
        ' Para el último se utiliza un valor ligeramente
        ' mayor para recuperar líneas que deben
        ' incluirse pero cuya separación se ve afectada
        ' por la precisión del punto flotante
        Dim last_line = CInt(Math.Floor(line_count + 0.00000001))

        ' Example: first 0, last 0.3 and spacing 0.1 give line_count 2.9999999999999996. The added
        ' epsilon lifts it to 3, so 0, 0.1, 0.2 and about 0.3 are returned.
        For current_line = 0 To last_line
            Yield first + current_line * spacing
        Next
    End Function
End Class
