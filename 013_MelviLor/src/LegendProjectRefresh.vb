' Applies a renamed or edited legend definition across the project in memory: point groups, block
' groups and their blocks, drill-hole assay fields and displays, and legend overlays. A name
' matches when it equals either the old name or the definition's name. Matching names are
' rewritten to definition.Name, and the colors that depend on them are recomputed through one
' LegendColorLookup. Group passes run first and collect which block groups and which assay field
' indices are affected, and the following entity passes use those sets. The result is True
' whenever any name matched, even if it already had the new name.
Option Strict On
Option Explicit On
Option Infer Off


Imports System.Globalization
Imports RMFreeCore.Models

''' <summary>
''' Reescribe en memoria los nombres y colores que dependen de una leyenda cuando esta se
''' renombra o cambia. Devuelve True si el proyecto se ha modificado.
''' </summary>
Public NotInheritable Class LegendProjectRefresh
    Public Sub New()
    End Sub

    Public Shared Function Apply(project As ProyectoGeom, oldName As String, definition As LegendDefinition) As Boolean
        ' Matching both the old and the new name also catches entries that already carry the new
        ' name, so their colors are refreshed too. Blank names never match.
        Dim aliases As Func(Of String, Boolean) =
            Function(name) Not String.IsNullOrWhiteSpace(name) AndAlso
                           (String.Equals(name, oldName, StringComparison.OrdinalIgnoreCase) OrElse
                            String.Equals(name, definition.Name, StringComparison.OrdinalIgnoreCase))
        Dim lookup As New LegendColorLookup(definition)
        Dim dirty As Boolean = False
        ' These are the block group indices that are colored through the numeric lookup. This is
        ' decided by the color field's data type, or by definition.IsNumeric when the group has no
        ' field with that name.
        Dim numericGroups As New HashSet(Of Integer)()
        For g As Integer = 0 To project.Puntos.Groups.Count - 1
            Dim group As GarmeRen.PointGroup = project.Puntos.Groups(g)
            If Not aliases(group.ColorLegendName) Then Continue For
            group.ColorLegendName = definition.Name
            dirty = True
            Dim field As Integer = GarmeRen.PointDisplay.FieldIndex(group)
            ' The range runs from StartIndex over Count points, clamped to the list length. For
            ' example, StartIndex 10, Count 5 and 12 points give i = 10 to 11. Points in that
            ' range that belong to another group are skipped.
            For i As Integer = group.StartIndex To Math.Min(project.Puntos.Points.Count, group.StartIndex + group.Count) - 1
                Dim point As GarmeRen.PointEntity = project.Puntos.Points(i)
                If point.GroupIndex <> g Then Continue For
                Dim value As Double? = GarmeRen.PointDisplay.Value(point, field)
                ' A missing value, or a legend that is not numeric, gives NullColor. Point groups
                ' never use the text lookup.
                point.ColorArgb = If(value.HasValue AndAlso definition.IsNumeric,
                                     lookup.Numeric(value.GetValueOrDefault()), definition.NullColor)
                project.Puntos.Points(i) = point
            Next
        Next
        ' These are the affected block group indices, filled here so the block pass below touches
        ' only blocks of renamed groups.
        Dim blocks As New HashSet(Of Integer)()
        For g As Integer = 0 To project.Bloques.Groups.Count - 1
            Dim group As GarmeRen.BlockGroup = project.Bloques.Groups(g)
            If Not aliases(group.ColorLegendName) Then Continue For
            group.ColorLegendName = definition.Name
            blocks.Add(g)
            dirty = True
            Dim field As GarmeRen.BlockFieldDef = group.Fields.FirstOrDefault(
                Function(f) String.Equals(f.Name, group.ColorFieldName, StringComparison.OrdinalIgnoreCase))
            If If(field Is Nothing, definition.IsNumeric,
                  field.DataType = GarmeRen.BlockFieldType.Double OrElse
                  field.DataType = GarmeRen.BlockFieldType.Integer OrElse
                  field.DataType = GarmeRen.BlockFieldType.Double) Then
                numericGroups.Add(g)
            End If
        Next
        For i As Integer = 0 To project.Bloques.Blocks.Count - 1
            Dim block As GarmeRen.BlockEntity = project.Bloques.Blocks(i)
            If Not blocks.Contains(block.GroupIndex) Then Continue For
            ' Stored values are recalculated before coloring, so the color follows the current
            ' field data rather than old cached values.
            block = BlockStoredColorValues.Refresh(block, project.Bloques.Groups(block.GroupIndex))
            ' Blocks without a color value get NullColor. Otherwise the numeric or text lookup is
            ' chosen by the group's entry in numericGroups, not by the legend's own IsNumeric.
            block.ColorArgb = If(Not block.HasColorValue, definition.NullColor,
                                  If(numericGroups.Contains(block.GroupIndex),
                                     lookup.Numeric(block.ColorNumericValue),
                                     lookup.Text(block.ColorTextValue)))
            project.Bloques.Blocks(i) = block
        Next
        ' Indices de assays, por grupo de sondeos, cuyos colores dependen de la leyenda.
        Dim sondeoAssayIndices As New Dictionary(Of Integer, HashSet(Of Integer))()
        For g As Integer = 0 To project.Sondeos.Groups.Count - 1
            Dim group As GarmeRen.SondeoGroup = project.Sondeos.Groups(g)
            ' This is called before RightAssayDisplay and LeftAssayDisplay are read below.
            group.EnsureAssayDisplaySettings()
            Dim assayIndices As New HashSet(Of Integer)()
            For i As Integer = 0 To group.AssayFields.Count - 1
                Dim field As GarmeRen.SondeoGroup.SondeoAssayFieldDef = group.AssayFields(i)
                If field Is Nothing OrElse Not aliases(field.DefaultLegendName) Then Continue For
                ' The effective legend is resolved before DefaultLegendName is overwritten. The
                ' default name is renamed in every case, but the field's assays are recolored only
                ' when the resolved legend is also this one.
                Dim effectiveLegendName As String = SondeoSampleLegendResolver.GetLegendName(group, field)
                field.DefaultLegendName = definition.Name
                dirty = True
                If aliases(effectiveLegendName) Then assayIndices.Add(i)
            Next
            ' Slot 0 pairs the right display with legacy name and field 1, and slot 1 pairs the
            ' left display with legacy 2. A blank display name or field falls back to the legacy
            ' value.
            Dim settings As GarmeRen.SondeoAssayDisplaySettings() = {group.RightAssayDisplay, group.LeftAssayDisplay}
            Dim legacyNames As String() = {group.ColorLegendName1, group.ColorLegendName2}
            Dim legacyFields As String() = {group.ColorFieldName1, group.ColorFieldName2}
            For idx As Integer = 0 To 1
                Dim display As GarmeRen.SondeoAssayDisplaySettings = settings(idx)
                Dim legendName As String = If(String.IsNullOrWhiteSpace(display.LegendName), legacyNames(idx), display.LegendName)
                If Not aliases(legendName) Then Continue For
                display.LegendName = definition.Name
                dirty = True
                Dim fieldName As String = If(String.IsNullOrWhiteSpace(display.FieldName), legacyFields(idx), display.FieldName)
                ' The display's field is located by name, ignoring case. When no field matches,
                ' FindIndex returns -1 and nothing is added.
                Dim assayIndex As Integer = group.AssayFields.FindIndex(Function(f) f IsNot Nothing AndAlso String.Equals(f.Name, fieldName, StringComparison.OrdinalIgnoreCase))
                If assayIndex >= 0 Then assayIndices.Add(assayIndex)
            Next
            ' Legacy names are renamed separately, since a display with its own name may not have
            ' matched above.
            If aliases(group.ColorLegendName1) Then group.ColorLegendName1 = definition.Name : dirty = True
            If aliases(group.ColorLegendName2) Then group.ColorLegendName2 = definition.Name : dirty = True
            ' Only groups with at least one affected assay field get an entry, so drills of other
            ' groups are skipped below.
            If assayIndices.Count > 0 Then sondeoAssayIndices(g) = assayIndices
        Next
        For Each drill As GarmeRen.Sondeo In project.Sondeos.Sondeos
            Dim assayIndices As HashSet(Of Integer) = Nothing
            If drill Is Nothing OrElse Not sondeoAssayIndices.TryGetValue(drill.GroupIndex, assayIndices) OrElse drill.Assays Is Nothing Then Continue For
            For Each interval As GarmeRen.SondeoIntervaloMulti In drill.Assays
                If interval?.Valores Is Nothing Then Continue For
                For Each assay As GarmeRen.SondeoAssayValue In interval.Valores
                    If assay Is Nothing OrElse Not assayIndices.Contains(assay.FieldIndex) Then Continue For
                    ' Null and DBNull give NullColor. Non-numeric legends color by the value's
                    ' invariant text, and numeric legends parse it first.
                    If assay.Value Is Nothing OrElse assay.Value Is DBNull.Value Then
                        assay.ColorArgb = definition.NullColor
                    ElseIf Not definition.IsNumeric Then
                        assay.ColorArgb = lookup.Text(Convert.ToString(assay.Value, CultureInfo.InvariantCulture))
                    Else
                        Dim text As String = Convert.ToString(assay.Value, CultureInfo.InvariantCulture)
                        Dim number As Double
                        ' Invariant parsing accepts thousands separators: "1,234.5" gives 1234.5.
                        ' The current culture is tried before thousands separators are accepted.
                        Dim valid As Boolean = Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) OrElse
                                              Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, number) OrElse
                                              Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, number)
                        ' Text that fails all three parses gets NullColor rather than a range
                        ' color.
                        assay.ColorArgb = If(valid, lookup.Numeric(number), definition.NullColor)
                    End If
                Next
            Next
        Next
        For Each overlay As ModeloGeometria.LegendOverlayState In project.LegendOverlays
            ' Overlays only have their legend name rewritten. No colors are stored on them here.
            If aliases(overlay.LegendName) Then overlay.LegendName = definition.Name : dirty = True
        Next
        Return dirty
    End Function


End Class
