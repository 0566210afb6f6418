// Stand-in for the ACadSharp CAD library (not served here): only the members that 013's DwgConversion
// calls. Reading DWG is a CAD system's work and is not rebuilt: DwgReader.Read reports that the file
// can't be read, so a DWG import fails with that message and a DXF import still works. Writing DWG
// (015's portable package check) is not rebuilt either: DwgWriter.Write reports that it can't.
using ACadSharp.Blocks;
using ACadSharp.Entities;
using ACadSharp.IO;
using ACadSharp.Tables;

namespace ACadSharp
{
    public enum ACadVersion { Unknown = 0, AC1032 = 33 }

    public class CadHeader
    {
        public ACadVersion Version { get; set; }
        public string CodePage { get; set; } = "";
    }

    public class CadDocument
    {
        public CadHeader Header { get; } = new CadHeader();
        public List<BlockRecord> BlockRecords { get; } = new List<BlockRecord>();
        public List<Layer> Layers { get; } = new List<Layer>();
        public List<Entity> Entities { get; } = new List<Entity>();
    }
}

namespace ACadSharp.Blocks
{
    public class Block
    {
        public string XRefPath { get; set; } = "";
    }
}

namespace ACadSharp.Tables
{
    public class Layer
    {
        public Layer(string name) => Name = name;
        public string Name { get; set; }
    }

    public class BlockRecord
    {
        public string Name { get; set; } = "";
        public Block BlockEntity { get; } = new Block();
        public List<Entity> Entities { get; } = new List<Entity>();
    }
}

namespace ACadSharp.Entities
{
    public class Entity
    {
        public virtual string ObjectName => "";
        public Layer? Layer { get; set; }
    }

    public class Line : Entity
    {
        public override string ObjectName => "LINE";
        public CSMath.XYZ StartPoint { get; set; }
        public CSMath.XYZ EndPoint { get; set; }
    }

    public class Spline : Entity
    {
        public override string ObjectName => "SPLINE";
        public List<double[]> ControlPoints { get; } = new List<double[]>();
        public bool HasValidKnotCount => false;
        public bool UpdateFromFitPoints(uint precision) => false;
    }
}

namespace ACadSharp.IO
{
    public enum NotificationType { None, Warning, Error }

    public class NotificationEventArgs : EventArgs
    {
        public NotificationEventArgs(NotificationType type, string message)
        {
            NotificationType = type;
            Message = message;
        }

        public NotificationType NotificationType { get; }
        public string Message { get; }
    }

    public delegate void NotificationEventHandler(object sender, NotificationEventArgs e);

    public class DwgReaderConfiguration
    {
        public bool Failsafe { get; set; }
        public bool KeepUnknownEntities { get; set; }
    }

    public class DxfWriterConfiguration
    {
        public int? DecimalPrecision { get; set; }
    }

    public static class DwgReader
    {
        /// <summary>
        /// Always throws NotSupportedException and never calls the notification handler; the real
        /// ACadSharp DwgReader parses the DWG file into a CadDocument.
        /// </summary>
        public static CadDocument Read(string path, DwgReaderConfiguration configuration, NotificationEventHandler? notification = null) =>
            throw new NotSupportedException("DWG files can't be read here: convert the drawing to DXF and import that.");
    }

    public static class DwgWriter
    {
        /// <summary>
        /// Always throws and writes nothing, unlike ACadSharp, whose DwgWriter writes the document
        /// to a DWG file.
        /// </summary>
        public static void Write(string path, CadDocument document, object? configuration, NotificationEventHandler? notification) =>
            throw new NotSupportedException("DWG files can't be written here.");
    }

    public static class DxfWriter
    {
        /// <summary>
        /// Always throws, ignoring binary and DecimalPrecision; ACadSharp's DxfWriter writes the
        /// document as ASCII or binary DXF.
        /// </summary>
        public static void Write(string path, CadDocument document, bool binary, DxfWriterConfiguration configuration, NotificationEventHandler? notification = null) =>
            throw new NotSupportedException("DXF can't be written from a DWG document here.");
    }
}

namespace CSMath
{
    public struct XYZ
    {
        public XYZ(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }
    }
}
