' Supports Taubin smoothing of one triangle group in two phases. Capture copies the group's faces,
' and only the vertices they use, into a compact re-indexed source while holding the geometry
' lock, along with optional line constraints and a fingerprint of the group. Apply later checks
' that the fingerprint still matches the project and adds the output as a new group through an
' undoable command that can hide the original. ApplyGeometry also accepts remeshed output, and it
' rolls the triangle store back if anything fails.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.Json
Imports System.Threading
Imports GalvaRo.Surfaces
Imports GarmeRen

Public NotInheritable Class TaubinSmoothingOperations

    ''' <summary>
    ''' A group qualifies only if its index is in range and it is undeleted, active and has at least
    ''' one triangle. A null or disposed project fails first, so the later checks never touch it.
    ''' </summary>
    Public Shared Function Available(project As ProyectoGeom, index As Integer) As Boolean
        Return project IsNot Nothing AndAlso
               Not project.IsDisposed AndAlso
               index >= 0 AndAlso
               index < project.Triangulos.Groups.Count AndAlso
               Not project.Triangulos.Groups(index).Deleted AndAlso
               project.Triangulos.Groups(index).Active AndAlso
               project.Triangulos.Groups(index).Count > 0
    End Function

    Public Shared Function Capture(project As ProyectoGeom,
                                   index As Integer,
                                   preserveConstraints As Boolean,
                                   Optional cancellation As CancellationToken = Nothing) As Snapshot
        cancellation.ThrowIfCancellationRequested()
        SyncLock project.SyncGeom
            If Not Available(project, index) Then Throw New ArgumentException("EmptySource")
            Dim source = project.Triangulos.Groups(index)
            Dim vertices As New List(Of TriVertex)()
            Dim triangles As New List(Of Triangle)()
            ' map translates project vertex indices into positions in the compact list, so a
            ' vertex shared by several faces is copied once and stays shared.
            Dim map As New Dictionary(Of Integer, Integer)()
            Dim constraints As New List(Of LineSegment)()
            For Each face In project.Triangulos.GetTrianglesOfGroup(index)
                ' Cancellation is polled once every 4096 faces, because the mask is zero only when
                ' the count is 0, 4096, 8192 and so on.
                If (triangles.Count And 4095) = 0 Then cancellation.ThrowIfCancellationRequested()
                Dim old = {face.V0, face.V1, face.V2}
                For i = 0 To 2
                    If old(i) < 0 OrElse old(i) >= project.Triangulos.Vertices.Count Then Throw New ArgumentException("InvalidGeometry")
                    Dim local As Integer
                    ' Worked case: faces (10,11,12) then (11,12,13) give local vertices 0, 1 and
                    ' 2, then reuse 1 and 2 while 13 becomes 3.
                    If Not map.TryGetValue(old(i), local) Then
                        local = vertices.Count
                        vertices.Add(project.Triangulos.Vertices(old(i)))
                        map.Add(old(i), local)
                    End If
                    old(i) = local
                Next
                Dim copied = face
                copied.V0 = old(0) : copied.V1 = old(1) : copied.V2 = old(2)
                triangles.Add(copied)
            Next
            ' Constraints come from undeleted line groups and undeleted surface groups alike.
            ' Segments whose group index is out of range are skipped, and surface segments are
            ' reduced to their two endpoints.
            If preserveConstraints Then
                For Each segment In project.Lineas.Segments
                    cancellation.ThrowIfCancellationRequested()
                    If segment.GroupIndex >= 0 AndAlso segment.GroupIndex < project.Lineas.Groups.Count AndAlso Not project.Lineas.Groups(segment.GroupIndex).Deleted Then constraints.Add(segment)
                Next
                For Each segment In project.Superficies.Segments
                    cancellation.ThrowIfCancellationRequested()
                    If segment.GroupIndex >= 0 AndAlso segment.GroupIndex < project.Superficies.Groups.Count AndAlso Not project.Superficies.Groups(segment.GroupIndex).Deleted Then constraints.Add(New LineSegment With {.StartPoint = segment.StartPoint, .EndPoint = segment.EndPoint})
                Next
            End If
            ' The revision, the group reference and a JSON copy of the group together let
            ' ApplyGeometry detect changes made while smoothing ran. The JSON copy also serves as
            ' the style template for the new group.
            Return New Snapshot With {.Index = index, .Revision = project.GeometryRevision, .Group = source, .Style = JsonSerializer.Serialize(source), .Source = New TaubinMeshSmoother.Source(vertices.ToArray(), triangles.ToArray(), constraints.ToArray())}
        End SyncLock
    End Function

    Public Shared Function Apply(project As ProyectoGeom, snapshot As Snapshot, result As TaubinMeshSmoother.Result, name As String, description As String, hideOriginal As Boolean) As Integer
        ' The output must have exactly as many vertices and triangles as the captured source; any
        ' other output is rejected before the project is touched.
        If result.Triangles.Length <> snapshot.Source.Triangles.Length OrElse result.Vertices.Length <> snapshot.Source.Vertices.Length Then Throw New ArgumentException("InvalidGeometry")
        Return ApplyGeometry(project, snapshot, result.Vertices, result.Triangles, name, description, hideOriginal)
    End Function

    Friend Shared Function ApplyGeometry(project As ProyectoGeom,
                                         snapshot As Snapshot,
                                         outputVertices As TriVertex(),
                                         outputFaces As Triangle(),
                                         name As String,
                                         description As String,
                                         hideOriginal As Boolean,
                                         Optional remeshed As Boolean = False) As Integer
        ' The snapshot is stale if the group is no longer available, the geometry revision has
        ' moved, a different object now sits at that index, or the group now serializes
        ' differently from the captured JSON.
        If Not Available(project, snapshot.Index) OrElse
           project.GeometryRevision <> snapshot.Revision OrElse
           Not ReferenceEquals(project.Triangulos.Groups(snapshot.Index), snapshot.Group) OrElse
           JsonSerializer.Serialize(snapshot.Group) <> snapshot.Style Then
            Throw New ArgumentException("SourceChanged")
        End If
        If outputFaces.Length = 0 OrElse outputVertices.Any(Function(v) Not IsFinite(v.Position.X) OrElse Not IsFinite(v.Position.Y) OrElse Not IsFinite(v.Position.Z)) Then
            Throw New ArgumentException("InvalidGeometry")
        End If
        Dim triangles = project.Triangulos
        Dim previousGroups = triangles.Groups.Count
        Dim previousVertices = triangles.Vertices.Count
        Dim previousFaces = triangles.Triangles.Count
        Dim previousDrawItems = project.DrawItemCount
        Dim previousVisible = snapshot.Group.Visible
        Dim previousSelection = project.SelectedEntities.ToArray()
        Try
            Dim used = triangles.Groups.Select(Function(group) group.Name).ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim effectiveName = name
            Dim suffix = 2
            While used.Contains(effectiveName)
                effectiveName = name & " (" & suffix & ")"
                suffix += 1
            End While
            ' Deserializing the captured JSON yields a new group object that carries the source's
            ' style. Its name, placement and state are then overwritten, and its bounds and
            ' ellipsoid are cleared so RecalculateGroupBounds starts fresh.
            Dim mesh = JsonSerializer.Deserialize(Of TriangleGroup)(snapshot.Style)
            mesh.Name = effectiveName
            mesh.StartIndex = previousFaces
            mesh.Count = outputFaces.Length
            mesh.Active = True
            mesh.Visible = True
            mesh.Deleted = False
            mesh.HasBounds = False
            mesh.Ellipsoid = Nothing
            ' For remeshed output, the benched surface id and all texture settings are cleared;
            ' smoothed output keeps the copied values.
            If remeshed Then
                mesh.BenchedSurfaceId = String.Empty
                mesh.UsesTexture = False
                mesh.TextureRasterPath = Nothing
                mesh.TextureLayers.Clear()
                mesh.NaturalTexture = Nothing
            End If
            triangles.Groups.Add(mesh)
            triangles.Vertices.AddRange(outputVertices)
            For Each face In outputFaces
                ' Indices are checked against the output's own vertex array before shifting. A bad
                ' face throws, and the catch removes the partly added group, vertices and faces.
                If face.V0 < 0 OrElse face.V0 >= outputVertices.Length OrElse
                   face.V1 < 0 OrElse face.V1 >= outputVertices.Length OrElse
                   face.V2 < 0 OrElse face.V2 >= outputVertices.Length Then
                    Throw New ArgumentException("InvalidGeometry")
                End If
                Dim f = face
                f.V0 += previousVertices : f.V1 += previousVertices : f.V2 += previousVertices
                ' Each face points at the new group, whose index equals the old group count, and
                ' all four order fields start at the face's own position in the store.
                f.GroupIndex = previousGroups
                f.OrderNE = triangles.Triangles.Count
                f.OrderZE = f.OrderNE : f.OrderZN = f.OrderNE : f.OrderVI = f.OrderNE
                triangles.Triangles.Add(f)
            Next
            mesh.InvalidateMesh()
            triangles.RecalculateGroupBounds(previousGroups)
            project.UpdateTriangleSunShading(previousGroups)
            project.EnsureDrawItem(TipoEntidad.Triangulo, previousGroups)
            ' The returned index is the new group's position, which is the group count saved
            ' before the append.
            project.EjecutarComando(New SmoothCommand(project, mesh, snapshot.Group, previousGroups, description, hideOriginal))
            Return previousGroups
        Catch
            snapshot.Group.Visible = previousVisible
            project.SetSelection(previousSelection)
            triangles.Groups.RemoveRange(previousGroups, triangles.Groups.Count - previousGroups)
            triangles.Vertices.RemoveRange(previousVertices, triangles.Vertices.Count - previousVertices)
            triangles.Triangles.RemoveRange(previousFaces, triangles.Triangles.Count - previousFaces)
            project.RemoveDrawItemsFrom(previousDrawItems)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Holds what Capture saw: the group index, the geometry revision, the group object, its JSON
    ''' form and the compact source passed to the smoother.
    ''' </summary>
    Public Class Snapshot
        Public Index As Integer
        Public Revision As Long
        Public Group As TriangleGroup
        Public Style As String
        Public Source As TaubinMeshSmoother.Source
    End Class

    ''' <summary>
    ''' Undoable step that combines an add-entities command with hiding the source group and
    ''' selecting the result. The source's visibility and the current selection are recorded at
    ''' construction so that Undo can restore both.
    ''' </summary>
    Private NotInheritable Class SmoothCommand
        Implements ModeloGeometria.IEditCommand

        Private ReadOnly _project As ProyectoGeom
        Private ReadOnly _inner As AddEntitiesCommand
        Private ReadOnly _source As TriangleGroup
        Private ReadOnly _visible As Boolean
        Private ReadOnly _hide As Boolean
        Private ReadOnly _selection As EntityRef()
        Private ReadOnly _index As Integer

        Public Sub New(project As ProyectoGeom, added As TriangleGroup, source As TriangleGroup, index As Integer, description As String, hide As Boolean)
            _project = project : _source = source : _index = index : _hide = hide : _visible = source.Visible
            _inner = New AddEntitiesCommand(project, {added}, description)
            _selection = project.SelectedEntities.ToArray()
            Me.Description = description
        End Sub

        Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description

        Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
            _inner.Execute()
            If _hide Then _source.Visible = False
            _project.SetSelection({New EntityRef With {.Tipo = TipoEntidad.Triangulo, .GroupIndex = _index}})
            _project.RecalcularLimites3D()
        End Sub

        Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
            _inner.Undo()
            ' Undo restores the recorded visibility instead of forcing True, so a source that was
            ' already hidden stays hidden.
            _source.Visible = _visible
            _project.SetSelection(_selection)
            _project.RecalcularLimites3D()
        End Sub
    End Class
End Class
