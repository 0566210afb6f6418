Imports GalvaRo.Surfaces

''' <summary>Adds an isotropically remeshed triangulation as a new triangle
''' group.</summary>
Public NotInheritable Class MeshRemeshingOperations

    ''' <summary>Returns the new remeshed triangle group index.</summary>
    Public Shared Function Apply(project As ProyectoGeom, snapshot As TaubinSmoothingOperations.Snapshot,
                                 result As IsotropicRemesher.Result, name As String,
                                 description As String) As Integer
        ' The remesh result goes through the same storage path as Taubin smoothing, using the
        ' snapshot taken of the source group.
        Return TaubinSmoothingOperations.ApplyGeometry(project, snapshot, result.Vertices,
                                                       result.Triangles, name, description,
                                                       False, True)
    End Function

End Class
