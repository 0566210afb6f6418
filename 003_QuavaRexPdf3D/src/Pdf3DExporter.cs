/*
 * Turns a project into a PDF that carries a 3D scene. The scene and its legend snapshot are built
 * on background tasks and written as IDTF. An external converter process turns the IDTF into U3D,
 * and the U3D header is checked. The PDF is then written to a temporary file beside the
 * destination and moved into place. The per-call work folder and the temporary PDF are removed in
 * finally, whether the export succeeds, fails or is cancelled.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using MelviLor;

namespace QuavaRex.Pdf3D
{
    /// <summary>
    /// Exports the current project as a PDF document with an embedded U3D 3D scene.
    /// </summary>
    public static class Pdf3DExporter
    {
        public static string T(string key) => RMFreeCore.Localization.LocalizationService.T("Pdf3D", key);
        public static async Task<ExportReport> ExportAsync(
            ProyectoGeom project,
            string destination,
            IProgress<string>? progress,
            CancellationToken token,
            byte[]? previewPng = null,
            bool legends3D = true)
        {
            if (project == null || project.IsDisposed) throw new ArgumentException(T("NoProject"));
            // The converter and the native libraries it needs are expected in a "Pdf3D" folder
            // next to the executing assembly.
            string native = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)!, "Pdf3D");
            string converter = Path.Combine(native, "IDTFConverter.exe");
            if (!File.Exists(converter)) throw new FileNotFoundException(T("MissingConverter"), converter);

            string work = Path.Combine(Path.GetTempPath(), "RecMin-Pdf3D", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(work);
            // The temporary PDF sits in the destination's own directory, so the final move is a
            // rename there rather than a copy from elsewhere.
            string tempPdf = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(destination))!,
                "." + Guid.NewGuid().ToString("N") + ".pdf");
            try
            {
                progress?.Report(T("Building"));
                var scene = await Task.Run(() => ProjectSceneBuilder.Build(project, work, token), token);
                var legends = await Task.Run(() => PdfLegendSnapshot.Capture(project, legends3D), token);
                scene.Legends.AddRange(legends);
                string idtf = Path.Combine(work, "scene.idtf");
                string u3d = Path.Combine(work, "scene.u3d");
                progress?.Report(T("Encoding"));
                await Task.Run(() => IdtfWriter.Write(scene, idtf, token), token);

                var start = new ProcessStartInfo(converter)
                {
                    UseShellExecute = false, CreateNoWindow = true, WorkingDirectory = work,
                    RedirectStandardOutput = true, RedirectStandardError = true
                };
                // Tells the converter process where its native libraries are.
                start.Environment["U3D_LIBDIR"] = native;
                foreach (string argument in new[] { "-input", idtf, "-output", u3d,
                    "-pquality", "1000", "-gquality", "1000", "-tcquality", "1000",
                    "-tquality", "100", "-removezerofaces", "0" }) start.ArgumentList.Add(argument);
                using var process = Process.Start(start) ?? throw new IOException(T("MissingConverter"));
                // Cancellation kills the converter's whole process tree. The exception is
                // swallowed because the process can exit between the HasExited check and Kill.
                using var registration = token.Register(() =>
                {
                    try { if (!process.HasExited) process.Kill(true); }
                    catch (InvalidOperationException) { }
                });
                // Both pipes are drained at once before waiting, so neither filling up can stall
                // the converter.
                var stdout = process.StandardOutput.ReadToEndAsync();
                var stderr = process.StandardError.ReadToEndAsync();
                // Waits without the token so a killed process is still fully reaped; the next line
                // then raises the cancellation.
                await process.WaitForExitAsync(CancellationToken.None);
                token.ThrowIfCancellationRequested();
                string output = await stdout + "\n" + await stderr;
                if (process.ExitCode != 0 || !File.Exists(u3d))
                    throw new IOException(T("EncodingFailed") + "\n" + output[^Math.Min(3000, output.Length)..]);
                ValidateU3D(u3d);

                progress?.Report(T("Writing"));
                await Task.Run(() => PdfDocumentWriter.Write(scene, u3d, tempPdf, token, previewPng), token);
                token.ThrowIfCancellationRequested();
                // Overwrites any existing file at the destination.
                File.Move(tempPdf, destination, true);
                return new ExportReport(destination, scene.PrimitiveCount, scene.Parts.Count,
                    scene.Warnings.Distinct().ToArray());
            }
            finally
            {
                if (File.Exists(tempPdf)) File.Delete(tempPdf);
                try { if (Directory.Exists(work)) Directory.Delete(work, true); }
                catch (IOException) { } catch (UnauthorizedAccessException) { }
            }
        }

        /// <summary>
        /// Throws InvalidDataException unless the file starts with the expected signature and its
        /// header fields agree with the file's actual size.
        /// </summary>
        public static void ValidateU3D(string path)
        {
            using var r = new BinaryReader(File.OpenRead(path));
            // The 36-byte minimum covers the 32 header bytes read below.
            if (r.BaseStream.Length < 36 || r.ReadUInt32() != 0x00443355u)
                throw new InvalidDataException(T("EncodingFailed"));
            uint declaration = r.ReadUInt32();
            // Skips 12 header bytes whose values are not checked.
            r.ReadUInt32(); r.ReadUInt16(); r.ReadUInt16(); r.ReadUInt32();
            uint firstBlock = r.ReadUInt32();
            ulong total = r.ReadUInt64();
            // The declared total must equal the real length, and the first-block offset must not
            // lie past it.
            if (declaration < 24 || total != (ulong)r.BaseStream.Length || firstBlock > total)
                throw new InvalidDataException(T("EncodingFailed"));
        }
    }
}
