' Saves and restores entity groups as XML nodes when a project is exported or recovered. Line,
' surface and raster groups are rebuilt from serialized snapshots. Drillhole groups are exported
' with a colour legend and an embedded snapshot, and that snapshot is read back on import.
' Triangle texture state is kept as JSON. The shared RecoveryWriter.Value switches behaviour: when
' it is set, drillholes are streamed instead of built as XML, progress events are suppressed and
' texture layers are not regenerated. Every import appends the group first, with StartIndex at the
' end of the project's item list and Count at zero, then adds the items and finally calls
' EnsureDrawItem.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Threading
Imports QuavaRex.Display
Imports QuavaRex.Labels
Imports RMFreeCore.Localization
Imports RMFreeCore.TypeConversionExtensions
Imports GarmeRen

Partial Public Class RecMinImporter

    Public Shared Property AddE As Double
    Public Shared Property AddN As Double
    Public Shared Property DefaultDelimiter As Char

    ''' <summary>
    ''' Rebuilds one recovery node of the given kind and shifts its geometry by (dx, dy, dz); a kind
    ''' outside the three cases adds nothing.
    ''' </summary>
    Private Shared Sub ImportRecoveryEntityNode(project As ProyectoGeom, ns As XNamespace, node As XElement, kind As String, dx As Double, dy As Double, dz As Double)
        ' Shifts a point by the offset, so (10, 20, 5) with offset (100, 0, -2) becomes (110, 20,
        ' 3).
        Dim Transform = Function(point As Point3D) New Point3D With {
    .X = point.X + dx,
    .Y = point.Y + dy,
    .Z = point.Z + dz}
        Select Case kind
            Case "recoverylines"
                Dim snapshot = EntityNodeSnapshotCodec.Read(Of LineGroup, LineSegment)(node.Element(EntityState + "lines").Value)
                Dim Group = snapshot.Group
                ' idx is read before Add, so it is the index the group receives. The saved
                ' StartIndex and Count describe the source project's lists, so they are reset here
                ' and the segments are appended again through AddSegmentToGroup.
                Dim idx = project.Lineas.Groups.Count
                Group.StartIndex = project.Lineas.Segments.Count
                Group.Count = 0
                project.Lineas.Groups.Add(Group)
                For Each segment In snapshot.Items
                    segment.StartPoint = Transform(segment.StartPoint)
                    segment.EndPoint = Transform(segment.EndPoint)
                    project.Lineas.AddSegmentToGroup(idx, segment)
                Next
                ' Runs only after every segment is in the group.
                project.EnsureDrawItem(TipoEntidad.Linea, idx)
            Case "recoverysurfaces"
                Dim snapshot = EntityNodeSnapshotCodec.Read(Of SurfaceGroup, SurfaceSegment)(node.Element(EntityState + "surfaces").Value)
                Dim Group = snapshot.Group
                Dim idx = project.Superficies.Groups.Count
                Group.StartIndex = project.Superficies.Segments.Count
                Group.Count = 0
                project.Superficies.Groups.Add(Group)
                For Each segment In snapshot.Items
                    segment.StartPoint = Transform(segment.StartPoint)
                    segment.EndPoint = Transform(segment.EndPoint)
                    project.Superficies.AddSegmentToGroup(idx, segment)
                Next
                project.EnsureDrawItem(TipoEntidad.Superficie, idx)
            Case "recoveryraster"
                Dim snapshot = EntityNodeSnapshotCodec.Read(Of RasterImageGroup, RasterImageEntity)(node.Element(EntityState + "rasters").Value)
                Dim Group = snapshot.Group
                Dim idx = project.Rasters.Groups.Count
                Group.StartIndex = project.Rasters.Images.Count
                Group.Count = 0
                project.Rasters.Groups.Add(Group)
                For Each image In snapshot.Items
                    ' Only GT0 and GT3 receive dx and dy; dz is never applied to images.
                    image.GT0 += dx
                    image.GT3 += dy
                    project.Rasters.AddImageToGroup(idx, image)
                Next
                project.EnsureDrawItem(TipoEntidad.Imagen, idx)
        End Select
    End Sub

    ''' <summary>
    ''' Exports each drillhole group that DebeExportarGrupo accepts as one node. nextId is ByRef and
    ''' advances once per exported group, so the caller keeps numbering after this call.
    ''' </summary>
    Private Shared Sub ExportSondeos(project As ProyectoGeom, ns As XNamespace, children As XElement, ByRef nextId As Integer, mode As RecMinImporter.RMRXExportMode, selection As HashSet(Of EntityRef))
        For g = 0 To project.Sondeos.Groups.Count - 1
            Dim group = project.Sondeos.Groups(g)
            If Not DebeExportarGrupo(TipoEntidad.Sondeo, g, group, mode, selection) Then Continue For
            ' With a recovery writer, pending children are flushed first to keep node order, then
            ' the holes are streamed and the XML built below is skipped.
            If RecoveryWriter.Value IsNot Nothing Then
                FlushRecoveryChildren(children)
                StreamRecoverySondeos(ns, group, project.Sondeos.GetSondeosOfGroup(g), nextId)
                nextId += 1
                Continue For
            End If

            If RecoveryWriter.Value Is Nothing Then ProyectoGeom.RememberSondeoTableSource(group)
            Dim sondeos = project.Sondeos.GetSondeosOfGroup(g).ToList()
            ' Requires children to belong to a document whose root has a resources element.
            Dim resources = children.Document.Root.Element(ns + "resources")
            ' Embeds nextId in the legend name, so id 7 gives "RecMin lithology 7". The model's
            ' lithologyColourLegend refers to the legend by this name.
            Dim legendName = $"RecMin lithology {nextId.ToString(CultureInfo.InvariantCulture)}"
            Dim lithoLegend = New XElement(ns + "AlphanumericColourLegend", New XAttribute("name", legendName), New XAttribute("mode", "fixed"))
            ' Adds one Colour entry per distinct Valor across all holes; when a value repeats, the
            ' colour of the first lithology found is used.
            For Each lithology In sondeos.SelectMany(Function(sondeo) sondeo.Lithologias).GroupBy(Function(item) item.Valor).Select(Function(item) item.First())
                lithoLegend.Add(New XElement(ns + "Colour", New XAttribute("key", lithology.Valor), ArgbToRgba(lithology.ColorArgb)))
            Next
            resources.Add(lithoLegend)

            Dim drillholes = New XElement(ns + "drillholes")
            For Each sondeo In sondeos
                Dim data = New XElement(ns + "data")
                Dim deviations = sondeo.Desviaciones
                ' With at least two 3D points, the survey is rebuilt from the polyline and the
                ' stored Desviaciones are ignored. Azimuth comes from atan2(dx, dy), so it is
                ' measured from +Y toward +X and normalized to 0–360. Inclination is positive
                ' upward. For example, (0,0,0)→(0,10,-10) gives azimuth 0, inclination -45 and
                ' length about 14.14. Zero-length segments are skipped and do not advance the
                ' distance.
                If sondeo.Puntos3D.Count >= 2 Then
                    deviations = New List(Of SondeoDesviacion)()
                    Dim distance = 0.0R
                    For i = 1 To sondeo.Puntos3D.Count - 1
                        Dim previous = sondeo.Puntos3D(i - 1)
                        Dim current = sondeo.Puntos3D(i)
                        Dim dxSurvey = current.X - previous.X
                        Dim dySurvey = current.Y - previous.Y
                        Dim dzSurvey = current.Z - previous.Z
                        Dim length = Math.Sqrt(dxSurvey * dxSurvey + dySurvey * dySurvey + dzSurvey * dzSurvey)
                        If length <= 0 Then Continue For
                        deviations.Add(New SondeoDesviacion() With {.Distancia = distance, .Azimut = (Math.Atan2(dxSurvey, dySurvey) * 180 / Math.PI + 360) Mod 360, .Inclinacion = Math.Atan2(dzSurvey, Math.Sqrt(dxSurvey * dxSurvey + dySurvey * dySurvey)) * 180 / Math.PI})
                        distance += length
                    Next
                    ' Closes the survey with a station at the total length that repeats the last
                    ' direction, so the hole's end depth is written out.
                    If deviations.Count > 0 Then deviations.Add(New SondeoDesviacion() With {.Distancia = distance, .Azimut = deviations.Last().Azimut, .Inclinacion = deviations.Last().Inclinacion})
                End If
                For Each deviation In deviations
                    ' Angles are stored in degrees and written in radians, so -45 becomes about
                    ' -0.785.
                    data.Add(New XElement(ns + "d", New XElement(ns + "distance", deviation.Distancia), New XElement(ns + "slant", deviation.Inclinacion * Math.PI / 180.0R), New XElement(ns + "direction", deviation.Azimut * Math.PI / 180.0R)))
                Next

                Dim lithologies = New XElement(ns + "drillholeLithologies")
                For Each lithology In sondeo.Lithologias
                    lithologies.Add(New XElement(ns + "drillholeLithology", New XElement(ns + "fraction", New XElement(ns + "from", lithology.Desde), New XElement(ns + "to", lithology.Hasta), New XElement(ns + "value", lithology.Valor))))
                Next
                Dim samples = New XElement(ns + "drillholeSamples")
                For Each interval In sondeo.Assays
                    Dim values = New XElement(ns + "values")
                    For Each value In interval.Valores
                        ' Values that are null, DBNull, or whose field index falls outside
                        ' AssayFields are dropped. Strings become stringValue and every other type
                        ' becomes floatingPointValue, written with the invariant culture.
                        If value.Value Is Nothing OrElse Convert.IsDBNull(value.Value) OrElse value.FieldIndex < 0 OrElse value.FieldIndex >= group.AssayFields.Count Then Continue For
                        Dim tag = If(TypeOf value.Value Is String, "stringValue", "floatingPointValue")
                        values.Add(New XElement(ns + tag, New XAttribute("tag", group.AssayFields(value.FieldIndex).Name), Convert.ToString(value.Value, CultureInfo.InvariantCulture)))
                    Next
                    samples.Add(New XElement(ns + "drillholeSample", New XElement(ns + "fraction", New XElement(ns + "from", interval.Desde), New XElement(ns + "to", interval.Hasta), values)))
                Next

                drillholes.Add(New XElement(ns + "drillholeData", New XAttribute("id", sondeo.Id), New XAttribute("name", sondeo.Nombre), New XElement(ns + "drillholePolyline", New XElement(ns + "origin", New XElement(ns + "x", sondeo.X0), New XElement(ns + "y", sondeo.Y0), New XElement(ns + "z", sondeo.Z0)), data), lithologies, samples))
            Next
            Dim availableFields = New XElement(ns + "availableFields")
            For Each field In group.AssayFields
                availableFields.Add(New XElement(ns + "availableField", New XElement(ns + "name", field.Name)))
            Next
            ' The model carries both the readable drillholeSnapshot and the version-1
            ' SondeoExtension state; ImportSondeoSnapshot reads only the latter.
            Dim model = New XElement(ns + "drillholeModel", availableFields, New XElement(ns + "lithologyColourLegend", legendName), New XElement(ns + "drillholeSnapshot", drillholes), New XElement(SondeoExtension + "state", New XAttribute("version", 1), SondeoSnapshotCodec.Write(group, sondeos)))
            children.Add(New XElement(ns + "node", New XAttribute("id", nextId), New XAttribute("name", group.Name), New XAttribute("type", "drillholes"), New XElement(ns + "colour", ArgbToRgba(group.ColorArgb)), New XElement(ns + "visible", group.Visible), New XElement(ns + "active", group.Active), New XElement(ns + "transform"), model))
            nextId += 1
            ' Flushes after each group, so with streaming output the built nodes do not pile up.
            FlushRecoveryChildren(children)
        Next
    End Sub

    ''' <summary>
    ''' Returns False without touching the project when the state element is absent or its version
    ''' is not "1". Name and visibility come from the parameters, Active is parsed from the node
    ''' with the snapshot's value as fallback, and Deleted is cleared.
    ''' </summary>
    Private Shared Function ImportSondeoSnapshot(project As ProyectoGeom, ns As XNamespace, node As XElement, name As String, visible As Boolean, dx As Double, dy As Double, dz As Double) As Boolean
        Dim state = node.Element(ns + "drillholeModel")?.Element(SondeoExtension + "state")
        If state Is Nothing Then Return False
        If CStr(state.Attribute("version")) <> "1" Then Return False

        Dim snapshot = SondeoSnapshotCodec.Read(state.Value)
        Dim group = snapshot.Group
        group.Name = name
        group.Visible = visible
        group.Active = ParseBool(node.Element(ns + "active")?.Value, group.Active)
        group.Deleted = False
        ' Points the group at the end of the shared hole list with zero count before the holes are
        ' appended.
        group.StartIndex = project.Sondeos.Sondeos.Count
        group.Count = 0
        ProyectoGeom.RestoreSondeoTableSource(group)

        Dim groupIndex = project.Sondeos.Groups.Count
        project.Sondeos.Groups.Add(group)

        Dim Transform = Function(point As Point3D) New Point3D With {
    .X = point.X + dx,
    .Y = point.Y + dy,
    .Z = point.Z + dz}

        ' Shifts the collar, the 3D points and the endpoints of lithology, zone and assay
        ' intervals; Desviaciones hold only distances and angles, so they stay as they are.
        For Each sondeo In snapshot.Holes
            sondeo.X0 += dx
            sondeo.Y0 += dy
            sondeo.Z0 += dz
            sondeo.Puntos3D = sondeo.Puntos3D.Select(Transform).ToList()
            For Each interval In sondeo.Lithologias.Concat(sondeo.Zonas)
                interval.PuntoInicio = Transform(interval.PuntoInicio)
                interval.PuntoFin = Transform(interval.PuntoFin)
            Next
            For Each interval In sondeo.Assays
                interval.PuntoInicio = Transform(interval.PuntoInicio)
                interval.PuntoFin = Transform(interval.PuntoFin)
            Next
            project.Sondeos.AddSondeoToGroup(groupIndex, sondeo)
        Next
        project.EnsureDrawItem(TipoEntidad.Sondeo, groupIndex)
        Return True
    End Function

    ''' <summary>
    ''' Writes the natural texture only when the catalog reports it available. Each non-null layer
    ''' is paired with a clone of the loaded raster that has the same path, so the import side can
    ''' re-create an image that is missing.
    ''' </summary>
    Private Shared Sub WriteTriangleTextureState(node As XElement, project As ProyectoGeom, group As TriangleGroup)
        If NaturalTextureCatalog.IsAvailable(group.NaturalTexture) Then
            node.Add(New XElement(EntityState + "naturalTexture", New XAttribute("version", 1), JsonSerializer.Serialize(group.NaturalTexture, CType(Nothing, JsonSerializerOptions))))
        End If

        Dim sourceLayers = group.TextureLayers
        ' Without a writer, layers are regenerated through EnsureTextureLayers. With a writer, the
        ' existing layers are used, or one layer is built from the single-raster fields with
        ' opacity clamped to 0–1 (1.4 becomes 1).
        If RecoveryWriter.Value Is Nothing Then
            group.EnsureTextureLayers()
            sourceLayers = group.TextureLayers
        ElseIf sourceLayers Is Nothing OrElse sourceLayers.Count = 0 Then
            sourceLayers = New List(Of TriangleTextureLayer)()
            If Not String.IsNullOrWhiteSpace(group.TextureRasterPath) Then
                sourceLayers.Add(New TriangleTextureLayer() With {.RasterPath = group.TextureRasterPath, .Visible = True, .Opacity = Clamp(group.TextureOpacity, 0.0R, 1.0R), .Order = 0})
            End If
        End If
        If sourceLayers.Count = 0 Then Return
        Dim layers = (From layer In sourceLayers
                      Where layer IsNot Nothing
                      Select New SavedTriangleTexture With {.Layer = layer, .Raster = CloneTextureRaster(project, layer)}).ToArray()
        node.Add(New XElement(EntityState + "textures", New XAttribute("version", 1), JsonSerializer.Serialize(layers, TextureJsonOptions)))
    End Sub

    ''' <summary>A copy of the loaded image the layer drapes, or Nothing when none is loaded.</summary>
    Private Shared Function CloneTextureRaster(project As ProyectoGeom, layer As TriangleTextureLayer) As RasterImageEntity
        ' Matches on exact FilePath and clones the first hit.
        Return project.Rasters.Images.FirstOrDefault(Function(image) image.FilePath = layer.RasterPath)?.Clone()
    End Function

    ''' <summary>
    ''' Restores the natural texture when its version is "1" and the catalog still offers it, then
    ''' appends the saved texture layers to the group.
    ''' </summary>
    Private Shared Sub ImportTriangleTextureState(node As XElement, project As ProyectoGeom, group As TriangleGroup, dx As Double, dy As Double, Optional restoreRasters As Boolean = True)
        Dim naturalTexture = node.Element(EntityState + "naturalTexture")
        If naturalTexture IsNot Nothing AndAlso CStr(naturalTexture.Attribute("version")) = "1" Then
            Dim restoredTexture = JsonSerializer.Deserialize(Of NaturalTextureDefinition)(naturalTexture.Value, CType(Nothing, JsonSerializerOptions))
            If NaturalTextureCatalog.IsAvailable(restoredTexture) Then group.NaturalTexture = restoredTexture
        End If

        Dim texturesNode = node.Element(EntityState + "textures")
        If texturesNode Is Nothing OrElse CStr(texturesNode.Attribute("version")) <> "1" Then Return
        Dim layers = JsonSerializer.Deserialize(Of SavedTriangleTexture())(texturesNode.Value, TextureJsonOptions)
        If layers Is Nothing Then Return

        For Each savedLayer In layers
            ' Layers with no raster path are ignored. Other layers are kept even when their image
            ' is not restored below.
            If savedLayer Is Nothing OrElse savedLayer.Layer Is Nothing OrElse String.IsNullOrWhiteSpace(savedLayer.Layer.RasterPath) Then Continue For
            group.TextureLayers.Add(savedLayer.Layer)
            ' A raster is re-created only when restoreRasters is on, the layer carries one, and no
            ' loaded image already has that path, which avoids duplicate images.
            If Not restoreRasters OrElse savedLayer.Raster Is Nothing OrElse project.Rasters.Images.Any(Function(image) image.FilePath = savedLayer.Layer.RasterPath) Then
                Continue For
            End If
            Dim raster = savedLayer.Raster
            raster.FilePath = savedLayer.Layer.RasterPath
            raster.GT0 += dx
            raster.GT3 += dy
            ' A restored raster goes into a new hidden group named after its file, shifted by dx
            ' and dy only.
            raster.Visible = False
            Dim rasterGroupIndex = project.Rasters.AddGroup(Path.GetFileNameWithoutExtension(raster.FilePath))
            project.Rasters.Groups(rasterGroupIndex).Visible = False
            project.Rasters.AddImageToGroup(rasterGroupIndex, raster)
        Next

        ' Mirrors the first entry of TextureLayers into the single-texture fields; that entry may
        ' be a layer that was in the list before this call.
        If group.TextureLayers.Count > 0 Then
            group.UsesTexture = True
            group.TextureRasterPath = group.TextureLayers(0).RasterPath
            group.TextureOpacity = group.TextureLayers(0).Opacity
        End If
    End Sub

    ''' <summary>
    ''' Runs RecoveryCheckpoint on every call, but raises ProgressChanged only when no recovery
    ''' writer is active.
    ''' </summary>
    Private Shared Sub ReportProgress(percent As Double, message As String)
        RecoveryCheckpoint()
        If RecoveryWriter.Value IsNot Nothing Then Exit Sub
        RaiseEvent ProgressChanged(New ImportProgress() With {.Percent = percent, .Message = message})
    End Sub

    Public Shared Function HayDatosRecMinEnClipboard() As Boolean
        ' RegisterClipboardFormat returns the same id for the same name, so the check finds data
        ' placed under this format name.
        Dim formatId As Integer = ClipboardNative.RegisterClipboardFormat("RecMin clipboard data")
        ' Reports False when the clipboard cannot be opened; once it is open, the Finally block
        ' always closes it.
        If Not ClipboardWin32.OpenClipboard(IntPtr.Zero) Then Return False
        Try
            Return ClipboardWin32.IsClipboardFormatAvailable(formatId)
        Finally
            ClipboardWin32.CloseClipboard()
        End Try
    End Function

    Private Shared Function TranslateImporter(key As String, ParamArray arguments As Object()) As String
        ' Looks up the key in the RecMinImporter section and formats it with the given arguments.
        Return LocalizationService.T(NameOf(RecMinImporter), key, arguments)
    End Function

End Class
