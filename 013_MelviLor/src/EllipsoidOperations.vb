' Creates or edits ellipsoid groups in the project's triangle mesh and sends each change through
' the project's command execution. Available checks that an index points at a live, non-empty
' group holding a valid ellipsoid, and Apply checks it before any edit. A non-negative index
' replaces that group's mesh through EditEllipsoidCommand, while a negative index appends a new
' translucent group with its vertices and faces at the end of the mesh. Both paths run under the
' SyncGeom lock and finish by recalculating the group's bounds and the project's 3D limits.
Option Infer On
Option Strict On
Option Explicit On

Imports GarmeRen

''' <summary>
''' Operaciones de elipsoides del árbol.
''' </summary>
Public NotInheritable Class EllipsoidOperations

    ''' <summary>
    ''' True only when the project is live, the index is in range, and the group is not deleted, has
    ''' at least one triangle and holds a valid ellipsoid.
    ''' </summary>
    Public Shared Function Available(project As ProyectoGeom, index As Integer) As Boolean
        Return project IsNot Nothing AndAlso Not project.IsDisposed AndAlso index >= 0 AndAlso index < project.Triangulos.Groups.Count AndAlso Not project.Triangulos.Groups(index).Deleted AndAlso project.Triangulos.Groups(index).Count > 0 AndAlso project.Triangulos.Groups(index).Ellipsoid IsNot Nothing AndAlso project.Triangulos.Groups(index).Ellipsoid.IsValid
    End Function

    Public Shared Function Apply(project As ProyectoGeom, definition As EllipsoidDefinition, name As String, Optional index As Integer = -1, Optional companion As ModeloGeometria.IEditCommand = Nothing) As Integer
        If project.IsDisposed OrElse definition Is Nothing OrElse Not definition.IsValid Then Throw New ArgumentException("Invalid ellipsoid")
        SyncLock project.SyncGeom
            Dim tm = project.Triangulos
            If index >= 0 Then
                ' An edit whose target group has since been deleted, emptied or stripped of its
                ' ellipsoid is refused.
                If Not Available(project, index) Then Throw New ArgumentException("Changed source")
                project.EjecutarComando(New EditEllipsoidCommand(project, index, definition, name))
            Else
                ' The new group takes the next free index, and the mesh is generated with that
                ' index so its faces belong to the group being created.
                index = tm.Groups.Count
                Dim mesh = definition.Mesh(index, Drawing.Color.DodgerBlue.ToArgb)
                Dim group = New TriangleGroup With {.Name = name,
                    .Ellipsoid = definition.Clone,
                    .StartIndex = tm.Triangles.Count
                    }
                group.ColorArgb = Drawing.Color.DodgerBlue.ToArgb
                group.Opacity = 0.35 : group.EdgeWidth = 0 : group.ShowBackFaces = False
                ' Mesh faces number their own vertices from zero, so shifting by the existing
                ' vertex count, e.g. 120, turns face (0,1,2) into (120,121,122).
                Dim offset = tm.Vertices.Count
                tm.Groups.Add(group)
                tm.Vertices.AddRange(mesh.Item1)
                For Each face In mesh.Item2
                    face.V0 += offset : face.V1 += offset : face.V2 += offset
                    tm.Triangles.Add(face)
                Next
                group.Count = mesh.Item2.Count
                project.EnsureDrawItem(TipoEntidad.Triangulo, index)
                Dim command As ModeloGeometria.IEditCommand = New AddEntitiesCommand(project, New IEntityGroup() {group}, name)
                ' A companion command is bundled with the add so both go through a single command
                ' execution under one name.
                If companion IsNot Nothing Then command = New CompositeCommand({command, companion}, name)
                project.EjecutarComando(command)
            End If
            tm.RecalculateGroupBounds(index)
            project.RecalcularLimites3D()
            Return index
        End SyncLock
    End Function

    ''' <summary>
    ''' Captures the old faces, ellipsoid, name and Z increment and generates the new mesh at
    ''' construction, so Execute and Undo only swap stored data.
    ''' </summary>
    Private Class EditEllipsoidCommand
        Implements ModeloGeometria.IEditCommand
        Private ReadOnly _project As ProyectoGeom
        Private ReadOnly _index As Integer
        Private ReadOnly _before As EllipsoidDefinition
        Private ReadOnly _after As EllipsoidDefinition
        Private ReadOnly _oldName As String
        Private ReadOnly _name As String
        Private ReadOnly _beforeFaces() As Triangle
        Private ReadOnly _newFaces() As Triangle
        Private ReadOnly _newVertices() As TriVertex
        Private ReadOnly _faceStart As Integer
        ''' <summary>
        ''' Set by Execute to where the new vertices were appended, which Undo needs in order to
        ''' remove them.
        ''' </summary>
        Private _vertexStart As Integer
        Private ReadOnly _oldZIncrement As Double

        Public Sub New(project As ProyectoGeom, index As Integer, definition As EllipsoidDefinition, name As String)
            _project = project : _index = index : _before = project.Triangulos.Groups(index).Ellipsoid.Clone
            _after = definition.Clone : _oldName = project.Triangulos.Groups(index).Name : _name = name : _oldZIncrement = project.Triangulos.Groups(index).ZIncrement
            Dim tm = project.Triangulos
            Dim mesh = definition.Mesh(index, tm.Groups(index).ColorArgb)
            _beforeFaces = tm.GetTrianglesOfGroup(index).ToArray : _newFaces = mesh.Item2.ToArray : _newVertices = mesh.Item1.ToArray
            _faceStart = tm.Triangles.FindIndex(Function(t) t.GroupIndex = index)
        End Sub

        Public ReadOnly Property Description As String Implements ModeloGeometria.IEditCommand.Description
            Get
                Return _name
            End Get
        End Property

        Public Sub Execute() Implements ModeloGeometria.IEditCommand.Execute
            Dim tm = _project.Triangulos
            _vertexStart = tm.Vertices.Count
            tm.Vertices.AddRange(_newVertices)
            ' Faces are shifted by the vertex count at this run, since the vertices are appended
            ' again at the end on every Execute.
            Dim faces() As Triangle = _newFaces.Select(Function(t)
                                                           t.V0 += _vertexStart : t.V1 += _vertexStart : t.V2 += _vertexStart
                                                           Return t
                                                       End Function).ToArray
            tm.Groups(_index).ZIncrement = 0
            ReplaceFaces(faces)
            tm.Groups(_index).Ellipsoid = _after.Clone : tm.Groups(_index).Name = _name
        End Sub

        Public Sub Undo() Implements ModeloGeometria.IEditCommand.Undo
            Dim tm = _project.Triangulos
            tm.Groups(_index).ZIncrement = _oldZIncrement
            ReplaceFaces(_beforeFaces)
            ' Vertices are removed only while they are still the last ones in the list; if more
            ' were appended afterwards they stay.
            If tm.Vertices.Count = _vertexStart + _newVertices.Length Then tm.Vertices.RemoveRange(_vertexStart, _newVertices.Length)
            tm.Groups(_index).Ellipsoid = _before.Clone : tm.Groups(_index).Name = _oldName
        End Sub

        Private Sub ReplaceFaces(faces() As Triangle)
            Dim tm = _project.Triangulos
            ' Drops all of the group's faces and inserts the replacement at the original
            ' first-face position, clamped to the list end.
            tm.Triangles.RemoveAll(Function(t) t.GroupIndex = _index)
            tm.Triangles.InsertRange(Math.Min(_faceStart, tm.Triangles.Count), faces)
            ' StartIndex and Count of every group are rebuilt from list order, taking each group's
            ' first face as its start; if a group at 10 grows from 5 to 8 faces, a group that
            ' followed at 15 now starts at 18.
            For Each g In tm.Groups : g.Count = 0 : g.StartIndex = 0 : Next
            For i = 0 To tm.Triangles.Count - 1
                Dim g = tm.Groups(tm.Triangles(i).GroupIndex)
                If g.Count = 0 Then g.StartIndex = i
                g.Count += 1
            Next
            tm.Groups(_index).HasBounds = False : tm.Groups(_index).InvalidateMesh : tm.RecalculateGroupBounds(_index) : _project.RecalcularLimites3D()
        End Sub
    End Class
End Class
