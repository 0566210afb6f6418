' Recomputes the color value a block stores for the block legend, taken from the group's color
' field, which is matched by name ignoring case. The routine first decides whether to leave the
' block alone, clear it, or recalculate it. It then resets the three color properties and fills
' either the numeric value or the text value. LegendProjectRefresh.Apply calls it before mapping
' each block to a legend color, and writes the returned block back into its list.
Option Strict On
Option Explicit On
Option Infer Off


Imports System.Globalization

''' <summary>
''' Recalcula los valores almacenados que usa la leyenda de bloques a partir del campo de
''' color del grupo.
''' </summary>
Public NotInheritable Class BlockStoredColorValues

    Public Sub New()
    End Sub

    Public Shared Function Refresh(block As GarmeRen.BlockEntity, group As GarmeRen.BlockGroup) As GarmeRen.BlockEntity
        Dim field As GarmeRen.BlockFieldDef = group.Fields.FirstOrDefault(
            Function(f) String.Equals(f.Name, group.ColorFieldName, StringComparison.OrdinalIgnoreCase))
        ' Groups bound to a data source context keep their stored values unless the color field
        ' uses the IDW calculation method.
        If group.DataSourceContext IsNot Nothing AndAlso
           (field Is Nothing OrElse field.CalculationMethod <> "IDW") Then
            Return block
        End If
        ' For an IDW field whose index does not fit block.Values, the block is marked as having no
        ' color value instead of keeping stale data.
        If field IsNot Nothing AndAlso field.CalculationMethod = "IDW" AndAlso
           (field.Index < 0 OrElse block.Values Is Nothing OrElse field.Index >= block.Values.Length) Then
            block.HasColorValue = False
            block.ColorNumericValue = Nothing
            block.ColorTextValue = Nothing
            Return block
        End If
        If field Is Nothing OrElse field.Index < 0 OrElse
           block.Values Is Nothing OrElse field.Index >= block.Values.Length Then Return block
        Dim value As Object = block.Values(field.Index)
        block.HasColorValue = False
        block.ColorNumericValue = Nothing
        block.ColorTextValue = Nothing
        If value Is Nothing OrElse value Is DBNull.Value Then Return block
        If field.DataType = GarmeRen.BlockFieldType.Double OrElse
           field.DataType = GarmeRen.BlockFieldType.Integer OrElse
           field.DataType = GarmeRen.BlockFieldType.Double Then
            Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
            Dim number As Double
            ' Invariant parsing is tried before the current culture. For example, "1,5" fails
            ' under the invariant culture and parses as 1.5 under a comma-decimal culture, while
            ' "2.5" parses at once. Infinite or NaN results leave HasColorValue False.
            If (Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) OrElse
                Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, number)) AndAlso
               IsFinite(number) Then
                block.ColorNumericValue = number
                block.HasColorValue = True
            End If
        Else
            ' Every other field type is treated as text, so any non-null value counts as a color
            ' value.
            block.ColorTextValue = Convert.ToString(value, CultureInfo.InvariantCulture)
            block.HasColorValue = True
        End If
        Return block
    End Function

End Class
