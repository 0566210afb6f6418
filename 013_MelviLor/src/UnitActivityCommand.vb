' Builds undoable edit commands that switch the Active flag of points, blocks, Sondeo entries and
' CapaEntity units, and that move whole triangle groups, their ellipsoids and surface segments.
' Each command records the before and after state of every affected item when it is built, and
' Execute and Undo write one set or the other back into the project. The activity helpers scan the
' project under its SyncGeom lock, and the activity command writes under the same lock. The move
' command gives vertices shared with unselected faces moved copies, which Execute appends and Undo
' removes, so only the selected faces move.
Imports GarmeRen

Public NotInheritable Class UnitActivityOperations

    ''' <summary>
    ''' Returns False without running anything when the project is missing or disposed, the Sondeo
    ''' is not in the project's list, its group index is out of range or its group is deleted, or it
    ''' already has the requested state. Otherwise the change goes through the project's command
    ''' runner so it can be undone.
    ''' </summary>
    Public Shared Function SetSondeoActive(project As ProyectoGeom, hole As Sondeo, active As Boolean, description As String) As Boolean
        If project Is Nothing OrElse project.IsDisposed OrElse hole Is Nothing Then Return False
        If hole.Active = active OrElse Not project.Sondeos.Sondeos.Contains(hole) Then Return False
        If hole.GroupIndex < 0 OrElse hole.GroupIndex >= project.Sondeos.Groups.Count OrElse project.Sondeos.Groups(hole.GroupIndex).Deleted Then Return False

        ' Built with invert True, so Execute writes Not original. For an inactive Sondeo and
        ' active True, Execute sets True and Undo restores False.
        Dim command As New UnitActivityCommand(project, New List(Of (Integer, Boolean))(), New List(Of (Sondeo, Boolean)) From {(hole, hole.Active)}, New List(Of (CapaEntity, Boolean))(), True, description, Nothing)
        project.EjecutarComando(command)
        Return True
    End Function

    ''' <summary>
    ''' Collects entities of one kind from non-deleted groups. With invert False it takes only
    ''' inactive ones, which Execute activates. With invert True it takes all of them, and Execute
    ''' flips each one.
    ''' </summary>
    Public Shared Function BuildCommand(project As ProyectoGeom, kind As TipoEntidad, invert As Boolean, description As String) As UnitActivityCommand
        ' An unsupported kind throws even when the project is missing, because this check runs
        ' first.
        If kind <> TipoEntidad.Bloque AndAlso kind <> TipoEntidad.Sondeo AndAlso kind <> TipoEntidad.Capa AndAlso kind <> TipoEntidad.Punto Then
            Throw New ArgumentOutOfRangeException(NameOf(kind))
        End If

        If project Is Nothing OrElse project.IsDisposed Then Return Nothing
        Dim pointChanges As New List(Of (Integer, Boolean))()
        Dim blockChanges As New List(Of (Integer, Boolean))()
        Dim holeChanges As New List(Of (Sondeo, Boolean))()
        Dim unitChanges As New List(Of (CapaEntity, Boolean))()

        ' Reading under SyncGeom keeps the recorded states consistent with Apply, which takes the
        ' same lock.
        SyncLock project.SyncGeom
            If kind = TipoEntidad.Punto Then
                For i As Integer = 0 To project.Puntos.Points.Count - 1
                    Dim point = project.Puntos.Points(i)
                    If point.GroupIndex >= 0 AndAlso point.GroupIndex < project.Puntos.Groups.Count AndAlso Not project.Puntos.Groups(point.GroupIndex).Deleted AndAlso (invert OrElse Not point.Active) Then
                        ' Points and blocks are recorded by list index, so the command relies on
                        ' those lists keeping their order until Execute and Undo run.
                        pointChanges.Add((i, point.Active))
                    End If
                Next
            ElseIf kind = TipoEntidad.Bloque Then
                For i As Integer = 0 To project.Bloques.Blocks.Count - 1
                    Dim block = project.Bloques.Blocks(i)
                    If block.GroupIndex >= 0 AndAlso block.GroupIndex < project.Bloques.Groups.Count AndAlso Not project.Bloques.Groups(block.GroupIndex).Deleted AndAlso (invert OrElse Not block.Active) Then
                        blockChanges.Add((i, block.Active))
                    End If
                Next
            ElseIf kind = TipoEntidad.Sondeo Then
                For Each hole In project.Sondeos.Sondeos
                    If hole Is Nothing Then Continue For
                    If hole.GroupIndex >= 0 AndAlso hole.GroupIndex < project.Sondeos.Groups.Count AndAlso Not project.Sondeos.Groups(hole.GroupIndex).Deleted AndAlso (invert OrElse Not hole.Active) Then
                        holeChanges.Add((hole, hole.Active))
                    End If
                Next
            Else
                ' Units are filtered only by their group's Deleted flag, and null units are
                ' skipped.
                For Each group As CapaGroup In project.Capas.Groups
                    If group.Deleted Then Continue For
                    For Each unit As CapaEntity In group.Units
                        If unit Is Nothing Then Continue For
                        If invert OrElse Not unit.Active Then unitChanges.Add((unit, unit.Active))
                    Next
                Next
            End If
        End SyncLock

        ' When nothing qualifies the result is Nothing instead of a command with no entries.
        If blockChanges.Count + holeChanges.Count + unitChanges.Count + pointChanges.Count = 0 Then Return Nothing
        Return New UnitActivityCommand(project, blockChanges, holeChanges, unitChanges, invert, description, pointChanges)
    End Function

End Class

''' <summary>
''' Keeps each entity's Active flag from before the edit. Execute derives the new flag from it, and
''' Undo writes it back, so repeated Execute and Undo calls give the same results.
''' </summary>
Public NotInheritable Class UnitActivityCommand
    Implements ModeloGeometria.IEditCommand
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _blocks As List(Of (Integer, Boolean))
    Private ReadOnly _holes As List(Of (Sondeo, Boolean))
    Private ReadOnly _units As List(Of (CapaEntity, Boolean))
    Private ReadOnly _points As List(Of (Integer, Boolean))
    Private ReadOnly _invert As Boolean

    Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description
    ''' <summary>
    ''' Counts every recorded entry, including any whose flag Execute would leave unchanged.
    ''' </summary>
    Public ReadOnly Property ChangedCount As Integer
        Get
            Return _blocks.Count + _holes.Count + _units.Count + _points.Count
        End Get
    End Property

    Friend Sub New(project As ProyectoGeom, blocks As List(Of (Integer, Boolean)), holes As List(Of (Sondeo, Boolean)), units As List(Of (CapaEntity, Boolean)), invert As Boolean, description As String, Optional points As List(Of (Integer, Boolean)) = Nothing)
        ' A missing point list becomes empty, so Apply and ChangedCount can iterate it without a
        ' null check.
        _points = If(points, New List(Of (Integer, Boolean))())
        _project = project : _blocks = blocks : _holes = holes : _units = units : _invert = invert
        Me._Description = description
    End Sub

    Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
        Apply(False)
    End Sub

    Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
        Apply(True)
    End Sub

    ''' <summary>
    ''' Undo always gives the original flag. Execute gives True when not inverting and Not original
    ''' when inverting. For example, with invert True and original True, Execute writes False and
    ''' Undo writes True.
    ''' </summary>
    Private Function State(original As Boolean, undo As Boolean) As Boolean
        If Not undo Then
            If Not _invert Then
                Return True
            End If
            Return Not original
        End If
        Return original
    End Function

    Private Sub Apply(undo As Boolean)
        SyncLock _project.SyncGeom
            For Each entry In _points
                ' The element is read, changed and then reassigned at the same index.
                Dim point = _project.Puntos.Points(entry.Item1)
                point.Active = State(entry.Item2, undo)
                _project.Puntos.Points(entry.Item1) = point
            Next
            For Each entry In _blocks
                Dim block = _project.Bloques.Blocks(entry.Item1)
                block.Active = State(entry.Item2, undo)
                _project.Bloques.Blocks(entry.Item1) = block
            Next
            For Each entry In _holes
                ' Sondeo and CapaEntity entries are held by reference and changed directly.
                entry.Item1.Active = State(entry.Item2, undo)
            Next
            For Each entry In _units
                entry.Item1.Active = State(entry.Item2, undo)
            Next
        End SyncLock
    End Sub

End Class

''' <summary>
''' Moves selected triangle groups and surface groups by delta. Every before and after state is
''' computed in the constructor.
''' </summary>
Friend NotInheritable Class WholeGeometryMoveCommand
    Implements ModeloGeometria.IEditCommand
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _surfaces As New List(Of (Integer, SurfaceSegment, SurfaceSegment))()
    Private ReadOnly _vertices As New List(Of (Integer, TriVertex, TriVertex))()
    Private ReadOnly _shared As New List(Of TriVertex)()
    Private ReadOnly _faces As New List(Of (Integer, Triangle, Triangle))()
    Private ReadOnly _groups As HashSet(Of Integer)
    Private ReadOnly _ellipsoids As New List(Of (Integer, EllipsoidDefinition, EllipsoidDefinition))()
    Private ReadOnly _vertexCount As Integer
    Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description

    Public Sub New(project As ProyectoGeom, selection As IEnumerable(Of EntityRef), delta As Point3D, anchor As Point3D?, target As Point3D?, description As String)
        _project = project : Me._Description = description
        Dim selected = selection.ToArray()
        ' Selected Triangulo refs choose the triangle groups to move, and Superficie refs choose
        ' the surface groups.
        _groups = selected.Where(Function(k) k.Tipo = TipoEntidad.Triangulo).Select(Function(k) k.GroupIndex).ToHashSet()
        Dim surfaceGroups = selected.Where(Function(k) k.Tipo = TipoEntidad.Superficie).Select(Function(k) k.GroupIndex).ToHashSet()
        Dim Transform As Func(Of Point3D, Point3D) = Function(p)
                                                         ' When both anchor and target are given, a point
                                                         ' equal to anchor moves exactly to target; every
                                                         ' other point is shifted by delta. A non-finite
                                                         ' result throws here, during construction, before
                                                         ' the project is changed.
                                                         Dim q = If(anchor.HasValue AndAlso target.HasValue AndAlso p.Equals(anchor.Value), target.Value, New Point3D(p.X + delta.X, p.Y + delta.Y, p.Z + delta.Z))
                                                         If Not IsFinite(q.X) OrElse Not IsFinite(q.Y) OrElse Not IsFinite(q.Z) Then Throw New ArgumentException("Edit.InvalidMove")
                                                         Return q
                                                     End Function
        If surfaceGroups.Count > 0 Then
            For i As Integer = 0 To project.Superficies.Segments.Count - 1
                Dim original = project.Superficies.Segments(i)
                If Not surfaceGroups.Contains(original.GroupIndex) Then Continue For
                Dim moved = original : moved.StartPoint = Transform(original.StartPoint) : moved.EndPoint = Transform(original.EndPoint)
                _surfaces.Add((i, original, moved))
            Next
        End If
        ' The count is captured before any copies are appended, and Undo uses it as the start of
        ' the range it removes.
        _vertexCount = project.Triangulos.Vertices.Count
        If _groups.Count = 0 Then Return
        For Each g In _groups
            Dim original = project.Triangulos.Groups(g).Ellipsoid
            If original Is Nothing Then Continue For
            ' Only the centre X, Y and Z pass through Transform. Both the before and after states
            ' are stored as Clone results.
            Dim moved = original.Clone() : Dim p = Transform(New Point3D(original.X, original.Y, original.Z))
            moved.X = p.X : moved.Y = p.Y : moved.Z = p.Z
            _ellipsoids.Add((g, original.Clone(), moved))
        Next
        ' touchedOwn marks vertices used by faces of selected groups, and touchedShared marks
        ' vertices used by any other face. A vertex can be in both.
        Dim touchedOwn As New BitArray(_vertexCount), touchedShared As New BitArray(_vertexCount)
        For Each face In project.Triangulos.Triangles
            Dim bits = If(_groups.Contains(face.GroupIndex), touchedOwn, touchedShared)
            bits(face.V0) = True : bits(face.V1) = True : bits(face.V2) = True
        Next
        Dim sharedReplacement As New Dictionary(Of Integer, Integer)()
        For index As Integer = 0 To _vertexCount - 1
            If Not touchedOwn(index) Then Continue For
            Dim originalVertex = project.Triangulos.Vertices(index)
            Dim movedVertex = originalVertex : movedVertex.Position = Transform(originalVertex.Position)
            ' Moving a shared vertex in place would also drag the unselected faces, so a moved
            ' copy is queued instead and its future index recorded. For example, with 10 vertices
            ' and shared vertices 3 and 7, the copies get indices 10 and 11.
            If touchedShared(index) Then
                sharedReplacement(index) = _vertexCount + _shared.Count : _shared.Add(movedVertex)
            Else
                ' A vertex used only by selected faces is moved in place.
                _vertices.Add((index, originalVertex, movedVertex))
            End If
        Next
        ' If no vertex is shared, no face needs new indices.
        If sharedReplacement.Count = 0 Then Return
        For i As Integer = 0 To project.Triangulos.Triangles.Count - 1
            Dim originalFace = project.Triangulos.Triangles(i)
            If Not _groups.Contains(originalFace.GroupIndex) Then Continue For
            Dim movedFace = originalFace, replacement As Integer
            If sharedReplacement.TryGetValue(originalFace.V0, replacement) Then movedFace.V0 = replacement
            If sharedReplacement.TryGetValue(originalFace.V1, replacement) Then movedFace.V1 = replacement
            If sharedReplacement.TryGetValue(originalFace.V2, replacement) Then movedFace.V2 = replacement
            ' Only faces of selected groups that use a shared vertex are recorded, with their new
            ' indices.
            If movedFace.V0 <> originalFace.V0 OrElse movedFace.V1 <> originalFace.V1 OrElse movedFace.V2 <> originalFace.V2 Then _faces.Add((i, originalFace, movedFace))
        Next
    End Sub

    Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
        ' The copies must be appended before Apply points faces at indices from _vertexCount
        ' onward. They are appended again on every Execute, and they land at the same positions
        ' only if the list is back to _vertexCount entries.
        _project.Triangulos.Vertices.AddRange(_shared) : Apply(False)
    End Sub

    Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
        ' Faces return to their original indices first. Then the copies are removed starting at
        ' _vertexCount, which assumes nothing was appended after them.
        Apply(True)
        If _shared.Count > 0 Then _project.Triangulos.Vertices.RemoveRange(_vertexCount, _shared.Count)
    End Sub

    Private Sub Apply(undo As Boolean)
        For Each change In _ellipsoids
            ' Each call gives the group a new Clone of the stored state, not the stored object
            ' itself.
            _project.Triangulos.Groups(change.Item1).Ellipsoid = If(undo, change.Item2, change.Item3).Clone()
        Next
        For Each change In _surfaces
            _project.Superficies.Segments(change.Item1) = If(undo, change.Item2, change.Item3)
        Next
        For Each change In _vertices
            _project.Triangulos.Vertices(change.Item1) = If(undo, change.Item2, change.Item3)
        Next
        For Each change In _faces
            _project.Triangulos.Triangles(change.Item1) = If(undo, change.Item2, change.Item3)
        Next
        ' Both directions clear HasBounds and call InvalidateMesh on every selected triangle
        ' group, whether or not its vertices changed.
        For Each g In _groups
            Dim group As TriangleGroup = _project.Triangulos.Groups(g)
            group.HasBounds = False
            group.InvalidateMesh()
        Next
    End Sub

End Class
