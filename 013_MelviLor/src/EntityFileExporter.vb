' Writes selected groups of one entity kind from a ProyectoGeom to a file, and Visible lists the
' visible groups of a kind as references. Save validates the references and the extension. While
' holding project.SyncGeom, it writes into a temporary file beside the target, dispatching by kind
' to T3RecMinWriter, SurfaceRecMinWriter, WritePoints or WriteLegacy. It then moves that file onto
' the target path. Cancellation is checked before, during and after writing, and a leftover
' temporary file is deleted. Number, Csv, Coordinates and VbColor format single values for the
' writers.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports GarmeRen

''' <summary>
''' Exports visible groups relying on the saver belonging to each format.
''' </summary>
Public NotInheritable Class EntityFileExporter
    ''' <summary>
    ''' Dispatches to each kind's toolbar helper; a kind outside the four handled ones throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function Visible(project As ProyectoGeom,
                                   kind As TipoEntidad) As List(Of EntityRef)
        Select Case kind
            Case TipoEntidad.Punto
                Return PointToolbarOperations.VisiblePoints(project)
            Case TipoEntidad.Linea
                Return LineToolbarOperations.VisibleLines(project)
            Case TipoEntidad.Superficie
                Return SurfaceToolbarOperations.VisibleSurfaces(project)
            Case TipoEntidad.Triangulo
                Return TriangulationToolbarOperations.VisibleTriangulations(project)
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(kind))

        End Select
    End Function
    ''' <summary>
    ''' Exporta a path el contenido de los grupos indicados del proyectoGeom.
    ''' En el cas de los puntos, segun la extension elegida guarda el archivo en formato
    ''' csv o dat. Los archivos dat, normalmente se usan para importar datos con el programa Surfer.
    ''' </summary>
    ''' <param name="path">Ruta completa del archivo donde guardar los datos</param>
    ''' <param name="cancellation">Cancellation Token para la tarea tiene su incidencia en la propia tarea que este trabajando.</param>
    ''' <param name="progress">Interface IProgress para seguimiento de la tarea tipica IProgress(Of T3ExportProgress). 
    ''' Permite tranmitir los eventos de avance del progreso a la propia tarea para hacer visible ese progreso en el formulario
    ''' desde el cual se haya llamado a la tarea.</param>
    ''' <param name="surfaceProgress">Interface similar a el progress pero adaptada al stream de superficie.</param>
    Public Shared Sub Save(project As ProyectoGeom,
                           kind As TipoEntidad,
                           references As IEnumerable(Of EntityRef),
                           path As String,
                           Optional cancellation As CancellationToken = Nothing,
                           Optional progress As IProgress(Of T3ExportProgress) = Nothing,
                           Optional surfaceProgress As IProgress(Of SurfaceExportProgress) = Nothing)
        ' Duplicate references collapse so no group is written twice, and an empty selection is
        ' rejected before any file is created.
        Dim refs = references.Distinct().ToArray()

        If refs.Length = 0 Then
            Throw New ArgumentException("Empty")
        End If

        Dim extension = IO.Path.GetExtension(path).ToLowerInvariant

        Dim expected = If(kind = TipoEntidad.Superficie, ".sup",
            If(kind = TipoEntidad.Linea, ".lin", ".t3"))
        ' Accepted extensions are .csv or .dat for points, .su or .sup for surfaces, .lin for
        ' lines, and .t3 for triangulations and any other kind; points saved to data.txt, for
        ' example, throw InvalidFormat.
        If Not If(kind = TipoEntidad.Punto, extension = ".csv" OrElse extension = ".dat",
            If(kind = TipoEntidad.Superficie, extension = ".su" OrElse extension = ".sup",
               extension = expected)) Then
            Throw New ArgumentException("InvalidFormat")
        End If

        ' The temporary file sits in the target's directory under a dot-prefixed random name, so
        ' an existing target is only replaced once writing has finished.
        Dim temporaryFile = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)),
                                         "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' Validation and writing share one hold of project.SyncGeom, so the groups checked are
            ' the ones written as long as other code takes the same lock.
            SyncLock project.SyncGeom
                cancellation.ThrowIfCancellationRequested()
                Dim groups = project.GetGroups(kind)
                For Each _ref In refs
                    ' Every reference must be of the requested kind, in range and not Deleted; a
                    ' single bad reference fails the whole export before anything is written.
                    If _ref.Tipo <> kind OrElse _ref.GroupIndex < 0 OrElse
                       _ref.GroupIndex >= groups.Count OrElse
                       groups(_ref.GroupIndex).Deleted Then Throw New ArgumentException("Empty")
                Next
                ' Triangulations and surfaces pass only group indices to their writers, points
                ' pass the extension to pick DAT or CSV layout, and lines fall through to
                ' WriteLegacy.
                If kind = TipoEntidad.Triangulo Then
                    T3RecMinWriter.Write(project.Triangulos, refs.Select(Function(r) r.GroupIndex).ToArray(),
                                         temporaryFile, cancellation, progress)
                ElseIf kind = TipoEntidad.Superficie Then
                    SurfaceRecMinWriter.Write(project.Superficies, refs.Select(Function(r) r.GroupIndex).ToArray(),
                                                       temporaryFile, cancellation, surfaceProgress)
                ElseIf kind = TipoEntidad.Punto Then
                    WritePoints(project, refs, temporaryFile, extension = ".dat", cancellation)
                Else
                    WriteLegacy(project, kind, refs, temporaryFile, cancellation)
                End If
            End SyncLock
            ' Checked again after the lock is released, so a late cancellation leaves the existing
            ' target untouched.
            cancellation.ThrowIfCancellationRequested()
            FileMove(temporaryFile, path, True)
        Finally
            ' If the temporary file still exists, for example after a failure or cancellation, the
            ' partial file is removed.
            If File.Exists(temporaryFile) Then
                File.Delete(temporaryFile)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Swaps the red and blue bytes and drops alpha: &amp;HFF112233 becomes &amp;H332211, with red
    ''' in the low byte and blue in the third.
    ''' </summary>
    Private Shared Function VbColor(argb As Integer) As Integer
        Return ((argb >> 16) And 255) Or (argb And 65280) Or
               ((argb And 255) << 16)
    End Function
    ''' <summary>
    ''' Boxes X, Y and Z for VB's WriteLine and rejects NaN or infinite values, so no invalid number
    ''' reaches the file.
    ''' </summary>
    Private Shared Function Coordinates(point As Point3D) As Object()
        If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse
           Not IsFinite(point.Z) Then
            Throw New ArgumentException("InvalidGeometry")
        End If
        Return {point.X, point.Y, point.Z}
    End Function
    ''' <summary>
    ''' Gestiona el guardado de lineas en el formato antiguo.
    ''' </summary>
    Private Shared Sub WriteLegacy(project As ProyectoGeom,
                                   kind As TipoEntidad,
                                   refs As EntityRef(),
                                   path As String,
                                   cancellation As CancellationToken)
        ' FreeFile picks an unused VB file number, and FileClose in Finally releases it even when
        ' cancellation or invalid geometry throws mid-write.
        Dim fileNumber = FreeFile()
        FileOpen(fileNumber, path, OpenMode.Output, OpenAccess.Write)
        Try
            For Each _ref In refs
                cancellation.ThrowIfCancellationRequested()
                Dim gr = _ref.GroupIndex
                ' Only lines are handled here, since Save routes points, surfaces and
                ' triangulations to other writers.
                Select Case kind
                    Case TipoEntidad.Linea
                        Dim g = project.Lineas.Groups(gr)
                        Dim segs = project.Lineas.GetSegmentsOfGroup(gr)
                        ' Each group gets four header records, the first carrying its segment
                        ' count, then style, then name and fill, then visibility, followed by one
                        ' record per segment.
                        WriteLine(fileNumber, "RecMin", "LIN", 3, 4, segs.Count, 6)
                        WriteLine(fileNumber, VbColor(g.ColorArgb), g.LineWidth, g.LineType, g.Closed)
                        WriteLine(fileNumber, g.Name, g.FillMode, VbColor(g.FillColorArgb),
                                  g.BitmapName)
                        WriteLine(fileNumber, g.Visible, 0, 0, 0)
                        For Each seg In segs
                            cancellation.ThrowIfCancellationRequested()
                            ' Each segment record holds the start X, Y, Z followed by the end X,
                            ' Y, Z.
                            WriteLine(fileNumber, Coordinates(seg.StartPoint).Concat(
                                      Coordinates(seg.EndPoint)).ToArray())
                        Next
                End Select
            Next
        Finally
            FileClose(fileNumber)
        End Try
    End Sub
    Private Shared Function Number(value As Double) As String
        If Not IsFinite(value) Then
            Throw New ArgumentException("InvalidGeometry")
        End If

        ' "R" with the invariant culture gives a round-trippable value with a dot as the decimal
        ' separator, whatever the user's locale.
        Return value.ToString("R", Globalization.CultureInfo.InvariantCulture)
    End Function
    Private Shared Function Csv(value As String) As String
        ' Quotes every value and doubles embedded quotes: a"b becomes "a""b".
        Return """" & value.Replace("""", """""") & """"
    End Function
    ''' <summary>
    ''' Gestiona el guardado de ficheros csv y dat con puntos.
    ''' En los dat se escribe una linea de titulo, el numero de columnas y un nombre de columna por linea;
    ''' los valores van separados por espacios y sin columna de grupo.
    ''' </summary>
    Private Shared Sub WritePoints(project As ProyectoGeom, refs As EntityRef(),
                                   path As String, dat As Boolean,
                                   cancellation As CancellationToken)
        ' The first pass builds the union of extra columns across all groups: columnFields holds
        ' names in output order, columnIndexes maps a field key to its column, and fieldMaps maps
        ' each group index to its (column, field) pairs.
        Dim columnFields As New List(Of String)
        Dim columnIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' Seeded with the fixed column names so a field named like one of them gets a suffix; each
        ' chosen name is added too, keeping every column name unique.
        Dim reservedNames As New HashSet(Of String)(
            {"N", "X", "Y", "Z", "Grupo", "Texto", "Texto2"}, StringComparer.OrdinalIgnoreCase)
        Dim fieldMaps As New Dictionary(Of Integer, List(Of (ColumnIndex As Integer,
                                                             FieldIndex As Integer)))
        For Each _ref In refs
            Dim groupFields = project.Puntos.Groups(_ref.GroupIndex).Fields.Select(Function(f) (f.Name, f.Index)).ToList()

            ' A group with no declared fields whose points carry data still exports one "Data"
            ' column, read with field index -1.
            If groupFields.Count = 0 AndAlso project.Puntos.GetPointsOfGroup(_ref.GroupIndex).Any(Function(p) p.HasData) Then groupFields.Add(("Data", -1))

            Dim seenNames As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim fieldMap As New List(Of (ColumnIndex As Integer, FieldIndex As Integer))()

            For Each field In groupFields
                Dim baseName = If(String.IsNullOrWhiteSpace(field.Name), "Data", field.Name)

                Dim occurrence As Integer
                seenNames.TryGetValue(baseName, occurrence)

                seenNames(baseName) = occurrence + 1
                ' The key is the name plus its occurrence within the group, so the n-th field of a
                ' name shares one column across groups while repeats inside a group get their own.
                ' Group A with Depth, Depth and group B with Depth yield columns Depth and
                ' Depth_2, and B's Depth reuses the first.
                Dim key = baseName & ControlChars.NullChar & occurrence.ToString(Globalization.CultureInfo.InvariantCulture)
                Dim columnIndex As Integer
                If Not columnIndexes.TryGetValue(key, columnIndex) Then
                    Dim columnName = baseName
                    Dim suffix = 2

                    ' Suffixes count up from 2 until a name is free: a field named X becomes X_2,
                    ' or X_3 if X_2 is already taken.
                    While Not reservedNames.Add(columnName)

                        columnName = baseName & "_" & suffix

                        suffix += 1

                    End While

                    columnIndex = columnFields.Count

                    columnIndexes.Add(key, columnIndex)

                    columnFields.Add(columnName)
                End If

                fieldMap.Add((columnIndex, field.Index))

            Next

            fieldMaps.Add(_ref.GroupIndex, fieldMap)

        Next

        ' Text columns appear only in CSV and only when some exported point has Text or Text2.
        Dim exportTexts = Not dat AndAlso refs.Any(
            Function(r) project.Puntos.GetPointsOfGroup(r.GroupIndex).Any(
                Function(p) Not String.IsNullOrEmpty(p.Text) OrElse
                            Not String.IsNullOrEmpty(p.Text2)))
        ' UTF8Encoding(True) writes a byte order mark, and False overwrites the file rather than
        ' appending.
        Using writer = New StreamWriter(path, False, New UTF8Encoding(True))
            Dim header = New List(Of String) From {"N", "X", "Y", "Z"}
            If Not dat Then header.Add("Grupo")
            header.AddRange(columnFields)
            If exportTexts Then header.AddRange({"Texto", "Texto2"})
            ' Each DAT name takes its own line, so a name containing CR or LF would shift every
            ' later header line and is rejected before the header is written.
            If dat Then
                If header.Any(Function(h) h.Contains(ControlChars.Cr) OrElse h.Contains(ControlChars.Lf)) Then
                    Throw New ArgumentException("InvalidFieldName")
                End If
                writer.WriteLine("RecMin points")
                writer.WriteLine(header.Count.ToString(Globalization.CultureInfo.InvariantCulture))
                For Each line In header
                    writer.WriteLine(line)
                Next
            Else
                writer.WriteLine(String.Join(";", header.Select(AddressOf Csv)))
            End If
            Dim rowNumber = 0
            For Each _ref In refs
                Dim itemGroup = project.Puntos.Groups(_ref.GroupIndex)
                For Each point In project.Puntos.GetPointsOfGroup(_ref.GroupIndex)
                    cancellation.ThrowIfCancellationRequested()
                    rowNumber += 1
                    Dim line = New List(Of String)
                    ' N uses the point's own number when it is positive, otherwise rowNumber,
                    ' which counts rows across all exported groups and is never reset per group.
                    line.Add(If(point.Number > 0, point.Number, rowNumber).ToString(Globalization.CultureInfo.InvariantCulture))
                    line.Add(Number(point.Position.X))
                    line.Add(Number(point.Position.Y))
                    line.Add(Number(point.Position.Z))
                    If Not dat Then
                        line.Add(Csv(itemGroup.Name))
                    End If
                    ' One slot per extra column, prefilled so columns the group lacks read NaN in
                    ' DAT and empty in CSV; with no extra columns the bound -1 gives an empty
                    ' array.
                    Dim values(columnFields.Count - 1) As String
                    FillArray(values, If(dat, "NaN", ""))
                    For Each mapping In fieldMaps(_ref.GroupIndex)
                        Dim value = PointDisplay.Value(point, mapping.FieldIndex)
                        ' Fields without a value keep the filler.
                        If value.HasValue Then
                            values(mapping.ColumnIndex) = Number(value.Value)
                        End If
                    Next
                    line.AddRange(values)
                    If exportTexts Then line.AddRange({Csv(If(point.Text, "")),
                                                      Csv(If(point.Text2, ""))})
                    writer.WriteLine(String.Join(If(dat, " ", ";"), line))
                Next
            Next
        End Using
    End Sub

End Class
