// Stand-in for the external IDTF-to-U3D converter (IDTFConverter.exe) that 003 QuavaRex.Pdf3D starts: the
// native converter and its IFX libraries can't be had here, and a U3D encoder is not rebuilt. It is started
// as 003 starts the real one (-input scene.idtf -output scene.u3d and the quality options), checks that the
// input is an IDTF text file whose texture files exist, and writes a U3D file holding only the file header
// block: a valid U3D file with an empty scene, so the PDF's 3D view shows nothing.
using System.Text;

namespace IDTFConverter;

static class Program
{
    static int Main(string[] args)
    {
        string? input = null, output = null;
        for (int i = 0; i + 1 < args.Length; i += 2)
        {
            if (args[i] == "-input") input = args[i + 1];
            else if (args[i] == "-output") output = args[i + 1];
        }
        if (input == null || output == null)
        {
            Console.Error.WriteLine("Usage: IDTFConverter -input file.idtf -output file.u3d [options]");
            return 2;
        }
        try
        {
            var lines = File.ReadAllLines(input, Encoding.UTF8);
            if (lines.Length == 0 || lines[0].Trim() != "FILE_FORMAT \"IDTF\"")
            {
                Console.Error.WriteLine("Not an IDTF file: " + input);
                return 1;
            }
            // Texture files are named relative to the working folder.
            foreach (var line in lines.Where(l => l.Contains("TEXTURE_PATH \"")))
            {
                var start = line.IndexOf("TEXTURE_PATH \"", StringComparison.Ordinal) + 14;
                var texture = line.Substring(start, line.IndexOf('"', start) - start);
                if (!File.Exists(texture) && !File.Exists(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(input))!, texture)))
                {
                    Console.Error.WriteLine("Missing texture: " + texture);
                    return 1;
                }
            }
            using (var writer = new BinaryWriter(File.Create(output)))
            {
                // File header block: type, data size 24, no metadata; version 0.0, profile 0, declaration
                // size and file size 36 (this block alone), character encoding 106 (UTF-8).
                writer.Write(0x00443355u);
                writer.Write(24u);
                writer.Write(0u);
                writer.Write((ushort)0);
                writer.Write((ushort)0);
                writer.Write(0u);
                writer.Write(36u);
                writer.Write(36ul);
                writer.Write(106u);
            }
            Console.WriteLine($"IDTFConverter stand-in: {lines.Count(l => l.StartsWith("NODE ", StringComparison.Ordinal))} nodes read, {output} written with an empty scene.");
            return 0;
        }
        catch (IOException e)
        {
            Console.Error.WriteLine(e.Message);
            return 1;
        }
    }
}
