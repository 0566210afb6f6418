' Builds depth intervals for a roof-and-base model from drill holes and later writes a computed
' roof, base or solid into the project's triangle mesh. Capture runs under project.SyncGeom and
' turns each hole's lithology or zone rows into merged intervals, each with a 3D trace. It also
' stores per-hole group references and snapshot strings, so Matches can later confirm that the
' same holes are still unchanged. Contact reduces one interval's trace to an ordered pair of end
' points. AddResult appends mesh groups and, if any step fails, truncates the mesh back to its
' earlier state.
Option Strict On
Option Explicit On

Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces
Imports GarmeRen

Public NotInheritable Class RoofBaseInterval
    Public Property Id As Integer
    Public Property HoleKey As String
    Public Property HoleName As String
    Public Property Category As String
    Public Property FromDepth As Double
    Public Property ToDepth As Double
    Public Property Occurrence As Integer
    Public Property Confirmed As Boolean
    Public Property ColorArgb As Integer
    Public Property Trace As Point3D()

    ''' <summary>
    ''' Uses only the first and last trace points. It throws when they coincide, meaning a squared
    ''' distance below 1e-16 (a distance below 1e-8). The higher end is passed first; when both ends
    ''' have equal Z, the first trace point counts as the higher one.
    ''' </summary>
    Public Function Contact() As RoofBaseContact
        Dim a = Trace.First()
        Dim b = Trace.Last()
        Dim dx = b.X - a.X, dy = b.Y - a.Y, dz = b.Z - a.Z
        If dx * dx + dy * dy + dz * dz < 1.0E-16 Then Throw New ArgumentException("InvalidContacts")
        Return New RoofBaseContact(Id, HoleKey, HoleName, If(a.Z >= b.Z, a, b), If(a.Z >= b.Z, b, a))
    End Function
End Class

Public NotInheritable Class RoofBaseSource
    Public Property Intervals As RoofBaseInterval()
    Public Property Traces As LineSegment()
    Friend Holes As Sondeo()
    Friend Groups As SondeoGroup()
    Friend Fingerprints As String()
    ''' <summary>
    ''' Holes, Groups and Fingerprints are parallel arrays that Capture fills together. The result
    ''' is true only if the project is not disposed and, for every hole, the hole is still
    ''' available, its group slot holds the same group object as before, and re-encoding the hole
    ''' yields the stored snapshot string.
    ''' </summary>
    Public Function Matches(project As ProyectoGeom) As Boolean
        SyncLock project.SyncGeom
            Return Not project.IsDisposed AndAlso
                   Enumerable.Range(0, Holes.Length).All(
                       Function(i) LithologyModelOperations.Available(project, Holes(i)) AndAlso
                           ReferenceEquals(project.Sondeos.Groups(Holes(i).GroupIndex), Groups(i)) AndAlso
                           SondeoSnapshotCodec.Write(New SondeoGroup(), {Holes(i)}) = Fingerprints(i))
        End SyncLock
    End Function
End Class

Public NotInheritable Class RoofBaseModelOperations
    ''' <summary>
    ''' Falls back from trimmed Valor to trimmed Descripcion, then to a positive IdItem as invariant
    ''' text. Otherwise it returns an empty string, which Capture treats as a gap and skips.
    ''' </summary>
    Private Shared Function Category(row As SondeoIntervalo) As String
        If String.IsNullOrWhiteSpace(row.Valor) Then Return If(String.IsNullOrWhiteSpace(row.Descripcion), If(row.IdItem > 0, row.IdItem.ToString(Globalization.CultureInfo.InvariantCulture), ""), row.Descripcion.Trim())
        Return row.Valor.Trim()
    End Function

    Public Shared Function Capture(project As ProyectoGeom, holes As IEnumerable(Of Sondeo), Optional field As String = "@lithology") As RoofBaseSource
        If field <> "@lithology" AndAlso field <> "@zones" Then Throw New ArgumentException("InvalidParameters")
        SyncLock project.SyncGeom
            Dim selectedHoles = holes.Distinct().ToArray()
            Dim intervals As New List(Of RoofBaseInterval)
            If selectedHoles.Length = 0 OrElse selectedHoles.Any(Function(h) Not LithologyModelOperations.Available(project, h)) Then Throw New ArgumentException("ChangedSource")
            Dim src As New RoofBaseSource With {.Holes = selectedHoles, .Groups = selectedHoles.Select(Function(h) project.Sondeos.Groups(h.GroupIndex)).ToArray()}
            src.Fingerprints = selectedHoles.Select(Function(h) SondeoSnapshotCodec.Write(New SondeoGroup(), {h})).ToArray
            src.Traces = LithologyModelOperations.CaptureTraces(project, selectedHoles)
            For holeIndex = 0 To selectedHoles.Length - 1
                Dim holeRecord = selectedHoles(holeIndex), source = If(field = "@zones", LithologyModelOperations.ZoneIntervals(project, holeRecord), holeRecord.Lithologias.ToArray())
                ' Rows are sorted by Desde. Occurrence counts are kept separately for each hole
                ' and ignore letter case.
                Dim rows = source.OrderBy(Function(r) r.Desde).ToArray(), occurrences As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase), index As Integer = 0
                While index < rows.Length
                    Dim start = index, value = Category(rows(index))
                    If value.Length = 0 Then index += 1 : Continue While
                    ' Extends the run while the next row has the same category (ignoring case) and
                    ' starts within 1e-8 of where the current row ends. For example, Clay 0–5,
                    ' clay 5–8 and Sand 8–9 give Clay 0–8, then Sand 8–9.
                    While index + 1 < rows.Length AndAlso String.Equals(Category(rows(index + 1)), value, StringComparison.OrdinalIgnoreCase) AndAlso Math.Abs(rows(index + 1).Desde - rows(index).Hasta) < 0.00000001
                        index += 1
                    End While
                    ' The merged rows' segments must chain exactly end to start; a break throws
                    ' InvalidTrajectory.
                    Dim segments = LithologyModelOperations.IntervalSegments(holeRecord, rows.Skip(start).Take(index - start + 1)).ToArray()
                    Dim trace As New List(Of Point3D)()
                    For Each segment In segments
                        If trace.Count = 0 Then trace.Add(segment.A)
                        If Not trace.Last().Equals(segment.A) Then Throw New ArgumentException("InvalidTrajectory")
                        trace.Add(segment.B)
                    Next
                    If trace.Count < 2 Then Throw New ArgumentException("InvalidIntervals")
                    ' In lithology mode, a run counts as confirmed only if a contiguous, non-empty
                    ' row lies directly above it and another directly below it. A run at the top
                    ' of the hole, or one next to a gap, stays unconfirmed.
                    Dim hasPrev = start > 0 AndAlso Math.Abs(rows(start - 1).Hasta - rows(start).Desde) < 0.00000001 AndAlso Category(rows(start - 1)).Length > 0,
                        hasNext = index + 1 < rows.Length AndAlso Math.Abs(rows(index + 1).Desde - rows(index).Hasta) < 0.00000001 AndAlso Category(rows(index + 1)).Length > 0,
                        color = rows(start).ColorArgb
                    ' A colour with a zero alpha byte is read as an OLE colour and converted to
                    ' ARGB.
                    If (color And &HFF000000) = 0 Then color = System.Drawing.ColorTranslator.FromOle(color).ToArgb()
                    occurrences(value) = occurrences.GetValueOrDefault(value) + 1
                    ' Id is the interval's position across all holes, and HoleKey is the hole's
                    ' index in selectedHoles. The second Clay run in the same hole gets Occurrence
                    ' 2.
                    intervals.Add(New RoofBaseInterval With {.Id = intervals.Count, .HoleKey = holeIndex.ToString(Globalization.CultureInfo.InvariantCulture), .HoleName = If(String.IsNullOrWhiteSpace(holeRecord.Id), holeRecord.Nombre, holeRecord.Id), .Category = value, .FromDepth = rows(start).Desde, .ToDepth = rows(index).Hasta, .Occurrence = occurrences(value), .Confirmed = field = "@zones" OrElse (hasPrev AndAlso hasNext), .ColorArgb = color, .Trace = trace.ToArray()})
                    index += 1
                End While
            Next
            src.Intervals = intervals.ToArray()
            Return src
        End SyncLock
    End Function

    ''' <summary>
    ''' Mode 0 adds roof and base, mode 1 adds only the solid, and mode 2 adds all three with only
    ''' the solid visible. The method returns the new group indexes.
    ''' </summary>
    Public Shared Function AddResult(project As ProyectoGeom, result As RoofBaseResult, name As String, mode As Integer, description As String, roofName As String, baseName As String, solidName As String) As Integer()
        If project.IsDisposed OrElse String.IsNullOrWhiteSpace(name) OrElse mode < 0 OrElse mode > 2 Then Throw New ArgumentException("InvalidParameters")
        SyncLock project.SyncGeom
            ' These counts are recorded before any change so the Catch block can truncate each
            ' list back to them.
            Dim m = project.Triangulos, groupBase = m.Groups.Count, vertexBase = m.Vertices.Count, triangleBase = m.Triangles.Count, itemBase = project.DrawItemCount
            Dim groups As New List(Of TriangleGroup)(), indexes As New List(Of Integer)(), envelopes As New List(Of (Result As BlockEnvelopeResult, Suffix As String))()
            If mode <> 1 Then
                envelopes.Add((result.Roof, roofName))
                envelopes.Add((result.Base, baseName))
            End If
            If mode <> 0 Then envelopes.Add((result.Solid, solidName))
            Try
                Dim usedNames = m.Groups.Select(Function(g) g.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
                For Each item In envelopes
                    ' If "Name — Roof" is already taken, the name becomes "Name — Roof (2)", then
                    ' "(3)" and so on. Adding each chosen name to usedNames keeps envelopes from
                    ' the same call from colliding.
                    Dim groupName = name.Trim() + " — " + item.Suffix, copyNumber = 2, rootName = groupName
                    While usedNames.Contains(groupName)
                        groupName = rootName + " (" + CStr(copyNumber) + ")"
                        copyNumber += 1
                    End While
                    usedNames.Add(groupName)
                    Dim vertexStart = m.Vertices.Count, groupIndex = m.AddGroup(groupName), grp = m.Groups(groupIndex)
                    ' The group takes the colour of the envelope's first triangle. An envelope
                    ' with no triangles makes this index throw, which the Catch block rolls back.
                    grp.Visible = mode <> 2 OrElse ReferenceEquals(item.Result, result.Solid) : grp.Active = True : grp.ColorArgb = item.Result.Triangles(0).ColorArgb
                    grp.Suavizado = True : grp.SmoothingMode = TriangleSmoothingMode.Vertex : grp.EdgeWidth = 0.0!
                    For Each vertex In item.Result.Vertices
                        m.AddVertex(vertex, 0, 0.0!)
                    Next
                    For Each tri In item.Result.Triangles
                        ' Envelope triangle indices are local to the envelope, so they are offset
                        ' by the mesh vertex count taken before its vertices were appended.
                        m.AddTriangleToGroup(groupIndex, vertexStart + tri.A, vertexStart + tri.B, vertexStart + tri.C, tri.ColorArgb, -1, Nothing, 0)
                    Next
                    project.UpdateTriangleSunShading(groupIndex)
                    project.EnsureDrawItem(TipoEntidad.Triangulo, groupIndex)
                    groups.Add(grp)
                    indexes.Add(groupIndex)
                Next
                Dim cmd As New AddEntitiesCommand(project, groups, description)
                cmd.Execute()
                project.RegistrarComandoEjecutado(cmd)
            Catch
                m.Groups.RemoveRange(groupBase, m.Groups.Count - groupBase)
                m.Vertices.RemoveRange(vertexBase, m.Vertices.Count - vertexBase)
                m.Triangles.RemoveRange(triangleBase, m.Triangles.Count - triangleBase)
                project.RemoveDrawItemsFrom(itemBase)
                Throw
            End Try
            ' Runs only after the command has been executed and registered: it selects the new
            ' groups, recomputes the 3D bounds and notifies listeners.
            project.SetSelection(indexes.Select(Function(i) New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = i}))
            project.RecalcularLimites3D()
            project.NotifyProyectoModificado()
            Return indexes.ToArray()
        End SyncLock
    End Function
End Class
