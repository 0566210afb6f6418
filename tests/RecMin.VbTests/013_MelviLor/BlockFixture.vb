Imports GarmeRen
Imports MelviLor

''' <summary>A project with one block group of three 10 m blocks along X: Au 1, 2, 3; Peso 10, 20, 30; Lito A, B, B.</summary>
Friend Module BlockFixture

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

End Module
