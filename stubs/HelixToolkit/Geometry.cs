// A plain stand-in for the 3D renderer library (HelixToolkit), which can't be had here: the mesh and line
// builders 015 WpfRecMin uses. They build the triangles and segments they are asked for.
using System;
using System.Numerics;
using HelixToolkit.SharpDX;

namespace HelixToolkit.Geometry
{
    /// <summary>Builds a triangle mesh from triangles, quads, spheres and cylinders.</summary>
    public class MeshBuilder
    {
        public MeshBuilder() : this(true, true, false) { }

        /// <summary>
        /// All three flags are ignored, so the built mesh has only positions and triangle indices,
        /// with no normals or texture coordinates. The library's builder generates those when it is
        /// asked to.
        /// </summary>
        public MeshBuilder(bool generateNormals, bool generateTextureCoordinates, bool tangentSpace = false) { }

        public Vector3Collection Positions { get; } = new Vector3Collection();
        public IntCollection TriangleIndices { get; } = new IntCollection();

        public void AddTriangle(Vector3 p0, Vector3 p1, Vector3 p2)
        {
            int i = Positions.Count;
            Positions.Add(p0); Positions.Add(p1); Positions.Add(p2);
            TriangleIndices.Add(i); TriangleIndices.Add(i + 1); TriangleIndices.Add(i + 2);
        }

        public void AddQuad(Vector3 p0, Vector3 p1, Vector3 p2, Vector3 p3)
        {
            int i = Positions.Count;
            Positions.Add(p0); Positions.Add(p1); Positions.Add(p2); Positions.Add(p3);
            TriangleIndices.AddRange(new[] { i, i + 1, i + 2, i, i + 2, i + 3 });
        }

        /// <summary>A UV sphere of thetaDiv meridians and phiDiv parallels.</summary>
        public void AddSphere(Vector3 center, float radius, int thetaDiv = 32, int phiDiv = 32)
        {
            int start = Positions.Count;
            for (int p = 0; p <= phiDiv; p++)
            {
                double phi = Math.PI * p / phiDiv;
                for (int t = 0; t <= thetaDiv; t++)
                {
                    double theta = 2 * Math.PI * t / thetaDiv;
                    Positions.Add(center + radius * new Vector3((float)(Math.Sin(phi) * Math.Cos(theta)), (float)(Math.Sin(phi) * Math.Sin(theta)), (float)Math.Cos(phi)));
                }
            }
            for (int p = 0; p < phiDiv; p++)
                for (int t = 0; t < thetaDiv; t++)
                {
                    int a = start + p * (thetaDiv + 1) + t, b = a + thetaDiv + 1;
                    TriangleIndices.AddRange(new[] { a, b, a + 1, a + 1, b, b + 1 });
                }
        }

        /// <summary>A cylinder from p1 to p2, with optional caps at either end.</summary>
        public void AddCylinder(Vector3 p1, Vector3 p2, float radius, int thetaDiv = 32, bool cap1 = true, bool cap2 = true)
        {
            Vector3 axis = p2 - p1;
            if (axis.LengthSquared() == 0f) return;
            Vector3 n = Vector3.Normalize(axis);
            Vector3 u = Vector3.Normalize(Vector3.Cross(n, Math.Abs(n.Z) < 0.9f ? Vector3.UnitZ : Vector3.UnitX));
            Vector3 v = Vector3.Cross(n, u);
            int start = Positions.Count;
            for (int t = 0; t < thetaDiv; t++)
            {
                double a = 2 * Math.PI * t / thetaDiv;
                Vector3 r = radius * ((float)Math.Cos(a) * u + (float)Math.Sin(a) * v);
                Positions.Add(p1 + r); Positions.Add(p2 + r);
            }
            for (int t = 0; t < thetaDiv; t++)
            {
                int a = start + 2 * t, b = start + 2 * ((t + 1) % thetaDiv);
                TriangleIndices.AddRange(new[] { a, b, a + 1, a + 1, b, b + 1 });
                if (cap1 && t > 1) TriangleIndices.AddRange(new[] { start, b, a });
                if (cap2 && t > 1) TriangleIndices.AddRange(new[] { start + 1, a + 1, b + 1 });
            }
        }

        public MeshGeometry3D ToMesh() => new MeshGeometry3D { Positions = new Vector3Collection(Positions), Indices = new IntCollection(TriangleIndices) };
    }
}

namespace HelixToolkit.SharpDX
{
    /// <summary>Builds a line geometry from segments.</summary>
    public class LineBuilder
    {
        private readonly Vector3Collection positions = new Vector3Collection();
        private readonly IntCollection indices = new IntCollection();

        public void AddLine(Vector3 p0, Vector3 p1)
        {
            indices.Add(positions.Count); positions.Add(p0);
            indices.Add(positions.Count); positions.Add(p1);
        }

        public LineGeometry3D ToLineGeometry3D(bool freeze = false) => new LineGeometry3D { Positions = new Vector3Collection(positions), Indices = new IntCollection(indices) };
    }
}
