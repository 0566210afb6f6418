' Turns the line, point and triangle-mesh groups of a ProyectoGeom into XML scene nodes, and moves
' whole projects to and from the clipboard as RMRX text. The three Add*Node methods each take a
' group index and a ByRef node-id counter that they advance once for each node they emit. When
' RecoveryWriter holds a context, they hand the group to the recovery streaming helpers instead of
' appending to parent. Copy exports only visible content. Paste trims the clipboard text, parses
' it, loads it and then recolours triangles. The drill-hole helpers find 3D positions along a hole
' from its deviation records and look up legend colours.
Imports System.Threading
Imports GarmeRen

Partial Public Class RecMinImporter

    ' Recovery-mode writer: when a RecoveryWriterContext is active, nodes are
    ' streamed through it instead of being added to the parent element (docRoot).

    Private Shared Sub AddLineNode(ns As XNamespace, proj As ProyectoGeom, gi As Integer, parent As XElement, ByRef nextNodeId As Integer)
        ' The group is read before the recovery check, so in recovery mode an empty group is still
        ' streamed and uses an id, while the normal path returns at the Count test without
        ' advancing nextNodeId.
        Dim lg As LineGroup = proj.Lineas.Groups(gi)

        If RecoveryWriter.Value IsNot Nothing Then
            FlushRecoveryChildren(parent)   'flush the pending points node (docRoot)
            StreamRecoveryEntityNode(ns, lg, proj.Lineas.GetSegmentsOfGroup(gi), "recoveryLines", "lines", nextNodeId, Nothing)
            nextNodeId += 1
            Return
        End If

        ' An empty group writes no node and does not use an id, so ids stay consecutive across the
        ' nodes that are written.
        If lg.Count = 0 Then Return

        ' Line nodes write visible and active as 1/0, while point and mesh nodes pass the Boolean,
        ' which LINQ to XML writes as true/false.
        Dim surfaceNode = New XElement(ns + "node",
            New XAttribute("id", nextNodeId),
            New XAttribute("name", lg.Name),
            New XAttribute("type", "surface"),
            New XElement(ns + "colour", ArgbToRgba(lg.ColorArgb)),
            New XElement(ns + "transparent", 0),
            New XElement(ns + "width", lg.LineWidth),
            New XElement(ns + "typeline", 0),
            New XElement(ns + "typelineRM", "LIN"),
            New XElement(ns + "visible", If(lg.Visible, 1, 0)),
            New XElement(ns + "active", If(lg.Active, 1, 0)),
            New XElement(EntityState + "zIncrement", lg.ZIncrement)
            )
        ' Mesh nodes call the same helper but pass Nothing for the continuation.
        WriteBenchedContinuation(surfaceNode, lg.BenchedSurfaceId, lg.BenchedContinuation)

        Dim geom = New XElement(ns + "surfaceGeometry")
        Dim polys = New XElement(ns + "polylines")

        ' Consecutive segments are chained into polylines. A new polyline starts when a segment's
        ' start lies beyond the 1e-6 SamePoint tolerance from the last point so far: segments A→B,
        ' B→C, D→E give polyline 1 = A,B,C and polyline 2 = D,E.
        Dim puntosActuales As New List(Of Point3D)()
        Dim idPoly As Integer = 1
        For Each seg As LineSegment In LineToolbarOperations.SourceSegments(proj, gi)
            If puntosActuales.Count > 0 AndAlso Not SamePoint(puntosActuales.Last(), seg.StartPoint, 0.000001) Then
                AñadirPolilinea(ns, polys, idPoly, puntosActuales)
                idPoly += 1
                puntosActuales.Clear()
            End If
            ' Only the first segment of a chain adds its start point; each connected segment adds
            ' just its end, so shared joints are not written twice.
            If puntosActuales.Count = 0 Then puntosActuales.Add(seg.StartPoint)
            puntosActuales.Add(seg.EndPoint)
        Next

        ' Every chain holds at least two points once a segment is added, so this test only skips
        ' the case with no segments at all.
        If puntosActuales.Count > 1 Then
            AñadirPolilinea(ns, polys, idPoly, puntosActuales)
        End If

        geom.Add(polys)
        surfaceNode.Add(geom)
        parent.Add(surfaceNode)
        nextNodeId += 1
    End Sub
    Private Shared Sub AddPointNode(ns As XNamespace, proj As ProyectoGeom, gi As Integer, parent As XElement, ByRef nextNodeId As Integer)
        Dim pg As PointGroup = proj.Puntos.Groups(gi)

        If RecoveryWriter.Value IsNot Nothing Then
            FlushRecoveryChildren(parent)   'flush the pending points node (docRoot)
            StreamRecoveryEntityNode(ns, pg, proj.Puntos.GetPointsOfGroup(gi), "pointCloud", "points", nextNodeId, Nothing)
            nextNodeId += 1
            Return
        End If

        If pg.Count = 0 Then Return

        Dim pointNode = New XElement(ns + "node",
            New XAttribute("id", nextNodeId),
            New XAttribute("name", pg.Name),
            New XAttribute("type", "pointCloud"),
            New XElement(ns + "visible", pg.Visible),
            New XElement(ns + "active", pg.Active),
            New XElement(ns + "label", New XElement(ns + "labelVisibility", False)),
            New XElement(ns + "transform"),
            New XElement(ns + "colour", ArgbToRgba(pg.ColorArgb))
            )

        Dim geom As New XElement(ns + "pointCloudGeometry")

        Dim points As New XElement(ns + "points")
        ' Point ids are 1-based within the group, and points come from a contiguous slice of
        ' proj.Puntos.Points. For example, StartIndex=10 and Count=3 read indices 10, 11 and 12
        ' and write ids 1, 2 and 3.
        Dim localIdx = 1
        For i = pg.StartIndex To pg.StartIndex + pg.Count - 1
            Dim pe = proj.Puntos.Points(i)
            points.Add(New XElement(ns + "p",
                            New XAttribute("id", localIdx),
                            New XElement(ns + "x", pe.Position.X),
                            New XElement(ns + "y", pe.Position.Y),
                            New XElement(ns + "z", pe.Position.Z)
                            ))
            localIdx += 1
        Next
        geom.Add(points)

        geom.Add(New XElement(ns + "pointCloudMetadata",
                                    New XAttribute("type", "alphanumeric"),
                                    New XAttribute("description", ""),
                                    New XAttribute("enabled", "false"),
                                    New XAttribute("colourLegend", "")
                                  ))

        geom.Add(New XElement(ns + "pointThickness", pg.PointSize))
        pointNode.Add(geom)
        ' Besides the readable points list, the node carries a versioned EntityState snapshot of
        ' the group and its points, written by EntityNodeSnapshotCodec.
        pointNode.Add(New XElement(EntityState + "points",
            New XAttribute("version", 1),
            GarmeRen.EntityNodeSnapshotCodec.Write(pg, proj.Puntos.GetPointsOfGroup(gi))))
        parent.Add(pointNode)
        nextNodeId += 1
    End Sub
    Private Shared Sub AddMeshNode(ns As XNamespace, proj As ProyectoGeom, gi As Integer, parent As XElement, ByRef nextNodeId As Integer)
        Dim tg As TriangleGroup = proj.Triangulos.Groups(gi)
        ' Unlike lines and points, an empty mesh group is skipped before the recovery check, so it
        ' never reaches the recovery stream and uses no id.
        If tg.Count = 0 Then Exit Sub

        Dim meshNode = New XElement(ns + "node",
            New XAttribute("id", nextNodeId),
            New XAttribute("name", tg.Name),
            New XAttribute("type", "mesh"),
            New XElement(ns + "visible", tg.Visible),
            New XElement(ns + "active", tg.Active),
            New XElement(ns + "label", New XElement(ns + "labelVisibility", False)),
            New XElement(ns + "transform"),
            New XElement(ns + "colour", ArgbToRgba(tg.ColorArgb))
            )
        ' v1 mesh display settings (inverse of AddMeshDisplaySettings)
        meshNode.Add(New XElement(EntityState + "zIncrement", tg.ZIncrement))
        WriteBenchedContinuation(meshNode, tg.BenchedSurfaceId, Nothing)
        meshNode.Add(New XElement(EntityState + "meshDisplay",
            New XAttribute("fill", tg.FillEnabled),
            New XAttribute("edgeSameAsFill", tg.EdgeSameAsFill),
            New XAttribute("edgeColour", tg.EdgeColorArgb),
            New XAttribute("edgeWidth", tg.EdgeWidth),
            New XAttribute("opacity", tg.Opacity),
            New XAttribute("showBackFaces", tg.ShowBackFaces)))
        ' Ellipsoid definition (JSON inside rmdn2:ellipsoid v1); absent if none.
        If tg.Ellipsoid IsNot Nothing AndAlso tg.Ellipsoid.IsValid Then
            meshNode.Add(New XElement(EntityState + "ellipsoid",
                New XAttribute("version", 1),
                System.Text.Json.JsonSerializer.Serialize(tg.Ellipsoid)))
        End If

        ' This check comes after the display, state and ellipsoid children are added, so
        ' StreamRecoveryMesh gets the node with those children but with no geometry.
        If RecoveryWriter.Value IsNot Nothing Then
            FlushRecoveryChildren(parent)   'flush the pending points node (docRoot)
            StreamRecoveryMesh(proj, gi, meshNode)
            nextNodeId += 1
            Return
        End If

        Dim geom = New XElement(ns + "meshGeometry")

        '--- 1) Vertices ---
        Dim vertsNode = New XElement(ns + "vertices")
        ' The faces refer to these local ids, not to positions in proj.Triangulos.Vertices.
        Dim globalToLocal As New Dictionary(Of Integer, Integer)  'índice global(Vertices[]) -> ID local (1-based)

        ' Triangle of the group (direct id), not the whole project.
        Dim triList As List(Of Triangle) = proj.Triangulos.GetTrianglesOfGroup(gi).ToList()
        ' Solo los vértices realmente usados por los triángulos en cuestión:
        Dim usedVertices As Integer() = triList.SelectMany(Function(t) {t.V0, t.V1, t.V2}).Distinct().ToArray()
        For k As Integer = 0 To usedVertices.Length - 1
            Dim gIndex As Integer = usedVertices(k)   ' aquí gIndex sí es el global
            Dim v As TriVertex = proj.Triangulos.Vertices(gIndex)
            Dim locId As Integer = k + 1

            globalToLocal(gIndex) = locId

            vertsNode.Add(New XElement(ns + "v",
                    New XAttribute("id", locId),
                    New XElement(ns + "x", v.Position.X),
                    New XElement(ns + "y", v.Position.Y),
                    New XElement(ns + "z", v.Position.Z)
                    ))
        Next
        geom.Add(vertsNode)

        ' --- 2) faces o smoothingGroup  ---
        Dim hasSmoothing As Boolean = triList.Any(Function(t) t.SmoothingGroup <> 0)

        ' Texture state goes on meshNode before either geometry branch, so both layouts carry it.
        WriteTriangleTextureState(meshNode, proj, tg)

        ' Flat layout: a single faces list whose v1/v2/v3 are the local vertex ids from
        ' globalToLocal.
        If Not hasSmoothing Then
            ' --- faces globales usando globalToLocal (todos los triángulos) ---
            Dim facesNode = New XElement(ns + "faces")
            Dim fid As Integer = 1
            For Each tri In triList
                facesNode.Add(New XElement(ns + "f",
                        New XAttribute("id", fid),
                        New XElement(ns + "v1", globalToLocal(tri.V0)),
                        New XElement(ns + "v2", globalToLocal(tri.V1)),
                        New XElement(ns + "v3", globalToLocal(tri.V2))
                        ))
                fid += 1
            Next
            geom.Add(facesNode)
            meshNode.Add(geom)
            parent.Add(meshNode)
            nextNodeId += 1
            Exit Sub
        End If

        ' --- hay smoothing: agrupa triángulos por SmoothingGroup ---
        For Each grp In triList.GroupBy(Function(t) t.SmoothingGroup).OrderBy(Function(gp) gp.Key)
            Dim sg = New XElement(ns + "smoothingGroup",
                                New XAttribute("version", "3"),
                                New XAttribute("id", grp.Key)
                                )
            ' sub-vértices para este grupo de smoothing
            Dim tvNode = New XElement(ns + "textureVertices")
            ' subMap starts fresh for each smoothing group, so a vertex shared by two groups gets
            ' a tv entry in each. For example, triangles (5,6,7) and (6,7,8) give tv ids 1 to 4
            ' for vertices 5 to 8, and the second face is written as 2,3,4.
            Dim subMap As New Dictionary(Of Integer, Integer) 'vertexId -> local sub-ID
            Dim subId = 1
            For Each tri In grp
                For Each vi In {tri.V0, tri.V1, tri.V2}
                    If Not subMap.ContainsKey(vi) Then
                        subMap(vi) = subId
                        tvNode.Add(New XElement(ns + "tv",
                                            New XAttribute("id", subId),
                                            New XElement(ns + "vId", globalToLocal(vi))
                                            ))
                        subId += 1
                    End If
                Next
            Next
            sg.Add(tvNode)

            ' caras dentro de ese grupo
            Dim facesNode = New XElement(ns + "faces")
            Dim fid = 1
            For Each tri In grp
                facesNode.Add(New XElement(ns + "f",
                        New XAttribute("id", fid),
                        New XElement(ns + "v1", subMap(tri.V0)),
                        New XElement(ns + "v2", subMap(tri.V1)),
                        New XElement(ns + "v3", subMap(tri.V2))
                        ))
                fid += 1
            Next
            sg.Add(facesNode)

            geom.Add(sg)
        Next

        meshNode.Add(geom)
        parent.Add(meshNode)
        nextNodeId += 1
    End Sub

    Public Shared Sub CopiarProyectoAlPortapapeles(proj As ProyectoGeom)
        If proj Is Nothing Then Return

        ' The whole export is built in memory with only visible content, and then written to the
        ' clipboard.
        Dim rmrxDoc = GenerarRMRXDocumento(proj, RMRXExportMode.VisibleOnly, Nothing)
        WriteRmrxClipboard(rmrxDoc)
    End Sub
    ''' <summary>
    ''' Trims the text and cuts it after the first closing &lt;/recMinScene&gt; tag, matched without
    ''' regard to case, so any text after the root element is dropped before XDocument.Parse. If the
    ''' tag is absent, the trimmed text comes back unchanged; blank input is returned as is.
    ''' </summary>
    Private Shared Function LimpiarXmlRMRX(xml As String) As String
        If String.IsNullOrWhiteSpace(xml) Then Return xml
        xml = xml.Trim()
        Dim endTag = "</recMinScene>"
        Dim idx = xml.IndexOf(endTag, StringComparison.OrdinalIgnoreCase)
        If idx >= 0 Then
            xml = xml.Substring(0, idx + endTag.Length)
        End If
        Return xml
    End Function

    Public Shared Sub leer_portapapeles_y_pegar_en_proyecto(proyectoActual As ProyectoGeom)
        ' A null project throws, but an empty or whitespace clipboard returns quietly without
        ' changing the project.
        If proyectoActual Is Nothing Then Throw New ArgumentNullException(NameOf(proyectoActual))
        Dim rmrxData As String = ObtenerRMRXDesdePortapapeles()

        If String.IsNullOrWhiteSpace(rmrxData) Then
            Exit Sub
        End If

        rmrxData = rmrxData.Trim()
        rmrxData = LimpiarXmlRMRX(rmrxData)

        ' Errors from parsing, loading or the colour updates are shown in a message box and are
        ' not passed on to the caller.
        Try
            Dim partialDoc As XDocument = XDocument.Parse(rmrxData)
            ' Pasting always loads surfaces as surfaces (supAsLin False) and applies no east or
            ' north offset.
            CargarRMRXEnProyectoDesdeDocumento(proyectoActual, partialDoc, False, 0, 0)
            ' After loading, group colours are copied onto the triangles, and render colours are
            ' recomputed with fixed arguments 220, 50, 0.6 and True.
            proyectoActual.Triangulos.PasarColorDeGrupoaTriangulos()
            proyectoActual.Triangulos.UpdateRenderColorsFromSun(220, 50, 0.6, True)
        Catch ex As Exception
            MsgBox(TranslateImporter("Clipboard.PasteError", ex.Message), MsgBoxStyle.Critical, TranslateImporter("Clipboard.PasteErrorTitle"))
        End Try
    End Sub
    ''' <summary>
    ''' Reports progress 0 and then passes everything to CargarRMRXDesdeDocumento. The offsets
    ''' default to 0 when left out.
    ''' </summary>
    Public Shared Sub CargarRMRXEnProyectoDesdeDocumento(proj As ProyectoGeom, doc As XDocument, supAsLin As Boolean, Optional addE As Double = 0, Optional addN As Double = 0)
        If proj Is Nothing Then Throw New ArgumentNullException(NameOf(proj))
        If doc Is Nothing Then Throw New ArgumentNullException(NameOf(doc))

        ReportProgress(0, TranslateImporter("Progress.LoadingFromMemory"))
        CargarRMRXDesdeDocumento(proj, doc, supAsLin, addE, addN)
    End Sub

#Region " Sondeos "
    ''' <summary>
    ''' A linear search that ignores case and returns the index of the first field with that name,
    ''' or -1 when none matches.
    ''' </summary>
    Private Shared Function BuscarCampoAssay(grp As SondeoGroup, fieldName As String) As Integer
        For i As Integer = 0 To grp.AssayFields.Count - 1
            If grp.AssayFields(i).Name.Equals(fieldName, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns gray when the legend name is blank, the legend set is null or the name is missing.
    ''' Once a legend is found, a blank value or a value missing from Entries gets the legend's
    ''' NullColorArgb.
    ''' </summary>
    Private Shared Function ObtenerColorLeyendaAlfanumerica(
        valor As String,
        legendName As String,
        legends As Dictionary(Of String, RmrxAlphaLegend)) As Integer

        Dim defaultColor As Integer = Drawing.Color.Gray.ToArgb()

        If String.IsNullOrWhiteSpace(legendName) Then Return defaultColor
        If legends Is Nothing Then Return defaultColor

        Dim leg As RmrxAlphaLegend = Nothing
        If Not legends.TryGetValue(legendName, leg) Then
            Return defaultColor
        End If

        If String.IsNullOrWhiteSpace(valor) Then
            Return leg.NullColorArgb
        End If

        Dim col As Integer
        If leg.Entries.TryGetValue(valor, col) Then
            Return col
        End If

        Return leg.NullColorArgb
    End Function
    ''' <summary>
    ''' Each deviation's azimuth and inclination apply from its own distance up to the next record,
    ''' and the last record applies up to LongitudTotal. Each step moves h=len·cos(inc), X by
    ''' h·sin(az), Y by h·cos(az) and Z by len·sin(inc). For example, the collar at (0,0,0), one
    ''' record at 0 with az 90 and inc 0, LongitudTotal 100 and distancia 30 give (30, ~0, 0).
    ''' </summary>
    Private Shared Function PuntoSondeoEnDistancia(sond As Sondeo, distancia As Double) As Point3D
        If sond.Desviaciones Is Nothing OrElse sond.Desviaciones.Count = 0 Then
            Return New Point3D(sond.X0, sond.Y0, sond.Z0)
        End If

        ' The records are sorted here, so the caller's order does not matter. Any stretch before
        ' the first record's distance is not walked, and a target inside it returns the collar.
        Dim desv = sond.Desviaciones.OrderBy(Function(d) d.Distancia).ToList()

        Dim curX As Double = sond.X0
        Dim curY As Double = sond.Y0
        Dim curZ As Double = sond.Z0

        If distancia <= 0 Then
            Return New Point3D(curX, curY, curZ)
        End If

        For i As Integer = 0 To desv.Count - 1
            Dim startDist As Double = desv(i).Distancia
            Dim endDist As Double
            If i < desv.Count - 1 Then
                endDist = desv(i + 1).Distancia
            Else
                endDist = sond.LongitudTotal
            End If

            ' An interval ending before it starts is skipped, for example when LongitudTotal is
            ' shorter than the last record's distance.
            If endDist < startDist Then Continue For

            Dim segLen As Double
            If distancia >= endDist Then
                segLen = endDist - startDist
            ElseIf distancia > startDist Then
                segLen = distancia - startDist
            Else
                Exit For
            End If

            If segLen > 0 Then
                Dim azRad = desv(i).Azimut * Math.PI / 180.0
                Dim incRad = desv(i).Inclinacion * Math.PI / 180.0
                Dim h = segLen * Math.Cos(incRad)
                curX += h * Math.Sin(azRad)
                curY += h * Math.Cos(azRad)
                curZ += segLen * Math.Sin(incRad)
            End If

            ' The loop stops once the target falls inside this interval. A target beyond
            ' LongitudTotal walks every interval in full, so the result is clamped to the end of
            ' the hole.
            If distancia <= endDist Then Exit For
        Next

        Return New Point3D(curX, curY, curZ)
    End Function
    ''' <summary>
    ''' Rebuilds Puntos3D from the collar with one point for each later station, and each interval
    ''' uses the previous station's angles. Zero-length intervals add no point, so duplicate
    ''' distances leave fewer points than records, and no point is added for the part beyond the
    ''' last record.
    ''' </summary>
    Private Shared Sub CalcularTrayectoriaRMRX(sond As Sondeo)
        sond.Puntos3D.Clear()
        If sond.Desviaciones Is Nothing OrElse sond.Desviaciones.Count = 0 Then
            sond.Puntos3D.Add(New Point3D(sond.X0, sond.Y0, sond.Z0))
            Exit Sub
        End If
        Dim desv = sond.Desviaciones.OrderBy(Function(d) d.Distancia).ToList()
        Dim curX As Double = sond.X0
        Dim curY As Double = sond.Y0
        Dim curZ As Double = sond.Z0
        sond.Puntos3D.Add(New Point3D(curX, curY, curZ))
        For i As Integer = 1 To desv.Count - 1
            Dim dPrev = desv(i - 1)
            Dim dCurr = desv(i)
            Dim segLen = dCurr.Distancia - dPrev.Distancia
            If segLen <= 0 Then Continue For
            Dim azRad = dPrev.Azimut * Math.PI / 180.0
            Dim incRad = dPrev.Inclinacion * Math.PI / 180.0
            Dim horiz = segLen * Math.Cos(incRad)
            Dim dx = horiz * Math.Sin(azRad)
            Dim dy = horiz * Math.Cos(azRad)
            Dim dz = segLen * Math.Sin(incRad)
            curX += dx
            curY += dy
            curZ += dz
            sond.Puntos3D.Add(New Point3D(curX, curY, curZ))
        Next
    End Sub
    ''' <summary>
    ''' Returns gray when there is no legend set or the name is not found. Otherwise the colour
    ''' comes from ObtenerColorLeyendaNumerica with the matching legend.
    ''' </summary>
    Private Shared Function ObtenerColorLeyendaNumericaRMRX(
        value As Double,
        legendName As String,
        legends As Dictionary(Of String, RmrxNumericLegend)) As Integer

        If legends Is Nothing Then Return Drawing.Color.Gray.ToArgb()

        Dim leg As RmrxNumericLegend = Nothing
        If Not legends.TryGetValue(legendName, leg) Then
            Return Drawing.Color.Gray.ToArgb()
        End If

        Return ObtenerColorLeyendaNumerica(value, leg)
    End Function
#End Region
End Class
