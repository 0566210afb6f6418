' Imports an RMRX XML document into a ProyectoGeom. CargarRMRXDesdeDocumento reads the legends, a
' fallback colour from the world node and the project UTM location, then visits every node element
' and dispatches on its type attribute to a per-type importer. Each importer receives offsets
' built from the UTM location, the caller's addE/addN and the node's own translation.
' ImportNode_Drillholes and ImportNode_Blocks first offer the node to a snapshot or state importer
' and stop if it returns True; otherwise they build a group from the model XML and add one entity
' per drillhole or block, reporting progress as they go.
Imports GarmeRen

Partial Public Class RecMinImporter

    ''' <summary>
    ''' Builds one drillhole group from a drillholes node: assay fields, colouring fields, then one
    ''' Sondeo per drillholeData with survey, lithology and assay intervals, each coloured through
    ''' the shared numeric and alphanumeric legends.
    ''' </summary>
    Private Shared Sub ImportNode_Drillholes(
        proj As ProyectoGeom,
        ns As XNamespace,
        node As XElement,
        groupName As String,
        visible As Boolean,
        defaultColorArgb As Integer,
        increUtmX As Double,
        increUtmY As Double,
        tx As Double,
        ty As Double,
        tz As Double,
        addE As Double,
        addN As Double,
        numericLegends As Dictionary(Of String, RmrxNumericLegend),
        alphaLegends As Dictionary(Of String, RmrxAlphaLegend)
    )

        ' The snapshot importer gets the already combined easting and northing offsets; when it
        ' returns True nothing below runs, so no second group is created for the same node.
        If ImportSondeoSnapshot(
            proj,
            ns,
            node,
            groupName,
            visible,
            increUtmX - addE + tx,
            increUtmY - addN + ty,
            tz
            ) Then
            Exit Sub
        End If


        ' A missing drillholeModel, drillholeSnapshot or drillholes level ends the import before
        ' AddGroup, so no empty group is left in the project.
        Dim modelEl = node.Element(ns + "drillholeModel")

        If modelEl Is Nothing Then Exit Sub
        Dim modelSnap = modelEl.Element(ns + "drillholeSnapshot")

        If modelSnap Is Nothing Then Exit Sub
        Dim drillholesEl = modelSnap.Element(ns + "drillholes")

        If drillholesEl Is Nothing Then Exit Sub

        ' The index returned by AddGroup is used to fetch the group, to register its draw item and
        ' later to add every Sondeo, so the group must exist before any drillhole is read.
        Dim groupIndex = proj.Sondeos.AddGroup(groupName)
        Dim grp = proj.Sondeos.Groups(groupIndex)
        grp.Visible = visible
        grp.Active = True
        grp.Deleted = False

        ' A zero colour means the node gave none, and the group keeps whatever colour AddGroup
        ' assigned.
        If defaultColorArgb <> 0 Then grp.ColorArgb = defaultColorArgb
        proj.EnsureDrawItem(TipoEntidad.Sondeo, groupIndex)

        ' Leyenda litológica (de los intervalos)
        Dim lithoLegendName = If(modelEl.Element(ns + "lithologyColourLegend")?.Value, "").Trim()


        'Preparamos los campos de assay (leyes) del modelo
        grp.AssayFields.Clear()
        ' Field names are gathered case-insensitively: declared availableFields first, then
        ' undeclared floatingPointValue tags in document order, keeping the first spelling.
        ' Example: availableFields Cu, Au plus tags "cu" and "Ag" give Cu, Au, Ag.
        Dim assayFieldNames As New List(Of String)()

        Dim availableFieldsEl = modelEl.Element(ns + "availableFields")
        If availableFieldsEl IsNot Nothing Then
            For Each af In availableFieldsEl.Elements(ns + "availableField")
                Dim fname = If(af.Element(ns + "name")?.Value, "").Trim()
                If String.IsNullOrWhiteSpace(fname) Then Continue For
                If Not assayFieldNames.Contains(fname, StringComparer.OrdinalIgnoreCase) Then assayFieldNames.Add(fname)
            Next
        End If

        ' Only floatingPointValue tags are scanned, so an integer or string value whose tag is not
        ' declared in availableFields gets no entry in grp.AssayFields.
        For Each fp In drillholesEl.Descendants(ns + "floatingPointValue")
            Dim tag = If(fp.Attribute("tag")?.Value, "").Trim()
            If String.IsNullOrWhiteSpace(tag) Then Continue For
            If Not assayFieldNames.Contains(tag, StringComparer.OrdinalIgnoreCase) Then assayFieldNames.Add(tag)
        Next

        ' Order equals list position, so the index of a field here is the FieldIndex that assay
        ' values store below. Every field is marked numeric with three decimals, whatever element
        ' type its values use.
        For i = 0 To assayFieldNames.Count - 1
            grp.AssayFields.Add(New SondeoGroup.SondeoAssayFieldDef() With {
            .Name = assayFieldNames(i),
            .Order = i,
            .IsNumeric = True,
            .UseInCalculations = True,
            .IsVisible = True,
            .NumDecimals = 3,
            .Unit = "",
            .SelectionId = ""
            })
        Next
        '----------------------------------------------------------------
        ' Campos activos para colorear (los 2 primeros activeField)
        Dim activeFieldsEl = modelEl.Element(ns + "activeFields")

        ' Only the first two activeField entries are read; their name/legend pairs decide which
        ' assay values are coloured by a legend further down.
        If activeFieldsEl IsNot Nothing Then
            Dim activeFields = activeFieldsEl.Elements(ns + "activeField").ToList()
            If activeFields.Count > 0 Then
                grp.ColorFieldName1 = If(activeFields(0).Element(ns + "name")?.Value, "").Trim()
                grp.ColorLegendName1 = If(activeFields(0).Element(ns + "colourLegend")?.Value, "").Trim()
            End If
            If activeFields.Count > 1 Then
                grp.ColorFieldName2 = If(activeFields(1).Element(ns + "name")?.Value, "").Trim()
                grp.ColorLegendName2 = If(activeFields(1).Element(ns + "colourLegend")?.Value, "").Trim()

            End If
        End If

        '---------------------------------------------------------------------------------------
        ' Mapear cada dato del fichero a un sondeo

        grp.DrawAxis = True
        ' Lithology and assay drawing are switched on only when the model contains at least one
        ' drillholeLithologies or drillholeSamples element anywhere beneath it.
        grp.DrawLithology = modelEl.Descendants(ns + "drillholeLithologies").Any()
        grp.DrawAssays = modelEl.Descendants(ns + "drillholeSamples").Any()

        Dim drillholeList = drillholesEl.Elements(ns + "drillholeData").ToList()
        ' Each distinct lithology value gets a sequential id starting at 1, compared without case
        ' and shared by all drillholes of this node, so the same code has the same IdItem in every
        ' hole. Example: "GRA", "esq", "gra" give 1, 2, 1.
        Dim litToId As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim nextItemId As Integer = 1

        ' count includes drillholeData elements skipped for lacking a polyline or origin, so
        ' progress and the final message count elements read, not holes added.
        Dim count As Integer = 0
        For Each dh In drillholeList
            count += 1

            Dim sr As New Sondeo()

            sr.Id = If(dh.Attribute("id")?.Value, "").Trim()
            ' The name falls back to the id when the name attribute is absent; both are trimmed.
            sr.Nombre = If(dh.Attribute("name")?.Value, sr.Id).Trim()
            sr.IsPlanned = False
            sr.IsGC = False

            ' Polilínea 3D y punto 0
            Dim poly = dh.Element(ns + "drillholePolyline")
            ' A hole without a polyline or origin is skipped entirely and never reaches the group.
            If poly Is Nothing Then Continue For

            Dim orig = poly.Element(ns + "origin")
            If orig Is Nothing Then Continue For

            Dim x0 = ParseDbl(orig.Element(ns + "x")?.Value, 0)
            Dim y0 = ParseDbl(orig.Element(ns + "y")?.Value, 0)
            Dim z0 = ParseDbl(orig.Element(ns + "z")?.Value, 0)

            ' The collar is the local origin plus the UTM offset and node translation, minus addE.
            ' Example: x0 100, increUtmX 500000, addE 500000, tx 10 gives X0 110.
            sr.X0 = x0 + increUtmX - addE + tx
            sr.Y0 = y0 + increUtmY - addN + ty
            sr.Z0 = z0 + tz

            ' Trayectoria
            Dim dataEl = poly.Element(ns + "data")
            If dataEl IsNot Nothing Then
                For Each dEl In dataEl.Elements(ns + "d")
                    ' d: (distance, slant, direction)
                    Dim dist = ParseDbl(dEl.Element(ns + "distance")?.Value, 0)
                    Dim slantRad = ParseDbl(dEl.Element(ns + "slant")?.Value, 0)
                    Dim dirRad = ParseDbl(dEl.Element(ns + "direction")?.Value, 0)

                    ' Slant and direction are read as radians and stored as degrees. VB Mod keeps
                    ' the sign of the dividend, hence the extra step: direction -π/2 gives -90,
                    ' stays -90 after Mod, then becomes 270.
                    Dim incDeg = slantRad * 180.0 / Math.PI
                    Dim azDeg = dirRad * 180.0 / Math.PI
                    ' Normalizar azimut al rango [0, 360)
                    azDeg = azDeg Mod 360.0
                    If azDeg < 0 Then azDeg += 360.0

                    sr.Desviaciones.Add(New SondeoDesviacion() With {
                    .Distancia = dist,
                    .Azimut = azDeg,
                    .Inclinacion = incDeg
                })
                Next
            End If

            ' Survey points are sorted by distance and the last distance becomes the total length;
            ' with no points LongitudTotal is left untouched. The trajectory is computed here,
            ' after sorting and before any interval end point is located on sr.
            sr.Desviaciones = sr.Desviaciones.OrderBy(Function(x) x.Distancia).ToList()
            If sr.Desviaciones.Count > 0 Then
                sr.LongitudTotal = sr.Desviaciones(sr.Desviaciones.Count - 1).Distancia
            End If

            CalcularTrayectoriaRMRX(sr)

            'Lithología por fracción
            Dim litFracs = dh.Descendants(ns + "drillholeLithology").Elements(ns + "fraction")
            ' Fractions come from every drillholeLithology under this hole; a missing from or to
            ' parses as 0, and a missing value becomes an empty string that still receives its own
            ' id.
            For Each fr In litFracs
                Dim fFrom = ParseDbl(fr.Element(ns + "from")?.Value, 0)
                Dim fTo = ParseDbl(fr.Element(ns + "to")?.Value, 0)
                Dim litVal = If(fr.Element(ns + "value")?.Value, "").Trim()

                ' Mapear a IdItem numérico para la leyenda y el rendering
                Dim idItem As Integer
                If Not litToId.TryGetValue(litVal, idItem) Then
                    idItem = nextItemId
                    nextItemId += 1
                    litToId(litVal) = idItem
                End If

                ' The colour is looked up by the lithology value in the legend named by the
                ' model's lithologyColourLegend.
                Dim litArgb = ObtenerColorLeyendaAlfanumerica(litVal, lithoLegendName, alphaLegends)

                sr.Lithologias.Add(New SondeoIntervalo() With {
            .Desde = fFrom,
            .Hasta = fTo,
            .IdItem = idItem,       ' numérico secuencial asignado a cada valor litológico
            .Valor = litVal,
            .Descripcion = "",
            .ColorArgb = litArgb,
            .PuntoInicio = PuntoSondeoEnDistancia(sr, fFrom),
            .PuntoFin = PuntoSondeoEnDistancia(sr, fTo)
        })
            Next

            ' ── Assays ────────────────────────────────────────────────────────────
            ' El campo se resuelve por índice en grp.AssayFields (ya definido en
            ' el encabezado).
            Dim sampleFracs = dh.Descendants(ns + "drillholeSample").Elements(ns + "fraction")
            ' Each sample fraction becomes one multi-value interval and is added even when it has
            ' no values element or no recognised fields.
            For Each fr In sampleFracs
                Dim fFrom = ParseDbl(fr.Element(ns + "from")?.Value, 0)
                Dim fTo = ParseDbl(fr.Element(ns + "to")?.Value, 0)

                Dim inter As New SondeoIntervaloMulti() With {
            .Desde = fFrom,
            .Hasta = fTo,
            .PuntoInicio = PuntoSondeoEnDistancia(sr, fFrom),
            .PuntoFin = PuntoSondeoEnDistancia(sr, fTo)
        }

                Dim valuesEl = fr.Element(ns + "values")
                If valuesEl IsNot Nothing Then
                    For Each valEl In valuesEl.Elements()
                        Dim fieldName = If(valEl.Attribute("tag")?.Value, "").Trim()
                        If String.IsNullOrWhiteSpace(fieldName) Then Continue For

                        ' The tag is resolved by name against grp.AssayFields; a negative index
                        ' drops this value but keeps the interval.
                        Dim fieldIndex = BuscarCampoAssay(grp, fieldName)
                        If fieldIndex < 0 Then Continue For

                        ' Parsear valor según el tipo de elemento: double, int o string
                        Dim assayVal As Object = Nothing
                        ' The element's local name, compared in lower case, selects the parse:
                        ' floatingpointvalue as Double, integervalue as Integer, anything else
                        ' kept as raw text. A failed numeric parse leaves Nothing, which is still
                        ' stored with a grey colour.
                        Select Case valEl.Name.LocalName.ToLowerInvariant()
                            Case "floatingpointvalue"
                                Dim d As Double
                                If Double.TryParse(valEl.Value,
                                           System.Globalization.NumberStyles.Float,
                                           System.Globalization.CultureInfo.InvariantCulture,
                                           d) Then assayVal = d
                            Case "integervalue"
                                Dim i As Integer
                                If Integer.TryParse(valEl.Value,
                                            System.Globalization.NumberStyles.Integer,
                                            System.Globalization.CultureInfo.InvariantCulture,
                                            i) Then assayVal = i
                            Case Else
                                assayVal = valEl.Value
                        End Select

                        ' Calcular color numérico inline
                        Dim colorArgb As Integer = Color.Gray.ToArgb()
                        ' Colour starts as grey; a legend is chosen only when the tag matches
                        ' colour field 1 or 2, and field 1 wins if both names are equal.
                        Dim legendName As String = ""
                        If fieldName.Equals(grp.ColorFieldName1, StringComparison.OrdinalIgnoreCase) Then
                            legendName = grp.ColorLegendName1
                        ElseIf fieldName.Equals(grp.ColorFieldName2, StringComparison.OrdinalIgnoreCase) Then
                            legendName = grp.ColorLegendName2
                        End If
                        Dim numVal As Double
                        ' The value is turned into invariant text and reparsed as Double, so
                        ' integers and numeric strings are coloured too, while non-numeric text
                        ' stays grey. Example: the string "1.25" is coloured as 1.25.
                        If assayVal IsNot Nothing AndAlso
                            Not String.IsNullOrWhiteSpace(legendName) AndAlso
                            Double.TryParse(Convert.ToString(assayVal, System.Globalization.CultureInfo.InvariantCulture),
                                            System.Globalization.NumberStyles.Float,
                                            System.Globalization.CultureInfo.InvariantCulture,
                                            numVal) Then
                            colorArgb = ObtenerColorLeyendaNumericaRMRX(numVal, legendName, numericLegends)
                        End If
                        inter.Valores.Add(New SondeoAssayValue() With {
                    .FieldIndex = fieldIndex,
                    .Value = assayVal,
                    .ColorArgb = colorArgb
                })
                    Next
                End If

                sr.Assays.Add(inter)
            Next

            ' Progress is reported every 100 elements; Math.Max keeps the divisor at least 1.
            proj.Sondeos.AddSondeoToGroup(groupIndex, sr)
            If count Mod 100 = 0 Then
                ReportProgress(count * 100.0 / Math.Max(1, drillholeList.Count),
                       TranslateImporter("Progress.ReadingDrillholes", groupName, count, drillholeList.Count))
            End If
        Next
        ' This final report is sent even when the node holds no drillholeData, with a count of 0.
        ReportProgress(100, TranslateImporter("Progress.DrillholesLoaded", groupName, count))
    End Sub

    ''' <summary>
    ''' Loads a whole RMRX document into proj, dispatching each typed node to its importer; addE and
    ''' addN are subtracted from the document's UTM easting and northing, and supAsLin forces
    ''' surfaces to be imported as lines.
    ''' </summary>
    Private Shared Sub CargarRMRXDesdeDocumento(
        proj As ProyectoGeom,
        doc As XDocument,
        supAsLin As Boolean,
        addE As Double,
        addN As Double
    )
        ' Computed before any node is imported, because the importers add draw items; the result
        ' is handed to ImportProjectDeposit at the end.
        Dim isNewProject = proj.DefaultDeposit Is Nothing AndAlso proj.DrawItemCount = 0
        Dim ns As XNamespace = XNamespace.Get("http://lanritra.es/recminpro/xml/rmrx/namespace")

        ' Legends are read once for the whole document and passed to every drillholes node.
        Dim numericLegends = LeerLeyendasRMRX(doc, ns)
        Dim alphaLegends = LeerLeyendasAlfanumericasRMRX(doc, ns)

        ' Color por defecto (del nodo raíz)
        Dim defaultColor As Integer = -16777216
        ' The world node is the first node named "Mundo" or with id "1"; its colour becomes the
        ' fallback for nodes that give none, and the preset value is kept if its colour is
        ' missing.
        Dim worldNode = doc.Descendants(ns + "node").FirstOrDefault(
            Function(n) n.Attribute("name")?.Value = "Mundo" OrElse n.Attribute("id")?.Value = "1")
        If worldNode IsNot Nothing Then
            Dim worldColor = worldNode.Element(ns + "colour")?.Value
            If Not String.IsNullOrWhiteSpace(worldColor) Then
                defaultColor = ParseRgbaToArgb(worldColor, defaultColor)
            End If
        End If

        ' Localización UTM del proyecto
        Dim utmE As Double = 0
        Dim utmN As Double = 0
        ' Only the first utmLocation in the document is used; without one both offsets stay 0.
        Dim utmLoc = doc.Descendants(ns + "utmLocation").FirstOrDefault()
        If utmLoc IsNot Nothing Then
            utmE = ParseDbl(utmLoc.Element(ns + "easting")?.Value, 0)
            utmN = ParseDbl(utmLoc.Element(ns + "northing")?.Value, 0)
        End If

        ' Legends for block models are read separately and passed only to the blocks importer.
        Dim blockLegends = LeerLeyendasRMRX(doc, ns)

        ' Descendants also yields nested nodes, and each one uses only the translation from its
        ' own transform element.
        For Each nd In doc.Descendants(ns + "node")
            Dim nodeType = If(nd.Attribute("type")?.Value, "").Trim()
            Dim nodeName = If(nd.Attribute("name")?.Value, "").Trim()
            ' Nodes without a type are ignored; a node without a name is imported as "SinNombre".
            If String.IsNullOrWhiteSpace(nodeType) Then Continue For
            If String.IsNullOrWhiteSpace(nodeName) Then nodeName = "SinNombre"

            ' Visibility defaults to True and line width to 1 when the elements are missing.
            Dim nodeVisible = ParseBool(nd.Element(ns + "visible")?.Value, True)
            Dim nodeColor = ParseRgbaToArgb(nd.Element(ns + "colour")?.Value, defaultColor)
            Dim nodeWidth = ParseDbl(nd.Element(ns + "width")?.Value, 1)

            ' Traslación del nodo
            Dim tx As Double = 0
            Dim ty As Double = 0
            Dim tz As Double = 0
            Dim transEl = nd.Element(ns + "transform")?.Element(ns + "translation")
            If transEl IsNot Nothing Then
                tx = ParseDbl(transEl.Element(ns + "x")?.Value, 0)
                ty = ParseDbl(transEl.Element(ns + "y")?.Value, 0)
                tz = ParseDbl(transEl.Element(ns + "z")?.Value, 0)
            End If

            ' Recovery and capa importers get the combined offsets; text notes get UTM minus
            ' addE/addN without the node translation, plus the utmLocation altitude; the rest get
            ' the parts separately and combine them themselves. Unknown types are skipped.
            Select Case nodeType.ToLowerInvariant()
                Case "recoverylines", "recoverysurfaces", "recoveryraster"
                    ImportRecoveryEntityNode(proj, ns, nd, nodeType.ToLowerInvariant(), utmE - addE + tx, utmN - addN + ty, tz)
                Case "capa"
                    ImportCapaNode(proj, ns, nd, utmE - addE + tx, utmN - addN + ty, tz)
                Case "textnote"
                    ImportNoteNode(proj, ns, nd, utmE - addE, utmN - addN, ParseDbl(utmLoc?.Element(ns + "altitude")?.Value, 0), nodeColor)
                Case "line"
                    ImportNode_Line(proj, ns, nd, nodeName, nodeVisible, nodeColor, nodeWidth, utmE, utmN, tx, ty, tz, addE, addN)
                Case "surface"
                    Dim surfAsLine As Boolean = False
                    ' supAsLin turns every surface into lines; otherwise only surfaces whose
                    ' typelineRM is "LIN", compared without case, are imported as lines.
                    If Not supAsLin Then
                        surfAsLine = If(nd.Element(ns + "typelineRM")?.Value, "").Trim().Equals("LIN", StringComparison.OrdinalIgnoreCase)
                    End If
                    If supAsLin OrElse surfAsLine Then
                        ImportNode_SurfaceAsLine(proj, ns, nd, nodeName, nodeVisible, nodeColor, nodeWidth, utmE, utmN, tx, ty, tz, addE, addN)
                    Else
                        ImportNode_Surface(proj, ns, nd, nodeName, nodeVisible, nodeColor, nodeWidth, utmE, utmN, tx, ty, tz, addE, addN)
                    End If
                Case "pointcloud"
                    ImportNode_PointCloud(proj, ns, nd, nodeName, nodeVisible, nodeColor, utmE, utmN, tx, ty, tz, addE, addN)
                Case "mesh"
                    ImportNode_MeshT3(proj, ns, nd, nodeName, nodeVisible, nodeColor, utmE, utmN, tx, ty, tz, addE, addN)
                Case "blocks"
                    ImportNode_Blocks(proj, ns, nd, nodeName, nodeVisible, nodeColor, utmE, utmN, tx, ty, tz, addE, addN, blockLegends)
                Case "drillholes"
                    ImportNode_Drillholes(proj, ns, nd, nodeName, nodeVisible, nodeColor, utmE, utmN, tx, ty, tz, addE, addN, numericLegends, alphaLegends)
            End Select
        Next

        ' Deposit data are imported after all nodes so the isNewProject flag reflects the project
        ' as it was before this load.
        ImportProjectDeposit(proj, doc, isNewProject)
    End Sub

    ''' <summary>
    ''' Builds one block group from a blocks node with a single Double field, placing each block by
    ''' its translation relative to the node's base position and applying the node's colour legend
    ''' at the end.
    ''' </summary>
    Private Shared Sub ImportNode_Blocks(
        proj As ProyectoGeom,
        ns As XNamespace,
        node As XElement,
        groupName As String,
        visible As Boolean,
        defaultColorArgb As Integer,
        increUtmX As Double,
        increUtmY As Double,
        tx As Double,
        ty As Double,
        tz As Double,
        addE As Double,
        addN As Double,
        rmrxLegends As Dictionary(Of String, RmrxNumericLegend)
    )
        ' The block state importer is offered the node first with the easting and northing
        ' offsets; if it returns True the model-based path below is skipped.
        If ImportBlockState(proj, ns, node, groupName, visible, increUtmX - addE, increUtmY - addN, 0) Then
            Exit Sub
        End If

        Dim modelEl = node.Element(ns + "blockModel")
        If modelEl Is Nothing Then Exit Sub
        Dim snapEl = modelEl.Element(ns + "blockSnapshot")
        If snapEl Is Nothing Then Exit Sub
        Dim blocksEl = snapEl.Element(ns + "blocks")
        If blocksEl Is Nothing Then Exit Sub

        Dim blockList = blocksEl.Elements(ns + "blockData").ToList()
        ' Any missing level or an empty block list ends the import before a group is created.
        If blockList.Count = 0 Then Exit Sub

        ' Campo y leyenda activos
        Dim fieldName = If(modelEl.Element(ns + "activeField")?.Value, "").Trim()
        ' Without an activeField the only field is named "VALUE".
        If String.IsNullOrWhiteSpace(fieldName) Then fieldName = "VALUE"
        Dim legendName = If(modelEl.Element(ns + "colourLegend")?.Value, "").Trim()

        ' Tamaño de bloque (del primer bloque)
        Dim firstScale = blockList(0).Element(ns + "blockScale")
        ' The reference cell size comes from the first block only; if it has no blockScale nothing
        ' is imported, and a missing or non-positive component becomes 1.
        If firstScale Is Nothing Then Exit Sub

        Dim sizeX = ParseDbl(firstScale.Element(ns + "x")?.Value, 1)
        Dim sizeY = ParseDbl(firstScale.Element(ns + "y")?.Value, 1)
        Dim sizeZ = ParseDbl(firstScale.Element(ns + "z")?.Value, 1)
        If sizeX <= 0 Then sizeX = 1
        If sizeY <= 0 Then sizeY = 1
        If sizeZ <= 0 Then sizeZ = 1

        ' The group origin is the base position shifted by half a reference cell. Example: baseX
        ' 1000 with sizeX 10 gives originX 1005.
        Dim baseX = increUtmX - addE + tx
        Dim baseY = increUtmY - addN + ty
        Dim baseZ = tz
        Dim originX = baseX + sizeX / 2
        Dim originY = baseY + sizeY / 2
        Dim originZ = baseZ + sizeZ / 2

        Dim groupIndex = proj.Bloques.AddGroup(groupName, New Point3D(originX, originY, originZ), 1)
        Dim grp = proj.Bloques.Groups(groupIndex)
        grp.Visible = visible
        grp.Active = True
        grp.Deleted = False
        ' A zero node colour falls back to SandyBrown, and every block starts with the group
        ' colour before its stored colours are refreshed.
        If defaultColorArgb <> 0 Then
            grp.ColorArgb = defaultColorArgb
        Else
            grp.ColorArgb = Color.SandyBrown.ToArgb()
        End If
        grp.ColorFieldName = fieldName
        grp.ColorLegendName = legendName
        grp.Fields.Clear()
        grp.Fields.Add(New BlockFieldDef() With {
            .Index = 0,
            .Name = fieldName,
            .DataType = BlockFieldType.Double,
            .IsLey = True,
            .IsPeso = False,
            .IsVisible = True
        })
        proj.EnsureDrawItem(TipoEntidad.Bloque, groupIndex)
        ' Capacity for every block element is reserved before the loop, including blocks that will
        ' be skipped.
        proj.Bloques.EnsureBlockCapacity(blockList.Count)

        Dim loaded As Integer = 0
        ReportProgress(0, TranslateImporter("Progress.ReadingBlockModel", groupName, 0, blockList.Count))

        For Each blockEl In blockList
            Dim transEl = blockEl.Element(ns + "blockTranslation")
            Dim scaleEl = blockEl.Element(ns + "blockScale")
            If transEl Is Nothing Then Continue For

            Dim posX = ParseDbl(transEl.Element(ns + "x")?.Value, 0)
            Dim posY = ParseDbl(transEl.Element(ns + "y")?.Value, 0)
            Dim posZ = ParseDbl(transEl.Element(ns + "z")?.Value, 0)

            ' A block's own scale overrides the reference size; a missing scale element or
            ' component falls back to the first block's size, and no clamping happens here.
            Dim bsx = sizeX
            Dim bsy = sizeY
            Dim bsz = sizeZ
            If scaleEl IsNot Nothing Then
                bsx = ParseDbl(scaleEl.Element(ns + "x")?.Value, sizeX)
                bsy = ParseDbl(scaleEl.Element(ns + "y")?.Value, sizeY)
                bsz = ParseDbl(scaleEl.Element(ns + "z")?.Value, sizeZ)
            End If

            ' Índices de celda
            Dim ix = CInt(Math.Round((posX - sizeX / 2) / sizeX, MidpointRounding.AwayFromZero))
            ' Each of ix, iy and iz subtracts half a reference cell from the local position,
            ' divides by the reference size and rounds half away from zero. Example: sizeY 10 and
            ' posY 25 give (25-5)/10 = 2; posY 30 gives 2.5, which rounds to 3.
            Dim iy = CInt(Math.Round((posY - sizeY / 2) / sizeY, MidpointRounding.AwayFromZero))
            Dim iz = CInt(Math.Round((posZ - sizeZ / 2) / sizeZ, MidpointRounding.AwayFromZero))

            ' The stored centre is the base plus the block translation, with no half-cell shift,
            ' unlike the group origin.
            Dim cx = baseX + posX
            Dim cy = baseY + posY
            Dim cz = baseZ + posZ

            Dim blockVal As Object = Nothing
            Dim valEl = blockEl.Element(ns + "blockFloatingPointValue")
            Dim dv As Double
            ' A missing or unparsable blockFloatingPointValue leaves the value as Nothing.
            If valEl IsNot Nothing AndAlso Double.TryParse(valEl.Value,
                                                           System.Globalization.NumberStyles.Float,
                                                           System.Globalization.CultureInfo.InvariantCulture,
                                                           dv) Then
                blockVal = dv
            End If

            ' One slot only, matching the single field defined at index 0.
            Dim values(0) As Object
            values(0) = blockVal

            Dim blk As New BlockEntity() With {
                .GroupIndex = groupIndex,
                .Idx = ix,
                .Idy = iy,
                .Idz = iz,
                .SizeX = CSng(bsx),
                .SizeY = CSng(bsy),
                .SizeZ = CSng(bsz),
                .Center = New Point3D(cx, cy, cz),
                .Active = True,
                .ColorArgb = grp.ColorArgb,
                .Style = 0,
                .Values = values,
                .LadoZUp = 0.0F,
                .LadoZDown = 0.0F,
                .IsControlLey = False
            }

            ' Stored colour values are refreshed against the group before the block is added.
            ' Every 10000 blocks progress is reported and the thread sleeps about a millisecond.
            proj.Bloques.AddBlockToGroup(groupIndex, BlockStoredColorValues.Refresh(blk, grp))
            loaded += 1
            If loaded Mod 10000 = 0 Then
                ReportProgress(loaded * 100.0 / blockList.Count,
                       TranslateImporter("Progress.ReadingBlockModel", groupName, loaded, blockList.Count))
                System.Threading.Thread.Sleep(1)
            End If
        Next

        ' fieldName can never be blank here because of the "VALUE" fallback, so only a missing
        ' legend name prevents the legend from being applied to the loaded blocks.
        If Not String.IsNullOrWhiteSpace(fieldName) AndAlso Not String.IsNullOrWhiteSpace(legendName) Then
            AplicarLeyendaRMRXAEntidadBloques(proj, groupIndex, fieldName, legendName, rmrxLegends)
        End If

        ' loaded excludes blocks skipped for lacking a blockTranslation, so it can be lower than
        ' the number of blockData elements.
        ReportProgress(100, TranslateImporter("Progress.BlockModelLoaded", groupName, loaded))
    End Sub
End Class
