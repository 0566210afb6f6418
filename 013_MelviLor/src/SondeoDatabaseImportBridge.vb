' Fills in missing Collar and Survey tables from the database for the holes that the selected
' import files name, then turns an analyzed import result into a typed database import request.
' WithDatabaseReferences collects trimmed hole keys from each file's Hole-role column and fetches
' the matching records through SondeoDatabaseImportService.References. It turns them into
' in-memory tables that SondeoTableImport.Analyze processes so they join the file list like user
' files. With DatabaseRecordsOnly it hands off to WithCollarReferences, which builds only collars.
' Request later reads that file list again to decide which sections to write and whether each hole
' has a collar, and hole keys match case-insensitively throughout.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Threading
Imports GalvaRo.Blocks
Imports GalvaRo.Boreholes
Imports GalvaRo.Extensions
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models
Imports GarmeRen

''' <summary>
''' Conecta la selección multiarchivo de GalvaRo con la persistencia
''' de sondeos de RMFreeCore sin copiar la lógica de importación al provider.
''' </summary>
Partial Public NotInheritable Class SondeoDatabaseImportBridge
    ''' <summary>
    ''' Agrega las tablas Trace/Poly que falten, tomando de la base de datos los
    ''' sondeos que nombran los archivos seleccionados.
    ''' </summary>
    Public Shared Function WithDatabaseReferences(files As List(Of SondeoImportFile),
                                                  source As SondeoDataSourceContext,
                                                  settings As SondeoImportSettings,
                                                  token As CancellationToken) As List(Of SondeoImportFile)
        If settings.DatabaseRecordsOnly Then Return WithCollarReferences(files, source, settings, token)
        ' When both a Collar and a Survey file are already selected, nothing is fetched and the
        ' caller's own list instance is returned.
        If files.Any(Function(f) f.Kind = SondeoImportKind.Collar) AndAlso files.Any(Function(f) f.Kind = SondeoImportKind.Survey) Then Return files
        Dim required As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each file In files
            Dim idColumn = file.Columns.FirstOrDefault(Function(c) c.Role = SondeoImportRole.Hole)
            ' Every selected file needs a Hole-role column, whatever its kind, because its rows
            ' supply the keys to look up.
            If idColumn Is Nothing Then Throw New ArgumentException("RequiredColumns")
            For Each row In file.Table.Rows
                ' Empty cells add an empty key, which the missing-hole check below ignores.
                required.Add(BlockTableImport.Cell(row, idColumn.Source).Trim())
            Next
        Next
        Dim ds = SondeoDatabaseImportService.References(source, required, token, False)
        Dim collarRows As New List(Of String())()
        Dim surveyRows As New List(Of String())()
        ' The lookup groups survey rows by integer hole id and returns an empty sequence for a
        ' hole with no survey rows, so holes without deviations still work.
        Dim surveyByHole = ds.Tables("Survey").Rows.Cast(Of DataRow)().ToLookup(Function(r) Convert.ToInt32(r("idsondeo")))
        Dim inputNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In ds.Tables("Collar").Rows
            Dim hid = Convert.ToInt32(r("idsondeo"))
            Dim name = Convert.ToString(r("sondeo"))
            ' A record can be named in the files either by its name or by its numeric id text.
            ' Distinct keeps a single alias when both forms are the same key, for example a hole
            ' named "17" with id 17. If one file uses the name and another the id, the record
            ' yields two aliases and two collar rows.
            For Each [alias] As String In {name, hid.ToString(CultureInfo.InvariantCulture)}.
                Where(Function(k) required.Contains(k)).
                Distinct(StringComparer.OrdinalIgnoreCase)
                ' Two records answering to the same key, such as one named "12" and another with
                ' id 12, make the key ambiguous and raise DuplicateName.
                If Not inputNames.Add([alias]) Then Throw New ArgumentException("DuplicateName")
                ' Length is the deepest survey distance, and DefaultIfEmpty gives 0 for a hole
                ' with no survey rows. For example, distances 0, 50 and 120.5 give 120.5. "R"
                ' formatting keeps the double exact when it is parsed back.
                Dim depth = surveyByHole(hid).Select(Function(x) Convert.ToDouble(x("distancia"))).DefaultIfEmpty().Max()
                ' The cell order must match the collar headers used when the table is built below.
                collarRows.Add({[alias], name, Convert.ToString(r("este"), CultureInfo.InvariantCulture), Convert.ToString(r("norte"), CultureInfo.InvariantCulture), Convert.ToString(r("elevacion"), CultureInfo.InvariantCulture), depth.ToString("R", CultureInfo.InvariantCulture)})
                For Each sr As DataRow In surveyByHole(hid)
                    Dim az = Convert.ToDouble(sr("direccion")), dip = Convert.ToDouble(sr("inclinacion"))
                    ' The stored inclinacion value is rewritten into the selected dip convention.
                    ' A stored -60 becomes 60 under PositiveDown, 30 under FromDownwardVertical
                    ' and 150 under FromUpwardVertical. Any other convention leaves it unchanged.
                    Select Case settings.DipConvention
                        Case SondeoDipConvention.PositiveDown : dip = -dip
                        Case SondeoDipConvention.FromDownwardVertical : dip += 90.0
                        Case SondeoDipConvention.FromUpwardVertical : dip = 90.0 - dip
                    End Select
                    ' Both angles are treated as degrees and scaled to the chosen unit. Azimuth 90
                    ' becomes 100 grads or about 1.5708 radians.
                    If settings.AngleUnit = SondeoAngleUnit.Grads Then
                        az *= 400.0 / 360.0 : dip *= 400.0 / 360.0
                    ElseIf settings.AngleUnit = SondeoAngleUnit.Radians Then
                        az *= Math.PI / 180.0 : dip *= Math.PI / 180.0
                    End If
                    ' Only the angles are converted; the distance keeps its stored value.
                    surveyRows.Add({[alias], Convert.ToString(sr("distancia"), CultureInfo.InvariantCulture), az.ToString("R", CultureInfo.InvariantCulture), dip.ToString("R", CultureInfo.InvariantCulture)})
                Next
            Next
        Next
        ' Every non-blank key must have matched a record, or the import stops with MissingHole
        ' instead of leaving holes without collars.
        If required.Any(Function(k) Not inputNames.Contains(k) AndAlso k.Length > 0) Then Throw New ArgumentException("MissingHole")
        ' The original list is copied, so the caller's list is not modified.
        Dim result As New List(Of SondeoImportFile)(files)
        ' Only the kinds still missing are added. The built tables are analyzed with
        ' CancellationToken.None, so a cancel that arrives after the database fetch does not stop
        ' them.
        If Not result.Any(Function(f) f.Kind = SondeoImportKind.Collar) Then result.Add(SondeoTableImport.Analyze(SondeoImportKind.Collar, New BlockImportTable With {.Source = "Database collar", .Headers = {"HoleID", "Name", "X", "Y", "Z", "Length"}, .Rows = collarRows}, True, CancellationToken.None))
        If Not result.Any(Function(f) f.Kind = SondeoImportKind.Survey) Then result.Add(SondeoTableImport.Analyze(SondeoImportKind.Survey, New BlockImportTable With {.Source = "Database survey", .Headers = {"HoleID", "Depth", "Azimuth", "Dip"}, .Rows = surveyRows}, True, CancellationToken.None))
        Return result
    End Function


    ''' <summary>
    ''' With DatabaseRecordsOnly no survey table is needed: only a missing Collar table is taken from
    ''' the database, for the holes the selected files name, with length 0 (no path is built).
    ''' </summary>
    Private Shared Function WithCollarReferences(files As List(Of SondeoImportFile),
                                                 source As SondeoDataSourceContext,
                                                 settings As SondeoImportSettings,
                                                 token As CancellationToken) As List(Of SondeoImportFile)
        ' A selected Collar file makes the database unnecessary here, because no survey is needed
        ' in this mode.
        If files.Any(Function(f) f.Kind = SondeoImportKind.Collar) Then Return files
        Dim required As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each file In files
            Dim idColumn = file.Columns.FirstOrDefault(Function(c) c.Role = SondeoImportRole.Hole)
            If idColumn Is Nothing Then Throw New ArgumentException("RequiredColumns")
            For Each row In file.Table.Rows
                required.Add(BlockTableImport.Cell(row, idColumn.Source).Trim())
            Next
        Next
        Dim ds = SondeoDatabaseImportService.References(source, required, token, False)
        Dim found As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim collarRows As New List(Of String())()
        For Each r As DataRow In ds.Tables("Collar").Rows
            Dim name = Convert.ToString(r("sondeo"))
            ' The id is turned into text directly, not through an integer conversion as in the
            ' survey-building path.
            For Each [alias] As String In {name, Convert.ToString(r("idsondeo"), CultureInfo.InvariantCulture)}.
                Where(Function(k) required.Contains(k)).
                Distinct(StringComparer.OrdinalIgnoreCase)
                If Not found.Add([alias]) Then Throw New ArgumentException("DuplicateName")
                ' Length is fixed at "0", so no path is built from these collars.
                collarRows.Add({[alias], name, Convert.ToString(r("este"), CultureInfo.InvariantCulture), Convert.ToString(r("norte"), CultureInfo.InvariantCulture), Convert.ToString(r("elevacion"), CultureInfo.InvariantCulture), "0"})
            Next
        Next
        If required.Any(Function(k) Not found.Contains(k) AndAlso k.Length > 0) Then Throw New ArgumentException("MissingHole")
        Dim result As New List(Of SondeoImportFile)(files)
        ' This add needs no check, because the early return above already ensured no Collar file
        ' is present.
        result.Add(SondeoTableImport.Analyze(SondeoImportKind.Collar, New BlockImportTable With {.Source = "Database collar", .Headers = {"HoleID", "Name", "X", "Y", "Z", "Length"}, .Rows = collarRows}, True, CancellationToken.None))
        Return result
    End Function

    ''' <summary>
    ''' Traduce sondeos importados a nombres tipados de provider, preservando
    ''' columnas, defaults requeridos, orden de elementos, intervalos y assays.
    ''' </summary>
    Public Shared Function Request(result As SondeoImportResult, files As IEnumerable(Of SondeoImportFile), replace As Boolean, allowNew As Boolean, Optional collars As Boolean = False, Optional upsert As Boolean = False) As SondeoDatabaseImportRequest
        ' Survey is written only in upsert mode and only when a Survey file was selected.
        Dim importRequest As New SondeoDatabaseImportRequest With {.UpsertRecords = upsert, .WriteSurvey = upsert AndAlso files.Any(Function(f) f.Kind = SondeoImportKind.Survey)}
        importRequest.WriteCollars = collars
        importRequest.ReplaceIntervals = replace : importRequest.AllowNewHoles = allowNew
        ' Assays, lithology and zones are written only when a file of that kind is selected. In
        ' upsert mode at least one hole must also carry such entries, so an upsert with an empty
        ' assay file writes no assays.
        importRequest.WriteAssays = If(files.Any(Function(f) f.Kind = SondeoImportKind.Assays), If(upsert, result.Holes.Any(Function(h) h.Assays.Count > 0), True), False)
        importRequest.WriteLithology = If(files.Any(Function(f) f.Kind = SondeoImportKind.Lithology), If(upsert, result.Holes.Any(Function(h) h.Lithologias.Count > 0), True), False)
        importRequest.WriteZones = If(files.Any(Function(f) f.Kind = SondeoImportKind.Zones), If(upsert, result.Holes.Any(Function(h) h.Zonas.Count > 0), True), False)
        ' Each element is keyed by its field position as invariant text ("0", "1", …). The same
        ' keys are used for the assay values built below.
        For i = 0 To result.Group.AssayFields.Count - 1
            Dim f = result.Group.AssayFields(i)
            importRequest.Elements.Add(New SondeoImportElement(i.ToString(CultureInfo.InvariantCulture), f.Name, f.Unit, f.IsNumeric))
        Next
        'El catálogo predefinido se serializa antes que las clases detectadas para
        'que colores y descripciones de paletas se reutilicen y persistan igual que
        'cualquier clase nueva del archivo.
        For Each def In result.Group.LithologyCatalog
            ' Catalog entries are stored under trimmed names, so a later entry with the same
            ' trimmed name overwrites an earlier one.
            importRequest.LithologyColorsArgb(def.Name.Trim()) = def.ColorArgb
            importRequest.LithologyDescriptions(def.Name.Trim()) = If(def.Description, "")
        Next
        'El color de cada intervalo ya es una entrada de paleta; se conserva junto
        'con el nombre de la clase y la descripción tomadas del archivo.
        For Each sondeo In result.Holes
            For Each interval In sondeo.Lithologias
                ' For classes not in the catalog, the first interval seen with that class supplies
                ' its colour. Catalog colours are never replaced by interval colours.
                If Not String.IsNullOrWhiteSpace(interval.Valor) AndAlso Not importRequest.LithologyColorsArgb.ContainsKey(interval.Valor.Trim()) Then
                    importRequest.LithologyColorsArgb(interval.Valor.Trim()) = SondeoIntervalColor.ToArgb(interval.ColorArgb)
                End If
                ' Descriptions follow the same rule: catalog first, then the first interval of
                ' each class.
                If Not String.IsNullOrWhiteSpace(interval.Valor) AndAlso Not importRequest.LithologyDescriptions.ContainsKey(interval.Valor.Trim()) Then
                    importRequest.LithologyDescriptions(interval.Valor.Trim()) = If(interval.Descripcion, "")
                End If
            Next
            For Each interval In sondeo.Zonas
                If Not String.IsNullOrWhiteSpace(interval.Valor) AndAlso Not importRequest.ZoneDescriptions.ContainsKey(interval.Valor.Trim()) Then
                    importRequest.ZoneDescriptions(interval.Valor.Trim()) = If(interval.Descripcion, "")
                End If
            Next
            Dim hole As New SondeoDatabaseImportHole With {.InputKey = sondeo.Id, .Name = sondeo.Nombre, .East = sondeo.X0, .North = sondeo.Y0, .Elevation = sondeo.Z0, .Planned = sondeo.IsPlanned, .GradeControl = sondeo.IsGC}
            ' HasCollar is true when any Collar file, including a database-built one if it is in
            ' files, has a row whose trimmed hole cell equals this hole's id, ignoring case.
            hole.HasCollar = files.Where(Function(f) f.Kind = SondeoImportKind.Collar).Any(Function(f)
                                                                                             Dim idColumn = f.Columns.FirstOrDefault(Function(c) c.Role = SondeoImportRole.Hole)
                                                                                             Return idColumn IsNot Nothing AndAlso f.Table.Rows.Any(Function(r) String.Equals(BlockTableImport.Cell(r, idColumn.Source).Trim(), sondeo.Id, StringComparison.OrdinalIgnoreCase))
                                                                                         End Function)
            ' Survey values are copied as they appear in the result, with no unit or convention
            ' conversion here.
            hole.Survey.AddRange(sondeo.Desviaciones.Select(Function(s) New SondeoImportSurvey(s.Distancia, s.Azimut, s.Inclinacion)))
            hole.Lithology.AddRange(sondeo.Lithologias.Select(Function(i) New SondeoImportInterval(i.Desde, i.Hasta, i.Valor)))
            hole.Zones.AddRange(sondeo.Zonas.Select(Function(i) New SondeoImportInterval(i.Desde, i.Hasta, i.Valor)))
            For Each row In sondeo.Assays
                ' The value keys match the Elements keys added above. ToDictionary throws if a row
                ' holds two values with the same field index.
                hole.Assays.Add(New SondeoImportAssay(row.Desde, row.Hasta, row.Valores.ToDictionary(Function(v) v.FieldIndex.ToString(CultureInfo.InvariantCulture), Function(v) v.Value)))
            Next
            importRequest.Holes.Add(hole)
        Next
        Return importRequest
    End Function

End Class
