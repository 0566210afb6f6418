' Copies a triangulation result into the project as a new triangle group named source plus "_TRI",
' with faces and edges coloured by group index. Vertices go in first, so each triangle's index
' triple can be mapped to project vertex ids; the group is then registered for drawing and shaded.
Imports GarmeRen
Imports RMFreeCore.Models

Public Class ProyectoTriangulationWriter
    Public Shared Function AddTriangulationResult(proy As ProyectoGeom, sourceName As String,
                                                  result As TriangulationResult) As Integer
        If proy Is Nothing Then Throw New ArgumentNullException(NameOf(proy))
        If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))
        ' Returns -1 and creates no group when vertices are missing or fewer than three, or
        ' triangles are missing or empty.
        If result.Vertices Is Nothing OrElse result.Triangles Is Nothing OrElse
            result.Vertices.Count < 3 OrElse result.Triangles.Count = 0 Then Return -1

        Dim groupIndex = proy.Triangulos.AddGroup(sourceName & "_TRI")
        Dim color = TriangulationColors.ForGroup(groupIndex)
        proy.Triangulos.Groups(groupIndex).ColorArgb = color
        proy.Triangulos.Groups(groupIndex).EdgeColorArgb = color

        Dim vertexIds As New List(Of Integer)
        For Each tp In result.Vertices
            vertexIds.Add(proy.Triangulos.AddVertex(New Point3D(tp.X, tp.Y, tp.Z), 0, 0.0F))
        Next

        For Each t In result.Triangles
            ' Triangle indexes are positions in result.Vertices, and vertexIds was built in that
            ' same order.
            proy.Triangulos.AddTriangleToGroup(groupIndex, vertexIds(t.Item1), vertexIds(t.Item2), vertexIds(t.Item3),
                                               color, -1L, Nothing, 0)
        Next

        proy.EnsureDrawItem(TipoEntidad.Triangulo, groupIndex)
        proy.UpdateTriangleSunShading(groupIndex)
        Return groupIndex
    End Function
End Class
