' Runs a surface segment cleanup as an undoable edit that is rejected if the surface changed
' meanwhile. Capture records a snapshot of each requested group under SyncGeom. The cleanup
' results are computed outside this code and passed to Apply in the same order as the snapshots.
' Apply rechecks every snapshot against the live surface, then builds a command only for groups
' that changed or need regrouping and executes it. The command swaps between the snapshot segments
' and the cleaned segments for undo and redo.
Imports MelviLor.ModeloGeometria
Imports GalvaRo.Surfaces
Imports GarmeRen

Public NotInheritable Class SurfaceCleanupSnapshot
    Public ReadOnly Property GroupIndex As Integer
    Public ReadOnly Property Group As SurfaceGroup
    Public ReadOnly Property NeedsRegrouping As Boolean
    Public ReadOnly Property Segments As SurfaceSegment()

    Public Sub New(project As ProyectoGeom, index As Integer)
        _GroupIndex = index
        _Group = project.Superficies.Groups(index)
        _Segments = project.Superficies.GetSegmentsOfGroup(index).ToArray()
        ' Regrouping is needed when the group's segments are not contiguous, or when their count
        ' differs from Group.Count.
        _NeedsRegrouping = Not project.Superficies.IsGroupContiguous(index) OrElse Segments.Length <> Group.Count
        ' The Deleted check runs after the fields are set, but a deleted group still throws before
        ' a snapshot is returned.
        If Group.Deleted Then Throw New ArgumentException("SourceChanged")
    End Sub
End Class

Public NotInheritable Class SurfaceCleanupOperations
    Public Shared Function Capture(project As ProyectoGeom, indices As IEnumerable(Of Integer)) As SurfaceCleanupSnapshot()
        SyncLock project.SyncGeom
            ' Distinct keeps one snapshot per index; a duplicate would make the command's
            ' Dictionary.Add throw.
            Return indices.Distinct().Select(Function(index) New SurfaceCleanupSnapshot(project, index)).ToArray()
        End SyncLock
    End Function

    Public Shared Function Apply(project As ProyectoGeom, snapshots() As SurfaceCleanupSnapshot,
                                 results() As SurfacePolylineCleanupResult,
                                 description As String) As IEditCommand
        ' Snapshots and results are paired by position.
        If snapshots.Length <> results.Length Then Throw New ArgumentException("InvalidGeometry")

        ' Comprobación y escritura atómicas: si la superficie ha cambiado, la operación se anula.
        SyncLock project.SyncGeom
            For Each snapshot In snapshots
                Dim source = project.Superficies
                ' ReferenceEquals detects a group object that was replaced at the same index, not
                ' only one that was removed.
                If snapshot.GroupIndex < 0 OrElse snapshot.GroupIndex >= source.Groups.Count OrElse
                   Not ReferenceEquals(snapshot.Group, source.Groups(snapshot.GroupIndex)) OrElse
                   snapshot.Group.Deleted Then Throw New ArgumentException("SourceChanged")
                Dim currentSegments = source.GetSegmentsOfGroup(snapshot.GroupIndex).ToArray()
                If currentSegments.Length <> snapshot.Segments.Length Then Throw New ArgumentException("SourceChanged")
                ' Segments are compared pairwise in order, so a reordering also counts as a
                ' change.
                For i As Integer = 0 To currentSegments.Length - 1
                    If Not SurfacePolylineCleanup.SameSegment(currentSegments(i), snapshot.Segments(i)) Then Throw New ArgumentException("SourceChanged")
                Next
            Next

            ' For example, with 3 entries where only results(1).Changed and
            ' snapshots(2).NeedsRegrouping are true, indices is {1, 2}.
            Dim indices() As Integer = Enumerable.Range(0, results.Length).
                Where(Function(i) results(i).Changed OrElse snapshots(i).NeedsRegrouping).ToArray()
            ' With nothing to write, no command is created or executed.
            If indices.Length = 0 Then Return Nothing

            Dim command As New CleanSurfaceSegmentsCommand(project,
                indices.Select(Function(i) snapshots(i)).ToArray(),
                indices.Select(Function(i) results(i).Segments).ToArray(),
                description)
            project.EjecutarComando(command)
            Return command
        End SyncLock
    End Function
End Class

Friend NotInheritable Class CleanSurfaceSegmentsCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _snapshots() As SurfaceCleanupSnapshot
    ''' <summary>
    ''' _after(i) holds the cleaned segments for the group in _snapshots(i).
    ''' </summary>
    Private ReadOnly _after()() As SurfaceSegment

    Public ReadOnly Property Description As String Implements IEditCommand.Description

    Public Sub New(project As ProyectoGeom, snapshots() As SurfaceCleanupSnapshot, after()() As SurfaceSegment, description As String)
        _project = project
        _snapshots = snapshots
        _after = after
        _Description = description
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        Apply(False)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        Apply(True)
    End Sub

    ''' <summary>
    ''' Undo writes the snapshot segments and Execute writes the cleaned ones. All groups are
    ''' replaced in one ReplaceSegmentGroups call under the lock, then the 3D limits are
    ''' recalculated.
    ''' </summary>
    Private Sub Apply(undoing As Boolean)
        SyncLock _project.SyncGeom
            Dim groups As New Dictionary(Of Integer, SurfaceSegment())()
            For i As Integer = 0 To _snapshots.Length - 1
                groups.Add(_snapshots(i).GroupIndex, If(undoing, _snapshots(i).Segments, _after(i)))
            Next
            _project.Superficies.ReplaceSegmentGroups(groups)
            _project.RecalcularLimites3D()
        End SyncLock
    End Sub
End Class
