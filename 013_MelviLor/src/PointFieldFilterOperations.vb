' Filters a point group's points by comparing a numeric value against a threshold, in three steps.
' Capture copies the group's values and the whole point list under the project's SyncGeom lock.
' Calculate evaluates the comparison on that snapshot without touching the project, and it can be
' cancelled. Apply retakes the lock, checks that nothing captured has changed, then either
' deactivates or removes the selected points through a project command. Available gates both
' Capture and Apply, and the private Value helper reads a point's value the same way in every
' step.
Imports System.Text.Json
Imports System.Threading
Imports GalvaRo.Blocks
Imports GarmeRen

Public NotInheritable Class PointFieldFilterOperations
    ''' <summary>
    ''' Accepts only a live, visible, non-empty group that colours or sizes by value and whose value
    ''' source resolves: a field index of zero or more, or, for a group without fields, the
    ''' per-point data value.
    ''' </summary>
    Public Shared Function Available(project As ProyectoGeom, index As Integer) As Boolean
        If project Is Nothing OrElse project.IsDisposed OrElse index < 0 OrElse
            index >= project.Puntos.Groups.Count Then Return False
        Dim group = project.Puntos.Groups(index)
        Return Not group.Deleted AndAlso group.Visible AndAlso group.Count > 0 AndAlso
            (Not group.UseGroupColor OrElse group.ScaleSizeByValue) AndAlso
            ((PointDisplay.FieldIndex(group) >= 0) OrElse (group.Fields.Count = 0 AndAlso group.HasData))
    End Function
    Private Shared Function Value(point As GarmeRen.PointEntity, [field] As Integer) As Double?
        ' A negative field index means the point's own DataValue, present only when HasData is
        ' set; a values array that is missing or too short also yields no value.
        If [field] < 0 Then Return If(point.HasData, CType(point.DataValue, Double?), Nothing)
        Dim values = point.Values
        If values Is Nothing OrElse [field] >= values.Length Then Return Nothing
        Return values([field])
    End Function
    Public Class Snapshot
        Public GroupIndex As Integer
        Public Group As PointGroup
        Public FieldIndex As Integer
        ''' <summary>
        ''' FieldsJson holds the serialized field definitions so Apply can detect any change to them
        ''' by string comparison.
        ''' </summary>
        Public FieldName, FieldsJson As String
        Public Before As PointEntity()
        ''' <summary>
        ''' Indices lists absolute positions in Before, and Values is parallel to Indices, not to
        ''' Before.
        ''' </summary>
        Public Indices As Integer()
        Public Values As Double?()
    End Class
    Public Shared Function Capture(project As ProyectoGeom, index As Integer) As Snapshot
        SyncLock project.SyncGeom
            If Not Available(project, index) Then Throw New ArgumentException("InvalidSource")
            Dim group = project.Puntos.Groups(index)
            Dim field = PointDisplay.FieldIndex(group)
            ' The whole list is copied, not just the group, because Apply compares it element by
            ' element and rebuilds the point list from this array.
            Dim before = project.Puntos.Points.ToArray()
            Dim indices = Enumerable.Range(0, before.Length).Where(
                Function(i) before(i).GroupIndex = index).ToArray()
            Return New Snapshot With {.GroupIndex = index, .Group = group, .FieldIndex = field,
                .FieldName = group.ColorFieldName, .FieldsJson = JsonSerializer.Serialize(group.Fields),
                .Before = before, .Indices = indices,
                .Values = indices.Select(Function(i) Value(before(i), field)).ToArray()}
        End SyncLock
    End Function
    Public Shared Function Calculate(source As Snapshot, comparison As BlockFieldComparison,
                                     threshold As Double,
                                     Optional cancellation As CancellationToken = Nothing) As BlockFieldFilterResult
        ' Comparison values outside the enum and thresholds rejected by IsFinite are refused
        ' before any work is done.
        If Not [Enum].IsDefined(GetType(BlockFieldComparison), comparison) OrElse Not IsFinite(threshold) Then Throw New ArgumentException("InvalidParameters")
        Dim keep(source.Values.Length - 1) As Boolean, kept = 0, discarded = 0
        Dim minimum = CType(Nothing, Double?), maximum = CType(Nothing, Double?)
        For i = 0 To keep.Length - 1
            ' The default token never signals, so callers that pass no token run to the end.
            cancellation.ThrowIfCancellationRequested()
            Dim value = source.Values(i).GetValueOrDefault()
            ' Values that fail IsFinite count as discarded, stay unkept, and are left out of the
            ' minimum and maximum.
            If Not IsFinite(value) Then discarded += 1 : Continue For
            minimum = If(minimum Is Nothing, value, Math.Min(CDbl(minimum), value))
            maximum = If(maximum Is Nothing, value, Math.Max(CDbl(maximum), value))
            ' For example, values 2, 7 and 4 with Greater and a threshold of 3 give keep False,
            ' True, True, kept 2, minimum 2 and maximum 7.
            Select Case comparison
                Case BlockFieldComparison.GreaterOrEqual : keep(i) = value >= threshold
                Case BlockFieldComparison.Greater : keep(i) = value > threshold
                Case BlockFieldComparison.Less : keep(i) = value < threshold
                Case BlockFieldComparison.LessOrEqual : keep(i) = value <= threshold
                Case BlockFieldComparison.Equal : keep(i) = value = threshold
                Case BlockFieldComparison.NotEqual : keep(i) = value <> threshold
            End Select
            If keep(i) Then kept += 1
        Next
        Return New BlockFieldFilterResult(keep, kept, discarded, minimum, maximum)
    End Function
    Public Shared Function Apply(project As ProyectoGeom, source As Snapshot,
                                 result As BlockFieldFilterResult, deactivate As Boolean,
                                 description As String) As Integer
        SyncLock project.SyncGeom
            ' Any difference from the snapshot, including a result of the wrong length, raises
            ' ChangedSource, so a result computed on stale data is never applied.
            If Not Available(project, source.GroupIndex) OrElse
                    Not ReferenceEquals(project.Puntos.Groups(source.GroupIndex), source.Group) OrElse
                    PointDisplay.FieldIndex(source.Group) <> source.FieldIndex OrElse
                    source.Group.ColorFieldName <> source.FieldName OrElse
                    JsonSerializer.Serialize(source.Group.Fields) <> source.FieldsJson OrElse
                    Not project.Puntos.Points.SequenceEqual(source.Before) OrElse
                    result.Remove.Length <> source.Indices.Length OrElse
                    Not source.Indices.Select(Function(i) Value(project.Puntos.Points(i), source.FieldIndex)).SequenceEqual(source.Values) Then Throw New ArgumentException("ChangedSource")
            ' Maps each relative position flagged in result.Remove back to its absolute point
            ' index through the snapshot's Indices.
            Dim touched = New HashSet(Of Integer)(source.Indices.Where(
                Function(index, relative) result.Remove(relative)))
            If deactivate Then
                ' Only points that were active in the snapshot are listed, each paired with True;
                ' if none qualify, no command is executed and 0 is returned.
                Dim commands = touched.Where(
                    Function(i) source.Before(i).Active).
                    Select(Function(i) (i, True)).ToList()
                If commands.Count = 0 Then Return 0
                project.EjecutarComando(New UnitActivityCommand(project,
                    New List(Of (Integer, Boolean))(), New List(Of (Sondeo, Boolean))(),
                    New List(Of (CapaEntity, Boolean))(), True, description, commands))
                Return commands.Count
            End If
            If touched.Count = 0 Then Return 0
            ' Removal keeps every snapshot point whose absolute position is not touched, and the
            ' command receives both the before and after arrays.
            Dim after = source.Before.Where(
                Function(point, index) Not touched.Contains(index)).ToArray()
            project.EjecutarComando(New MelviLor.ModeloGeometria.Clipping.ClipPointsCommand(
                project, source.Before, after, description))
            ' The returned count is the number of points removed here, or the number of activity
            ' entries in the deactivation branch.
            Return touched.Count
        End SyncLock
    End Function
End Class
