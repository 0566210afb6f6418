/*
 * Loads custom section outlines. Files with the .rmrx extension are parsed as XML and may yield
 * several profiles; any other file is read as comma-separated .lin and gives exactly one. Both
 * readers chain vertices, drop consecutive repeats through Same, and finish in Normalize. Every
 * format error becomes ArgumentException("InvalidCustomSection").
 */
using System.Globalization;
using System.Xml.Linq;
namespace GalvaRo.Lines;
/// <summary>Reads user section profiles from .lin or .rmrx files.</summary>
public static class LinearSectionFile
{
    public static List<LinearSectionProfile> ReadProfiles(string path)
    {
        if (Path.GetExtension(path).Equals(".rmrx", StringComparison.OrdinalIgnoreCase)) return ReadRmrx(path);
        var lin = ReadLin(path);
        return [new(Path.GetFileName(path),lin.Points,lin.Closed)];
    }
    public static (List<SectionPoint> Points, bool Closed) Read(string path)
    {
        var profiles = ReadProfiles(path);
        // Callers needing one outline reject .rmrx files holding several parts.
        if (profiles.Count != 1) throw new ArgumentException("InvalidCustomSection");
        return (profiles[0].Points, profiles[0].Closed);
    }
    /// <summary>
    /// Coordinates within 1e-8 count as the same point.
    /// </summary>
    static bool Same(SectionPoint a,SectionPoint b)=>Math.Abs(a.Lateral-b.Lateral)<1e-8&&Math.Abs(a.Vertical-b.Vertical)<1e-8;
    static (List<SectionPoint>,bool) Normalize(List<SectionPoint> points,bool closed)
    {
        // A repeated start point closes the outline; five square points ending at the start become
        // four closed points.
        if(points.Count>2&&Same(points[0],points[^1])){points.RemoveAt(points.Count-1);closed=true;}
        if(points.Count<(closed?3:2))throw new ArgumentException("InvalidCustomSection");
        return (points,closed);
    }
    static double Number(string value)
    {
        // The Float style without thousands separators rejects "1,5", and NaN and infinities are
        // refused.
        if(!double.TryParse(value,NumberStyles.Float,CultureInfo.InvariantCulture,out var number)||!double.IsFinite(number))
            throw new ArgumentException("InvalidCustomSection");
        return number;
    }
    static bool IsTrue(string? value)=>value?.Trim().ToUpperInvariant() is "TRUE"or"#TRUE#"or"1"or"-1";
    static List<LinearSectionProfile> ReadRmrx(string path)
    {
        var document=XDocument.Load(path);
        // Only the root's local name is checked. Its namespace then qualifies every child-element
        // lookup, while attributes are read unqualified.
        if(document.Root?.Name.LocalName!="recMinScene")throw new ArgumentException("InvalidCustomSection");
        var ns=document.Root.Name.Namespace;
        var profiles=new List<LinearSectionProfile>();
        // A missing x or y becomes "", which Number rejects.
        SectionPoint Vertex(XElement vertex)=>new(Number((string?)vertex.Element(ns+"x")??""),Number((string?)vertex.Element(ns+"y")??""));
        void Add(List<SectionPoint> points,bool closed,string name,ref int part)
        {
            // The limit of 10001 allows 10000 points plus a repeated closing point.
            if(points.Count>10001)throw new ArgumentException("InvalidCustomSection");
            var clean=Normalize(points,closed);
            // Parts are numbered per node, giving names such as "name (1)".
            profiles.Add(new($"{name} ({++part})",clean.Item1,clean.Item2));
        }
        foreach(var node in document.Descendants(ns+"node"))
        {
            string? type=((string?)node.Attribute("type"))?.Trim();
            string name=(string?)node.Attribute("name")??Path.GetFileName(path);int part=0;
            if(string.Equals(type,"surface",StringComparison.OrdinalIgnoreCase)
                && string.Equals(((string?)node.Element(ns+"typelineRM"))?.Trim(),"LIN",StringComparison.OrdinalIgnoreCase))
            {
                foreach(var polyline in node.Element(ns+"surfaceGeometry")?.Element(ns+"polylines")?.Elements(ns+"p")??Enumerable.Empty<XElement>())
                {
                    var points=new List<SectionPoint>();
                    foreach(var vertex in polyline.Element(ns+"vertices")?.Elements(ns+"v")??Enumerable.Empty<XElement>())
                    {var p=Vertex(vertex);if(points.Count==0||!Same(points[^1],p))points.Add(p);}
                    Add(points,IsTrue((string?)polyline.Attribute("closed")),name,ref part);
                }
                continue;
            }
            if(string.Equals(type,"line",StringComparison.OrdinalIgnoreCase))
            {
                var points=new List<SectionPoint>();
                foreach(var item in node.Element(ns+"lineGeometry")?.Element(ns+"lines")?.Elements(ns+"l")??Enumerable.Empty<XElement>())
                {
                    // A segment needs exactly two child elements, whatever their names.
                    var vertices=item.Elements().ToArray();
                    if(vertices.Length!=2)throw new ArgumentException("InvalidCustomSection");
                    var a=Vertex(vertices[0]);var b=Vertex(vertices[1]);
                    // A reversed segment, such as (2,0)-(1,0) after a chain ending at (1,0), is
                    // flipped. A segment that doesn't touch the chain's end starts a new open
                    // profile.
                    if(points.Count>0&&!Same(points[^1],a)&&Same(points[^1],b)){(a,b)=(b,a);}
                    if(points.Count>0&&!Same(points[^1],a)){Add(points,false,name,ref part);points=[];}
                    if(points.Count==0)points.Add(a);
                    if(!Same(points[^1],b))points.Add(b);
                }
                if(points.Count>0)Add(points,false,name,ref part);
            }
        }
        if(profiles.Count==0)throw new ArgumentException("InvalidCustomSection");
        return profiles;
    }
    static (List<SectionPoint> Points,bool Closed) ReadLin(string path)
    {
        // The layout is a six-field header, then `vertical` four-field rows whose first holds the
        // closed flag, then `count` six-field segment rows. In each segment row, fields 0,1 and
        // 3,4 are the endpoints.
        using var file=new Microsoft.VisualBasic.FileIO.TextFieldParser(path);
        file.SetDelimiters(",");file.HasFieldsEnclosedInQuotes=true;file.TrimWhiteSpace=true;
        string?[] Row(int columns){var fields=file.ReadFields();if(fields is null||fields.Length!=columns)throw new ArgumentException("InvalidCustomSection");return fields;}
        var header=Row(6);
        if(header[0]!="RecMin"||header[1]!="LIN"||!int.TryParse(header[2],out var vertical)||vertical is<2 or>3
            ||!int.TryParse(header[4],out var count)||count is<1 or>10000||header[3]!="4"||header[5]!="6")
            throw new ArgumentException("InvalidCustomSection");
        bool closed=IsTrue(Row(4)[3]);
        for(int i=1;i<vertical;i++)Row(4);
        var points=new List<SectionPoint>();
        for(int i=0;i<count;i++)
        {
            var row=Row(6);var a=new SectionPoint(Number(row[0]!),Number(row[1]!));var b=new SectionPoint(Number(row[3]!),Number(row[4]!));
            // Each segment must start where the previous one ended; zero-length segments add
            // nothing.
            if(points.Count==0)points.Add(a);else if(!Same(points[^1],a))throw new ArgumentException("InvalidCustomSection");
            if(!Same(points[^1],b))points.Add(b);
        }
        // Rows beyond the declared count are rejected.
        if(!file.EndOfData)throw new ArgumentException("InvalidCustomSection");
        return Normalize(points,closed);
    }
}
