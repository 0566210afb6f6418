' Works out which legend name applies to an assay field of a group, and picks readable colours for
' legend swatches. GetLegendName tries the project legend from the right display, then the left
' display, each falling back to its legacy field and legend pair, and finally the field's own
' default legend. OpaqueBackground and TextColor are separate colour helpers.
Imports System.Drawing
Imports GarmeRen

Public NotInheritable Class SondeoSampleLegendResolver

    Public Shared Function GetProjectLegendName(group As SondeoGroup, field As SondeoGroup.SondeoAssayFieldDef) As String
        Dim rightLegend = ResolveDisplay(group,
                                         field,
                                         group.RightAssayDisplay,
                                         group.ColorFieldName1,
                                         group.ColorLegendName1)
        ' The right display is checked first, so when both displays show the same field its legend
        ' wins.
        If rightLegend <> "" Then Return rightLegend

        Return ResolveDisplay(group,
                              field,
                              group.LeftAssayDisplay,
                              group.ColorFieldName2,
                              group.ColorLegendName2)
    End Function

    Public Shared Function GetLegendName(group As SondeoGroup, field As SondeoGroup.SondeoAssayFieldDef) As String
        Dim projectLegendName = GetProjectLegendName(group, field)
        If Not String.IsNullOrWhiteSpace(projectLegendName) Then
            Return projectLegendName
        End If

        Return If(field.DefaultLegendName, "").Trim()
    End Function

    Private Shared Function ResolveDisplay(group As SondeoGroup,
                                           field As SondeoGroup.SondeoAssayFieldDef,
                                           display As SondeoAssayDisplaySettings,
                                           legacyField As String,
                                           legacyLegend As String) As String
        ' The display's field name takes precedence; the legacy field name is used only when the
        ' display is Nothing or its name is blank.
        Dim fieldName = If(String.IsNullOrWhiteSpace(display?.FieldName),
                           legacyField,
                           display.FieldName)
        If String.IsNullOrWhiteSpace(fieldName) Then Return ""

        Dim displayedField = group.AssayFields.
            FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso
                                              String.Equals(candidate.Name?.Trim(),
                                                            fieldName?.Trim(),
                                                            StringComparison.OrdinalIgnoreCase))
        ' The given field must be the very object found first by trimmed, case-insensitive name; a
        ' different field object with the same name does not count.
        If Not Object.ReferenceEquals(displayedField, field) Then
            Return ""
        End If

        If Not String.IsNullOrWhiteSpace(display?.LegendName) Then
            Return display.LegendName.Trim()
        End If

        ' The legacy legend applies only when the legacy field names the same field, so a display
        ' field "Cu" with legacy field "Au" yields "".
        If String.Equals(legacyField?.Trim(),
                         fieldName?.Trim(),
                         StringComparison.OrdinalIgnoreCase) Then
            Return If(legacyLegend, "").Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Blends the colour over the fallback by its alpha and returns a fully opaque result; red at
    ''' alpha 128 over white gives (255, 127, 127) after integer division.
    ''' </summary>
    Public Shared Function OpaqueBackground(color As Color, fallback As Color) As Color
        Dim alpha = CInt(color.A)
        Return Color.FromArgb(
            (CInt(color.R) * alpha + CInt(fallback.R) * (255 - alpha)) \ 255,
            (CInt(color.G) * alpha + CInt(fallback.G) * (255 - alpha)) \ 255,
            (CInt(color.B) * alpha + CInt(fallback.B) * (255 - alpha)) \ 255
        )
    End Function

    ''' <summary>
    ''' Uses sRGB relative luminance; mid grey 128 linearises to about 0.216, above 0.179, so black
    ''' text is chosen.
    ''' </summary>
    Public Shared Function TextColor(background As Color) As Color
        Dim luminance = 0.2126 * LinearComponent(background.R) +
                        0.7152 * LinearComponent(background.G) +
                        0.0722 * LinearComponent(background.B)

        Return If(luminance > 0.179, Color.Black, Color.White)
    End Function

    Private Shared Function LinearComponent(value As Byte) As Double
        Dim channel = value / 255.0
        ' Standard sRGB linearisation: a linear segment for dark channels and a 2.4 power curve
        ' above the threshold.
        If channel <= 0.04045 Then Return channel / 12.92

        Return ((channel + 0.055) / 1.055) ^ 2.4
    End Function

End Class
