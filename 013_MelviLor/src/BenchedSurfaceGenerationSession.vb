' Drives an interactive series of bench steps that starts from one source line. The constructor
' takes the request and may resume a continuation saved on the source line group.
' PrepareParameters then stamps the session's start vertex and traversal onto the caller's
' parameters. Commit runs a command through the project and makes the result's final line the next
' source. UndoLastStep and RefreshSource keep the current line in step with the project's undo and
' redo, using the saved "previous" and "undone" snapshots; only one step back is allowed per
' commit.
Option Strict On
Option Explicit On

Imports GalvaRo.Earthworks.BenchedSurface
Imports GarmeRen

''' <summary>
''' Runs one bench-surface session over a source line.
''' </summary>
Public NotInheritable Class BenchedSurfaceGenerationSession
    ''' <summary>
    ''' Both values are fed into PrepareParameters; after any commit or restored undo, the traversal
    ''' becomes Cyclic.
    ''' </summary>
    Private _startIndex As Integer
    Private _traversal As TraversalDirection
    ''' <summary>
    ''' Snapshot of the source as it was before the last Commit, which RestorePreviousSource puts
    ''' back.
    ''' </summary>
    Private _previousLine As OrderedPolyline3D
    Private _previousGroup As Integer
    Private _previousStart As Integer
    Private _previousTraversal As TraversalDirection
    Private _lastCommand As ModeloGeometria.GenerateBenchedSurfaceCommand
    ''' <summary>
    ''' Set by RestorePreviousSource and cleared by Commit, so at most one undo is possible per
    ''' committed step.
    ''' </summary>
    Private _lastStepUndoUsed As Boolean
    ''' <summary>
    ''' -1 means no existing surface or triangle group is passed to the command.
    ''' </summary>
    Private _surfaceIndex As Integer = -1
    Private _triangleIndex As Integer = -1
    ''' <summary>
    ''' Holds the state that was current before an undo, so RefreshSource can reinstate it.
    ''' </summary>
    Private _undoneCommand As ModeloGeometria.GenerateBenchedSurfaceCommand
    Private _undoneLine As OrderedPolyline3D
    ''' <summary>
    ''' Line groups produced or resumed by this session; Commit tells the command whether its source
    ''' is one of them.
    ''' </summary>
    Private ReadOnly _generatedLines As New HashSet(Of LineGroup)
    Private _undoneGroup As Integer

    ''' <summary>
    ''' Gets the Project.
    ''' </summary>
    ''' <value>The requested value.</value>
    Public ReadOnly Property Project As ProyectoGeom

    ''' <summary>
    ''' Gets the CurrentPolyline.
    ''' </summary>
    ''' <value>The requested value.</value>
    Public ReadOnly Property CurrentPolyline As OrderedPolyline3D

    ''' <summary>
    ''' Gets the CurrentGroupIndex.
    ''' </summary>
    ''' <value>The requested value.</value>
    Public ReadOnly Property CurrentGroupIndex As Integer

    ''' <summary>
    ''' Refreshes this source.
    ''' </summary>
    Public Sub RefreshSource()
        ' Restores the source line after undoing the surface command.
        If _undoneCommand IsNot Nothing AndAlso _undoneGroup < Project.Lineas.Groups.Count AndAlso Not Project.Lineas.Groups(_undoneGroup).Deleted Then
            ' This block and the redo check below run in that order. First, the undone step's
            ' output line is made current again whenever its group still exists. Then, if that
            ' command is still next to redo, the earlier source is restored. The net effect is
            ' that the output stays current only once the command has been redone.
            _CurrentPolyline = _undoneLine
            _CurrentGroupIndex = _undoneGroup
            SelectContinuationStart()
            _traversal = TraversalDirection.Cyclic
            _lastCommand = _undoneCommand
            _undoneCommand = Nothing
        End If
        ' Repeats the previous source adjustment after redo.
        If Project.CommandManager.IsNextRedo(_lastCommand) Then RestorePreviousSource()
        ' The message tells the user the starting line is not available.
        If CurrentGroupIndex < 0 OrElse CurrentGroupIndex >= Project.Lineas.Groups.Count OrElse Project.Lineas.Groups(CurrentGroupIndex).Deleted Then Throw New InvalidOperationException("La línea de partida no está disponible. Recupera la línea o termina esta sesión.")
        ' Rebuilding from the group's current segments, with 1e-6 tolerances, picks up any edits
        ' made to the line since the last step.
        Dim polyline = PolylineBuilder.Build(Project.Lineas.GetSegmentsSnapshot(CurrentGroupIndex), 0.000001, 0.000001)
        ' Keeps optional road information for the refreshed source.
        _CurrentPolyline = New OrderedPolyline3D(polyline.Vertices, polyline.IsClosed, CurrentPolyline.AccessRoadSection)
        ' A line that got shorter could leave the start index past its end, so the start falls
        ' back to vertex 0.
        If _startIndex >= CurrentPolyline.Count Then _startIndex = 0
        If CurrentPolyline.AccessRoadSection IsNot Nothing Then SelectContinuationStart()
        ' Stored group indices become -1 again once the project holds fewer groups than they point
        ' to.
        If _surfaceIndex >= Project.Superficies.Groups.Count Then _surfaceIndex = -1
        If _triangleIndex >= Project.Triangulos.Groups.Count Then _triangleIndex = -1
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="BenchedSurfaceGenerationSession"/> class.
    ''' </summary>
    Public Sub New(request As BenchedSurfaceStartRequest)
        _Project = request.SourceProject
        _CurrentPolyline = request.Polyline
        _CurrentGroupIndex = request.SourceGroupIndex
        ' RestoreSavedContinuation may still move this start to the saved road vertex.
        _startIndex = request.Parameters.StartVertexIndex
        _traversal = request.Parameters.TraversalDirection
        RestoreSavedContinuation()
    End Sub

    ' Restores the saved bench continuation if it still matches the source.
    Private Sub RestoreSavedContinuation()
        ' An out-of-range group index leaves the request's values unchanged.
        If CurrentGroupIndex < 0 OrElse CurrentGroupIndex >= Project.Lineas.Groups.Count Then Return
        Dim group = Project.Lineas.Groups(CurrentGroupIndex)
        Dim state = group.BenchedContinuation
        ' State is resumed only when the group carries saved data and a bench-surface id, and the
        ' fingerprint matches the current polyline, meaning the line is unchanged since the state
        ' was saved.
        If state Is Nothing OrElse String.IsNullOrEmpty(group.BenchedSurfaceId) OrElse state.GeometryHash <> BenchedSurfaceContinuity.Fingerprint(CurrentPolyline) Then Return
        ' Uses a per-axis tolerance of 1e-6. For example, (0,0,0) matches (0.0000005,0,0) but not
        ' (0,0.00001,0).
        Dim samePoint As Func(Of Point3D, Point3D, Boolean) = Function(a As Point3D, b As Point3D) Math.Abs(a.X - b.X) <= 0.000001 AndAlso Math.Abs(a.Y - b.Y) <= 0.000001 AndAlso Math.Abs(a.Z - b.Z) <= 0.000001
        ' Checks the saved road and level data before changing the line.
        If state.RoadInner.HasValue AndAlso state.RoadOuter.HasValue Then
            ' If both road points are not on the line, the start vertex is not one of them, or a
            ' saved side value is not a defined GenerationSide, the method returns before any
            ' surface matching.
            If Not CurrentPolyline.Vertices.Any(Function(p) samePoint(p, state.RoadInner.Value)) OrElse Not CurrentPolyline.Vertices.Any(Function(p) samePoint(p, state.RoadOuter.Value)) OrElse (Not samePoint(CurrentPolyline.Vertices(_startIndex), state.RoadInner.Value) AndAlso Not samePoint(CurrentPolyline.Vertices(_startIndex), state.RoadOuter.Value)) OrElse Not [Enum].IsDefined(GetType(GenerationSide), state.GenerationSide) OrElse Not [Enum].IsDefined(GetType(GenerationSide), state.RoadSide) Then Return
            ' Keeps the same vertices and attaches a road section built from the saved outer
            ' point, inner point and sides.
            _CurrentPolyline = New OrderedPolyline3D(CurrentPolyline.Vertices, CurrentPolyline.IsClosed, New AccessRoadSection(state.RoadOuter.Value, state.RoadInner.Value, CType(state.GenerationSide, GenerationSide), CType(state.RoadSide, GenerationSide)))
            SelectContinuationStart()
        End If
        ' Keeps the existing surface and triangulation only when they belong to this bench surface.
        Dim surfaceMatches As Integer() = Enumerable.Range(0, Project.Superficies.Groups.Count).Where(Function(i) Not Project.Superficies.Groups(i).Deleted AndAlso Project.Superficies.Groups(i).BenchedSurfaceId = group.BenchedSurfaceId).ToArray()
        Dim triangleMatches As Integer() = Enumerable.Range(0, Project.Triangulos.Groups.Count).Where(Function(i) Not Project.Triangulos.Groups(i).Deleted AndAlso Project.Triangulos.Groups(i).BenchedSurfaceId = group.BenchedSurfaceId).ToArray()
        ' With more than one matching surface or triangle group, neither index is adopted; with no
        ' matches, the line is not marked as generated.
        If surfaceMatches.Length <= 1 AndAlso triangleMatches.Length <= 1 Then
            If surfaceMatches.Length = 1 Then _surfaceIndex = surfaceMatches(0)
            If triangleMatches.Length = 1 Then _triangleIndex = triangleMatches(0)
            If _surfaceIndex >= 0 OrElse _triangleIndex >= 0 Then _generatedLines.Add(group)
        End If
    End Sub

    ''' <summary>
    ''' Gets a value indicating whether this instance can undo.
    ''' </summary>
    Public ReadOnly Property CanUndo As Boolean
        Get
            ' False after an undo or a refresh that cleared _lastCommand, and also when another
            ' command has been run or undone after this session's last one.
            Return Not _lastStepUndoUsed AndAlso Project.CommandManager.IsNextUndo(_lastCommand)
        End Get
    End Property

    ''' <summary>
    ''' Creates the prepared parameters.
    ''' </summary>
    Public Function PrepareParameters(input As BenchedSurfaceParameters) As BenchedSurfaceParameters
        ' Copies the caller's settings one by one, cloning the rosette (which stays Nothing when
        ' absent), and replaces only the start vertex and traversal with the session's own.
        Return New BenchedSurfaceParameters With {
            .IncludeOreBlocks = input.IncludeOreBlocks, .OreBlockSourceName = input.OreBlockSourceName, .IncludeOreIntermediateLevels = input.IncludeOreIntermediateLevels, .OreDetail = input.OreDetail,
            .OreBlockSourceIndex = input.OreBlockSourceIndex, .OreBlocks = input.OreBlocks, .Rosette = input.Rosette?.Clone(), .DesignField = input.DesignField, .UseBlockSlopes = input.UseBlockSlopes, .BlockSlopeSourceName = input.BlockSlopeSourceName, .BlockSlopeSourceIndex = input.BlockSlopeSourceIndex, .BlockSlopeFieldName = input.BlockSlopeFieldName, .BlockSlopeAnglesIncludeBerm = input.BlockSlopeAnglesIncludeBerm, .BlockSlopeUseFallback = input.BlockSlopeUseFallback, .MeanSlopeDegrees = input.MeanSlopeDegrees, .BenchHeight = input.BenchHeight, .BenchWidth = input.BenchWidth, .BenchCount = input.BenchCount, .IntermediateLines = input.IntermediateLines, .Quality = input.Quality, .SegmentIntersection = input.SegmentIntersection, .Side = input.Side, .VerticalDirection = input.VerticalDirection,
            .IncludeVertexConnections = input.IncludeVertexConnections, .GenerateT3 = input.GenerateT3, .TriangleColorArgb = input.TriangleColorArgb, .IncludeAccessRoad = input.IncludeAccessRoad, .AccessRoadWidth = input.AccessRoadWidth, .AccessRoadGradePercent = input.AccessRoadGradePercent, .AccessRoadSide = input.AccessRoadSide, .ImproveBenches = input.ImproveBenches, .CleanCloseVertices = input.CleanCloseVertices, .CleanInitialPolyline = input.CleanInitialPolyline, .VertexCleanupDistance = input.VertexCleanupDistance, .VertexCleanupAngleDegrees = input.VertexCleanupAngleDegrees,
            .StartVertexIndex = _startIndex, .TraversalDirection = _traversal
        }
    End Function

    ''' <summary>
    ''' Commits the current undo step.
    ''' </summary>
    Public Sub Commit(result As BenchedSurfaceResult, description As String)
        ' Surface and line both take the next step name derived from the current source group's
        ' name.
        Dim name = BenchedSurfaceStepNaming.NextName(Project, Project.Lineas.Groups(CurrentGroupIndex).Name)
        Commit(result, name, name, description)
    End Sub

    ''' <summary>
    ''' Commits the current undo step.
    ''' </summary>
    Public Sub Commit(result As BenchedSurfaceResult, surfaceName As String, lineName As String, description As String)
        ' Passes the known surface and triangle indices (or -1) and whether the source line came
        ' from this session.
        Dim command As New ModeloGeometria.GenerateBenchedSurfaceCommand(Project, result, Project.Lineas.Groups(CurrentGroupIndex), surfaceName, lineName, description, _surfaceIndex, _triangleIndex, _generatedLines.Contains(Project.Lineas.Groups(CurrentGroupIndex)))
        ' Snapshots are taken only after the command runs, so a failure here leaves the session as
        ' it was.
        Project.EjecutarComando(command)
        _previousLine = CurrentPolyline
        _previousGroup = CurrentGroupIndex
        _previousStart = _startIndex
        _previousTraversal = _traversal
        _surfaceIndex = command.SurfaceGroupIndex
        ' The surface index is always taken from the command, but the triangle index is replaced
        ' only when the command reports one.
        If command.TriangleGroupIndex >= 0 Then _triangleIndex = command.TriangleGroupIndex
        _lastCommand = command
        _lastStepUndoUsed = False
        _undoneCommand = Nothing
        ' The next step starts from a copy of the result's final line, which lives in the group
        ' the command reports.
        _CurrentPolyline = result.FinalPolyline.Clone()
        _CurrentGroupIndex = command.FinalLineGroupIndex
        _generatedLines.Add(Project.Lineas.Groups(CurrentGroupIndex))
        SelectContinuationStart()
        _traversal = TraversalDirection.Cyclic
    End Sub

    ' Chooses where the next bench step starts.
    Private Sub SelectContinuationStart()
        ' Without a road, the start is vertex 0. With a road, it is the first vertex exactly equal
        ' to its inner point (no tolerance here), or 0 if none matches.
        _startIndex = 0
        Dim road = CurrentPolyline.AccessRoadSection
        If road Is Nothing Then Return
        For index = 0 To CurrentPolyline.Count - 1
            If CurrentPolyline.Vertices(index).Equals(road.Inner) Then
                _startIndex = index
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Undoes the last step and restores the source.
    ''' </summary>
    Public Function UndoLastStep() As Boolean
        ' OrElse ensures Project.Undo is not attempted when CanUndo is false.
        If Not CanUndo OrElse Not Project.Undo() Then Return False
        RestorePreviousSource()
        Return True
    End Function

    ' Restores the source used before the last saved step.
    Private Sub RestorePreviousSource()
        ' Records the state being left so that RefreshSource can bring it back after a redo.
        _undoneCommand = _lastCommand
        _undoneLine = CurrentPolyline
        _undoneGroup = CurrentGroupIndex
        _CurrentPolyline = _previousLine : _CurrentGroupIndex = _previousGroup : _startIndex = _previousStart : _traversal = _previousTraversal
        ' Clearing the command and setting the flag makes CanUndo false until the next Commit.
        _lastCommand = Nothing
        _lastStepUndoUsed = True
    End Sub

End Class

''' <summary>
''' Stores the selected source line and parameters for a bench-surface step.
''' </summary>
Public NotInheritable Class BenchedSurfaceStartRequest
    ''' <summary>
    ''' Gets the SourceProject.
    ''' </summary>
    ''' <value>The requested value.</value>
    Public ReadOnly Property SourceProject As ProyectoGeom
    ''' <summary>
    ''' Gets the SourceGroupIndex.
    ''' </summary>
    ''' <value>The requested value.</value>
    Public ReadOnly Property SourceGroupIndex As Integer
    ''' <summary>
    ''' Gets the Polyline.
    ''' </summary>
    ''' <value>The requested value.</value>
    Public ReadOnly Property Polyline As OrderedPolyline3D
    ''' <summary>
    ''' Gets the Parameters.
    ''' </summary>
    ''' <value>The requested value.</value>
    Public ReadOnly Property Parameters As BenchedSurfaceParameters
    ''' <summary>
    ''' Gets the SelectedVertex.
    ''' </summary>
    ''' <value>The requested value.</value>
    Public ReadOnly Property SelectedVertex As Point3D

    ''' <summary>
    ''' Initializes a new instance of the <see cref="BenchedSurfaceStartRequest"/> class.
    ''' </summary>
    Public Sub New(project As ProyectoGeom, groupIndex As Integer, polyline As OrderedPolyline3D, vertexIndex As Integer)
        If project Is Nothing Then Throw New ArgumentNullException(NameOf(project))
        If polyline Is Nothing Then Throw New ArgumentNullException(NameOf(polyline))
        ' The vertex index must lie inside the polyline, since it becomes both SelectedVertex and
        ' the start vertex.
        If vertexIndex < 0 OrElse vertexIndex >= polyline.Count Then Throw New ArgumentOutOfRangeException(NameOf(vertexIndex))
        SourceProject = project : SourceGroupIndex = groupIndex : Me.Polyline = polyline : SelectedVertex = polyline.Vertices(vertexIndex)
        ' Every other parameter keeps the defaults of a new BenchedSurfaceParameters.
        Parameters = New BenchedSurfaceParameters() With {.StartVertexIndex = vertexIndex}
    End Sub
End Class
