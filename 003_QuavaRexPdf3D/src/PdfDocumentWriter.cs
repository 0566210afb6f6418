/*
 * Writes a PDF 1.7 file whose first page carries an interactive U3D annotation, followed by any
 * further legend pages and an embedded JSON inventory of the scene. Write collects each indirect
 * object as a deferred writer in a list. Object numbers are therefore fixed by reservation order,
 * and forward references can be filled in later with Put. Nothing reaches the destination until
 * the final loop serializes the objects and records their byte offsets for the cross-reference
 * table. Cover renders each page as a full-page JPEG, drawing either the supplied preview or
 * DrawFallbackPreview's isometric sketch into the model box. That same image serves as the 3D
 * annotation's inactive appearance.
 */
using System.Globalization;
using System.Text;

namespace QuavaRex.Pdf3D;

/// <summary>Minimal generic PDF that embeds one U3D annotation.</summary>
public static class PdfDocumentWriter
{
    /// <summary>
    /// Formats with up to twelve significant digits and the invariant culture, so the decimal
    /// separator is a dot whatever the machine's locale, as PDF number syntax requires.
    /// </summary>
    private static string F(double value) => value.ToString("G12", CultureInfo.InvariantCulture);
    /// <summary>
    /// Encodes text as a hex string of UTF-16 big-endian bytes behind the FEFF byte-order mark, the
    /// PDF form for Unicode text; since Write emits ASCII, any non-ASCII title or label has to pass
    /// through here.
    /// </summary>
    private static string PdfString(string text) => "<FEFF" + Convert.ToHexString(Encoding.BigEndianUnicode.GetBytes(text)) + ">";

    public static void Write(ExportScene scene, string u3d, string destination, CancellationToken token = default, byte[]? previewPng = null)
    {
        // Entry k-1 writes object number k; every id handed out below is Count right after the
        // append, so ids start at 1 and match the xref order.
        var objects = new List<Action<Stream>>();
        // Reserves the next object number with a no-op writer so it can be referenced before its
        // content is known.
        int Add()
        {
            objects.Add(_ => { });
            return objects.Count;
        }
        int Raw(string value)
        {
            int id = Add();
            objects[id - 1] = stream => Write(stream, value);
            return id;
        }
        // Replaces a reserved slot; used for the catalog, the page tree and the first page, whose
        // dictionaries refer to objects created after them.
        void Put(int id, string value) => objects[id - 1] = stream => Write(stream, value);
        // /Length is the exact byte count of data, which readers use to locate endstream.
        int Stream(string dictionary, byte[] data)
        {
            int id = Add();
            objects[id - 1] = stream =>
            {
                Write(stream, $"<< {dictionary} /Length {data.Length} >>\nstream\n");
                stream.Write(data);
                Write(stream, "\nendstream");
            };
            return id;
        }
        // The file is opened only when the final loop runs, so the path must still exist then, and
        // /Length is the file size at that moment.
        int FileStream(string dictionary, string path)
        {
            int id = Add();
            objects[id - 1] = stream =>
            {
                using var input = File.OpenRead(path);
                Write(stream, $"<< {dictionary} /Length {input.Length} >>\nstream\n");
                input.CopyTo(stream);
                Write(stream, "\nendstream");
            };
            return id;
        }
        // Objects 1 and 2, filled at the end once the page list and embedded file are known.
        int catalog = Add(), pages = Add();
        // Camera distance from the scene centre; radius 10 gives 38.
        double distance = scene.Radius * 3.8;
        // Builds the twelve-number camera-to-world matrix: three axis columns, then forward times
        // -distance as the translation, placing the camera distance units back along its view
        // axis. For Top, forward (0,0,-1) with distance 38 gives position (0,0,38).
        string Matrix(double[] right, double[] up, double[] forward) =>
            string.Join(' ', right.Concat(up).Concat(forward).Concat(forward.Select(v => -v * distance)).Select(F));
        var views = new List<int>();
        // Unit factors for the isometric axes; the fallback preview hard-codes the same values.
        double rt2 = 1 / Math.Sqrt(2), rt3 = 1 / Math.Sqrt(3), rt6 = 1 / Math.Sqrt(6);
        string[] matrices = [
            Matrix(new[] { rt2, rt2, 0 }, new[] { -rt6, rt6, 2 * rt6 }, new[] { -rt3, rt3, -rt3 }),
            Matrix(new double[] { 1, 0, 0 }, new double[] { 0, 1, 0 }, new double[] { 0, 0, -1 }),
            Matrix(new double[] { 1, 0, 0 }, new double[] { 0, 0, 1 }, new double[] { 0, 1, 0 }),
            Matrix(new double[] { 0, 1, 0 }, new double[] { 0, 0, 1 }, new double[] { -1, 0, 0 }),
        ];
        string[] names = ["Isometric", "Top", "Front", "Right"];
        // Order matters: views[0], Isometric, becomes the default view of both the 3D stream and
        // the annotation.
        for (int i = 0; i < matrices.Length; i++)
            views.Add(Raw($"<< /Type /3DView /XN {PdfString(names[i])} /IN {PdfString(names[i])} /MS /M /C2W [{matrices[i]}] /CO {F(distance)} /P << /Subtype /P /PS /Min /FOV 35 >> /BG << /Type /3DBG /Subtype /SC /CS /DeviceRGB /C [0.94 0.96 0.98] >> /LS << /Type /3DLightingScheme /Subtype /CAD >> /RM << /Type /3DRenderMode /Subtype /Solid >> >>"));
        // The U3D data is zlib-compressed into a side file to match /FlateDecode and is streamed
        // later by FileStream; cancellation is checked once per 64 KiB chunk, and the using block
        // must close first so the compressor flushes its final bytes.
        string flate = u3d + ".flate";
        using (var input = File.OpenRead(u3d))
        using (var mesh = File.Create(flate))
        using (var compressor = new System.IO.Compression.ZLibStream(mesh, System.IO.Compression.CompressionLevel.Fastest))
        {
            byte[] buffer = new byte[64 * 1024];
            int n;
            while ((n = input.Read(buffer)) > 0)
            {
                token.ThrowIfCancellationRequested();
                compressor.Write(buffer, 0, n);
            }
        }
        // Script referenced through /OnInstantiate below, run when the 3D content is instantiated.
        int script = Stream("", Encoding.UTF8.GetBytes(NoteNavigationScript.Create(scene)));
        // /VA lists the four views as indirect references in creation order.
        int activation = FileStream($"/Type /3D /Subtype /U3D /Filter /FlateDecode /VA [{string.Join(" ", views.Select(v => $"{v} 0 R"))}] /DV {views[0]} 0 R /OnInstantiate {script} 0 R", flate);
        var legendPages = PdfLegendLayout.Build(scene.Legends, token);
        var pages2D = legendPages.Pages;
        // Model box in top-down drawing coordinates: x 32, y 105, height 420, and a width of 778,
        // or with legends 778 less the sidebar and a 14-point gap; a 200-point sidebar leaves 564.
        var @base = new System.Drawing.RectangleF(32, 105, scene.Legends.Count > 0 ? 778 - legendPages.SidebarWidth - 14 : 778, 420);
        // The first legend page shares the cover with the model box.
        using var cover = Cover(scene, token, previewPng, @base, pages2D[0], true, 1, pages2D.Count);
        int image = Stream($"/Type /XObject /Subtype /Image /Width {cover.Width} /Height {cover.Height} /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode", ImageData(cover));
        // Annotation appearance: the full-page cover image shifted by (-32,-70) so the part under
        // the annotation rectangle lines up inside a BBox the size of the model box.
        int cover3D = Stream($"/Type /XObject /Subtype /Form /BBox [0 0 {F(@base.Width)} 420] /Resources << /XObject << /Cover {image} 0 R >> >>", Encoding.ASCII.GetBytes("q 842 0 0 595 -32 -70 cm /Cover Do Q"));
        int page = Add();
        // The rectangle is the model box flipped to PDF's bottom-up axis: top 105 and height 420
        // on a 595-point page give y from 595-525=70 to 595-105=490. /P needs the page's number,
        // hence the page was reserved first.
        int annot = Raw($"<< /Type /Annot /Subtype /3D /Rect [32 70 {F(@base.Right)} 490] /F 4 /P {page} 0 R /Contents {PdfString(Pdf3DExporter.T("Activate"))} /NM (QuavaRex-U3D) /3DD {activation} 0 R /3DV {views[0]} 0 R /3DI true /3DA << /A /XA /AIS /L /D /PI /DIS /U /TB true /NP true >> /AP << /N {cover3D} 0 R >> >>");
        // One content stream serves every page: it scales /PageImage to the full 842 by 595 page,
        // and each page binds that name to its own image.
        int content = Stream("", Encoding.ASCII.GetBytes("q 842 0 0 595 0 0 cm /PageImage Do Q"));
        Put(page, $"<< /Type /Page /Parent {pages} 0 R /MediaBox [0 0 842 595] /Resources << /XObject << /PageImage {image} 0 R >> >> /Contents {content} 0 R /Annots [{annot} 0 R] >>");
        var kids = new List<int> { page };
        // Continuation pages carry only legend text and the page counter, with no model box or
        // annotation.
        for (int p = 1; p < pages2D.Count; p++)
        {
            token.ThrowIfCancellationRequested();
            using var continuation = Cover(scene, token, null, @base, pages2D[p], false, p + 1, pages2D.Count);
            int continuationImage = Stream($"/Type /XObject /Subtype /Image /Width {continuation.Width} /Height {continuation.Height} /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode", ImageData(continuation));
            kids.Add(Raw($"<< /Type /Page /Parent {pages} 0 R /MediaBox [0 0 842 595] /Resources << /XObject << /PageImage {continuationImage} 0 R >> >> /Contents {content} 0 R >>"));
        }
        // IncludeFields makes the serializer emit public fields as well as properties.
        byte[] metadata = System.Text.Json.JsonSerializer.SerializeToUtf8Bytes(new
        {
            scene.Title,
            scene.Origin,
            Units = "metres",
            scene.PrimitiveCount,
            Groups = scene.Groups.ToDictionary(x => x.Key.ToString(), x => x.Value),
            Entities = scene.Parts.Select(p => p.Entity).OfType<SceneEntity>().Distinct().Select(e => new { Name = e.Name, Type = e.Type.ToString(), Group = e.GroupIndex, PrcNode = IdtfWriter.EntityNodeName(e) }),
            Nodes = scene.Parts.Select(p => new { Name = p.Name, PrcNode = p.Entity is null ? null : IdtfWriter.EntityNodeName(p.Entity), Geometry = p.Primitive.ToString(), p.Positions.Count, Indices = p.Indices.Count }),
            Legends = scene.Legends,
            Warnings = scene.Warnings.Distinct()
        }, new System.Text.Json.JsonSerializerOptions { WriteIndented = true, IncludeFields = true });
        // #2F is the escaped slash in a PDF name, giving the subtype application/json.
        int embedded = Stream("/Type /EmbeddedFile /Subtype /application#2Fjson", metadata);
        int file = Raw($"<< /Type /Filespec /F (QuavaRex-export.json) /UF {PdfString("QuavaRex-export.json")} /Desc {PdfString(Pdf3DExporter.T("Inventory"))} /EF << /F {embedded} 0 R >> >>");
        // Registers the attachment under its file name in the EmbeddedFiles name tree.
        Put(catalog, $"<< /Type /Catalog /Pages {pages} 0 R /Names << /EmbeddedFiles << /Names [(QuavaRex-export.json) {file} 0 R] >> >> >>");
        Put(pages, $"<< /Type /Pages /Count {kids.Count} /Kids [{string.Join(" ", kids.Select(p => $"{p} 0 R"))}] >>");
        int info = Raw($"<< /Title {PdfString(scene.Title)} /Author {PdfString("Contoso")} /Creator {PdfString("QuavaRex PDF 3D")} /Producer {PdfString("QuavaRex.Pdf3D / Universal 3D Sample Software")} >>");
        // CreateNew throws if the destination already exists rather than overwriting it.
        using var output = new FileStream(destination, FileMode.CreateNew, FileAccess.Write, FileShare.None);
        // The comment after the header holds bytes above 127, the usual PDF way of marking the
        // file as binary.
        Write(output, "%PDF-1.7\n%");
        output.Write(new byte[] { 0xE2, 0xE3, 0xCF, 0xD3, (byte)'\n' });
        // The leading 0 stands for object 0, the head of the free list, so offsets[k] is object
        // k's position.
        var offsets = new List<long> { 0 };
        for (int i = 0; i < objects.Count; i++)
        {
            token.ThrowIfCancellationRequested();
            offsets.Add(output.Position);
            Write(output, $"{i + 1} 0 obj\n");
            objects[i](output);
            Write(output, "\nendobj\n");
        }
        long xref = output.Position;
        // Each xref entry is exactly 20 bytes: a ten-digit offset, a five-digit generation, the
        // type letter and a two-character line end, hence the space before each newline.
        Write(output, $"xref\n0 {offsets.Count}\n0000000000 65535 f \n");
        foreach (long offset in offsets.Skip(1))
            Write(output, offset.ToString("D10", CultureInfo.InvariantCulture) + " 00000 n \n");
        // startxref points back to the start of the xref table, and /Size counts object 0 plus
        // every written object.
        Write(output, $"trailer\n<< /Size {offsets.Count} /Root {catalog} 0 R /Info {info} 0 R >>\nstartxref\n{xref}\n%%EOF\n");

        // GDI+'s default JPEG encoding, matching the /DCTDecode filter in the image dictionaries.
        static byte[] ImageData(System.Drawing.Bitmap image)
        {
            using var memory = new MemoryStream();
            image.Save(memory, System.Drawing.Imaging.ImageFormat.Jpeg);
            return memory.ToArray();
        }
    }
    /// <summary>
    /// Renders one page at 1920 by 1357 pixels; the scale transform lets every coordinate below be
    /// given in points of an 842 by 595 page, and the caller disposes the returned bitmap.
    /// </summary>
    private static System.Drawing.Bitmap Cover(ExportScene scene, CancellationToken token, byte[]? previewPng, System.Drawing.RectangleF bounds, List<LegendText> legendItems, bool showModel, int page, int pageCount)
    {
        var bitmap = new System.Drawing.Bitmap(1920, 1357);
        using (var g = System.Drawing.Graphics.FromImage(bitmap))
        {
            g.ScaleTransform(1920 / 842f, 1357 / 595f);
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            g.Clear(System.Drawing.Color.White);
            using var title = new System.Drawing.Font("Segoe UI", 18, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point);
            using var small = new System.Drawing.Font("Segoe UI", 14, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point);
            using var caption = new System.Drawing.Font("Segoe UI", 10, System.Drawing.GraphicsUnit.Point);
            using var brush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(36, 51, 68));
            using var muted = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(80, 96, 114));
            using var gold = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(205, 150, 57));
            // Throws when the embedded wordmark resource is absent.
            using (var stream = typeof(PdfDocumentWriter).Assembly.GetManifestResourceStream("QuavaRex.Pdf3D.Wordmark.png") ?? throw new System.IO.InvalidDataException("QuavaRex X logo"))
            using (var logo = System.Drawing.Image.FromStream(stream))
            {
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                g.DrawImage(logo, new System.Drawing.RectangleF(24, 12, 192, 64));
            }
            g.DrawString("|  PDF 3D", title, brush, 228, 29);
            g.DrawString(scene.Title, small, brush, new System.Drawing.RectangleF(32, 78, 778, 23));
            // The page counter appears only when there is more than one page.
            if (pageCount > 1) g.DrawString($"{page} / {pageCount}", caption, muted, 762, 38);
            using var frame = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(239, 244, 248));
            if(showModel)             g.FillRectangle(frame, bounds);
            if (showModel && previewPng is not null && previewPng.Length > 0)
            {
                using var stream = new MemoryStream(previewPng);
                using var image = System.Drawing.Image.FromStream(stream);
                // Fits the preview while keeping its aspect ratio and centres it: a 1600 by 900
                // image in a 778 by 420 box gets fit 0.467, drawn 747 by 420 with about 15.6
                // points on each side.
                float fit = Math.Min(bounds.Width / image.Width, bounds.Height / image.Height);
                var target = new System.Drawing.RectangleF(bounds.X + (bounds.Width - image.Width * fit) / 2, bounds.Y + (bounds.Height - image.Height * fit) / 2, image.Width * fit, image.Height * fit);
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                g.DrawImage(image, target);
            }
            else if (showModel)
                DrawFallbackPreview(g, scene, bounds, token);
            PdfLegendLayout.Draw(g, legendItems);
            g.DrawString(Pdf3DExporter.T("Activate"), caption, brush, new System.Drawing.RectangleF(32, 537, 778, 32));
        }
        return bitmap;
    }
    private static void DrawFallbackPreview(System.Drawing.Graphics g, ExportScene scene, System.Drawing.RectangleF bounds, CancellationToken token)
    {
        // Depth along the isometric view axis: a larger x-y+z lies nearer the camera, so faces
        // sorted ascending are painted back to front.
        double Depth(GarmeRen.Point3D p) => p.X - p.Y + p.Z;
        // Maps the scene radius to 44% of the shorter box side; radius 10 in a 564 by 420 box
        // gives 18.48 per unit.
        float scale = (float)(Math.Min(bounds.Width, bounds.Height) * 0.44 / scene.Radius);
        // Orthographic projection onto the isometric right and up axes (the 1/√2, 1/√6 and 2/√6
        // terms); screen y is subtracted because drawing y grows downward.
        System.Drawing.PointF Project(GarmeRen.Point3D p) => new(
            bounds.X + bounds.Width / 2 + (float)(0.70710678 * p.X + 0.70710678 * p.Y) * scale,
            bounds.Y + bounds.Height / 2 - (float)(-0.40824829 * p.X + 0.40824829 * p.Y + 0.81649658 * p.Z) * scale);
        var faces = new List<(ScenePart Part, int Start, double Depth)>();
        long triangles = scene.Parts.Where(p => p.Primitive == Primitive.Mesh).Sum(p => p.Indices.Count / 3L);
        // Ceiling division that caps sampled triangles near 180,000: 500,000 triangles give stride
        // 3, about 166,667 drawn.
        int stride = (int)Math.Max(1, (triangles + 179_999) / 180_000);
        foreach (var part in scene.Parts.Where(p => p.Primitive == Primitive.Mesh))
        {
            for (int i = 0; i < part.Indices.Count; i += stride * 3)
            {
                var a = part.Positions[part.Indices[i]]; var b = part.Positions[part.Indices[i + 1]]; var c = part.Positions[part.Indices[i + 2]];
                faces.Add((part, i, (Depth(a) + Depth(b) + Depth(c)) / 3));
            }
        }
        foreach (var face in faces.OrderBy(f => f.Depth))
        {
            token.ThrowIfCancellationRequested();
            var source = face.Part;
            int i = face.Start;
            // A textured part with four vertices and two triangles is drawn as one image when its
            // first triangle comes up; start 0 is always sampled, and the other triangle is
            // skipped.
            if (source.Texture is not null && source.Positions.Count == 4 && source.Indices.Count == 6)
            {
                if (i == 0)
                {
                    using var image = new System.Drawing.Bitmap(source.Texture);
                    // The three destination points take the image's upper-left, upper-right and
                    // lower-left corners, so vertices 0, 1 and 3 define a parallelogram.
                    g.DrawImage(image, new[] { Project(source.Positions[0]), Project(source.Positions[1]), Project(source.Positions[3]) });
                }
                continue;
            }
            var a = source.Positions[source.Indices[i]]; var b = source.Positions[source.Indices[i + 1]]; var c = source.Positions[source.Indices[i + 2]];
            var ux = b.X - a.X; var uy = b.Y - a.Y; var uz = b.Z - a.Z;
            var vx = c.X - a.X; var vy = c.Y - a.Y; var vz = c.Z - a.Z;
            // Face normal from the cross product of two edges.
            var nx = uy * vz - uz * vy; var ny = uz * vx - ux * vz; var nz = ux * vy - uy * vx;
            var length = Math.Sqrt(nx * nx + ny * ny + nz * nz);
            // Two-sided shading against a fixed light direction, ranging roughly 0.45 to 0.95; a
            // normal of (0,0,1) gives 0.9, and a degenerate triangle keeps full colour.
            double shading = length == 0 ? 1 : 0.45 + 0.5 * Math.Abs((-0.35 * nx - 0.25 * ny + 0.9 * nz) / length);
            // Channels are clamped to 0..255, and alpha comes unchanged from the part colour.
            using var color = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(source.Color.A, (int)Math.Clamp(source.Color.R * shading, 0, 255), (int)Math.Clamp(source.Color.G * shading, 0, 255), (int)Math.Clamp(source.Color.B * shading, 0, 255)));
            g.FillPolygon(color, new[] { Project(a), Project(b), Project(c) });
        }
        // Lines and points are drawn after all mesh faces, so they stay on top.
        foreach (var part in scene.Parts.Where(p => p.Primitive != Primitive.Mesh))
        {
            token.ThrowIfCancellationRequested();
            using var ink = new System.Drawing.Pen(part.Color, 1);
            using var dot = new System.Drawing.SolidBrush(part.Color);
            int pointsPerPrimitive = part.Primitive == Primitive.Lines ? 2 : 1;
            // Thins parts beyond 500,000 indices while keeping the stride a multiple of two for
            // lines so each index pair stays a segment; 1.2 million line indices give stride 4,
            // drawing every other segment.
            int pointStride = Math.Max(1, part.Indices.Count / 500_000) * pointsPerPrimitive;
            for (int i = 0; i < part.Indices.Count; i += pointStride)
            {
                var p = Project(part.Positions[part.Indices[i]]);
                if (pointsPerPrimitive == 2) g.DrawLine(ink, p, Project(part.Positions[part.Indices[i + 1]]));
                else g.FillEllipse(dot, p.X - 1, p.Y - 1, 2, 2);
            }
        }
    }

    /// <summary>
    /// Every structural token goes out as ASCII bytes, and characters outside ASCII would not
    /// survive the encoding, which is why text values go through PdfString.
    /// </summary>
    internal static void Write(Stream stream, string text) => stream.Write(Encoding.ASCII.GetBytes(text));
}
