/*
 * Checks the block tools: importing block tables (semicolon CSV with decimal commas, JSON
 * metadata, legacy-encoded text and xlsx with shared strings), building and smoothing block
 * envelopes, grouping ore with waste, fitting mining boxes and building the cone up to a terrain.
 * Cell places blocks on a regular grid, and Volume measures closed meshes through signed
 * tetrahedra.
 */
using System.IO.Compression;
using GalvaRo.Blocks;
using GarmeRen;

namespace RecMin.Tests;

public class GalvaRoBlockModelTests
{
    /// <summary>
    /// Cell (i, j, k) is centred at (i + .5)·size, so with the default 2 m, cell 0 spans 0..2.
    /// </summary>
    static BlockEntity Cell(int i, int j, int k, double size = 2) => new()
    {
        Center = new Point3D((i + .5) * size, (j + .5) * size, (k + .5) * size), SizeX = (float)size, SizeY = (float)size, SizeZ = (float)size,
        Idx = i, Idy = j, Idz = k
    };

    [Fact]
    public void BlockTableImport_reads_a_csv_block_table()
    {
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".csv");
        // The values use a decimal comma, so "0,5" must read as 0.5 and "1,5" as 1.5.
        File.WriteAllText(path, "x;y;z;dx;dy;dz;cu\n1;1;1;2;2;2;0,5\n3;1;1;2;2;2;1,5\n");
        try
        {
            var table = BlockImportFile.Read(path);
            Assert.Equal(';', table.Separator);
            var analysis = BlockTableImport.Analyze(table);
            // Columns are recognised by header names: x becomes X and dx becomes DX.
            Assert.Equal(BlockImportRole.X, analysis.Columns[0].Role);
            Assert.Equal(BlockImportRole.DX, analysis.Columns[3].Role);
            var result = BlockTableImport.Build(table, analysis.Columns, analysis.Settings);
            Assert.Equal(2, result.Blocks.Count);
            Assert.Equal(new Point3D(3, 1, 1), result.Blocks[1].Center);
            int cu = result.Fields.Single(f => f.Name == "cu").Index;
            // Values are indexed by each field's Index, not by column position.
            Assert.Equal(1.5, Convert.ToDouble(result.Blocks[1].Values[cu]), 9);
        }
        finally { File.Delete(path); }
    }

    [Fact]
    public void BlockTableImport_takes_model_name_sizes_and_field_types_from_a_json_metadata_file()
    {
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".json");
        // The metadata gives the model name, a block size in X of 5, and a field "code" typed
        // string with unit "-".
        File.WriteAllText(path, "{\"database\": {\"name\": \"Pit A\"}, \"SizeX\": 5, \"fields\": [{\"name\": \"code\", \"type\": \"string\", \"unit\": \"-\"}]}");
        try
        {
            var table = BlockImportFile.FromRows("model.csv", [["x", "y", "z", "code"], ["1", "1", "1", "7"], ["6", "1", "1", "8"]]);
            var analysis = BlockTableImport.Analyze(table, BlockImportMetadata.Json(path));
            Assert.Equal("Pit A", analysis.Settings.Name);
            // Size[0] comes from the metadata's SizeX.
            Assert.Equal(5, analysis.Settings.Size[0]);
            var code = analysis.Columns.Single(c => c.Name == "code");
            // The code column holds 7 and 8, which look numeric, but the metadata makes it a
            // string.
            Assert.Equal(BlockFieldType.String, code.Type);
            Assert.Equal("-", code.Unit);
        }
        finally { File.Delete(path); }
    }

    [Fact]
    public void BlockImportFile_samples_a_legacy_encoded_file_whose_first_accent_comes_late()
    {
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".csv");
        // 5000 rows of plain text before a code page 1252 byte (0xF1, an n with tilde).
        File.WriteAllBytes(path, [.. System.Text.Encoding.ASCII.GetBytes("x;y;z;rock\n" + string.Concat(Enumerable.Repeat("1;1;1;ox\n", 5000)) + "1;1;1;pe"), 0xF1, (byte)'a', (byte)'\n']);
        try
        {
            // All 5000 plain rows plus the final row are read, 5001 in all, despite the late
            // non-ASCII byte. The header is not counted.
            Assert.Equal(5001, BlockImportFile.ReadTextSample(path).Rows.Count);
        }
        finally { File.Delete(path); }
    }

    [Fact]
    public void BlockImportFile_reads_an_xlsx_sheet_with_shared_strings()
    {
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".xlsx");
        const string ns = "http://schemas.openxmlformats.org/spreadsheetml/2006/main";
        // The test writes the smallest workbook the reader needs: the workbook, its relationship
        // to sheet1, a shared-string table and one sheet.
        using (var zip = ZipFile.Open(path, ZipArchiveMode.Create))
        {
            void Entry(string name, string xml) { using var w = new StreamWriter(zip.CreateEntry(name).Open()); w.Write(xml); }
            Entry("xl/workbook.xml", $"<workbook xmlns=\"{ns}\" xmlns:r=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships\"><sheets><sheet name=\"Model\" sheetId=\"1\" r:id=\"rId1\"/></sheets></workbook>");
            Entry("xl/_rels/workbook.xml.rels", "<Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Target=\"worksheets/sheet1.xml\"/></Relationships>");
            Entry("xl/sharedStrings.xml", $"<sst xmlns=\"{ns}\"><si><t>x</t></si><si><t>rock</t></si><si><t>ox</t></si></sst>");
            // Cells with t="s" hold indexes into the shared strings (0 → x, 1 → rock, 2 → ox). A2
            // holds the number 12.5 directly.
            Entry("xl/worksheets/sheet1.xml", $"<worksheet xmlns=\"{ns}\"><sheetData><row r=\"1\"><c r=\"A1\" t=\"s\"><v>0</v></c><c r=\"B1\" t=\"s\"><v>1</v></c></row><row r=\"2\"><c r=\"A2\"><v>12.5</v></c><c r=\"B2\" t=\"s\"><v>2</v></c></row></sheetData></worksheet>");
        }
        try
        {
            var table = BlockImportFile.Read(path);
            // The first row becomes the headers and the one remaining row is the data.
            Assert.Equal(["x", "rock"], table.Headers);
            Assert.Equal(["12.5", "ox"], Assert.Single(table.Rows));
            Assert.Equal("Model", table.Sheet);
        }
        finally { File.Delete(path); }
    }

    [Fact]
    public void BlockEnvelope_of_two_touching_blocks_keeps_only_outer_faces_and_smoothing_keeps_it_closed()
    {
        var result = BlockEnvelopeGenerator.Generate([Cell(0, 0, 0), Cell(1, 0, 0)]);
        // The closed envelope of two 2 m cubes side by side holds 16 m³.
        Assert.Equal(16, Volume(result), 9);
        Assert.Equal(2, result.Blocks);
        var top = BlockEnvelopeGenerator.Generate([Cell(0, 0, 0), Cell(1, 0, 0)], BlockEnvelopeFaces.Top);
        // With only top faces, every vertex is at the cubes' top, z 2.
        Assert.All(top.Triangles, t => Assert.Equal(2, top.Vertices[t.A].Z, 9));
        var smooth = BlockEnvelopeSmoother.Smooth(result, 2);
        Assert.True(smooth.Triangles.Count > result.Triangles.Count);
        // Smoothing level 2 adds triangles and records its level.
        Assert.Equal(2, smooth.SmoothingLevel);
        // Smoothing rounds the box corners inwards.
        Assert.InRange(Volume(smooth), 1, 16 - 1e-6);
    }

    /// <summary>
    /// The mesh volume is the sum of the signed tetrahedra a·(b×c)/6 taken from the origin. For a
    /// closed mesh with outward winding this gives the enclosed volume, 16 for the two cubes.
    /// </summary>
    static double Volume(BlockEnvelopeResult mesh) => mesh.Triangles.Sum(t =>
    {
        Point3D a = mesh.Vertices[t.A], b = mesh.Vertices[t.B], c = mesh.Vertices[t.C];
        return (a.X * (b.Y * c.Z - b.Z * c.Y) - a.Y * (b.X * c.Z - b.Z * c.X) + a.Z * (b.X * c.Y - b.Y * c.X)) / 6;
    });

    [Fact]
    public void EconomicBlockGrouping_absorbs_a_waste_gap_between_ore_blocks()
    {
        // Blocks sit at X cells 0, 1, 2 and 4 with grades 2, 0, 2 and 0.
        var input = new[] { (0, 2.0), (1, 0.0), (2, 2.0), (4, 0.0) }
            .Select(b => new EconomicBlockInput(Cell(b.Item1, 0, 0), b.Item2, 1)).ToArray();
        // With 0.5 lying between the waste grade 0 and the ore grade 2, cells 0 and 2 are the
        // initial ore. Waste cell 1 between them is absorbed, and the isolated cell 4 is not.
        var result = EconomicBlockGrouping.Generate(input, 0.5, 1);
        Assert.Equal(2, result.InitialOre);
        Assert.Equal(1, result.AddedWaste);
        Assert.Equal(3, result.Blocks.Count);
        // The mean grade of the three grouped blocks is (2 + 0 + 2) / 3 = 4/3.
        Assert.Equal(4.0 / 3, result.MeanGrade, 9);
    }
}

public class GalvaRoEconomicTests
{
    /// <summary>
    /// Cell i is a 2 m block along X spanning 2i..2i+2.
    /// </summary>
    static BlockEntity Cell(int i) => new() { Center = new Point3D(i * 2 + 1, 1, 1), SizeX = 2, SizeY = 2, SizeZ = 2, Idx = i };

    [Fact]
    public void EconomicMiningBoxes_cover_the_grouped_ore_with_one_box_of_the_minimum_size()
    {
        // Cells 0 and 1 carry grade 3, and cells 2 and 3 carry none.
        var input = new[] { 3.0, 3.0, 0.0, 0.0 }.Select((g, i) => new EconomicBlockInput(Cell(i), g, 1)).ToArray();
        var grouping = EconomicBlockGrouping.Generate(input, 1, 0);
        var result = EconomicMiningBoxes.Generate(input, grouping, 1, new EconomicBlockMinimums(), new EconomicBoxOptions(4, 4, 2, 2, 2, 1));
        var box = Assert.Single(result.Boxes);
        Assert.Equal(new Point3D(0, 0, 0), box.Minimum);
        // The box spans X 0..4 and so covers exactly the two ore cells, one 2 m layer high and
        // deep.
        Assert.Equal(new Point3D(4, 2, 2), box.Maximum);
        Assert.Equal(2, box.Grouped.Blocks);
        Assert.Equal(2, result.CoveredGroupedBlocks);
        // The box grade is the mean over the two ore blocks it holds, 3.
        Assert.Equal(3, box.Total.Grade, 9);
    }

    [Fact]
    public void BlockSurfaceCone_adds_the_blocks_between_the_ore_and_the_terrain()
    {
        var ore = new BlockEntity { Center = new Point3D(11, 11, 1), SizeX = 2, SizeY = 2, SizeZ = 2 };
        var terrain = GalvaRoSurfaceTests.Plane(22, 2, (x, y) => 10);
        var result = BlockSurfaceCone.Generate([ore], terrain, 45);
        Assert.Equal(1, result.OreBlocks);
        // The cone includes the block directly above the ore, centred at z 9, which spans 8..10 up
        // to the terrain at z 10.
        Assert.Contains(result.Blocks, b => b.Center.Equals(new Point3D(11, 11, 9)));
        Assert.All(result.Blocks, b => Assert.True(b.Center.Z < 10));
        // Each block is 2³ = 8 m³, so the volume is the count times 8.
        Assert.Equal(result.Blocks.Count * 8, result.Volume, 6);
    }
}
