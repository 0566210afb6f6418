''' <summary>Transacciones desacopladas de la generación paralela de líneas.</summary>
Public NotInheritable Class LineOffsetOperations
    ''' <summary>Indica si la línea puede ser entrada de la previsualización.</summary>
    Public Shared Function Available(ByVal project As ProyectoGeom, ByVal index As Integer) As Boolean
        ' Returns False instead of throwing when the project is null, disposed or out of range,
        ' and also for deleted, inactive or empty lines.
        If project Is Nothing OrElse project.IsDisposed OrElse index < 0 OrElse index >= project.Lineas.Groups.Count Then Return False
        Dim g = project.Lineas.Groups(index)
        Return Not g.Deleted AndAlso g.Active AndAlso g.Count > 0
    End Function

    ''' <summary>Copia la polilínea guardada para que el cálculo trabaje sin tocar el proyecto.</summary>
    Public Shared Function Capture(ByVal project As ProyectoGeom, ByVal index As Integer) As GalvaRo.Earthworks.BenchedSurface.OrderedPolyline3D
        ' Validation runs before the lock is taken. The polyline is then built from the line's
        ' segments while the lock is held.
        If Not Available(project, index) Then Throw New ArgumentException("InvalidSource")
        SyncLock project.SyncGeom
            Return GalvaRo.Earthworks.BenchedSurface.PolylineBuilder.Build(LineToolbarOperations.SourceSegments(project, index), 0.000001, 0.000001)
        End SyncLock
    End Function

    ''' <summary>Publica el resultado completo en una sola transacción.</summary>
    Public Shared Function AddResult(ByVal project As ProyectoGeom, ByVal index As Integer, ByVal result As GalvaRo.Earthworks.BenchedSurface.OrderedPolyline3D, ByVal name As String, ByVal description As String) As Integer
        If Not Available(project, index) Then Throw New ArgumentException("InvalidSource")
        ' A closed result needs at least 3 vertices and an open one at least 2. Any non-finite
        ' coordinate is rejected before anything is added.
        If result Is Nothing OrElse result.Count < If(result.IsClosed, 3, 2) OrElse result.Vertices.Any(Function(p) Not IsFinite(p.X) OrElse Not IsFinite(p.Y) OrElse Not IsFinite(p.Z)) Then Throw New ArgumentException("InvalidGeometry")
        ' Edge i joins vertex i to vertex (i + 1) Mod Count. With Count = 4, edge 3 ends at vertex
        ' 0, which closes the loop.
        Dim segments = Enumerable.Range(0, result.EdgeCount).
            Select(Function(i) New GarmeRen.LineSegment With {.StartPoint = result.Vertices(i), .EndPoint = result.Vertices((i + 1) Mod result.Count)}).ToArray()
        ' The new segments carry only their endpoints. AddParallel receives them together with the
        ' index of the source line.
        Dim group = LineToolbarOperations.AddParallel(project, index, segments, name, description)
        ' Replaces the selection with just the new line group.
        project.SetSelection({New GarmeRen.EntityRef With {.Tipo = GarmeRen.TipoEntidad.Linea, .GroupIndex = group}})
        project.NotifyProyectoModificado()
        Return group
    End Function
End Class
