' Picks default grade and weight fields from a block snapshot's numeric fields and builds a
' grade–tonnage curve from them. Prepare asks BlockReportOperations.LoadFields for the chosen
' fields before GradeTonnageCurve.Prepare reads snapshot.Blocks, so the loading step must come
' first.
Imports GalvaRo.Blocks
Imports GarmeRen

Public NotInheritable Class GradeTonnageOperations

    ''' <summary>
    ''' Falls back in order: the field named by the metadata's FieldWeight (case-insensitive; no
    ''' metadata means no match), then the first IsPeso field, then the first field whose
    ''' lower-cased name is in the fixed list; Nothing if none match.
    ''' </summary>
    Public Shared Function DefaultWeight(snapshot As BlockReportOperations.SnapshotData) As BlockFieldDef
        Dim fields = BlockReportOperations.NumericFields(snapshot)
        Return If(
            fields.FirstOrDefault(Function(f) f.Name.Equals(snapshot.Metadata?.FieldWeight, StringComparison.OrdinalIgnoreCase)),
            If(fields.FirstOrDefault(Function(f) f.IsPeso),
               fields.FirstOrDefault(Function(f) {"peso", "toneladas", "tonnes", "tonnage", "tons"}.Contains(f.Name.ToLowerInvariant()))))
    End Function

    ''' <summary>
    ''' Same fallback style: the ColorField match, then the first IsLey field, then the first field
    ''' that is not IsPeso.
    ''' </summary>
    Public Shared Function DefaultGrade(snapshot As BlockReportOperations.SnapshotData) As BlockFieldDef
        Dim fields = BlockReportOperations.NumericFields(snapshot)
        Return If(
            fields.FirstOrDefault(Function(f) f.Name.Equals(snapshot.ColorField, StringComparison.OrdinalIgnoreCase)),
            If(fields.FirstOrDefault(Function(f) f.IsLey),
               fields.FirstOrDefault(Function(f) Not f.IsPeso)))
    End Function


    Public Shared Function Prepare(snapshot As BlockReportOperations.SnapshotData,
                                   grade As BlockFieldDef,
                                   weight As BlockFieldDef,
                                   Optional cancellation As Threading.CancellationToken = Nothing,
                                   Optional readRows As BlockReportOperations.RowsReader = Nothing) As GradeTonnageCurve
        ' Weight is checked first, so with both missing the error is NoWeight.
        If weight Is Nothing Then Throw New ArgumentException("NoWeight")
        If grade Is Nothing Then Throw New ArgumentException("NoGrade")

        ' Grouping by Index passes one field when grade and weight are the same, e.g. both Index
        ' 4.
        BlockReportOperations.LoadFields(
            snapshot,
            {grade, weight}.GroupBy(Function(f) f.Index).Select(Function(g) g.First()).ToArray(),
            cancellation, readRows)
        Return GradeTonnageCurve.Prepare(snapshot.Blocks, grade, weight, cancellation)

    End Function
End Class
