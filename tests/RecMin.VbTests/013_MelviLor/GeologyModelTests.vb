Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces
Imports GarmeRen
Imports MelviLor

''' <summary>
''' Tests that capture drillhole data into a model, add the result to the project as groups and
''' check that Undo marks those groups deleted.
''' </summary>
Public Class GeologyModelTests

    ''' <summary>
    ''' The interval runs straight down from the collar, so depth d maps to Z0 - d. For example, a
    ''' collar at Z0 = 0 with an interval from 2 to 6 gives points at z -2 and z -6.
    ''' </summary>
    Private Shared Function Interval(depthFrom As Double, depthTo As Double, name As String, hole As Sondeo) As SondeoIntervalo
        Return New SondeoIntervalo With {.Desde = depthFrom, .Hasta = depthTo, .Valor = name,
            .PuntoInicio = New Point3D(hole.X0, hole.Y0, hole.Z0 - depthFrom), .PuntoFin = New Point3D(hole.X0, hole.Y0, hole.Z0 - depthTo)}
    End Function

    <Fact>
    Public Sub LithologyModelGivesEachBlockTheNearestHoleCategory()
        Dim project As New ProyectoGeom()
        ' Two holes at x 10 and x 30 each carry one lithology category.
        AddHoles(project, (10, 5, 1.0, "ox"), (30, 5, 3.0, "sf"))
        Dim segments = LithologyModelOperations.Capture(project, project.Sondeos.Sondeos, "@lithology")
        Assert.Equal({"ox", "sf"}, segments.Select(Function(s) s.Category))
        ' Along X, 0 to 40 in steps of 20 gives two blocks centred at 10 and 30. Y and Z each fit
        ' one block. With one neighbour, each block takes the category of the hole under its
        ' centre.
        Dim options As New LithologyModelParameters With {.MinX = 0, .MaxX = 40, .MinY = 0, .MaxY = 10, .MinZ = -5, .MaxZ = 5, .SizeX = 20, .SizeY = 10, .SizeZ = 10, .Neighbours = 1}
        Dim index = LithologyModelOperations.AddResult(project, LithologyModel.Generate(segments, options), options, "Litho", "model")
        Dim blocks = project.Bloques.GetBlocksOfGroup(index).OrderBy(Function(b) b.Center.X).ToList()
        ' Ordering by centre X pairs the block at 10 with "ox" and the block at 30 with "sf".
        Assert.Equal({(10.0, "ox"), (30.0, "sf")}, blocks.Select(Function(b) (b.Center.X, CStr(b.Values(0)))))
        Assert.Equal("Lithology", project.Bloques.Groups(index).ColorFieldName)
        ' Undo keeps the group in place and flags it Deleted, so the index stays valid for the
        ' next assert.
        Assert.True(project.Undo())
        Assert.True(project.Bloques.Groups(index).Deleted)
        ' After the holes' group is hidden, a new capture throws ArgumentException with the
        ' message "ChangedSource".
        project.Sondeos.Groups(0).Visible = False
        Assert.Equal("ChangedSource", Assert.Throws(Of ArgumentException)(Function() LithologyModelOperations.Capture(project, project.Sondeos.Sondeos, "@lithology")).Message)
    End Sub

    <Fact>
    Public Sub RoofAndBaseOfAConfirmedSeamBetweenFourHolesBecomeASolid()
        Dim project As New ProyectoGeom()
        ' The four holes stand at the corners of a 100 by 100 square.
        AddHoles(project, (0, 0, 0, ""), (100, 0, 0, ""), (100, 100, 0, ""), (0, 100, 0, ""))
        For Each hole In project.Sondeos.Sondeos
            ' Every hole gets the same three-interval column, so the coal interval from 2 to 6
            ' appears in all four holes.
            hole.Lithologias.Clear()
            hole.Lithologias.AddRange({Interval(0, 2, "cap", hole), Interval(2, 6, "coal", hole), Interval(6, 10, "floor", hole)})
        Next
        Dim source = RoofBaseModelOperations.Capture(project, project.Sondeos.Sondeos)
        Dim coal = source.Intervals.Where(Function(i) i.Category = "coal").ToArray()
        Assert.Equal(4, coal.Length)
        ' The coal intervals found in all four holes are flagged Confirmed, but the first cap
        ' interval is not.
        Assert.All(coal, Sub(i) Assert.True(i.Confirmed))
        Assert.False(source.Intervals.First(Function(i) i.Category = "cap").Confirmed)
        Dim contact = coal(0).Contact()
        ' Roof and base are 4 apart, matching the 4 m coal thickness from 2 to 6.
        Assert.Equal((3.0, -1.0), (contact.Roof.Z, contact.Base.Z))
        Dim result = RoofBaseModel.Generate(coal.Select(Function(i) i.Contact()).ToArray(), Array.Empty(Of RoofBaseGuide)(), New RoofBaseOptions(10))
        ' The expected volume is the 100 × 100 footprint times the 4 m thickness, which is 40000,
        ' checked to three decimals.
        Assert.Equal(40000, result.Volume, 3)
        Dim groups = RoofBaseModelOperations.AddResult(project, result, "Seam", 2, "roof/base", "Roof", "Base", "Solid")
        ' The group names join the base name and each suffix with an em dash.
        Assert.Equal({"Seam — Roof", "Seam — Base", "Seam — Solid"}, groups.Select(Function(g) project.Triangulos.Groups(g).Name))
        ' Only the solid is shown; the roof and base groups are added hidden.
        Assert.Equal({False, False, True}, groups.Select(Function(g) project.Triangulos.Groups(g).Visible))
        ' Adding the result groups does not make the captured source stale.
        Assert.True(source.Matches(project))
        Assert.True(project.Undo())
        Assert.All(groups, Sub(g) Assert.True(project.Triangulos.Groups(g).Deleted))
    End Sub

    <Fact>
    Public Sub EllipsoidIsAddedAsAMeshAndItsEditIsUndone()
        Dim project As New ProyectoGeom()
        Dim definition As New EllipsoidDefinition With {.X = 100, .Y = 200, .Z = 10, .RadiusA = 30, .RadiusB = 20, .RadiusC = 10}
        Dim index = EllipsoidOperations.Apply(project, definition, "Search")
        ' Reach is a lambda, so it is measured again after each edit. It returns the greatest
        ' distance from the centre (100, 200, 10) to any vertex of the group's triangles.
        Dim reach = Function() project.Triangulos.GetTrianglesOfGroup(index).SelectMany(Function(t) {t.V0, t.V1, t.V2}).
            Select(Function(v) project.Triangulos.Vertices(v).Position).Select(Function(p) Math.Sqrt((p.X - 100) ^ 2 + (p.Y - 200) ^ 2 + (p.Z - 10) ^ 2)).Max()
        Assert.True(EllipsoidOperations.Available(project, index))
        ' The farthest vertex lies at the longest radius, RadiusA = 30.
        Assert.Equal(30, reach(), 6)
        ' Clone lets the wider radius be set without changing the first definition.
        Dim wider = definition.Clone() : wider.RadiusA = 60
        ' Passing the existing index edits that group and returns the same index, instead of
        ' adding a new group.
        Assert.Equal(index, EllipsoidOperations.Apply(project, wider, "Wide", index))
        Assert.Equal((60.0, "Wide"), (Math.Round(reach(), 6), project.Triangulos.Groups(index).Name))
        ' A single Undo brings back both the radius 30 and the name "Search".
        Assert.True(project.Undo())
        Assert.Equal((30.0, "Search"), (Math.Round(reach(), 6), project.Triangulos.Groups(index).Name))
    End Sub

End Class
