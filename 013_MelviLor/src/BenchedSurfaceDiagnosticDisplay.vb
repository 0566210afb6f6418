' Shows a validation diagnostic inside the project as one point group of marked positions and up
' to two line groups of segments. Each Show first calls Clear, which flags the previously used
' groups as deleted. Show then reuses those same groups if the project still holds them, or
' creates new ones. The point group's points are replaced, and every point group's start and count
' are recomputed. SetLines then fills the problem group and, when needed, the source group.
Option Strict On
Option Explicit On

Imports GalvaRo.Earthworks.BenchedSurface
Imports GarmeRen

''' <summary>
''' Draws diagnostic geometry for bench-surface validation.
''' </summary>
Public NotInheritable Class BenchedSurfaceDiagnosticDisplay
    Private Const MissingColor As Integer = -47803
    Private Const SourceColor As Integer = -24544

    ''' <summary>
    ''' Kept for the lifetime of the object, so repeated Show calls can reuse the groups created
    ''' earlier.
    ''' </summary>
    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Each group reference is checked against the project's group lists before use, because the
    ''' group may have been removed from the project since the last call.
    ''' </summary>
    Private _points As PointGroup
    Private _problem As LineGroup
    Private _source As LineGroup

    ''' <summary>
    ''' Gets the Diagnostic.
    ''' </summary>
    ''' <value>The requested value.</value>
    Public ReadOnly Property Diagnostic As BenchedSurfaceDiagnostic

    ''' <summary>Initializes a new instance.</summary>
    Public Sub New(project As ProyectoGeom)
        _project = project
    End Sub

    ''' <summary>Clears the state used by this object.</summary>
    Public Sub Clear()
        ' Groups are only flagged as deleted, not removed, and the references are kept, so the
        ' next Show can revive the same groups by clearing the flag.
        If _points IsNot Nothing AndAlso _project.Puntos.Groups.Contains(_points) Then _points.Deleted = True
        If _problem IsNot Nothing AndAlso _project.Lineas.Groups.Contains(_problem) Then _problem.Deleted = True
        If _source IsNot Nothing AndAlso _project.Lineas.Groups.Contains(_source) Then _source.Deleted = True
        _Diagnostic = Nothing
    End Sub

    ''' <summary>
    ''' Shows the value to the user.
    ''' </summary>
    Public Sub Show(diagnostic As BenchedSurfaceDiagnostic, pointsName As String, problemName As String, sourceName As String)
        Clear()
        _Diagnostic = diagnostic
        ' A null diagnostic, or one with no points, leaves every group deleted and draws no lines,
        ' but Diagnostic still returns the value passed in.
        If diagnostic Is Nothing OrElse diagnostic.Points.Count = 0 Then Return
        If _points Is Nothing OrElse Not _project.Puntos.Groups.Contains(_points) Then _points = _project.Puntos.Groups(_project.Puntos.AddGroup(pointsName))
        Dim pointGroup As Integer = _project.Puntos.Groups.IndexOf(_points)
        ' Drops the group's old points so that repeated calls do not pile up markers.
        _project.Puntos.Points.RemoveAll(Function(p) p.GroupIndex = pointGroup)
        For Each point In diagnostic.Points : _project.Puntos.AddPointToGroup(pointGroup, New PointEntity With {.Position = point, .ColorArgb = MissingColor, .PointSize = 7, .Text = diagnostic.Reason}) : Next
        ' Rebuilds the group references after changing the points.
        For groupIndex = 0 To _project.Puntos.Groups.Count - 1
            ' Indexes are taken from the flat point list. For example, points with group indices
            ' 0, 0, 1, 1 give group 1 StartIndex 2 and Count 2, and a group with no points gets 0
            ' and 0.
            Dim indices = _project.Puntos.Points.Select(Function(p, i) New With {.Point = p, .Index = i}).Where(Function(p) p.Point.GroupIndex = groupIndex).Select(Function(p) p.Index).ToArray()
            _project.Puntos.Groups(groupIndex).Count = indices.Length
            _project.Puntos.Groups(groupIndex).StartIndex = If(indices.Length = 0, 0, indices.First())
        Next
        ' Deleted is reset here because Clear has just set it to true.
        _points.Name = pointsName : _points.ColorArgb = MissingColor : _points.PointSize = 7 : _points.Deleted = False : _points.Visible = True : _points.Active = True : _project.EnsureDrawItem(TipoEntidad.Punto, pointGroup)
        SetLines(_problem, problemName, diagnostic.ProblemSegments, MissingColor)
        ' The source group is drawn only for approximate sources whose segments differ from the
        ' problem segments; otherwise it stays deleted from Clear.
        If diagnostic.SourceIsApproximate AndAlso Not diagnostic.ProblemSegments.SequenceEqual(diagnostic.SourceSegments) Then SetLines(_source, sourceName, diagnostic.SourceSegments, SourceColor)
    End Sub

    ''' <summary>
    ''' ByRef lets a newly created group be written back into _problem or _source for later Clear
    ''' and Show calls.
    ''' </summary>
    Private Sub SetLines(ByRef group As LineGroup, name As String, segments As IEnumerable(Of LineSegment), color As Integer)
        If group Is Nothing OrElse Not _project.Lineas.Groups.Contains(group) Then group = _project.Lineas.Groups(_project.Lineas.AddGroup(name))
        Dim lineIndex As Integer = _project.Lineas.Groups.IndexOf(group)
        Dim visibleSegments = segments.ToArray()
        ' Connected pieces whose ends meet form a closed polyline.
        group.Closed = visibleSegments.Length > 1 AndAlso visibleSegments(0).StartPoint.Equals(visibleSegments.Last().EndPoint) AndAlso Enumerable.Range(0, visibleSegments.Length - 1).All(Function(i) visibleSegments(i).EndPoint.Equals(visibleSegments(i + 1).StartPoint))
        group.Name = name : group.ColorArgb = color : group.LineWidth = 3 : group.Deleted = False : group.Visible = True : group.Active = True : _project.Lineas.ReplaceSegmentsOfGroup(lineIndex, visibleSegments.Select(Function(s) New LineSegment With {.StartPoint = s.StartPoint, .EndPoint = s.EndPoint, .GroupIndex = lineIndex, .ColorArgb = color, .LineWidth = 3})) : _project.EnsureDrawItem(TipoEntidad.Linea, lineIndex)
    End Sub
End Class
