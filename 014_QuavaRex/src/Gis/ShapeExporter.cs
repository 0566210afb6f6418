/*
 * Exports every project group to a new directory of Shapefiles via OGR's ESRI Shapefile driver,
 * keeping the original XYZ values without any reference-system transformation. ShapeWriter fills a
 * temporary directory beside the destination while the project's SyncGeom lock is held; a
 * manifest.json recording the report and the written file list is then added, and Publish is
 * called with the temporary and final paths. Failures and cancellations leave the destination
 * absent and remove the temporary directory.
 */
using OSGeo.OGR;
using QuavaRex.Dxf;
using MelviLor;
using GarmeRen;
using System.Text;
using System.Text.Json;

namespace QuavaRex.Gis;

/// <summary>
/// RasterGroups and TexturedGroups are counts of visible, undeleted project groups taken for the
/// report; TruncatedAttributes comes from the writer.
/// </summary>
public sealed record ShapeExportReport(string Directory, long Features, long Invalid,
    int Shapefiles, int RasterGroups, int TexturedGroups, long TruncatedAttributes);

public static partial class ShapeExporter
{
    public static Task<ShapeExportReport> ExportAsync(ProyectoGeom project, string destination,
        CancellationToken cancellation = default) =>
        Task.Run(() => Export(project, destination, cancellation), cancellation);

    public static ShapeExportReport Export(ProyectoGeom project, string destination,
        CancellationToken cancellation = default)
    {
        ArgumentNullException.ThrowIfNull(project);
        // Trimming the trailing separator makes GetDirectoryName return the real parent instead of
        // the destination itself.
        destination = Path.TrimEndingDirectorySeparator(Path.GetFullPath(destination));
        string parent = Path.GetDirectoryName(destination)
            ?? throw new ArgumentException("SHP_DESTINATION");
        if (!Directory.Exists(parent)) throw new DirectoryNotFoundException(parent);
        // The destination must not exist in any form; the export only creates new directories.
        if (Directory.Exists(destination) || File.Exists(destination))
            throw new IOException("SHP_EXISTS");
        string temporary = Path.Combine(parent,
            ".quavarex-shape-" + Guid.NewGuid().ToString("N"));
        try
        {
            cancellation.ThrowIfCancellationRequested();
            // Registers the OGR drivers so the Shapefile driver can be looked up by name; a
            // missing driver throws before anything is created.
            Ogr.RegisterAll();
            using var driver = Ogr.GetDriverByName("ESRI Shapefile")
                ?? throw new InvalidOperationException("SHP_DRIVER");
            Directory.CreateDirectory(temporary);
            ShapeExportReport report;
            lock (project.SyncGeom)
            {
                cancellation.ThrowIfCancellationRequested();
                if (project.IsDisposed) throw new ObjectDisposedException(nameof(project));
                using (var writer = new ShapeWriter(temporary, driver, cancellation))
                {
                    // No selection set is passed, unlike the KML export.
                    ProjectGeometryExport.Write(project, writer, cancellation, null);
                    // Checked before Finish, so an empty export throws and the finally block
                    // deletes the temporary directory.
                    if (writer.Features == 0) throw new InvalidOperationException("SHP_EMPTY");
                    writer.Finish();
                    report = new ShapeExportReport(destination, writer.Features, writer.Invalid,
                        writer.Files.Count,
                        project.Rasters.Groups.Count(g => g.Visible && !g.Deleted),
                        project.Triangulos.Groups.Count(g => g.Visible && !g.Deleted &&
                            (g.TextureLayers.Any(t => t.Visible) ||
                             !string.IsNullOrWhiteSpace(g.TextureRasterPath))),
                        writer.Truncated);
                    // Written after the writer's Finish, so the report and file list are final,
                    // and without a byte-order mark.
                    File.WriteAllText(Path.Combine(temporary, "manifest.json"),
                        JsonSerializer.Serialize(new
                        {
                            Version = "QuavaRex Shapefile export 1", Project = project.Nombre,
                            Authority = "Original XYZ; no coordinate transformation. CRS unspecified; no PRJ invented.",
                            Mapping = "POINTZ, ARCZ and MULTIPATCH. Text represented by points with TEXTO attributes. Colours stored in COLOR (#RRGGBB).",
                            Rasters = "Raster imagery, textures and decorative line fills. Solid fills are triangulated.",
                            Attributes = "DBF strings are limited to 254 UTF-8 bytes. Original group names are below; long text is preserved in full-text.jsonl (file/id/text).",
                            report, Files = writer.Files
                        }, new JsonSerializerOptions { WriteIndented = true }), new UTF8Encoding(false));
                }
            }
            cancellation.ThrowIfCancellationRequested();
            Publish(temporary, destination, cancellation);
            return report;
        }
        finally
        {
            // The recursive delete runs only when the temporary path is still directly under the
            // parent and carries the generated prefix, so it cannot reach any other directory.
            if (Directory.Exists(temporary) &&
                string.Equals(Path.GetDirectoryName(Path.GetFullPath(temporary)), parent,
                    StringComparison.OrdinalIgnoreCase) &&
                Path.GetFileName(temporary).StartsWith(".quavarex-shape-",
                    StringComparison.Ordinal))
                Directory.Delete(temporary, recursive: true);
        }
    }
}
