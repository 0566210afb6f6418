' Builds the RMRX scene XML for a project and reads colour legends back out of an RMRX document's
' resources section. ConstruirRMRXDocumento writes the fixed header sections and a world node,
' then walks surfaces, lines, points, triangulations and blocks in that order. Each group is
' filtered by DebeExportarGrupo and handed to a per-kind Add*Node builder. Every builder shares
' one nextNodeId counter passed ByRef. When RecoveryWriter.Value is set, the builders stream each
' group through the recovery writer instead of building the full XML, and FlushRecoveryChildren
' runs after each group; BeginRecoveryDocument and EndRecoveryDocument bracket that work.
Imports System.Globalization
Imports System.Threading
Imports GarmeRen

Partial Public Class RecMinImporter

#Region "Lectura de leyendas"

    ''' <summary>
    ''' Legend names are matched case-insensitively, so a second legend whose name differs only in
    ''' case replaces the first. Legends without a usable name are dropped.
    ''' </summary>
    Private Shared Function LeerLeyendasAlfanumericasRMRX(doc As XDocument,
                                                          ns As XNamespace) As Dictionary(Of String, RmrxAlphaLegend)
        Dim resultado As New Dictionary(Of String, RmrxAlphaLegend)(StringComparer.OrdinalIgnoreCase)
        ' A document with no root, or a root with no resources child in the namespace, gives an
        ' empty dictionary rather than an error.
        Dim resourcesElem = doc.Root?.Element(ns + "resources")
        If resourcesElem Is Nothing Then Return resultado

        ' Only direct children with this exact namespaced name are read, so an
        ' AlphanumericColourLegend in another namespace is ignored here.
        For Each alphaElem In resourcesElem.Elements(ns + "AlphanumericColourLegend")
            Dim nombre = If(alphaElem.Attribute("name")?.Value, "").Trim()
            If String.IsNullOrWhiteSpace(nombre) Then Continue For

            Dim legend As New RmrxAlphaLegend() With {
                .Name = nombre,
                .Mode = If(alphaElem.Attribute("mode")?.Value, "").Trim(),
                .NullColorArgb = Color.Gray.ToArgb()
            }
            ' The null colour is settled before the entries are read because it is the fallback
            ' for each entry whose colour text fails to parse.
            Dim nullColourElem = alphaElem.Element(ns + "NullColour")
            If nullColourElem IsNot Nothing Then
                legend.NullColorArgb = ParseRgbaToArgb(nullColourElem.Value, Color.Gray.ToArgb())
            End If

            For Each colourElem In alphaElem.Elements(ns + "Colour")
                Dim keyValue = If(colourElem.Attribute("key")?.Value, "").Trim()
                If String.IsNullOrWhiteSpace(keyValue) Then Continue For
                ' A repeated key overwrites the earlier entry through the indexer. A badly
                ' formatted colour therefore shows up as the null colour, not as gray.
                legend.Entries(keyValue) = ParseRgbaToArgb(colourElem.Value, legend.NullColorArgb)
            Next

            ' Two legends with the same name: the later one in document order wins.
            resultado(nombre) = legend
        Next

        Return resultado
    End Function

#End Region

    ' ═══════════════════════════════════════════════════════════════════════════
    '  COPIAR SELECCIÓN AL PORTAPAPELES (RMRX)
    '  Copia solo las entidades seleccionadas (EntityRef) como RMRX.
    ' ═══════════════════════════════════════════════════════════════════════════
    ''' <summary>
    ''' Genera RMRX con solo las entidades indicadas y lo copia al portapapeles.
    ''' </summary>
    Public Shared Sub CopiarSeleccionAlPortapapeles(proj As ProyectoGeom,
                                                    refs As List(Of EntityRef))
        ' A null project, a null list or an empty list leaves the clipboard untouched.
        If proj Is Nothing OrElse refs Is Nothing OrElse refs.Count = 0 Then Return
        ' The set gives DebeExportarGrupo fast Contains lookups and collapses duplicate
        ' references; matching relies on EntityRef's own equality.
        Dim selSet As New HashSet(Of EntityRef)(refs)
        Dim doc = GenerarRMRXDocumento(proj, RMRXExportMode.SelectionOnly, selSet)
        WriteRmrxClipboard(doc)
    End Sub

    ' ═══════════════════════════════════════════════════════════════════════════
    '  FASE 3 — GENERACIÓN DEL RMRX
    ' ═══════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' Genera el RMRX Document completo listo para guardar.
    ''' </summary>
    Public Shared Function GenerarRMRXDocumento(proj As ProyectoGeom,
                                                Optional mode As RMRXExportMode = RMRXExportMode.VisibleOnly,
                                                Optional selection As HashSet(Of EntityRef) = Nothing) As XDocument
        ' Without arguments, only groups that are both visible and active are exported.
        Return ConstruirRMRXDocumento(proj, mode, selection)
    End Function


    ''' <summary>Indica si un grupo debe exportarse según el modo.</summary>
    Private Shared Function DebeExportarGrupo(tipo As TipoEntidad,
                                              gi As Integer,
                                              grp As IEntityGroup,
                                              mode As RMRXExportMode,
                                              selection As HashSet(Of EntityRef)) As Boolean
        ' Deleted groups are excluded in every mode, AllExceptDeleted included.
        If grp Is Nothing OrElse grp.Deleted Then Return False

        Select Case mode
            Case RMRXExportMode.VisibleOnly
                ' A group that is visible but inactive, or active but hidden, is skipped in this
                ' mode.
                Return grp.Visible AndAlso grp.Active
            Case RMRXExportMode.AllExceptDeleted
                Return True
            Case RMRXExportMode.SelectionOnly
                If selection Is Nothing Then Return False
                ' The probe carries only Tipo and GroupIndex, so a selected reference hits only if
                ' it equals a reference built from those two values. A null selection exports
                ' nothing.
                Return selection.Contains(New EntityRef() With {.Tipo = tipo, .GroupIndex = gi})
            Case Else
                ' An unrecognised mode exports nothing.
                Return False
        End Select
    End Function

#Region "Lectura de leyendas numéricas"

    ''' <summary>
    ''' Unlike the alphanumeric reader, legends are found by lower-cased local name, so the
    ''' namespace and the case of the element name do not matter here. Their NullColour and Colour
    ''' children must still be in the namespace.
    ''' </summary>
    Private Shared Function LeerLeyendasRMRX(doc As XDocument,
                                             ns As XNamespace) As Dictionary(Of String, RmrxNumericLegend)
        Dim resultado As New Dictionary(Of String, RmrxNumericLegend)(StringComparer.OrdinalIgnoreCase)
        Dim resourcesElem = doc.Root?.Element(ns + "resources")
        If resourcesElem Is Nothing Then Return resultado

        For Each childElem In resourcesElem.Elements()
            Select Case childElem.Name.LocalName.ToLowerInvariant()
                Case "numericcolourlegend"
                    Dim nombre = If(childElem.Attribute("name")?.Value, "").Trim()
                    If String.IsNullOrWhiteSpace(nombre) Then Continue For
                    Dim legend As New RmrxNumericLegend() With {
                        .Name = nombre,
                        .Mode = If(childElem.Attribute("mode")?.Value, "").Trim(),
                        .NullColorArgb = Color.Gray.ToArgb()
                    }
                    Dim nullColourElem = childElem.Element(ns + "NullColour")
                    If nullColourElem IsNot Nothing Then
                        legend.NullColorArgb = ParseRgbaToArgb(nullColourElem.Value, Color.Gray.ToArgb())
                    End If
                    For Each colourElem In childElem.Elements(ns + "Colour")
                        Dim keyStr = colourElem.Attribute("key")?.Value
                        Dim keyVal As Double
                        ' Keys are parsed with the invariant culture: "2.5" is read, "2,5" fails
                        ' and the entry is skipped. A missing key attribute gives Nothing, which
                        ' TryParse also rejects.
                        If Not Double.TryParse(keyStr, NumberStyles.Float, CultureInfo.InvariantCulture, keyVal) Then Continue For
                        ' Here an unparsable colour falls back to gray, not to the legend's null
                        ' colour as in the alphanumeric reader.
                        Dim argb = ParseRgbaToArgb(colourElem.Value, Color.Gray.ToArgb())
                        legend.Entries.Add(New RmrxNumericLegendEntry() With {.Key = keyVal, .ColorArgb = argb})
                    Next
                    ' Entries are sorted ascending by key, so keys 10, 2.5, 7 in the file become
                    ' 2.5, 7, 10. OrderBy is stable, so equal keys keep their document order.
                    legend.Entries = legend.Entries.OrderBy(Function(x) x.Key).ToList()
                    resultado(nombre) = legend
            End Select
        Next

        Return resultado
    End Function

#End Region

#Region "Construcción del RMRX Document"

    Private Shared Function ConstruirRMRXDocumento(proj As ProyectoGeom,
                                                    mode As RMRXExportMode,
                                                    selection As HashSet(Of EntityRef)) As XDocument

        ' A null project throws here, whereas CopiarSeleccionAlPortapapeles returns quietly on
        ' null input.
        If proj Is Nothing Then Throw New ArgumentNullException(NameOf(proj))

        ' Scene elements use this namespace; the lossless snapshot elements written by the
        ' builders use EntityState instead.
        Dim ns As XNamespace = "http://lanritra.es/recminpro/xml/rmrx/namespace"

        Dim root = New XElement(ns + "recMinScene", New XAttribute("version", "1.0"))
        Dim doc = New XDocument(New XDeclaration("1.0", "UTF-8", "yes"), root)

        root.Add(New XElement(ns + "metadata",
            New XElement(ns + "creationTime", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)),
            New XElement(ns + "lastModificationTime", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture)),
            New XElement(ns + "creator", "RecMin"),
            New XElement(ns + "author", String.Empty),
            New XElement(ns + "copyright", String.Empty),
            New XElement(ns + "description", String.Empty)))

        ' Anything this appends to root lands between metadata and georeference in the output
        ' order.
        ExportProjectDeposit(proj, root, mode)

        ' The georeference is always written with fixed values: zone 29, northern hemisphere and
        ' zero offsets.
        root.Add(New XElement(ns + "georeference",
                   New XAttribute("type", "utmLocation"),
                   New XAttribute("mutable", "true"),
                   New XElement(ns + "utmLocation",
                       New XElement(ns + "zone", 29),
                       New XElement(ns + "hemisphere", "N"),
                       New XElement(ns + "easting", 0),
                       New XElement(ns + "northing", 0),
                       New XElement(ns + "altitude", 0))))

        ' The resources element is added empty in this method, so the legends read by the readers
        ' above are not written back from here.
        root.Add(New XElement(ns + "resources"))

        root.Add(New XElement(ns + "timing",
            New XAttribute("enabled", "false"),
            New XAttribute("mode", "static")))

        root.Add(New XElement(ns + "viewConfiguration",
            New XElement(ns + "view",
                New XAttribute("id", "1"),
                New XElement(ns + "widgets"))))

        ' Every entity node, from each builder and export step below, goes under this container
        ' inside the world node, which takes id 1.
        Dim rootChildNodes = New XElement(ns + "childNodes")
        root.Add(New XElement(ns + "node",
            New XAttribute("id", 1),
            New XAttribute("name", TranslateImporter("Export.WorldNodeName")),
            New XAttribute("type", "dummy"),
            New XElement(ns + "colour", ArgbToRgba(Color.Black.ToArgb())),
            New XElement(ns + "visible", True),
            New XElement(ns + "active", True),
            New XElement(ns + "label",
                New XElement(ns + "labelVisibility", False)),
            New XElement(ns + "transform"),
            rootChildNodes))
        ' Recovery output is opened only after the world node exists and before any entity is
        ' added; EndRecoveryDocument closes it after the last raster.
        BeginRecoveryDocument(root, rootChildNodes)

        ' Ids start at 2 because the world node holds 1. Each builder increments the counter
        ' through ByRef, so ids stay unique across all kinds.
        Dim nextNodeId As Integer = 2

        ' The total counts every group, skipped ones included, while procesados counts only
        ' exported ones. With 4 groups of which 2 are exported, the bar peaks at 50.
        Dim totalGroups As Integer = proj.Superficies.Groups.Count
        Dim procesados As Integer = 0
        ' Each entity kind restarts the progress report at 0.
        ReportProgress(0, TranslateImporter("Progress.SavingProject", proj.Nombre, 0, totalGroups))
        For gi As Integer = 0 To proj.Superficies.Groups.Count - 1
            Dim grp = proj.Superficies.Groups(gi)
            If Not DebeExportarGrupo(TipoEntidad.Superficie, gi, grp, mode, selection) Then Continue For
            procesados += 1
            ReportProgress(procesados * 100.0 / Math.Max(1, totalGroups), TranslateImporter("Progress.SavingSurfaces", grp.Name, procesados, totalGroups))
            ' Yields the thread for about a millisecond per exported group; the block loop below
            ' does not do this.
            System.Threading.Thread.Sleep(1)
            AddSurfaceNode(ns, proj, gi, rootChildNodes, nextNodeId)
            ' Flushing after each group hands the finished children to the recovery writer, if
            ' there is one, before the next group is built.
            FlushRecoveryChildren(rootChildNodes)
        Next

        totalGroups = proj.Lineas.Groups.Count
        procesados = 0
        ReportProgress(0, TranslateImporter("Progress.SavingProject", proj.Nombre, 0, totalGroups))
        For gi As Integer = 0 To proj.Lineas.Groups.Count - 1
            Dim grp = proj.Lineas.Groups(gi)
            If Not DebeExportarGrupo(TipoEntidad.Linea, gi, grp, mode, selection) Then Continue For
            procesados += 1
            ReportProgress(procesados * 100.0 / Math.Max(1, totalGroups), TranslateImporter("Progress.SavingLines", grp.Name, procesados, totalGroups))
            System.Threading.Thread.Sleep(1)
            AddLineNode(ns, proj, gi, rootChildNodes, nextNodeId)
            FlushRecoveryChildren(rootChildNodes)
        Next

        totalGroups = proj.Puntos.Groups.Count
        procesados = 0
        ReportProgress(0, TranslateImporter("Progress.SavingProject", proj.Nombre, 0, totalGroups))
        For gi As Integer = 0 To proj.Puntos.Groups.Count - 1
            Dim grp = proj.Puntos.Groups(gi)
            If Not DebeExportarGrupo(TipoEntidad.Punto, gi, grp, mode, selection) Then Continue For
            procesados += 1
            ReportProgress(procesados * 100.0 / Math.Max(1, totalGroups), TranslateImporter("Progress.SavingPoints", grp.Name, procesados, totalGroups))
            System.Threading.Thread.Sleep(1)
            AddPointNode(ns, proj, gi, rootChildNodes, nextNodeId)
            FlushRecoveryChildren(rootChildNodes)
        Next

        totalGroups = proj.Triangulos.Groups.Count
        procesados = 0
        ReportProgress(0, TranslateImporter("Progress.SavingProject", proj.Nombre, 0, totalGroups))
        For gi As Integer = 0 To proj.Triangulos.Groups.Count - 1
            Dim grp = proj.Triangulos.Groups(gi)
            If Not DebeExportarGrupo(TipoEntidad.Triangulo, gi, grp, mode, selection) Then Continue For
            procesados += 1
            ReportProgress(procesados * 100.0 / Math.Max(1, totalGroups), TranslateImporter("Progress.SavingTriangulations", grp.Name, procesados, totalGroups))
            System.Threading.Thread.Sleep(1)
            AddMeshNode(ns, proj, gi, rootChildNodes, nextNodeId)
            FlushRecoveryChildren(rootChildNodes)
        Next

        ' Blocks get no reset-to-zero progress report before their loop.
        totalGroups = proj.Bloques.Groups.Count
        procesados = 0
        For gi As Integer = 0 To proj.Bloques.Groups.Count - 1
            Dim grp = proj.Bloques.Groups(gi)
            If Not DebeExportarGrupo(TipoEntidad.Bloque, gi, grp, mode, selection) Then Continue For
            procesados += 1
            ReportProgress(procesados * 100.0 / Math.Max(1, totalGroups), TranslateImporter("Progress.SavingBlockModel", grp.Name, procesados, totalGroups))
            AddBlockNode(ns, proj, gi, rootChildNodes, nextNodeId)
            FlushRecoveryChildren(rootChildNodes)
        Next

        ' Completion is reported before layers, notes, sondeos and rasters are written, so those
        ' steps run after the bar reads 100.
        ReportProgress(100, TranslateImporter("Progress.Completed"))

        ' These steps receive mode and selection and do their own filtering, sharing the same id
        ' counter.
        ExportCapas(proj, ns, rootChildNodes, nextNodeId, mode, selection)
        FlushRecoveryChildren(rootChildNodes)

        ExportNotes(proj, ns, rootChildNodes, nextNodeId, mode, selection)
        FlushRecoveryChildren(rootChildNodes)

        ExportSondeos(proj, ns, rootChildNodes, nextNodeId, mode, selection)

        ' This flush and the rasters run only in streaming mode.
        If RecoveryWriter.Value IsNot Nothing Then
            FlushRecoveryChildren(rootChildNodes)
            ' Rasters skip only deleted groups; the export mode and the selection are not applied
            ' to them.
            For rsi As Integer = 0 To proj.Rasters.Groups.Count - 1
                If proj.Rasters.Groups(rsi).Deleted Then Continue For
                StreamRecoveryEntityNode(ns, proj.Rasters.Groups(rsi),
                                         proj.Rasters.GetRastersOfGroup(rsi), "recoveryRaster", "rasters", nextNodeId, Nothing)
                nextNodeId += 1
            Next
        End If
        EndRecoveryDocument(root, rootChildNodes)

        Return doc
    End Function

#End Region

#Region "Exportación: Bloques"

    ''' <summary>
    ''' Two paths: in streaming mode the group goes through the recovery writer and returns early.
    ''' Otherwise a node is built holding a lossless snapshot, the distilled block geometry and the
    ''' database source state.
    ''' </summary>
    Private Shared Sub AddBlockNode(ns As XNamespace, proj As ProyectoGeom,
                                    gi As Integer, parent As XElement, ByRef nextNodeId As Integer)
        Dim g = proj.Bloques.Groups(gi)

        ' Streaming path (exports with a RecoveryWriter).
        If RecoveryWriter.Value IsNot Nothing Then
            FlushRecoveryChildren(parent)
            StreamRecoveryEntityNode(ns, g, proj.Bloques.GetBlocksOfGroup(gi),
                                     "blocks", "blocks", nextNodeId, BlockDatabaseSourceState(g))
            nextNodeId += 1
            Return
        End If

        ' ── Lossless snapshot ────────────────────────────────────────────────
        Dim snap = New XElement(EntityState + "blocks",
                                New XAttribute("version", 1),
                                EntityNodeSnapshotCodec.Write(g, proj.Bloques.GetBlocksOfGroup(gi)))

        ' ── Geometría y colores destilados ───────────────────────────────────
        If g.Count <= 0 Then
            ' An empty group still produces a node and consumes an id, but carries only flags,
            ' snapshot and source state, with no label or transform.
            parent.Add(New XElement(ns + "node",
                New XAttribute("id", nextNodeId),
                New XAttribute("name", g.Name),
                New XAttribute("type", "blocks"),
                New XElement(ns + "visible", g.Visible),
                New XElement(ns + "active", g.Active),
                snap,
                BlockDatabaseSourceState(g)))
            nextNodeId += 1
            Return
        End If

        ' The active field is chosen in order: ColorFieldName, then the first field's name, then
        ' "VALUE".
        Dim activeField As String = g.ColorFieldName
        If String.IsNullOrWhiteSpace(activeField) AndAlso g.Fields.Count > 0 Then
            activeField = g.Fields(0).Name
        End If
        If String.IsNullOrWhiteSpace(activeField) Then activeField = "VALUE"
        Dim activeFieldIdx As Integer = g.GetFieldIndex(activeField)
        ' If the name is not found, the first field's index is used. With no fields at all the
        ' index stays negative and every block value is written as "0".
        If activeFieldIdx < 0 AndAlso g.Fields.Count > 0 Then activeFieldIdx = g.Fields(0).Index

        ' One block size, taken from the block at StartIndex, sets the group origin. Zero or
        ' negative sizes are replaced with 1 to keep the half-size offset meaningful.
        Dim firstInGroup = proj.Bloques.Blocks(g.StartIndex)
        Dim bx = firstInGroup.SizeX
        Dim by = firstInGroup.SizeY
        Dim bz = firstInGroup.SizeZ
        If bx <= 0 Then bx = 1.0
        If by <= 0 Then by = 1.0
        If bz <= 0 Then bz = 1.0

        ' The origin is shifted by half a block, giving a corner: OriginX 100 with SizeX 10 gives
        ' 95, and a block centred at 115 is then written at x 20.
        Dim originX = g.OriginX - bx / 2.0
        Dim originY = g.OriginY - by / 2.0
        Dim originZ = g.OriginZ - bz / 2.0

        Dim transformElem = New XElement(ns + "transform",
            New XElement(ns + "translation",
                New XElement(ns + "x", originX),
                New XElement(ns + "y", originY),
                New XElement(ns + "z", originZ)))

        Dim groupNode = New XElement(ns + "node",
            New XAttribute("id", nextNodeId),
            New XAttribute("name", g.Name),
            New XAttribute("type", "blocks"),
            New XElement(ns + "visible", g.Visible),
            New XElement(ns + "active", g.Active),
            New XElement(ns + "label",
                New XElement(ns + "labelVisibility", False)),
            transformElem)

        Dim blocksElem = New XElement(ns + "blocks")
        Dim rlocId As Integer = 1
        Dim ei As Integer = g.StartIndex
        ' Indices outside the block list are skipped, and rlocId advances only for written blocks,
        ' so blockData ids stay 1, 2, 3… without gaps.
        Do While ei <= g.StartIndex + g.Count - 1
            If ei >= 0 AndAlso ei < proj.Bloques.Blocks.Count Then
                Dim en = proj.Bloques.Blocks(ei)
                Dim rlocX = en.Center.X - originX
                Dim rlocY = en.Center.Y - originY
                Dim rlocZ = en.Center.Z - originZ

                Dim rlocElem = New XElement(ns + "blockData",
                    New XAttribute("id", rlocId))

                ' The value is written only when the index is in range and the slot is not
                ' Nothing; otherwise "0" is written.
                If activeFieldIdx >= 0 AndAlso en.Values IsNot Nothing AndAlso activeFieldIdx < en.Values.Length AndAlso en.Values(activeFieldIdx) IsNot Nothing Then
                    Dim valStr As String
                    ' Formattable values use the invariant culture, so 2.5 is written as "2.5" on
                    ' any system locale.
                    If TypeOf en.Values(activeFieldIdx) Is IFormattable Then
                        valStr = DirectCast(en.Values(activeFieldIdx), IFormattable).ToString(Nothing, System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        valStr = en.Values(activeFieldIdx).ToString()
                    End If

                    rlocElem.Add(New XElement(ns + "blockFloatingPointValue", valStr))
                Else
                    rlocElem.Add(New XElement(ns + "blockFloatingPointValue", "0"))
                End If

                rlocElem.Add(New XElement(ns + "blockTranslation",
                    New XElement(ns + "x", rlocX),
                    New XElement(ns + "y", rlocY),
                    New XElement(ns + "z", rlocZ)))

                ' Scale uses each block's own raw size, not the sanitized size from the first
                ' block.
                rlocElem.Add(New XElement(ns + "blockScale",
                    New XElement(ns + "x", en.SizeX),
                    New XElement(ns + "y", en.SizeY),
                    New XElement(ns + "z", en.SizeZ)))

                blocksElem.Add(rlocElem)
                rlocId += 1
            End If
            ei += 1
        Loop

        Dim snapshotElem = New XElement(ns + "blockSnapshot", blocksElem)

        ' The scale factor is a fixed string, and a missing legend name is written as an empty
        ' colourLegend.
        Dim blockModelElem = New XElement(ns + "blockModel",
            snapshotElem,
            New XElement(ns + "colourLegend", If(g.ColorLegendName, "")),
            New XElement(ns + "activeField", activeField),
            New XElement(ns + "scaleFactor", "0.900000"))

        ' Snapshot and source state follow blockModel inside the node.
        groupNode.Add(blockModelElem, snap, BlockDatabaseSourceState(g))
        parent.Add(groupNode)
        nextNodeId += 1
    End Sub

#End Region

#Region "Exportación: superficie"

    ''' <summary>
    ''' Determina si un grupo debe exportarse según el filtro activo.
    ''' </summary>
    Private Shared Function DebeExportar(tipo As TipoEntidad,
                                         groupIndex As Integer,
                                         grp As IEntityGroup,
                                         filter As HashSet(Of EntityRef)) As Boolean
        ' Unlike DebeExportarGrupo, visibility and activity are required even when a filter is
        ' given. A null filter passes every visible, active, undeleted group.
        If grp.Deleted OrElse Not grp.Visible OrElse Not grp.Active Then Return False
        If filter Is Nothing Then Return True
        Return filter.Contains(New EntityRef() With {.Tipo = tipo, .GroupIndex = groupIndex})
    End Function

    ''' <summary>
    ''' In streaming mode the surface goes through the recovery writer. Otherwise its segments are
    ''' chained into polylines under a surface node.
    ''' </summary>
    Private Shared Sub AddSurfaceNode(ns As XNamespace, proj As ProyectoGeom,
                                      gi As Integer, parent As XElement, ByRef nextNodeId As Integer)
        Dim s = proj.Superficies.Groups(gi)

        ' Streaming path (exports with a RecoveryWriter).
        If RecoveryWriter.Value IsNot Nothing Then
            FlushRecoveryChildren(parent)
            StreamRecoveryEntityNode(ns, s, proj.Superficies.GetSegmentsOfGroup(gi),
                                     "recoverySurfaces", "surfaces", nextNodeId, Nothing)
            nextNodeId += 1
            Return
        End If

        ' Outside streaming mode, an empty surface writes no node and does not consume an id,
        ' unlike an empty block group.
        If s.Count = 0 Then Return

        ' Visibility and activity are written as 1 or 0 here, while block nodes write True or
        ' False.
        Dim sNode = New XElement(ns + "node",
            New XAttribute("id", nextNodeId), New XAttribute("name", s.Name),
            New XAttribute("type", "surface"),
            New XElement(ns + "visible", If(s.Visible, 1, 0)),
            New XElement(ns + "active", If(s.Active, 1, 0)),
            New XElement(ns + "label",
                New XElement(ns + "labelVisibility", False)),
            New XElement(ns + "transform"),
            New XElement(ns + "colour", ArgbToRgba(s.ColorArgb)))

        sNode.Add(New XElement(EntityState + "zIncrement", s.ZIncrement))
        ' The benched-surface link is written alongside the zIncrement before the geometry is
        ' appended.
        WriteBenchedContinuation(sNode, s.BenchedSurfaceId, Nothing)

        Dim gNode = New XElement(ns + "surfaceGeometry")
        Dim linesElem = New XElement(ns + "polylines")
        Dim polyId = 1

        ' Segments are chained in index order. A segment whose start matches the current end
        ' extends the polyline; any other segment closes it and starts a new one. Segments A-B,
        ' B-C, D-E give [A,B,C] and [D,E].
        Dim verts As New List(Of Point3D)
        Dim cur As Point3D = Nothing

        For si = s.StartIndex To s.StartIndex + s.Count - 1
            Dim seg = proj.Superficies.Segments(si)

            If verts.Count = 0 Then
                verts.Add(seg.StartPoint)
                verts.Add(seg.EndPoint)
                cur = seg.EndPoint

            ElseIf SamePoint(cur, seg.StartPoint) Then
                verts.Add(seg.EndPoint)
                cur = seg.EndPoint

            Else
                AñadirPolilinea(ns, linesElem, polyId, verts)
                polyId += 1
                verts.Clear()
                verts.Add(seg.StartPoint)
                verts.Add(seg.EndPoint)
                cur = seg.EndPoint
            End If
        Next

        ' This holds whenever at least one segment was read, because each branch leaves at least
        ' two vertices.
        If verts.Count > 1 Then
            AñadirPolilinea(ns, linesElem, polyId, verts)
        End If

        gNode.Add(linesElem)
        sNode.Add(gNode)

        parent.Add(sNode)
        nextNodeId += 1
    End Sub

#End Region

#Region "Exportación: geometría"

    ''' <summary>
    ''' Each axis is compared separately with a strict less-than, so the tolerance forms a box, not
    ''' a distance.
    ''' </summary>
    Private Shared Function SamePoint(a As Point3D, b As Point3D, Optional tol As Double = 0.000001) As Boolean
        Return Math.Abs(a.X - b.X) < tol AndAlso
               Math.Abs(a.Y - b.Y) < tol AndAlso
               Math.Abs(a.Z - b.Z) < tol
    End Function

    ''' <summary>Añade un elemento &lt;p&gt; a polylinesElem.</summary>
    Private Shared Sub AñadirPolilinea(ns As XNamespace, polylinesElem As XElement,
            polyId As Integer, verts As List(Of Point3D))

        ' Closing needs more than two vertices with the last matching the first, so a
        ' back-and-forth A,B,A is closed but A,B is not. The repeated closing vertex stays in the
        ' list: A,B,C,A is written as closed with four vertices.
        Dim closedPoly As Boolean = verts.Count > 2 AndAlso
            SamePoint(verts(0), verts(verts.Count - 1))

        Dim lineElem = New XElement(ns + "p",
            New XAttribute("id", polyId),
            New XAttribute("closed", closedPoly.ToString().ToLowerInvariant()))

        ' vertices
        Dim vertsElem = New XElement(ns + "vertices")
        ' Vertex ids restart at 1 for each polyline.
        Dim vId = 1
        For Each pt In verts
            vertsElem.Add(New XElement(ns + "v",
                New XAttribute("id", vId),
                New XElement(ns + "x", pt.X),
                New XElement(ns + "y", pt.Y),
                New XElement(ns + "z", pt.Z)))
            vId += 1
        Next
        lineElem.Add(vertsElem)

        polylinesElem.Add(lineElem)
    End Sub

#End Region

End Class
