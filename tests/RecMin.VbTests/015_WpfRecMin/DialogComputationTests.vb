Imports System.Globalization
Imports System.IO
Imports MelviLor
Imports OSGeo.GDAL
Imports RMFreeCore.Common
Imports RMFreeCore.Data.Capas
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Models
Imports RMFreeCore.Services

' What the triangle contours (raster), deposits and layer (Capa) dialogs hand their work to.
Public Class DialogComputationTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty folder.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "RecMinDialogs" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    ' A one-band Float32 GeoTIFF 4 x 3 pixels of 10 m whose height is 100, 101, 102, 103 by column.
    Private Function SlopeRaster(georeferenced As Boolean) As String
        ' Drivers must be registered before GetDriverByName can find GTiff.
        Gdal.AllRegister()
        Dim file = Path.Combine(_folder, If(georeferenced, "slope.tif", "plain.tif"))
        Using dataset = Gdal.GetDriverByName("GTiff").Create(file, 4, 3, 1, DataType.GDT_Float32, Nothing)
            ' Origin (1000, 2000) with 10 m pixels and a negative Y step, so rows run southwards.
            ' The plain raster gets no transform at all.
            If georeferenced Then dataset.SetGeoTransform({1000.0, 10.0, 0.0, 2000.0, 0.0, -10.0})
            ' Mod binds tighter than +, so the 12 row-major values are 100 + column, repeating
            ' 100..103 on each row.
            Dim heights = Enumerable.Range(0, 12).Select(Function(i) 100.0 + i Mod 4).ToArray()
            dataset.GetRasterBand(1).WriteRaster(0, 0, 4, 3, heights, 4, 3, 0, 0)
        End Using
        Return file
    End Function

    <Fact>
    Public Sub RasterContoursFollowTheElevationBandBetweenPixelCentres()
        ' Band 1 is used, and the expected levels show a step of 1 from 0.5. Inside the heights
        ' 100..103 that gives exactly 100.5, 101.5 and 102.5.
        Dim result = RasterContourOperations.Generate(SlopeRaster(True), 1, 1.0, 0.5, CancellationToken.None, Nothing)

        Assert.Equal(3, result.LevelCount)
        Assert.NotEmpty(result.Segments)
        For Each segment In result.Segments
            ' Level h lies between the centres of columns h - 100.5 and h - 99.5: x = 1000 + (h - 100 + 0.5) * 10.
            Assert.Equal(segment.StartPoint.Z, segment.EndPoint.Z)
            Assert.Contains(segment.StartPoint.Z, {100.5, 101.5, 102.5})
            ' Column c has height 100 + c and its centre at x = 1000 + (c + 0.5) × 10. Level 101.5
            ' falls halfway between the centres of columns 1 (1015) and 2 (1025), so x = 1000 +
            ' (101.5 − 99.5) × 10 = 1020.
            Assert.Equal(1000 + (segment.StartPoint.Z - 99.5) * 10, segment.StartPoint.X, 6)
            Assert.Equal(1000 + (segment.EndPoint.Z - 99.5) * 10, segment.EndPoint.X, 6)
            ' Row centres are at 2000 − (r + 0.5) × 10, which gives 1995, 1985 and 1975.
            Assert.InRange(segment.StartPoint.Y, 1975.0, 1995.0)
        Next
        ' Each level runs from the first to the last row centre.
        For Each level In result.Segments.GroupBy(Function(s) s.StartPoint.Z)
            ' A level may be cut into several segments, but their Y extents must add up to 1995 −
            ' 1975 = 20.
            Assert.Equal(20.0, level.Sum(Function(s) Math.Abs(s.EndPoint.Y - s.StartPoint.Y)), 6)
        Next
    End Sub

    <Fact>
    Public Sub RasterContoursRefuseARasterWithoutGeoreferenceOrBand()
        Dim plain = SlopeRaster(False)
        ' The exception message is the bare key, so the test compares it exactly.
        Assert.Equal("NoGeoreference", Assert.Throws(Of ArgumentException)(Function() RasterContourOperations.Generate(plain, 1, 1.0, 0, CancellationToken.None, Nothing)).Message)
        ' The transform given by the project's raster places a raster that has none of its own.
        Assert.Equal(3, RasterContourOperations.Generate(plain, 1, 1.0, 0.5, CancellationToken.None, Nothing, {0.0, 10.0, 0.0, 0.0, 0.0, -10.0}).LevelCount)
        ' The plain raster also lacks georeference, yet the message is InvalidRaster. A missing
        ' band is therefore reported ahead of missing georeference.
        Assert.Equal("InvalidRaster", Assert.Throws(Of ArgumentException)(Function() RasterContourOperations.Generate(plain, 2, 1.0, 0, CancellationToken.None, Nothing)).Message)
    End Sub

    <Fact>
    Public Sub DrillholeTablesAreReadWithTheirRolesAndBuildTheHoles()
        ' Each table uses a different separator: semicolon for collars, comma for survey and tab
        ' for assays.
        Dim collars = Path.Combine(_folder, "collars.csv"), survey = Path.Combine(_folder, "survey.csv"), assays = Path.Combine(_folder, "assays.txt")
        File.WriteAllLines(survey, {"HOLEID,DEPTH,AZIMUTH,DIP", "DH1,0,0,90", "DH2,0,45,90"})
        File.WriteAllLines(collars, {"HOLEID;EAST;NORTH;ELEVATION;DEPTH", "DH1;1000;2000;300;20", "DH2;1010;2000;301;15"})
        File.WriteAllLines(assays, {"holeid" & vbTab & "from" & vbTab & "to" & vbTab & "Cu_pct", "DH1" & vbTab & "0" & vbTab & "2" & vbTab & "0.5", "DH2" & vbTab & "1" & vbTab & "3" & vbTab & "1.25"})
        ' Each tuple holds the kind, the path, the separator and the header flag. Only the collars
        ' give their separator; the other two pass Nothing and must still be split correctly for
        ' the asserts below to hold.
        Dim input = {(GalvaRo.Boreholes.SondeoImportKind.Collar, collars, CType(";"c, Char?), CType(True, Boolean?)),
                     (GalvaRo.Boreholes.SondeoImportKind.Survey, survey, CType(Nothing, Char?), CType(True, Boolean?)),
                     (GalvaRo.Boreholes.SondeoImportKind.Assays, assays, CType(Nothing, Char?), CType(True, Boolean?))}

        Dim files = WpfRecMin.SondeoTableReader.ReadInput(input, Nothing, CancellationToken.None)

        ' The roles come from the header names, mapping HOLEID, EAST, NORTH, ELEVATION and DEPTH
        ' to Hole, X, Y, Z and Length in that order.
        Assert.Equal({GalvaRo.Boreholes.SondeoImportRole.Hole, GalvaRo.Boreholes.SondeoImportRole.X, GalvaRo.Boreholes.SondeoImportRole.Y, GalvaRo.Boreholes.SondeoImportRole.Z, GalvaRo.Boreholes.SondeoImportRole.Length},
                     files(0).Columns.Select(Function(c) c.Role).ToArray())
        ' Cu_pct is the fourth assay column and is not one of the fixed columns, so it becomes an
        ' element.
        Assert.Equal(GalvaRo.Boreholes.SondeoImportRole.Element, files(2).Columns(3).Role)
        Dim result = GalvaRo.Boreholes.SondeoTableImport.Build(files, New GalvaRo.Boreholes.SondeoImportSettings With {.Name = "Test"})
        Assert.Equal(0, result.ErrorCount)
        Assert.Equal({"DH1", "DH2"}, result.Holes.Select(Function(h) h.Nombre).ToArray())
        ' DH2 has a single interval, 1 to 3, with a single value of 1.25.
        Assert.Equal(1.25, Convert.ToDouble(result.Holes(1).Assays.Single().Valores.Single().Value), 9)
        ' A workbook or file that cannot be read stops the reading.
        Assert.ThrowsAny(Of Exception)(Function() WpfRecMin.SondeoTableReader.ReadInput({(GalvaRo.Boreholes.SondeoImportKind.Collar, Path.Combine(_folder, "none.csv"), CType(Nothing, Char?), CType(True, Boolean?))}, Nothing, CancellationToken.None))
    End Sub

    <Fact>
    Public Sub DepositAddedToTheCatalogueIsReadBackAfterSaving()
        Dim storage = New RecMinUserStorage(_folder, New RecMinStorageSources())
        Dim catalog = New DepositsCatalog(storage)
        Dim file = Path.Combine(_folder, "geo_data", "norte.mdb")
        ' Codigo is left unset. The reread expects 1, so the catalogue assigns the first code
        ' itself.
        catalog.Add(New DepositInfo With {.Nombre = "Norte", .ZonaUtm = 30, .Hemi = "N", .TipoBd = BlockDatabaseType.MDB,
                                          .Directorio = _folder, .BdGeodata = "norte", .FileAccess = file, .OrigenX = 1000.5})
        catalog.Save()

        ' A new catalogue over the same storage shows what Save wrote, not the in-memory table.
        Dim reread = New DepositsCatalog(storage)
        Dim deposit = DepositsCatalog.Deposit(reread.Table.Rows.Cast(Of System.Data.DataRow)().Single())
        Assert.Equal(("Norte", 30, "N", BlockDatabaseType.MDB, file, 1000.5, 1),
                     (deposit.Nombre, deposit.ZonaUtm, deposit.Hemi, deposit.TipoBd, deposit.FileAccess, deposit.OrigenX, deposit.Codigo))
        Assert.True(reread.IsKnownFreeSource(file))
        ' A second deposit of the same name, ignoring case, is refused.
        Assert.Equal("Duplicate", Assert.Throws(Of ArgumentException)(Function() reread.Add(New DepositInfo With {.Nombre = "NORTE", .BdGeodata = "x"})).Message)
    End Sub

    <Fact>
    Public Sub DepositsOfAnotherCatalogueComeInWithTheirConnectionAndAFreeName()
        ' A second storage plays the other catalogue, with its own connection list and deposits.
        Dim pro = New RecMinUserStorage(Path.Combine(_folder, "pro"), New RecMinStorageSources())
        Dim proConnections = New RMFreeCore.IO.Xml.DatabaseConnectionsCatalog(pro)
        Dim server = proConnections.Add()
        For Each pair In {("NOMBRE", "Mina"), ("HOST", "localhost"), ("PORT", "5433"), ("USER", "geo"), ("TIPO", "PostgreSQL"), ("DATABASE", "postgres"),
                          (RMFreeCore.IO.Xml.DatabaseConnectionsCatalog.PasswordColumn, "secret")}
            server(pair.Item1) = pair.Item2
        Next
        proConnections.Save()
        Dim proCatalog = New DepositsCatalog(pro)
        ' Sur refers to the other catalogue's connection by its CODIGO.
        proCatalog.Add(New DepositInfo With {.Nombre = "Sur", .TipoBd = BlockDatabaseType.PostgreSql, .IdConnection = CInt(server("CODIGO")), .BdGeodata = "sur"})
        proCatalog.Add(New DepositInfo With {.Nombre = "Norte", .TipoBd = BlockDatabaseType.MDB, .BdGeodata = "norte", .FileAccess = Path.Combine(_folder, "pro", "norte.mdb")})
        proCatalog.Save()
        Dim storage = New RecMinUserStorage(Path.Combine(_folder, "local"), New RecMinStorageSources())
        Dim catalog = New DepositsCatalog(storage)
        ' The local catalogue already has a Norte, so the imported one must take the free name
        ' "Norte (2)".
        catalog.Add(New DepositInfo With {.Nombre = "Norte", .TipoBd = BlockDatabaseType.MDB, .BdGeodata = "norte", .FileAccess = Path.Combine(_folder, "local", "norte.mdb")})

        ' Read builds its entries by comparing the other catalogue with the local one. Import then
        ' takes the entries passed to it, here all of them.
        Dim review = RMFreeCore.IO.Xml.RecMinProCatalog.Read(proCatalog.DirectoryPath, catalog)
        Dim added = catalog.Import(review, review.Entries)
        catalog.Save()

        Assert.Equal({"Norte (2)", "Sur"}, added.Select(Function(d) d.Nombre).OrderBy(Function(n) n).ToArray())
        Dim sur = New DepositsCatalog(storage).Table.Rows.Cast(Of System.Data.DataRow)().Select(Function(r) DepositsCatalog.Deposit(r)).Single(Function(d) d.Nombre = "Sur")
        Dim local = New RMFreeCore.IO.Xml.DatabaseConnectionsCatalog(storage).Table.Rows.Cast(Of System.Data.DataRow)().Single()
        ' Sur's IdConnection must point to the connection copied into local storage, not to the
        ' code it had in the other catalogue.
        Assert.Equal(CStr(local("CODIGO")), sur.IdConnection.ToString(CultureInfo.InvariantCulture))
        Assert.Equal(("localhost", "5433", "secret"), (CStr(local("HOST")), CStr(local("PORT")), CStr(local(RMFreeCore.IO.Xml.DatabaseConnectionsCatalog.PasswordColumn))))
        ' The same catalogue read again offers nothing new.
        Assert.DoesNotContain(RMFreeCore.IO.Xml.RecMinProCatalog.Read(proCatalog.DirectoryPath, New DepositsCatalog(storage)).Entries, Function(e) e.CanImport)
    End Sub

    <Fact>
    Public Sub LayerConditionsWriteTheValueAsALiteralOfTheEngine()
        ' The second argument is the column expression already quoted for its engine; the column
        ' type decides how the value is written.
        Dim grade = New CapaSelectionField("RR1-Calc.LEY", "R.""LEY""", New DbColumnInfo With {.Name = "LEY", .DataType = GetType(Double)})
        Dim name = New CapaSelectionField("CAMPOS-Calc.NOMBRE", "C.`NOMBRE`", New DbColumnInfo With {.Name = "NOMBRE", .DataType = GetType(String)})
        Dim spanish = CultureInfo.GetCultureInfo("es-ES")

        ' The culture reads "2,5" as 2.5, and the literal is written with a decimal point.
        Assert.Equal("R.""LEY"" >= 2.5", CapaSelection.Condition(grade, ">=", "2,5", BlockDatabaseType.PostgreSql, spanish))
        ' On this engine the quote is doubled and the backslash is escaped, so O'Neil\x becomes
        ' 'O''Neil\\x'.
        Assert.Equal("C.`NOMBRE` = 'O''Neil\\x'", CapaSelection.Condition(name, "=", "O'Neil\x", BlockDatabaseType.MariaDb, spanish))
        Assert.Equal("C.`NOMBRE` LIKE 'N%'", CapaSelection.Condition(name, "LIKE", "N%", BlockDatabaseType.MySql, spanish))
        ' IS NULL takes no value, so the third argument is left out of the condition.
        Assert.Equal("R.""LEY"" IS NULL", CapaSelection.Condition(grade, "IS NULL", "ignored", BlockDatabaseType.PostgreSql, spanish))
        Assert.Equal("InvalidFieldValue", Assert.Throws(Of ArgumentException)(Function() CapaSelection.Condition(grade, "<", "rich", BlockDatabaseType.MDB, spanish)).Message)
        ' An operator outside the accepted set is refused before any SQL is built.
        Assert.Equal("InvalidOperation", Assert.Throws(Of ArgumentException)(Function() CapaSelection.Condition(grade, "; DROP", "1", BlockDatabaseType.MDB, spanish)).Message)
    End Sub

    <Fact>
    Public Sub FormulaResultsTakeTheTypeOfTheTargetColumn()
        Dim whole = New DbColumnInfo With {.Name = "N", .DataType = GetType(Integer), .IsNullable = True}
        ' 2.6 is rounded to 3 for an Integer column.
        Assert.Equal(CObj(3), RMFreeCore.Data.DatabaseNumericFormula.ConvertResult(whole, 2.6))
        ' A Nothing result stays Nothing for a nullable column.
        Assert.Null(RMFreeCore.Data.DatabaseNumericFormula.ConvertResult(whole, Nothing))
        Dim text = New DbColumnInfo With {.Name = "T", .DataType = GetType(String)}
        Assert.Throws(Of ArgumentException)(Function() RMFreeCore.Data.DatabaseNumericFormula.ConvertResult(text, 1.0))
        Dim small = New DbColumnInfo With {.Name = "S", .DataType = GetType(Short)}
        ' 1E+9 does not fit a Short (at most 32767), so it is refused rather than cut down.
        Assert.Throws(Of ArgumentException)(Function() RMFreeCore.Data.DatabaseNumericFormula.ConvertResult(small, 1.0E+9))
    End Sub

    ' A section of the loft: the polyline through the given (x, y) corners at height z.
    Private Shared Function Section(name As String, z As Double, closed As Boolean, ParamArray corners As Double()()) As GalvaRo.Lines.LoftSection
        Dim points = corners.Select(Function(c) New GarmeRen.Point3D(c(0), c(1), z)).ToList()
        ' Repeating the first point makes the last segment close the contour.
        If closed Then points.Add(points(0))
        ' n points give n − 1 segments; the closed square has 5 points and 4 segments.
        Return New GalvaRo.Lines.LoftSection(name, Enumerable.Range(1, points.Count - 1).Select(
            Function(i) New GarmeRen.LineSegment With {.StartPoint = points(i - 1), .EndPoint = points(i)}).ToList())
    End Function

    <Fact>
    Public Sub SectionLoftLeavesOpenTheEndsThatCannotBeClosed()
        Dim square = {New Double() {0, 0}, New Double() {10, 0}, New Double() {10, 10}, New Double() {0, 10}}
        Dim parameters = New GalvaRo.Lines.SectionLoftParameters()
        Dim closed = GalvaRo.Lines.SectionLoft.GenerateWithCompatibleClosures({Section("A", 0, True, square), Section("B", 10, True, square)}, parameters)
        Assert.True(closed.IsClosed)
        Assert.Empty(closed.OmittedClosures)
        ' Two 10 × 10 squares 10 apart enclose 10 × 10 × 10 = 1000.
        Assert.Equal(1000.0, closed.Volume, 6)

        ' Open profiles cannot be capped; a curved cap on a concave contour is refused by the loft.
        Dim open = GalvaRo.Lines.SectionLoft.GenerateWithCompatibleClosures({Section("A", 0, False, square), Section("B", 10, False, square)}, parameters)
        ' First is True for the start end (section A) and False for the far end (section B).
        Assert.Equal({(True, "A", "OpenProfile"), (False, "B", "OpenProfile")}, open.OmittedClosures.Select(Function(o) (o.First, o.SectionName, o.Reason)).ToArray())
        Assert.False(open.IsClosed)
        ' The corner at (5, 3) pulls the top edge inwards and makes the contour concave.
        Dim notch = {New Double() {0, 0}, New Double() {10, 0}, New Double() {10, 10}, New Double() {5, 3}, New Double() {0, 10}}
        ' Only the last end is asked to be curved, so only B's closure is refused and A is still
        ' capped.
        parameters.Last.Curved = True
        Dim curved = GalvaRo.Lines.SectionLoft.GenerateWithCompatibleClosures({Section("A", 0, True, notch), Section("B", 10, True, notch)}, parameters)
        Assert.Equal({(False, "B", "CurvedConcave")}, curved.OmittedClosures.Select(Function(o) (o.First, o.SectionName, o.Reason)).ToArray())
        ' The caller's options are left as they were.
        Assert.False(parameters.Last.Omit)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' An IOException while deleting is swallowed; the folder is left behind rather than
            ' failing the test.
            Directory.Delete(_folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
