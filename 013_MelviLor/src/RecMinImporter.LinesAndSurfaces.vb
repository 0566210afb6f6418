' Imports RMRX XML content into a ProyectoGeom and colours imported blocks from a numeric legend.
' The file is loaded, with a Windows-1252 retry when it claims UTF-8 but is not, and then handed
' to CargarRMRXDesdeDocumento. Per-node importers create a line, surface or point group and append
' segments or points with shifted coordinates: X gets increUtmX - addE + tx, Y gets increUtmY -
' addN + ty, and Z gets only tz. Line and surface groups assume their segments form one contiguous
' run in the shared list, starting at StartIndex with Count items. A normalization pass then
' removes that run and rebuilds it.
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports System.Globalization

Partial Public Class RecMinImporter


    ''' <summary>
    ''' Aplica la leyenda numerica RMRX configurada a las entidades de un grupo de bloques.
    ''' </summary>
    Private Shared Sub AplicarLeyendaRMRXAEntidadBloques(proj As ProyectoGeom,
                                                         groupIndex As Integer,
                                                         fieldName As String,
                                                         legendName As String,
                                                         legends As Dictionary(Of String, RmrxNumericLegend))

        ' A blank field name, a blank legend name or no dictionary leaves the block colours
        ' unchanged, with no exception.
        If String.IsNullOrWhiteSpace(fieldName) OrElse
        String.IsNullOrWhiteSpace(legendName) OrElse
        legends Is Nothing Then Exit Sub

        Dim legend As RmrxNumericLegend = Nothing
        ' A legend name that is not in the dictionary also exits quietly.
        If Not legends.TryGetValue(legendName, legend) Then Exit Sub

        Dim g = proj.Bloques.Groups(groupIndex)
        Dim fieldIndex = g.GetFieldIndex(fieldName)
        ' A negative index means the group has no such field, so no block is touched.
        If fieldIndex < 0 Then Exit Sub

        ' The loop walks the group's slice of the shared Blocks list, and indices outside the list
        ' are skipped rather than throwing.
        For i = g.StartIndex To g.StartIndex + g.Count - 1
            If i < 0 OrElse i >= proj.Bloques.Blocks.Count Then Continue For

            Dim entity = proj.Bloques.Blocks(i)

            ' A missing values array, an array too short for the field, or a null value all get
            ' the legend's NullColorArgb.
            If entity.Values Is Nothing OrElse
           fieldIndex >= entity.Values.Length OrElse
           entity.Values(fieldIndex) Is Nothing Then

                entity.ColorArgb = legend.NullColorArgb
                ' Every branch stores the entity back into Blocks(i) after changing its colour, so
                ' the list holds the updated entity.
                proj.Bloques.Blocks(i) = entity
                Continue For

            End If

            Dim value As Double
            ' Text that cannot be converted, such as "abc", throws, and the Catch gives that block
            ' NullColorArgb instead of stopping the loop.
            Try
                value = Convert.ToDouble(entity.Values(fieldIndex), CultureInfo.InvariantCulture)
            Catch
                entity.ColorArgb = legend.NullColorArgb
                proj.Bloques.Blocks(i) = entity
                Continue For
            End Try

            entity.ColorArgb = ObtenerColorLeyendaNumerica(value, legend)
            proj.Bloques.Blocks(i) = entity
        Next

    End Sub

    ''' <summary>
    ''' Maps a value to the colour of the highest entry whose Key is less than or equal to it, which
    ''' assumes Entries are sorted by ascending Key. With keys 0, 10 and 20, the value 15 gets the
    ''' colour of 10, 25 gets the colour of 20, and -5 gets the first colour. An empty or missing
    ''' legend gives gray.
    ''' </summary>
    Private Shared Function ObtenerColorLeyendaNumerica(value As Double,
                                                    legend As RmrxNumericLegend) As Integer

        If legend Is Nothing OrElse legend.Entries Is Nothing OrElse legend.Entries.Count = 0 Then
            Return Color.Gray.ToArgb()
        End If

        ' Valores inferiores al primer tramo conservan el primer color en vez de caer
        ' al color de vacio. Los valores sin tramo asignado conservan el NullColor.
        If value < legend.Entries(0).Key Then Return legend.Entries(0).ColorArgb

        ' Scanning from the last entry down means the first match is the largest threshold not
        ' above the value.
        For i = legend.Entries.Count - 1 To 0 Step -1
            If value >= legend.Entries(i).Key Then Return legend.Entries(i).ColorArgb
        Next

        ' This is reached only when no comparison holds, for example a NaN value, because every
        ' comparison with NaN is false, including the first-entry check.
        Return legend.NullColorArgb

    End Function

    ''' <summary>
    ''' Importa un archivo RMRX directamente sobre un proyecto existente usando
    ''' <see cref="ProyectoGeom"/>. Carga puntos, lineas y superficies respetando
    ''' los campos, bloques y mapeos de color almacenados en el RMRX.
    ''' </summary>
    Public Shared Sub CargarRMRXEnProyecto(proj As ProyectoGeom,
                                       filePath As String,
                                       supAsLin As Boolean,
                                       Optional addE As Double = 0,
                                       Optional addN As Double = 0)

        ' The project and the path are required, and a blank path fails before any progress is
        ' reported.
        If proj Is Nothing Then Throw New ArgumentNullException(NameOf(proj))
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("La ruta del archivo está vacía.", NameOf(filePath))
        End If

        ReportProgress(0, TranslateImporter("Progress.LoadingFile", Path.GetFileName(filePath)))

        ' Parsing failures that the fallback cannot recover come out of this call, so nothing has
        ' been added to the project yet.
        Dim doc As XDocument = LoadRmrxDocument(filePath)

        CargarRMRXDesdeDocumento(proj, doc, supAsLin, addE, addN)

    End Sub

    ''' <summary>
    ''' Tries a normal load first. On an XmlException it re-decodes the bytes as code page 1252 only
    ''' when four conditions all hold: the file does not look like UTF-16, the prolog declares UTF-8
    ''' or no encoding, the bytes are not valid UTF-8, and decoding succeeds. In every other case
    ''' the original exception is rethrown unchanged.
    ''' </summary>
    Private Shared Function LoadRmrxDocument(filePath As String) As XDocument

        ' Algunos exports de Recmin declaran encoding UTF-8, pero guardan CP1252.
        ' Si el XML no es UTF-8 valido, el parser falla antes de crear el proyecto.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)

        Try
            Return XDocument.Load(filePath)
        Catch ex As XmlException
            ' The whole file is read into memory for the checks and for the re-decode.
            Dim bytes = File.ReadAllBytes(filePath)

            ' UTF-16 se considera valido por encoding y requiere parsear el buffer original.
            If bytes.Take(4).Contains(CByte(0)) OrElse
           (bytes.Length >= 2 AndAlso
            ((bytes(0) = 255 AndAlso bytes(1) = 254) OrElse
             (bytes(0) = 254 AndAlso bytes(1) = 255))) Then
                Throw
            End If

            ' Only the first 512 bytes are read as ASCII to find the declared encoding. For
            ' encoding="UTF-8" the group captures UTF-8 and the checks continue, while
            ' "ISO-8859-1" rethrows. When there is no declaration the match fails and the checks
            ' continue.
            Dim prolog = System.Text.RegularExpressions.Regex.Match(
            Text.Encoding.ASCII.GetString(bytes, 0, Math.Min(bytes.Length, 512)),
            "<\?xml\s[^?]*\bencoding\s*=\s*[""']([^""']+)[""']",
            Text.RegularExpressions.RegexOptions.IgnoreCase)

            If prolog.Success AndAlso
           Not String.Equals(prolog.Groups(1).Value, "utf-8",
                             StringComparison.OrdinalIgnoreCase) Then
                Throw
            End If

            ' The second constructor argument makes GetString throw DecoderFallbackException on
            ' invalid byte sequences, instead of silently substituting characters.
            Dim utf8Strict = New Text.UTF8Encoding(False, True)
            Dim hasInvalidUtf8 As Boolean = False
            Try
                utf8Strict.GetString(bytes)
            Catch ex2 As Text.DecoderFallbackException
                hasInvalidUtf8 = True
            End Try

            ' Bytes that are valid UTF-8 mean the XmlException came from the markup itself, so
            ' re-decoding could not help.
            If Not hasInvalidUtf8 Then Throw

            ' The UTF-8 byte-order mark EF BB BF is skipped. Otherwise those three bytes would
            ' become characters ahead of the XML declaration and Parse would reject the text.
            Dim offset As Integer =
            If(bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso
               bytes(1) = &HBB AndAlso bytes(2) = &HBF, 3, 0)
            ' Parsing from a string ignores the encoding named in the prolog, so the utf-8
            ' declaration does not conflict with the 1252 decode.
            Return XDocument.Parse(
            Text.CodePagesEncodingProvider.Instance.GetEncoding(1252).
                GetString(bytes, offset, bytes.Length - offset))
        End Try

    End Function

    ''' <summary>
    ''' Creates a new line group from the node's settings. Each lineGeometry/lines/l element becomes
    ''' one segment built from its first two child elements, and the whole group is then normalized,
    ''' using the node's closed flag.
    ''' </summary>
    Private Shared Sub ImportNode_Line(proj As ProyectoGeom, ns As XNamespace, node As XElement,
                                      groupName As String, visible As Boolean,
                                      colorArgb As Integer, width As Double,
                                      increUtmX As Double, increUtmY As Double,
                                      tx As Double, ty As Double, tz As Double,
                                      addE As Double, addN As Double)

        Dim groupIndex = proj.Lineas.AddGroup(groupName)
        Dim group = proj.Lineas.Groups(groupIndex)
        group.Visible = visible
        group.Active = True
        group.ColorArgb = colorArgb
        group.LineWidth = CInt(width)
        group.ZIncrement = ReadLineSurfaceZIncrement(node)
        ReadBenchedLine(node, group)
        proj.EnsureDrawItem(TipoEntidad.Linea, groupIndex)
        ' Descendants matches l elements at any depth under lines, not only direct children.
        Dim segmentos = node.Descendants(ns + "lineGeometry").
                         Descendants(ns + "lines").
                         Descendants(ns + "l")

        For Each seg In segmentos

            ' Only the first two children count. An l with fewer than two children adds nothing,
            ' and extra children are ignored.
            Dim p1 = seg.Elements().FirstOrDefault()
            Dim p2 = seg.Elements().Skip(1).FirstOrDefault()

            If p1 IsNot Nothing AndAlso p2 IsNot Nothing Then

                ' A named x, y or z child wins, and a positional child (0, 1 or 2) is the
                ' fallback, with 0 last. For example, a point with unnamed children 5, 7, 2 gives
                ' x=5, y=7, z=2.
                Dim x1 = ParseDbl(p1.Element(ns + "x")?.Value, ParseDbl(p1.Elements().ElementAtOrDefault(0)?.Value, 0))
                Dim y1 = ParseDbl(p1.Element(ns + "y")?.Value, ParseDbl(p1.Elements().ElementAtOrDefault(1)?.Value, 0))
                Dim z1 = ParseDbl(p1.Element(ns + "z")?.Value, ParseDbl(p1.Elements().ElementAtOrDefault(2)?.Value, 0))

                Dim x2 = ParseDbl(p2.Element(ns + "x")?.Value, ParseDbl(p2.Elements().ElementAtOrDefault(0)?.Value, 0))
                Dim y2 = ParseDbl(p2.Element(ns + "y")?.Value, ParseDbl(p2.Elements().ElementAtOrDefault(1)?.Value, 0))
                Dim z2 = ParseDbl(p2.Element(ns + "z")?.Value, ParseDbl(p2.Elements().ElementAtOrDefault(2)?.Value, 0))

                ' With x1=1000, increUtmX=500000, addE=500000 and tx=0, the stored X is 1000. Z is
                ' shifted only by tz.
                Dim newSeg As New GarmeRen.LineSegment With {
                    .GroupIndex = groupIndex,
                    .StartPoint = New GarmeRen.Point3D(
                        x1 + increUtmX - addE + tx,
                        y1 + increUtmY - addN + ty,
                        z1 + tz
                    ),
                    .EndPoint = New GarmeRen.Point3D(
                        x2 + increUtmX - addE + tx,
                        y2 + increUtmY - addN + ty,
                        z2 + tz
                    )
                }
                proj.Lineas.Segments.Add(newSeg)
                ' Count has to grow with every appended segment, because normalization removes
                ' exactly StartIndex to StartIndex+Count-1.
                group.Count += 1

            End If

        Next
        ' The closed flag is read from an unqualified attribute first, then from a namespaced
        ' element, and defaults to False.
        NormalizeImportedLineGroup(proj, groupIndex, ParseBool(If(node.Attribute("closed")?.Value, node.Element(ns + "closed")?.Value), False))

    End Sub


    ' ── Importar una superficie ─────────────────────────────────
    Private Shared Sub ImportNode_SurfaceAsLine(proj As ProyectoGeom, ns As XNamespace, node As XElement,
                                            groupName As String, visible As Boolean,
                                            colorArgb As Integer, width As Double,
                                            increUtmX As Double, increUtmY As Double,
                                            tx As Double, ty As Double, tz As Double,
                                            addE As Double, addN As Double)

        ' Imports a surface as a line group. Each surfaceGeometry polyline becomes a chain of
        ' segments between consecutive valid vertices.
        Dim groupIndex = proj.Lineas.AddGroup(groupName)
        Dim group = proj.Lineas.Groups(groupIndex)
        group.Visible = visible
        group.Active = True
        group.ColorArgb = colorArgb
        group.LineWidth = CInt(width)
        group.ZIncrement = ReadLineSurfaceZIncrement(node)
        ReadBenchedLine(node, group)
        proj.EnsureDrawItem(TipoEntidad.Linea, groupIndex)

        Dim polylineThickness = node.Descendants(ns + "surfaceGeometry").Descendants(ns + "polylineThickness").FirstOrDefault()
        If polylineThickness IsNot Nothing Then
            ' A polylineThickness value overrides the node's width, and unparsable text keeps the
            ' current width.
            group.LineWidth = CInt(ParseDbl(polylineThickness.Value, group.LineWidth))
        End If

        Dim polylines = node.Descendants(ns + "surfaceGeometry").Descendants(ns + "polylines").Descendants(ns + "p")
        For Each polyline In polylines

            Dim closed = ParseBool(polyline.Attribute("closed")?.Value, False)
            Dim vertices = polyline.Descendants(ns + "vertices").Elements()
            Dim points As New List(Of GarmeRen.Point3D)()

            For Each vertex In vertices

                Dim xVal As Double
                Dim yVal As Double
                Dim zVal As Double

                ' A vertex is dropped if any coordinate is missing or unparsable. Line import
                ' instead fills missing coordinates with 0.
                Dim xOK As Boolean = TryParseDoubleSeguro(vertex.Element(ns + "x")?.Value, xVal)
                Dim yOK As Boolean = TryParseDoubleSeguro(vertex.Element(ns + "y")?.Value, yVal)
                Dim zOK As Boolean = TryParseDoubleSeguro(vertex.Element(ns + "z")?.Value, zVal)

                If xOK AndAlso yOK AndAlso zOK Then

                    points.Add(New GarmeRen.Point3D(
                    xVal + increUtmX - addE + tx,
                        yVal + increUtmY - addN + ty,
                        zVal + tz))
                End If
            Next

            ' A polyline with fewer than two valid vertices adds no segments. Three valid vertices
            ' give two segments when open and three when closed.
            If points.Count < 2 Then Continue For
            For i = 0 To points.Count - 2
                proj.Lineas.Segments.Add(New GarmeRen.LineSegment With {
                        .GroupIndex = groupIndex,
                        .StartPoint = points(i),
                        .EndPoint = points(i + 1)
                    })
                group.Count += 1
            Next

            If closed AndAlso points.Count >= 2 Then
                proj.Lineas.Segments.Add(New GarmeRen.LineSegment With {
                    .GroupIndex = groupIndex,
                    .StartPoint = points(points.Count - 1),
                    .EndPoint = points(0)
                })
                group.Count += 1
            End If
        Next
        ' Closure is already explicit as a last-to-first segment, so no declared-closed flag is
        ' passed.
        NormalizeImportedLineGroup(proj, groupIndex)

    End Sub

    ' ── Importar una superficie ─────────────────────────────────
    Private Shared Sub ImportNode_Surface(proj As ProyectoGeom, ns As XNamespace, node As XElement,
                                      groupName As String, visible As Boolean,
                                      colorArgb As Integer, width As Double,
                                      increUtmX As Double, increUtmY As Double,
                                      tx As Double, ty As Double, tz As Double,
                                      addE As Double, addN As Double)

        ' Same flow as the line version, but the segments go into the surface manager as
        ' SurfaceSegment with progress reporting, and the benched family is read instead of the
        ' benched line.
        Dim groupIndex = proj.Superficies.AddGroup(groupName, 0)
        Dim group = proj.Superficies.Groups(groupIndex)
        group.Visible = visible
        group.Active = True
        group.RenderFlag = True
        group.ColorArgb = colorArgb
        group.LineWidth = CLng(width)
        group.ZIncrement = ReadLineSurfaceZIncrement(node)
        group.BenchedSurfaceId = ReadBenchedFamily(node)
        proj.EnsureDrawItem(TipoEntidad.Superficie, groupIndex)

        Dim polylineThickness = node.Descendants(ns + "surfaceGeometry").Descendants(ns + "polylineThickness").FirstOrDefault()
        If polylineThickness IsNot Nothing Then
            group.LineWidth = CLng(ParseDbl(polylineThickness.Value, group.LineWidth))
        End If

        Dim polylines = node.Descendants(ns + "surfaceGeometry").Descendants(ns + "polylines").Descendants(ns + "p")
        ' Counting all vertices first walks the polyline elements once more, so that progress can
        ' be given as a percentage.
        Dim totalVertices As Integer = polylines.Descendants(ns + "vertices").Elements().Count()
        Dim importedVertices As Integer = 0
        ReportProgress(0, TranslateImporter("Progress.ReadingSurface", groupName, 0, totalVertices))

        For Each polyline In polylines

            Dim closed = ParseBool(polyline.Attribute("closed")?.Value, False)
            Dim vertices = polyline.Descendants(ns + "vertices").Elements()
            Dim points As New List(Of GarmeRen.Point3D)()

            For Each vertex In vertices
                ' Every vertex is counted, including those dropped for bad coordinates, so the
                ' count stays in step with totalVertices.
                importedVertices += 1
                ' Progress is reported every 10,000 vertices. With 25,000 vertices that means 40%
                ' and then 80%, and Math.Max avoids a division by zero when the count is zero.
                ' Sleep(1) briefly yields the thread after each report.
                If importedVertices Mod 10000 = 0 Then
                    ReportProgress(importedVertices * 100.0 / Math.Max(1, totalVertices),
                                   TranslateImporter("Progress.ReadingSurface", groupName, importedVertices, totalVertices))
                    System.Threading.Thread.Sleep(1)
                End If

                Dim xVal As Double
                Dim yVal As Double
                Dim zVal As Double

                Dim xOK As Boolean = TryParseDoubleSeguro(vertex.Element(ns + "x")?.Value, xVal)
                Dim yOK As Boolean = TryParseDoubleSeguro(vertex.Element(ns + "y")?.Value, yVal)
                Dim zOK As Boolean = TryParseDoubleSeguro(vertex.Element(ns + "z")?.Value, zVal)

                If xOK AndAlso yOK AndAlso zOK Then

                    points.Add(New GarmeRen.Point3D(
                    xVal + increUtmX - addE + tx,
                        yVal + increUtmY - addN + ty,
                        zVal + tz))
                End If
            Next

            If points.Count < 2 Then Continue For
            For i = 0 To points.Count - 2
                proj.Superficies.Segments.Add(New GarmeRen.SurfaceSegment With {
                        .GroupIndex = groupIndex,
                        .StartPoint = points(i),
                        .EndPoint = points(i + 1)
                    })
                group.Count += 1
            Next

            If closed AndAlso points.Count >= 2 Then
                proj.Superficies.Segments.Add(New GarmeRen.SurfaceSegment With {
                    .GroupIndex = groupIndex,
                    .StartPoint = points(points.Count - 1),
                    .EndPoint = points(0)
                })
                group.Count += 1
            End If

        Next
        ' Normalization runs before the final 100% report, so progress reads complete only once
        ' the group has been rebuilt.
        NormalizeImportedSurfaceGroup(proj, groupIndex)
        ReportProgress(100, TranslateImporter("Progress.Completed"))

    End Sub

    ''' <summary>
    ''' Normalizes the group's segments with a tolerance of 0.000001 and replaces its range in the
    ''' shared list with the result. The group's Closed flag is taken from the cleanup result rather
    ''' than from the declared value.
    ''' </summary>
    Private Shared Sub NormalizeImportedLineGroup(project As ProyectoGeom, index As Integer,
                                             Optional declaredClosed As Boolean = False)

        Dim manager = project.Lineas
        Dim group = manager.Groups(index)
        Dim original = manager.GetSegmentsOfGroup(index)
        Dim normalized = GalvaRo.Lines.ImportedLineCleanup.Normalize(original, declaredClosed, 0.000001)

        ' This assumes the group's segments are one contiguous block at StartIndex. Count is reset
        ' so that AddSegmentToGroup can rebuild it from zero.
        manager.Segments.RemoveRange(group.StartIndex, group.Count)
        group.Count = 0
        For Each seg In normalized.Segments
            manager.AddSegmentToGroup(index, seg)
        Next
        group.Closed = normalized.Closed

    End Sub

    ''' <summary>
    ''' Surface segments are converted to endpoint-only LineSegments for the shared cleanup, which
    ''' never treats them as declared closed. SourceIndices then maps each result back to its
    ''' original SurfaceSegment, so that segment's other fields are kept and only its endpoints are
    ''' replaced.
    ''' </summary>
    Private Shared Sub NormalizeImportedSurfaceGroup(project As ProyectoGeom, index As Integer)

        Dim manager = project.Superficies
        Dim group = manager.Groups(index)
        ' ToArray takes a snapshot before RemoveRange deletes the range, because the originals are
        ' still read by index afterwards.
        Dim original = manager.GetSegmentsOfGroup(index).ToArray()
        Dim normalized = GalvaRo.Lines.ImportedLineCleanup.Normalize(
            original.Select(Function(s) New GarmeRen.LineSegment With {
                                .StartPoint = s.StartPoint,
                                .EndPoint = s.EndPoint}), False, 0.000001)

        manager.Segments.RemoveRange(group.StartIndex, group.Count)
        group.Count = 0
        For i = 0 To normalized.Segments.Count - 1
            Dim seg = original(normalized.SourceIndices(i))
            seg.StartPoint = normalized.Segments(i).StartPoint
            seg.EndPoint = normalized.Segments(i).EndPoint
            manager.AddSegmentToGroup(index, seg)
        Next

    End Sub

    ''' <summary>
    ''' ImportPointState gets the first chance at the node. When it returns True the node has been
    ''' handled and no point group is created here. Otherwise each pointCloudGeometry/points/p
    ''' element becomes one point in a new group.
    ''' </summary>
    Private Shared Sub ImportNode_PointCloud(proj As ProyectoGeom, ns As XNamespace, node As XElement,
                                             groupName As String, visible As Boolean, colorArgb As Integer,
                                             increUtmX As Double, increUtmY As Double,
                                             tx As Double, ty As Double, tz As Double,
                                             addE As Double, addN As Double)

        If ImportPointState(proj, ns, node, groupName, visible,
                            increUtmX - addE + tx, increUtmY - addN + ty, tz) Then
            Exit Sub
        End If

        Dim groupIndex = proj.Puntos.AddGroup(groupName)
        Dim group = proj.Puntos.Groups(groupIndex)
        group.Visible = visible
        group.Active = True
        group.ColorArgb = colorArgb
        proj.EnsureDrawItem(TipoEntidad.Punto, groupIndex)

        Dim geometry = node.Element(ns + "pointCloudGeometry")

        If geometry IsNot Nothing Then

            ' Tamaño del punto
            Dim thickness = geometry.Element(ns + "pointThickness")
            If thickness IsNot Nothing Then
                Dim ptSize As Integer
                ' Only a positive whole number replaces the group's point size, so "0" or "2.5"
                ' keep the existing value.
                If Integer.TryParse(thickness.Value.Trim(), ptSize) AndAlso ptSize > 0 Then
                    group.PointSize = ptSize
                End If
            End If

            ' Leer puntos
            Dim pointsContainer = geometry.Element(ns + "points")
            If pointsContainer IsNot Nothing Then

                ' Elements only reads p elements that are direct children of points. A missing
                ' coordinate is passed to ParseDbl with 0 as its fallback.
                For Each p In pointsContainer.Elements(ns + "p")
                    Dim x = ParseDbl(p.Element(ns + "x")?.Value, 0)
                    Dim y = ParseDbl(p.Element(ns + "y")?.Value, 0)
                    Dim z = ParseDbl(p.Element(ns + "z")?.Value, 0)

                    ' Each point copies the group's PointSize as it stands after any thickness
                    ' override.
                    Dim newPt As New GarmeRen.PointEntity With {
                    .GroupIndex = groupIndex,
                    .Position = New GarmeRen.Point3D(x + increUtmX - addE + tx,
                                                           y + increUtmY - addN + ty,
                                                           z + tz),
                    .ColorArgb = 0,
                    .PointSize = group.PointSize,
                    .HasData = False,
                    .DataValue = 0.0F
                }
                    proj.Puntos.AddPointToGroup(groupIndex, newPt)
                Next

            End If

        End If

    End Sub

End Class
