using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using GalvaRo.Blocks;
using GarmeRen;

namespace GalvaRo.Surfaces;

internal static class AdvancedContactValidation
{
    static Point3D Sub(Point3D a, Point3D b) => new(a.X-b.X,a.Y-b.Y,a.Z-b.Z);
    static double Dot(Point3D a, Point3D b) => a.X*b.X+a.Y*b.Y+a.Z*b.Z;
    /// <summary>
    /// Projects p onto segment ab with t clamped to [0,1]; a zero-length segment (l == 0) falls
    /// back to t = 0, the distance to a.
    /// </summary>
    static double SegmentDistanceSquared(Point3D p,Point3D a,Point3D b){var ab=Sub(b,a);var ap=Sub(p,a);var l=Dot(ab,ab);var t=l>0?Math.Clamp(Dot(ap,ab)/l,0,1):0.0;var q=ImplicitIntervalLinks.At(a,b,t);var d=Sub(p,q);return Dot(d,d);}
    static double DistanceSquared(Point3D p,Point3D a,Point3D b,Point3D c)
    {
        var e1=Sub(b,a);var e2=Sub(c,a);var r=Sub(p,a);
        // d is the Gram determinant of the two edges; it is zero for a degenerate triangle, which
        // then falls through to the edge distances.
        var aa=Dot(e1,e1);var ab=Dot(e1,e2);var bb=Dot(e2,e2);var pa=Dot(r,e1);var pb=Dot(r,e2);var d=aa*bb-ab*ab;
        if(d>0)
        {
            var u=(pa*bb-pb*ab)/d;var v=(pb*aa-pa*ab)/d;
            // Barycentric (u, v) inside the triangle means the perpendicular foot lies on the
            // face; otherwise the nearest point is on an edge.
            if(u>=0&&v>=0&&u+v<=1)
            {var q=new Point3D(r.X-u*e1.X-v*e2.X,r.Y-u*e1.Y-v*e2.Y,r.Z-u*e1.Z-v*e2.Z);return Dot(q,q);}
        }
        return Math.Min(SegmentDistanceSquared(p,a,b),Math.Min(SegmentDistanceSquared(p,b,c),SegmentDistanceSquared(p,c,a)));
    }
    internal static void Check(BlockEnvelopeResult mesh,IReadOnlyList<ImplicitControl> controls,LithologyModelParameters options,CancellationToken cancellation)
    {
        var tolerance=options.AdvancedContactTolerance;
        if(!double.IsFinite(tolerance)||tolerance<0)throw new ArgumentException("InvalidParameters");
        // A zero tolerance means "use a default" of a tenth of the control spacing, not an
        // exact-hit test.
        if(tolerance==0)tolerance=AdvancedImplicitLinks.ControlSpacing(options)/10;
        foreach(var control in controls.Where(c=>AdvancedImplicitField.Manual(c)&&c.Kind==ImplicitControlKind.Contact))
        {
            var p=control.Position;var found=false;var tested=0;
            foreach(var t in mesh.Triangles)
            {
                // Cancellation is polled once per 256 triangles to keep the per-triangle cost low.
                if((tested++&255)==0)cancellation.ThrowIfCancellationRequested();
                var a=mesh.Vertices[t.A];var b=mesh.Vertices[t.B];var c=mesh.Vertices[t.C];
                // Bounding-box rejection widened by the tolerance skips the exact distance test
                // for triangles that cannot be within reach.
                if(p.X<Math.Min(a.X,Math.Min(b.X,c.X))-tolerance||p.X>Math.Max(a.X,Math.Max(b.X,c.X))+tolerance||
                   p.Y<Math.Min(a.Y,Math.Min(b.Y,c.Y))-tolerance||p.Y>Math.Max(a.Y,Math.Max(b.Y,c.Y))+tolerance||
                   p.Z<Math.Min(a.Z,Math.Min(b.Z,c.Z))-tolerance||p.Z>Math.Max(a.Z,Math.Max(b.Z,c.Z))+tolerance)continue;
                // Squared distances are compared so no square root is taken; the first triangle
                // within tolerance is enough.
                if(DistanceSquared(p,a,b,c)<=tolerance*tolerance){found=true;break;}
            }
            if(!found)
            {
                // The tolerance actually used and the contact position go in Data so the caller
                // can report which contact missed.
                var exception=new ArgumentException("ImplicitAdvancedContactResolution");
                exception.Data["ToleranceMetres"]=tolerance;exception.Data["Position"]=p;throw exception;
            }
        }
    }
}
