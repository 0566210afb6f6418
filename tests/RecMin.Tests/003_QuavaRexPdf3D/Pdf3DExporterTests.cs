/*
 * Exports a sample project, with an orthophoto raster added, to a PDF carrying a U3D 3D
 * annotation. The tests check the PDF's structure and primitive counts, that cancellation and a
 * missing converter both stop the export without leaving a PDF, and how ValidateU3D judges file
 * headers. The converter is found at Pdf3D/IDTFConverter.exe beside the exporter assembly. One
 * test renames it for a while and restores it in a finally block, so these tests stay in one class
 * rather than running side by side.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System.Reflection;
using System.Text;
using GarmeRen;
using MelviLor;
using QuavaRex.Pdf3D;

namespace RecMin.Tests;

/// <summary>The export runs the IDTF converter stand-in laid beside RecMin.Pdf3D.dll; these tests share it, so one class.</summary>
public class Pdf3DExporterTests : IDisposable
{
    readonly string _folder = Path.Combine(Path.GetTempPath(), "quavarex-pdf3d-" + Guid.NewGuid().ToString("N"));

    public Pdf3DExporterTests() => Directory.CreateDirectory(_folder);
    public void Dispose() => Directory.Delete(_folder, true);

    /// <summary>The sample project of the 014 tests with a 20 x 10 pixel raster of 5 m pixels.</summary>
    internal static ProyectoGeom Project(string folder)
    {
        var project = QuavaRexSampleProject.Make();
        var image = Path.Combine(folder, "ortho.png");
        using (var bitmap = new Bitmap(20, 10))
        {
            using (var g = Graphics.FromImage(bitmap)) g.Clear(Color.SeaGreen);
            bitmap.Save(image, ImageFormat.Png);
        }
        int r = project.Rasters.AddGroup("Ortho");
        // GT0 and GT3 place the top-left corner at x 0, y 50. With 5 m pixels (GT1 = 5, GT5 = -5),
        // the 20 × 10 image covers x 0..100 and y 0..50.
        project.Rasters.AddImageToGroup(r, new RasterImageEntity { FilePath = image, PixelWidth = 20, PixelHeight = 10, GT0 = 0, GT1 = 5, GT3 = 50, GT5 = -5, Visible = true, Opacity = 1, IsGeoreferenced = true });
        return project;
    }

    [Fact]
    public async Task ExportWritesAPdfWithThe3DViewCoverAndInventory()
    {
        using var project = Project(_folder);
        var path = Path.Combine(_folder, "pit.pdf");
        var steps = new List<string>();

        // SyncProgress calls back on the reporting thread, unlike Progress<T>, which posts to the
        // captured context, so every step is recorded by the time the await finishes.
        var report = await Pdf3DExporter.ExportAsync(project, path, new SyncProgress(steps.Add), CancellationToken.None);

        Assert.Equal(path, report.Path);
        Assert.Equal(3, steps.Count);       // building, encoding, writing
        Assert.DoesNotContain(steps, string.IsNullOrEmpty);
        // ASCII decoding maps each byte to one character, so character positions in this string
        // equal byte offsets in the file, which the startxref check relies on.
        var pdf = Encoding.ASCII.GetString(File.ReadAllBytes(path));
        Assert.StartsWith("%PDF-1.7", pdf);
        Assert.EndsWith("%%EOF\n", pdf);
        Assert.Contains("/Subtype /3D", pdf);
        // "<FEFF>" is a hex string holding only a byte-order mark, that is, empty text.
        Assert.DoesNotContain("/Contents <FEFF>", pdf);   // the 3D annotation's text
        Assert.Contains("/Subtype /U3D /Filter /FlateDecode /VA [", pdf);
        Assert.Equal(4, pdf.Split(new[] { "/Type /3DView" }, StringSplitOptions.None).Length - 1);
        Assert.Contains("/Filter /DCTDecode", pdf);
        Assert.Contains("(QuavaRex-export.json)", pdf);
        Assert.Contains("/Type /Pages /Count 1", pdf);
        // The cross-reference table points at each object.
        var start = long.Parse(pdf.Substring(pdf.LastIndexOf("startxref\n", StringComparison.Ordinal) + 10).Split('\n')[0]);
        Assert.StartsWith("xref", pdf.Substring((int)start));
        // 4 + 1 + 1 segments, 2 points, 2 + 2 + 12 + 80 (lithology tube) + 2 (raster) + 2 x 2 (labels) triangles
        Assert.Equal((110L, 11), (report.Primitives, report.Parts));
        // No temporary files whose names start with a dot may remain in the output folder.
        Assert.Empty(Directory.GetFiles(_folder, ".*"));
    }

    [Fact]
    public async Task CancellationAndAMissingConverterStopTheExport()
    {
        using var project = Project(_folder);
        var path = Path.Combine(_folder, "pit.pdf");
        using var cancelled = new CancellationTokenSource();
        // The token is cancelled before the call, so the export must throw and leave no file at
        // the path.
        cancelled.Cancel();

        await Assert.ThrowsAnyAsync<OperationCanceledException>(() => Pdf3DExporter.ExportAsync(project, path, null, cancelled.Token));
        Assert.False(File.Exists(path));

        var converter = Path.Combine(Path.GetDirectoryName(typeof(Pdf3DExporter).Assembly.Location)!, "Pdf3D", "IDTFConverter.exe");
        File.Move(converter, converter + ".away");
        try
        {
            var error = await Assert.ThrowsAsync<FileNotFoundException>(() => Pdf3DExporter.ExportAsync(project, path, null, CancellationToken.None));
            Assert.Equal(converter, error.FileName);
        }
        finally { File.Move(converter + ".away", converter); }
        Assert.Empty(Directory.GetFiles(_folder, "*.pdf"));
    }

    [Fact]
    public void ValidateU3DTakesAHeaderAndRefusesATruncatedOrForeignFile()
    {
        // Writes a 36-byte header, 4+4+4+2+2+4+4+8+4 bytes, in which the ulong argument is written
        // as a declared file size.
        byte[] Header(ulong size)
        {
            using var memory = new MemoryStream();
            using (var w = new BinaryWriter(memory))
            {
                w.Write(0x00443355u); w.Write(24u); w.Write(0u); w.Write((ushort)0); w.Write((ushort)0);
                w.Write(0u); w.Write(36u); w.Write(size); w.Write(106u);
            }
            return memory.ToArray();
        }
        var good = Path.Combine(_folder, "good.u3d");
        File.WriteAllBytes(good, Header(36));
        // A declared size of 36 matches the real length, so validation passes without throwing.
        Pdf3DExporter.ValidateU3D(good);

        var truncated = Path.Combine(_folder, "truncated.u3d");
        // This header claims 4096 bytes while the file holds only 36, so it counts as truncated.
        File.WriteAllBytes(truncated, Header(4096));
        Assert.Throws<InvalidDataException>(() => Pdf3DExporter.ValidateU3D(truncated));
        var foreign = Path.Combine(_folder, "image.u3d");
        // The first 64 bytes of a .NET assembly do not form a U3D header.
        File.WriteAllBytes(foreign, File.ReadAllBytes(typeof(Pdf3DExporter).Assembly.Location).Take(64).ToArray());
        Assert.Throws<InvalidDataException>(() => Pdf3DExporter.ValidateU3D(foreign));
        var shortFile = Path.Combine(_folder, "short.u3d");
        // 20 bytes, shorter than the 36-byte header itself.
        File.WriteAllBytes(shortFile, Header(36).Take(20).ToArray());
        Assert.Throws<InvalidDataException>(() => Pdf3DExporter.ValidateU3D(shortFile));
    }

    sealed class SyncProgress(Action<string> report) : IProgress<string>
    {
        public void Report(string value) => report(value);
    }
}
