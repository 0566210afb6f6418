Imports System.Threading
Imports GalvaRo.Blocks
Imports GalvaRo.Boreholes
Imports GarmeRen
Imports MelviLor

''' <summary>
''' Builds drillholes from import tables, then a pentahedral surface and its variant surfaces, and
''' checks the guards that detect a changed source.
''' </summary>
Public Class PentahedralModelTests

    Private Shared Function Table(headers As String(), ParamArray rows As String()()) As BlockImportTable
        Return New BlockImportTable With {.Source = "test", .Headers = headers, .Rows = rows.ToList()}
    End Function

    ' Four vertical holes at the corners of a 100 m square, collar z 100, each with a Coal zone from 10 to 20 m and 2 % Cu.
    Private Shared Function HolesProject() As ProyectoGeom
        Dim names = {"A", "B", "C", "D"}
        Dim xy = {(0, 0), (100, 0), (100, 100), (0, 100)}
        ' Each of the Collar, Survey, Zones and Assays tables has one row per hole. With
        ' PositiveDown, dip 90 makes every hole vertical.
        Dim files As New List(Of SondeoImportFile) From {
            SondeoTableImport.Analyze(SondeoImportKind.Collar, Table({"holeid", "x", "y", "z", "length"}, names.Select(Function(n, i) {n, CStr(xy(i).Item1), CStr(xy(i).Item2), "100", "50"}).ToArray())),
            SondeoTableImport.Analyze(SondeoImportKind.Survey, Table({"holeid", "depth", "azimuth", "dip"}, names.Select(Function(n) {n, "0", "0", "90"}).ToArray())),
            SondeoTableImport.Analyze(SondeoImportKind.Zones, Table({"holeid", "from", "to", "zone"}, names.Select(Function(n) {n, "10", "20", "Coal"}).ToArray())),
            SondeoTableImport.Analyze(SondeoImportKind.Assays, Table({"holeid", "from", "to", "cu"}, names.Select(Function(n) {n, "0", "50", "2"}).ToArray()))}
        Dim project As New ProyectoGeom()
        ' The hole group is group 0, which the test later refers to.
        Dim group = project.Sondeos.AddGroup("Holes")
        For Each hole In SondeoTableImport.Build(files, New SondeoImportSettings With {.DipConvention = SondeoDipConvention.PositiveDown}).Holes
            project.Sondeos.AddSondeoToGroup(group, hole)
        Next
        Return project
    End Function

    <Fact>
    Public Sub InitialSurfaceFromTheHolesThenItsThreeVariantSurfaces()
        Using project = HolesProject()
            Dim holes = SurfaceOperationTests.Ref(TipoEntidad.Sondeo, 0)
            Assert.True(PentahedralOperations.Available(project, holes))
            ' The guard is a function that returns True while the holes still match this capture.
            Dim guard = PentahedralOperations.CaptureGuard(project, holes)
            ' Writing and reading the group back through the codec gives a snapshot of the holes.
            Dim snapshot = SondeoSnapshotCodec.Read(SondeoSnapshotCodec.Write(project.Sondeos.Groups(0), project.Sondeos.GetSondeosOfGroup(0)))
            ' The coal zone runs from 10 to 20 below collar z 100. Its midpoint, 15 m down, is at
            ' z 85.
            Dim initial = PentahedralPreparation.Initial(snapshot.Holes, "Coal")
            Assert.True(guard())
            Dim mesh = PentahedralOperations.AddSurface(project, initial, "Coal midpoints")
            ' The four corner points form two triangles.
            Assert.Equal(2, project.Triangulos.GetTrianglesOfGroup(mesh).Count())
            Assert.All(project.Triangulos.Vertices, Sub(v) Assert.Equal(85.0, v.Position.Z, 6))

            Dim surface = PentahedralOperations.CaptureSurface(project, mesh)
            Dim settings As New PentahedralCalculation.Parameters(1, 0, 0, 0, 2.5, 200, 2, 2, {New PentahedralCalculation.Category(200)})
            Dim prepared = PentahedralCalculation.Prepare(surface, snapshot.Holes, "Coal", {New PentahedralCalculation.GradeField("cu", 0)}, settings)
            Dim result = PentahedralCalculation.Interpolate(prepared)
            Dim variants = PentahedralOperations.AddCalculationSurfaces(project, result, {"V1", "V2", "V3"})
            Assert.Equal(result.Variants.Length, variants.Length)
            Assert.Equal("V1", project.Triangulos.Groups(variants(0)).Name)
            Assert.Equal(2, project.Triangulos.GetTrianglesOfGroup(variants(0)).Count())
            ' The mesh changed since the guard of the initial step: a stale result would be refused.
            Dim meshGuard = PentahedralOperations.CaptureGuard(project, SurfaceOperationTests.Ref(TipoEntidad.Triangulo, mesh))
            ' Replacing a vertex changes the mesh, so its guard now returns False.
            project.Triangulos.Vertices(0) = New TriVertex(New Point3D(0, 0, 0), 0, 0)
            Assert.False(meshGuard())
        End Using
    End Sub

End Class
