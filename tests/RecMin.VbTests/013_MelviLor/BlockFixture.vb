Imports GarmeRen
Imports MelviLor

''' <summary>A project with one block group of three 10 m blocks along X: Au 1, 2, 3; Peso 10, 20, 30; Lito A, B, B.</summary>
Friend Module BlockFixture

    ''' <summary>
    ''' Each field's Index is its value's position in Values. The IsLey, IsPeso and IsLito flags
    ''' make Au, Peso and Lito the grade, weight and lithology. The blocks sit at y 0 and z 0, with
    ''' Idx 1 to 3 and Idy and Idz 1.
    ''' </summary>
    Friend Function NewBlockProject() As ProyectoGeom
        Dim project As New ProyectoGeom()
        Dim g = project.Bloques.AddGroup("Modelo")
        project.Bloques.Groups(g).Fields.AddRange({
            New BlockFieldDef With {.Name = "Au", .Index = 0, .DataType = BlockFieldType.Double, .IsLey = True},
            New BlockFieldDef With {.Name = "Peso", .Index = 1, .DataType = BlockFieldType.Double, .IsPeso = True},
            New BlockFieldDef With {.Name = "Lito", .Index = 2, .DataType = BlockFieldType.String, .IsLito = True}})
        For i = 1 To 3
            project.Bloques.AddBlockToGroup(g, New BlockEntity With {
                .Center = New Point3D(i * 10, 0, 0), .SizeX = 10, .SizeY = 10, .SizeZ = 10, .Idx = i, .Idy = 1, .Idz = 1,
                .Values = New Object() {CDbl(i), i * 10.0, If(i = 1, "A", "B")}})
        Next
        Return project
    End Function

    ' A group of vertical 10 m holes at (x, y) from z 5 down to -5, each with one Cu assay and one lithology over its length.
    Friend Function AddHoles(project As ProyectoGeom, ParamArray holes As (X As Double, Y As Double, Cu As Double, Lito As String)()) As Integer
        Dim g = project.Sondeos.AddGroup("Holes")
        project.Sondeos.Groups(g).AssayFields.Add(New SondeoGroup.SondeoAssayFieldDef With {.Name = "Cu", .IsNumeric = True})
        For Each h In holes
            Dim top As New Point3D(h.X, h.Y, 5), bottom As New Point3D(h.X, h.Y, -5)
            Dim hole As New Sondeo With {.Id = "H" & h.X, .Nombre = "H" & h.X, .X0 = h.X, .Y0 = h.Y, .Z0 = 5, .LongitudTotal = 10,
                                         .Puntos3D = New List(Of Point3D) From {top, bottom}}
            ' FieldIndex 0 points to Cu, the only assay field added to the group above.
            hole.Assays.Add(New SondeoIntervaloMulti With {.Desde = 0, .Hasta = 10, .PuntoInicio = top, .PuntoFin = bottom,
                                                             .Valores = New List(Of SondeoAssayValue) From {New SondeoAssayValue With {.FieldIndex = 0, .Value = h.Cu}}})
            hole.Lithologias.Add(New SondeoIntervalo With {.Desde = 0, .Hasta = 10, .Valor = h.Lito, .PuntoInicio = top, .PuntoFin = bottom})
            project.Sondeos.AddSondeoToGroup(g, hole)
        Next
        Return g
    End Function

End Module
