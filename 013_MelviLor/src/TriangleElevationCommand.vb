Imports GarmeRen
Imports MelviLor.ModeloGeometria

''' <summary>
''' Comando deshacible que cambia el incremento de cota de un único grupo de
''' triángulos y desplaza en Z sus vértices. Los vértices compartidos con otros
''' grupos se duplican elevados y los triángulos del grupo pasan a referenciarlos.
''' </summary>
Public NotInheritable Class TriangleElevationCommand
    Implements IEditCommand

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _index As Integer
    Private ReadOnly _before As Double
    Private ReadOnly _after As Double
    ''' <summary>
    ''' Vertex count when the command was built. Alias indices start here, so Execute assumes
    ''' the vertex list still has exactly this many entries, and Undo removes entries from this
    ''' position.
    ''' </summary>
    Private ReadOnly _vertexCount As Integer

    ' Vértices del grupo que solo pertenecen a él
    Private ReadOnly _verticesBefore As New Dictionary(Of Integer, TriVertex)
    Private ReadOnly _verticesAfter As New Dictionary(Of Integer, TriVertex)
    ' Vértices compartidos con otros grupos: no se tocan en su posición, pero el
    ' grupo modificado debe poder referenciarlos; se añaden como alias elevado
    Private ReadOnly _appended As New List(Of TriVertex)
    Private ReadOnly _trianglesBefore As New Dictionary(Of Integer, Triangle)
    Private ReadOnly _trianglesAfter As New Dictionary(Of Integer, Triangle)
    Private _Description As String
    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    ''' <param name="project">Proyecto propietario de la triangulación</param>
    ''' <param name="index">Índice del grupo de triángulos a desplazar en Z</param>
    ''' <param name="value">Nuevo incremento de cota absoluto</param>
    ''' <param name="description">Descripción para el histórico de modificaciones</param>
    Public Sub New(project As ProyectoGeom, index As Integer, value As Double, description As String)
        If project Is Nothing OrElse project.IsDisposed Then Throw New ArgumentException("project")
        Dim group As IEntityGroup = project.GetGroup(TipoEntidad.Triangulo, index)
        If group Is Nothing OrElse group.Deleted OrElse Not group.Active Then
            Throw New ArgumentException("index")
        End If

        _project = project
        _index = index
        _after = value
        _Description = description
        ' The shift is relative to the previous increment. Raising from 2.0 to 5.0 moves every
        ' vertex of the group by 3.0, so Z 10 becomes 13.
        _before = project.Triangulos.Groups(index).ZIncrement

        ' Cálculo del desplazamiento validando la finitud del resultado, no solo el
        ' valor introducido: un incremento enorme puede desbordar Z mediante el alias
        ' elevado aunque el operando supere el filtro de finitud del código de llamada
        Dim shift As Double = value - _before
        If Not IsFinite(value) OrElse Not IsFinite(shift) Then
            Throw New ArgumentException("value")
        End If

        Dim tm As TriangleManager = project.Triangulos
        _vertexCount = tm.Vertices.Count

        ' Clasificación por propiedad por punto: los vértices referenciados solo por
        ' el grupo se elevan; los compartidos reciben un alias de Z elevada para que
        ' el grupo siga viéndolos sin alterar los demás grupos.
        Dim owned As New HashSet(Of Integer)
        Dim other As New HashSet(Of Integer)
        ' Every triangle is scanned, so a vertex used by this group and by any other group
        ' ends up in both sets.
        For i As Integer = 0 To tm.Triangles.Count - 1
            Dim tri As Triangle = tm.Triangles(i)
            If tri.GroupIndex = index Then
                _trianglesBefore.Add(i, tri)
                owned.UnionWith({tri.V0, tri.V1, tri.V2})
            Else
                other.UnionWith({tri.V0, tri.V1, tri.V2})
            End If
        Next

        Dim remap As New Dictionary(Of Integer, Integer)
        For Each idx As Integer In owned
            Dim before As TriVertex = tm.Vertices(idx)
            Dim after As TriVertex = before
            Dim newZ As Double = before.Position.Z + shift
            ' Every check runs in the constructor, which only records data, so a throw here
            ' leaves the project untouched.
            If Not IsFinite(newZ) Then Throw New ArgumentException("value")
            after.Position = New Point3D(before.Position.X, before.Position.Y, newZ)
            If other.Contains(idx) Then
                ' Aliases take consecutive indices after the current end. With 100 vertices,
                ' two shared ones become 100 and 101.
                remap.Add(idx, _vertexCount + _appended.Count)
                _appended.Add(after)
            Else
                remap.Add(idx, idx)
                _verticesBefore.Add(idx, before)
                _verticesAfter.Add(idx, after)
            End If
        Next

        For Each kvp As KeyValuePair(Of Integer, Triangle) In _trianglesBefore
            Dim after As Triangle = kvp.Value
            ' Every vertex of the group's triangles is in owned, so remap always has the key.
            after.V0 = remap(after.V0)
            after.V1 = remap(after.V1)
            after.V2 = remap(after.V2)
            _trianglesAfter.Add(kvp.Key, after)
        Next
    End Sub

    Public Sub Execute() Implements IEditCommand.Execute
        Apply(False)
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        Apply(True)
    End Sub

    Private Sub Apply(undo As Boolean)
        SyncLock _project.SyncGeom
            Dim tm As TriangleManager = _project.Triangulos

            ' Primero los vértices nuevos (alias elevado), añadidos al final de la lista
            If Not undo Then
                ' Aliases must exist before any triangle that points at them is written.
                tm.Vertices.AddRange(_appended)
            End If

            ' Copia de los vértices relevantes según el sentido de la operación
            For Each kvp As KeyValuePair(Of Integer, TriVertex) In If(undo, _verticesBefore, _verticesAfter)
                tm.Vertices(kvp.Key) = kvp.Value
            Next
            For Each kvp As KeyValuePair(Of Integer, Triangle) In If(undo, _trianglesBefore, _trianglesAfter)
                tm.Triangles(kvp.Key) = kvp.Value
            Next
            ' Al deshacer, ningún triángulo referencia ya los vértices añadidos:
            ' se retiran para que los índices del grupo restaurado sean exactos
            If undo AndAlso _appended.Count > 0 Then
                ' This runs after the triangles are restored, so no triangle still points into
                ' the removed range.
                tm.Vertices.RemoveRange(_vertexCount, _appended.Count)
            End If
            Dim group As TriangleGroup = tm.Groups(_index)
            group.ZIncrement = If(undo, _before, _after)
            group.InvalidateMesh()
            _project.RecalcularLimites3D()
        End SyncLock

        ' The notification is sent outside the lock, after the mesh and bounds are already
        ' consistent.
        _project.NotifyTriangulacionModificada(_index)
    End Sub

End Class
