/*
 * Builds triangulated surfaces as vertex lists with index triples, from scattered points or from
 * 3D segments. Triangulate feeds XY points to Delaunator, and TriangulateSurface either goes that
 * way with deduplicated segment endpoints or calls TriangulateSurfaceConstrained. That method
 * keeps the segments as constrained edges inside a padded frame, then drops the frame faces.
 * TriangulateRegularConstrained re-meshes a regular grid plus constraint segments and samples Z
 * from a source TIN through the nested TinSpatialIndex. TriangulateRegularSurface builds a
 * structured grid whose Z comes from inverse-distance weighting of densified segment samples. The
 * outer class has no fields, so each call builds its own index, polygon and result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using DelaunatorNetStd;
using DalleTo;
using RMFreeCore.Models;

namespace RMFreeCore.Geometry.Triangulation
{
    /// <summary>
    /// Each public method returns a new TriangulationResult, and an empty one when its input checks
    /// fail, instead of throwing.
    /// </summary>
    public class PointCloudTriangulator
    {
        // ---------------------------------------------------------------------
        //  Índice espacial de la TIN fuente
        // ---------------------------------------------------------------------
        private sealed class TinSpatialIndex
        {
            /// <summary>
            /// Read only during lookups; the index never copies vertices, so Triangles and Vertices
            /// must not change while the index is in use.
            /// </summary>
            private readonly TriangulationResult _tin;
            /// <summary>
            /// Bounds of the source vertices, used both to reject out-of-range queries and as the
            /// grid origin; an empty TIN leaves all four at 0, and FindZ then returns 0 for every
            /// point.
            /// </summary>
            private readonly double _minX, _minY, _maxX, _maxY;

            // Grid interno
            private readonly int _gridSize;
            private readonly double _cellSizeX;
            private readonly double _cellSizeY;
            /// <summary>
            /// Row-major flattened grid, index iy * _gridSize + ix; a slot stays null until some
            /// triangle's bounding box covers that cell, and one triangle can be listed in many
            /// cells.
            /// </summary>
            private readonly List<int>[] _cells;

            /// <summary>
            /// Scans the vertices for the bounds, sizes a square grid from the triangle count, then
            /// registers each triangle index in every cell its XY bounding box overlaps, so a
            /// lookup only tests the triangles of one cell.
            /// </summary>
            public TinSpatialIndex(TriangulationResult tin)
            {
                _tin = tin ?? throw new ArgumentNullException(nameof(tin));
                if (tin.Vertices == null || tin.Vertices.Count == 0 ||
                    tin.Triangles == null || tin.Triangles.Count == 0)
                {
                    // Empty input gets a 1x1 grid whose only slot stays null, so TryFindZInCell
                    // finds no candidates and FindZ falls through to 0.
                    _gridSize = 1; _cellSizeX = 1; _cellSizeY = 1;
                    _cells = new List<int>[1];
                    return;
                }

                // Bounding box
                double minX = double.MaxValue, minY = double.MaxValue;
                double maxX = double.MinValue, maxY = double.MinValue;
                foreach (var v in tin.Vertices)
                {
                    if (v.X < minX) minX = v.X;
                    if (v.Y < minY) minY = v.Y;
                    if (v.X > maxX) maxX = v.X;
                    if (v.Y > maxY) maxY = v.Y;
                }
                _minX = minX; _minY = minY; _maxX = maxX; _maxY = maxY;

                // Grid derivado de la densidad de la malla
                int targetPerCell = 64;
                // Aims at about 64 triangles per cell: 100,000 triangles give sqrt(1562.5) = 39
                // cells per side; 1,000 triangles give sqrt(15.6) = 3, which the clamp below
                // raises to 16.
                int gs = (int)Math.Sqrt(Math.Max(1, tin.Triangles.Count / (double)targetPerCell));
                gs = Math.Max(16, Math.Min(512, gs));
                _gridSize = gs;

                double w = _maxX - _minX;
                double h = _maxY - _minY;
                // A TIN whose vertices share one X or one Y would give a zero cell size and a
                // division by zero in GetCellX/GetCellY; 1 is used as the extent instead.
                if (w <= 0) w = 1;
                if (h <= 0) h = 1;
                _cellSizeX = w / _gridSize;
                _cellSizeY = h / _gridSize;

                _cells = new List<int>[_gridSize * _gridSize];

                // Indexar triángulos por bounding box
                for (int ti = 0; ti < tin.Triangles.Count; ti++)
                {
                    var t = tin.Triangles[ti];
                    var a = tin.Vertices[t.Item1];
                    var b = tin.Vertices[t.Item2];
                    var c = tin.Vertices[t.Item3];

                    double tMinX = Math.Min(a.X, Math.Min(b.X, c.X));
                    double tMinY = Math.Min(a.Y, Math.Min(b.Y, c.Y));
                    double tMaxX = Math.Max(a.X, Math.Max(b.X, c.X));
                    double tMaxY = Math.Max(a.Y, Math.Max(b.Y, c.Y));

                    // Cell indices are clamped, so a corner lying exactly on _maxX or _maxY lands
                    // in the last row or column instead of past the array.
                    int minCX = GetCellX(tMinX);
                    int minCY = GetCellY(tMinY);
                    int maxCX = GetCellX(tMaxX);
                    int maxCY = GetCellY(tMaxY);

                    for (int iy = minCY; iy <= maxCY; iy++)
                    {
                        for (int ix = minCX; ix <= maxCX; ix++)
                        {
                            int cellIdx = iy * _gridSize + ix;
                            (_cells[cellIdx] ??= new List<int>()).Add(ti);
                        }
                    }
                }
            }

            /// <summary>Busca Z en la cell primaria con fallback a vecinas</summary>
            public double FindZ(double x, double y)
            {
                // Points outside the vertex bounds get 0, which callers cannot tell apart from a
                // real elevation of 0.
                if (x < _minX || x > _maxX || y < _minY || y > _maxY) return 0;

                // Cell indexing must match the constructor's, which is why both go through
                // GetCellX/GetCellY.
                int ix = GetCellX(x);
                int iy = GetCellY(y);

                // 1. Intentar la cell primaria (required)
                if (TryFindZInCell(ix, iy, x, y, out double z)) return z;

                // 2. Fallback a las vecinas (rounding boundary / numerical edge)
                for (int dy = -1; dy <= 1; dy++)
                {
                    for (int dx = -1; dx <= 1; dx++)
                    {
                        if (dx == 0 && dy == 0) continue;
                        int nx = ix + dx;
                        int ny = iy + dy;
                        // The 3x3 fallback skips cells past the grid edge, so a corner cell has
                        // only 3 neighbours to try; it covers points that floating-point rounding
                        // put in a cell next to the one where their triangle was registered.
                        if (nx < 0 || nx >= _gridSize || ny < 0 || ny >= _gridSize) continue;
                        if (TryFindZInCell(nx, ny, x, y, out z)) return z;
                    }
                }

                // Reached when no triangle in the 3x3 block contains the point, for example a
                // point inside the bounds but in a hole or concave gap of the TIN.
                return 0;
            }

            /// <summary>
            /// Tests candidates in the order they were registered, which is triangle index order,
            /// so for a point on an edge shared by two triangles the lower-indexed triangle
            /// supplies z.
            /// </summary>
            private bool TryFindZInCell(int ix, int iy, double x, double y, out double z)
            {
                z = 0;
                // Same row-major formula as the constructor; callers must pass indices already
                // inside 0.._gridSize - 1.
                int cellIdx = iy * _gridSize + ix;
                var candidates = _cells[cellIdx];
                if (candidates == null) return false;

                foreach (int ti in candidates)
                {
                    var t = _tin.Triangles[ti];
                    var a = _tin.Vertices[t.Item1];
                    var b = _tin.Vertices[t.Item2];
                    var c = _tin.Vertices[t.Item3];
                    // The first candidate for which RegularMeshGenerator.TryInterpolateZ reports
                    // success ends the search; z keeps that call's output.
                    if (RegularMeshGenerator.TryInterpolateZ(x, y, a, b, c, out z))
                        return true;
                }
                return false;
            }

            /// <summary>
            /// Truncates toward zero and clamps: with 16 cells over a width of 160 (cell 10), x =
            /// _minX + 160 gives 16 and is clamped to 15, and values below _minX clamp to 0.
            /// </summary>
            private int GetCellX(double x) => Math.Min(_gridSize - 1, Math.Max(0, (int)((x - _minX) / _cellSizeX)));
            private int GetCellY(double y) => Math.Min(_gridSize - 1, Math.Max(0, (int)((y - _minY) / _cellSizeY)));
        }

        // ---------------------------------------------------------------------
        //  TriangulateRegularConstrained
        // ---------------------------------------------------------------------
        /// <summary>
        /// Re-malla regular sobre el bounding box de la TIN fuente conservando
        /// las aristas de superficie como restricciones. Z se interpola sobre la TIN fuente.
        /// 
        /// Pipeline:
        ///   1. BBox sobre sourceTin + margen
        ///   2. Cargar boundary + grid regular + surface en el mismo Polygon
        ///   3. Triangulate → Z interpolado del índice espacial
        ///   4. Descartar triángulos que tocan las esquinas del bbox
        /// </summary>
        public TriangulationResult TriangulateRegularConstrained(
            List<TriSegment> surfaceSegments,
            TriangulationResult sourceTin,
            double cellSize)
        {
            // A source TIN needs at least 3 vertices and one triangle, or no Z can be interpolated
            // and an empty result is returned.
            if (sourceTin == null || sourceTin.Vertices == null ||
                sourceTin.Vertices.Count < 3 || sourceTin.Triangles == null ||
                sourceTin.Triangles.Count == 0)
                return new TriangulationResult();

            if (surfaceSegments == null || surfaceSegments.Count == 0 || cellSize <= 0)
                return new TriangulationResult();

            // Drops segments whose endpoints coincide in XY within 1e-9, even when their Z
            // differs, since they cannot form a constrained edge in the plane.
            surfaceSegments = surfaceSegments
                .Where(s => Math.Abs(s.P0.X - s.P1.X) > 1e-9 || Math.Abs(s.P0.Y - s.P1.Y) > 1e-9)
                .ToList();

            if (surfaceSegments.Count == 0)
                return new TriangulationResult();

            // The prepared list replaces the input, so every step below, including vertex
            // creation, uses Prepare's output.
            surfaceSegments = ConstrainedSegmentGraph.Prepare(surfaceSegments);

            // ── Paso 1: Bounding box ──
            double minX = double.MaxValue, minY = double.MaxValue;
            double maxX = double.MinValue, maxY = double.MinValue;
            foreach (var v in sourceTin.Vertices)
            {
                if (v.X < minX) minX = v.X;
                if (v.Y < minY) minY = v.Y;
                if (v.X > maxX) maxX = v.X;
                if (v.Y > maxY) maxY = v.Y;
            }
            // The unpadded source bounds are kept for the OutsideXY face filter, while minX..maxY
            // are padded below for the frame and grid.
            double srcMinX = minX, srcMinY = minY, srcMaxX = maxX, srcMaxY = maxY;
            // Pads by 5% of the larger extent: a 1000 x 400 source gets 50 on each side, giving a
            // 1100 x 500 frame.
            double bboxMargin = Math.Max(maxX - minX, maxY - minY) * 0.05;
            minX -= bboxMargin; minY -= bboxMargin;
            maxX += bboxMargin; maxY += bboxMargin;

            // ── Centroid shift para estabilidad numérica ──
            double cX = (minX + maxX) * 0.5;
            double cY = (minY + maxY) * 0.5;
            double localMinX = minX - cX, localMinY = minY - cY;
            double localMaxX = maxX - cX, localMaxY = maxY - cY;

            // ── Spatial index del source TIN (para Z interpolation) ──
            var tinIndex = new TinSpatialIndex(sourceTin);

            var polygon = new Polygon();

            // ── Regular grid local ──
            int cols = (int)Math.Ceiling((maxX - minX) / cellSize) + 1;
            int rows = (int)Math.Ceiling((maxY - minY) / cellSize) + 1;

            int expectedSize;
            try
            {
                // checked turns an int overflow of cols * rows into an exception; the fallback
                // only affects the dictionary's initial capacity, not which points are created.
                expectedSize = checked(cols * rows + surfaceSegments.Count * 2 + 4);
            }
            catch
            {
                expectedSize = surfaceSegments.Count * 2 + 4;
            }

            // Keys are exact local doubles, so a grid point and a segment endpoint merge into one
            // vertex only when their shifted coordinates are bit-for-bit equal.
            var vertexMap = new Dictionary<(double X, double Y), Vertex>(Math.Max(16, expectedSize));

            Vertex GetOrCreateLocal(double localX, double localY)
            {
                // Creating through this function guarantees one Vertex per distinct key and adds
                // each new vertex to the polygon exactly once.
                var key = (localX, localY);
                if (vertexMap.TryGetValue(key, out var v)) return v;
                var newV = new Vertex(localX, localY);
                polygon.Add(newV);
                vertexMap[key] = newV;
                return newV;
            }

            // Bounding box (4 esquinas + 4 aristas)
            Vertex bc1 = GetOrCreateLocal(localMinX, localMinY);
            Vertex bc2 = GetOrCreateLocal(localMaxX, localMinY);
            Vertex bc3 = GetOrCreateLocal(localMaxX, localMaxY);
            Vertex bc4 = GetOrCreateLocal(localMinX, localMaxY);
            // The four frame segments enclose every grid point and surface segment, giving the
            // triangulation a closed outer boundary.
            polygon.Add(new Segment(bc1, bc2, 0));
            polygon.Add(new Segment(bc2, bc3, 0));
            polygon.Add(new Segment(bc3, bc4, 0));
            polygon.Add(new Segment(bc4, bc1, 0));

            // Only the four corner vertices go in this set; grid points along the frame sides are
            // not included.
            var bboxVertices = new HashSet<Vertex> { bc1, bc2, bc3, bc4 };

            // Regular grid points
            for (int r = 0; r < rows; r++)
            {
                double localY = minY + r * cellSize - cY;
                for (int c = 0; c < cols; c++)
                {
                    double localX = minX + c * cellSize - cX;
                    GetOrCreateLocal(localX, localY);
                }
            }

            // Surface input segments (las líneas que el usuario propuso)
            foreach (var seg in surfaceSegments)
            {
                Vertex lp0 = GetOrCreateLocal(seg.P0.X - cX, seg.P0.Y - cY);
                Vertex lp1 = GetOrCreateLocal(seg.P1.X - cX, seg.P1.Y - cY);
                // Both endpoints can resolve to one vertex when they map to the same key; no
                // segment is added then.
                if (lp0 != lp1)
                    polygon.Add(new Segment(lp0, lp1, 0));
            }

            // Triangulate
            var tempMesh = polygon.Triangulate(false, default, false, 0);

            // Every vertex of the output mesh is given a result index in enumeration order,
            // including vertices of faces that are dropped later.
            var meshVertices = tempMesh.Vertices.ToList();

            // ── Construir resultado ──
            var result = new TriangulationResult();
            result.Vertices.EnsureCapacity(meshVertices.Count);

            var vertIdxMap = new Dictionary<int, int>(meshVertices.Count);
            var localVertexMap = new Dictionary<int, Vertex>(meshVertices.Count);

            foreach (var v in meshVertices)
            {
                double worldX = v.X + cX;
                double worldY = v.Y + cY;
                // Z is sampled from the source TIN at world coordinates; points the index cannot
                // place, such as those in the 5% margin, get 0.
                double worldZ = tinIndex.FindZ(worldX, worldY);

                int newIdx = result.Vertices.Count;
                result.Vertices.Add(new TriPoint(worldX, worldY, worldZ));
                // Both maps are keyed by the mesh vertex ID: one gives the result index, the other
                // the Vertex object for the corner test.
                vertIdxMap[v.ID] = newIdx;
                localVertexMap[v.ID] = v;
            }

            // Triangles
            foreach (var face in tempMesh.Triangles)
            {
                int v1Id = face.GetVertexID(0);
                int v2Id = face.GetVertexID(1);
                int v3Id = face.GetVertexID(2);

                Vertex lv1 = localVertexMap[v1Id];
                Vertex lv2 = localVertexMap[v2Id];
                Vertex lv3 = localVertexMap[v3Id];

                // This test only catches the corners; faces on other frame-side grid points pass
                // here and are removed by the bounds test below, because the frame lies outside
                // the source bounds.
                if (bboxVertices.Contains(lv1) || bboxVertices.Contains(lv2) || bboxVertices.Contains(lv3))
                    continue;

                int i = vertIdxMap[v1Id];
                int j = vertIdxMap[v2Id];
                int k = vertIdxMap[v3Id];

                // Triangles with a vertex outside the source TIN bounds have no source elevation.
                if (OutsideXY(result.Vertices[i], srcMinX, srcMinY, srcMaxX, srcMaxY) ||
                    OutsideXY(result.Vertices[j], srcMinX, srcMinY, srcMaxX, srcMaxY) ||
                    OutsideXY(result.Vertices[k], srcMinX, srcMinY, srcMaxX, srcMaxY))
                    continue;

                // Skips faces whose indices repeat, so every stored triangle has three distinct
                // vertices.
                if (i != j && j != k && k != i)
                    result.Triangles.Add((i, j, k));
            }

            return result;
        }

        /// <summary>
        /// Variante anterior de TriangulateRegularConstrained: trabaja en coordenadas
        /// absolutas (sin centroid shift), sin preparar los segmentos y con claves
        /// de vértice redondeadas a 8 decimales.
        /// </summary>
        public TriangulationResult TriangulateRegularConstrained_amtes(
            List<TriSegment> surfaceSegments,
            TriangulationResult sourceTin,
            double cellSize)
        {
            // Same input checks as TriangulateRegularConstrained; this method works in absolute
            // coordinates and passes the filtered segments straight to the polygon.
            if (sourceTin == null || sourceTin.Vertices == null ||
                sourceTin.Vertices.Count < 3 || sourceTin.Triangles == null ||
                sourceTin.Triangles.Count == 0)
                return new TriangulationResult();

            if (surfaceSegments == null || surfaceSegments.Count == 0 || cellSize <= 0)
                return new TriangulationResult();

            surfaceSegments = surfaceSegments
                .Where(s => Math.Abs(s.P0.X - s.P1.X) > 1e-9 || Math.Abs(s.P0.Y - s.P1.Y) > 1e-9)
                .ToList();

            if (surfaceSegments.Count == 0)
                return new TriangulationResult();

            // ── Bounding box ──
            double minX = double.MaxValue, minY = double.MaxValue;
            double maxX = double.MinValue, maxY = double.MinValue;
            foreach (var v in sourceTin.Vertices)
            {
                if (v.X < minX) minX = v.X;
                if (v.Y < minY) minY = v.Y;
                if (v.X > maxX) maxX = v.X;
                if (v.Y > maxY) maxY = v.Y;
            }
            // Same 5% padding of the larger extent as above, applied to absolute coordinates.
            double bboxMargin = Math.Max(maxX - minX, maxY - minY) * 0.05;
            minX -= bboxMargin; minY -= bboxMargin;
            maxX += bboxMargin; maxY += bboxMargin;

            var tinIndex = new TinSpatialIndex(sourceTin);

            var polygon = new Polygon();

            int cols = (int)Math.Ceiling((maxX - minX) / cellSize) + 1;
            int rows = (int)Math.Ceiling((maxY - minY) / cellSize) + 1;

            int expectedSize;
            try
            {
                expectedSize = checked(cols * rows + surfaceSegments.Count * 2 + 4);
            }
            catch
            {
                expectedSize = surfaceSegments.Count * 2 + 4;
            }

            var vertexMap = new Dictionary<(double X, double Y), Vertex>(Math.Max(16, expectedSize));

            Vertex GetOrCreate(double x, double y)
            {
                // Keys are rounded to 8 decimals, so 100.123456789 and 100.1234567891 both key as
                // 100.12345679 and share one vertex; the first point created keeps its own
                // unrounded coordinates.
                var key = (Math.Round(x, 8), Math.Round(y, 8));
                if (vertexMap.TryGetValue(key, out var v)) return v;
                var newV = new Vertex(x, y);
                polygon.Add(newV);
                vertexMap[key] = newV;
                return newV;
            }

            // Bounding box (4 esquinas + 4 aristas)
            Vertex bc1 = GetOrCreate(minX, minY);
            Vertex bc2 = GetOrCreate(maxX, minY);
            Vertex bc3 = GetOrCreate(maxX, maxY);
            Vertex bc4 = GetOrCreate(minX, maxY);
            polygon.Add(new Segment(bc1, bc2, 0));
            polygon.Add(new Segment(bc2, bc3, 0));
            polygon.Add(new Segment(bc3, bc4, 0));
            polygon.Add(new Segment(bc4, bc1, 0));

            // As above, only the four corners are recorded for face rejection.
            var bboxVertices = new HashSet<Vertex> { bc1, bc2, bc3, bc4 };

            // Regular grid points
            for (int r = 0; r < rows; r++)
            {
                // Grid points start at the padded minX, minY and step by cellSize in absolute
                // coordinates.
                double y = minY + r * cellSize;
                for (int c = 0; c < cols; c++)
                {
                    GetOrCreate(minX + c * cellSize, y);
                }
            }

            // Surface input segments
            foreach (var seg in surfaceSegments)
            {
                Vertex p0 = GetOrCreate(seg.P0.X, seg.P0.Y);
                Vertex p1 = GetOrCreate(seg.P1.X, seg.P1.Y);
                // Endpoints that round to the same 8-decimal key resolve to one vertex and produce
                // no segment.
                if (p0 != p1)
                    polygon.Add(new Segment(p0, p1, 0));
            }

            // Triangulate
            var tempMesh = polygon.Triangulate(false, default, false, 0);

            var meshVertices = tempMesh.Vertices.ToList();

            // ── Construir resultado ──
            var result = new TriangulationResult();
            result.Vertices.EnsureCapacity(meshVertices.Count);

            var vertIdxMap = new Dictionary<int, int>(meshVertices.Count);
            var meshVertexMap = new Dictionary<int, Vertex>(meshVertices.Count);

            foreach (var v in meshVertices)
            {
                // Z comes from the source TIN; mesh vertices in the margin outside the source
                // bounds get 0 from FindZ.
                double z = tinIndex.FindZ(v.X, v.Y);

                int newIdx = result.Vertices.Count;
                result.Vertices.Add(new TriPoint(v.X, v.Y, z));
                vertIdxMap[v.ID] = newIdx;
                meshVertexMap[v.ID] = v;
            }

            // Triangles
            foreach (var face in tempMesh.Triangles)
            {
                int v1Id = face.GetVertexID(0);
                int v2Id = face.GetVertexID(1);
                int v3Id = face.GetVertexID(2);

                Vertex mv1 = meshVertexMap[v1Id];
                Vertex mv2 = meshVertexMap[v2Id];
                Vertex mv3 = meshVertexMap[v3Id];

                // Faces touching a corner are dropped; faces in the margin ring that touch no
                // corner are kept, with whatever Z their vertices received.
                if (bboxVertices.Contains(mv1) || bboxVertices.Contains(mv2) || bboxVertices.Contains(mv3))
                    continue;

                int i = vertIdxMap[v1Id];
                int j = vertIdxMap[v2Id];
                int k = vertIdxMap[v3Id];

                if (i != j && j != k && k != i)
                    result.Triangles.Add((i, j, k));
            }

            return result;
        }

        /// <summary>
        /// Triangula una superficie constrained: las aristas de segs se preservan
        /// exactamente como restricciones.
        ///
        /// Pipeline:
        ///   1. CleanSegments (degenerados y duplicados) + ConstrainedSegmentGraph.Prepare
        ///   2. BBox (+2% margen) y centroid shift para estabilidad numérica
        ///   3. Polygon.Add(Vertex3D para cada extremo único), Z preservado desde el source
        ///   4. Polygon.Triangulate
        ///   5. Extraer resultado:
        ///      - Para cada output vertex: si es Vertex3D, reusar su Z original;
        ///        sino, interpolar Z sobre el segmento que lo contiene.
        ///      - Para cada face: skip si toca algún vértice del BBox artificial.
        /// </summary>
        public TriangulationResult TriangulateSurfaceConstrained(List<TriSegment> segs, TriangulationOptions opts, CancellationToken cancellation = default, IProgress<TriangulationProgress> progress = null)
        {
            // Each progress checkpoint also checks the token, so cancellation surfaces as
            // OperationCanceledException at the next report.
            void Report(string stage, long processed = 0, long total = 0)
            {
                cancellation.ThrowIfCancellationRequested();
                progress?.Report(new TriangulationProgress(stage, processed, total));
            }

            var result = new TriangulationResult();

            Report("Cleaning", 0, 0);
            // Cleaning runs before Prepare, so Prepare only sees segments without XY-degenerate or
            // repeated entries.
            segs = CleanSegments(segs, cancellation, progress);
            segs = ConstrainedSegmentGraph.Prepare(segs, cancellation, progress);
            // Fewer than 3 segments after cleaning and preparation yields an empty result rather
            // than a partial mesh.
            if (segs == null || segs.Count < 3) return result;

            // ─── 2. BBox + centroid shift ───
            double minX = double.MaxValue, minY = double.MaxValue;
            double maxX = double.MinValue, maxY = double.MinValue;
            Report("Bounds", 0, segs.Count);
            int boundsIndex = 0;
            foreach (var s in segs)
            {
                // The mask reports at indices 0, 8192, 16384, ...; because of the post-increment
                // the first report says processed = 1.
                if ((boundsIndex++ & 8191) == 0)
                {
                    Report("Bounds", boundsIndex, segs.Count);
                }
                minX = Math.Min(minX, Math.Min(s.P0.X, s.P1.X));
                minY = Math.Min(minY, Math.Min(s.P0.Y, s.P1.Y));
                maxX = Math.Max(maxX, Math.Max(s.P0.X, s.P1.X));
                maxY = Math.Max(maxY, Math.Max(s.P0.Y, s.P1.Y));
            }
            // The center comes from the segment endpoints, not from any source TIN, and every
            // polygon vertex below is shifted by it.
            double cX = (minX + maxX) * 0.5;
            double cY = (minY + maxY) * 0.5;
            double localMinX = minX - cX;
            double localMinY = minY - cY;
            double localMaxX = maxX - cX;
            double localMaxY = maxY - cY;
            // Margin is 2% of the larger local extent: a 500 x 200 segment set gets 10 on each
            // side.
            double margin = Math.Max(localMaxX - localMinX, localMaxY - localMinY) * 0.02;
            double bMinX = localMinX - margin;
            double bMinY = localMinY - margin;
            double bMaxX = localMaxX + margin;
            double bMaxY = localMaxY + margin;

            var polygon = new Polygon();

            // The frame corners are plain Vertex objects, not Vertex3D, which keeps them apart
            // from input endpoints in the Z lookup; IsBBoxVertex later removes them.
            var bblTL = new Vertex(bMinX, bMinY);
            var bblTR = new Vertex(bMaxX, bMinY);
            var bblBR = new Vertex(bMaxX, bMaxY);
            var bblBL = new Vertex(bMinX, bMaxY);
            polygon.Add(bblTL); polygon.Add(bblTR); polygon.Add(bblBR); polygon.Add(bblBL);
            polygon.Add(new Segment(bblTL, bblTR, 0));
            polygon.Add(new Segment(bblTR, bblBR, 0));
            polygon.Add(new Segment(bblBR, bblBL, 0));
            polygon.Add(new Segment(bblBL, bblTL, 0));

            // ─── 3. Populate polygon con Vertex3D para cada extremo único ───
            var uniqueMap = new Dictionary<(double X, double Y), Vertex3D>();
            Report("Building", 0, segs.Count);
            int segIndex = 0;
            foreach (var seg in segs)
            {
                if ((segIndex++ & 8191) == 0)
                {
                    Report("Building", segIndex, segs.Count);
                }
                double lp0X = seg.P0.X - cX, lp0Y = seg.P0.Y - cY;
                double lp1X = seg.P1.X - cX, lp1Y = seg.P1.Y - cY;

                // P0
                var key0 = (X: lp0X, Y: lp0Y);
                // Endpoints are deduplicated by exact local XY, so the first segment that reaches
                // a shared point fixes its Z; a later endpoint at the same XY with another Z keeps
                // the first value.
                if (!uniqueMap.TryGetValue(key0, out var v0))
                {
                    v0 = new Vertex3D(lp0X, lp0Y, seg.P0.Z);
                    uniqueMap[key0] = v0;
                    polygon.Add(v0);
                }

                // P1
                var key1 = (X: lp1X, Y: lp1Y);
                if (!uniqueMap.TryGetValue(key1, out var v1))
                {
                    // The constrained edge added next uses v0 and v1 from the map, so segments
                    // meeting at a point share one polygon vertex.
                    v1 = new Vertex3D(lp1X, lp1Y, seg.P1.Z);
                    uniqueMap[key1] = v1;
                    polygon.Add(v1);
                }

                // Constrained edge
                polygon.Add(new Segment(v0, v1, 0));
            }

            // ─── 4. Triangulate ───
            Report("Kernel", 0, 0);
            // Unlike the regular methods, this call passes the caller's cancellation token and
            // 1e-8 instead of default and 0.
            var meshOut = polygon.Triangulate(false, cancellation, false, 1e-8);

            // ─── 5. Build result con Z preservado desde el source ───
            var vertexIdxMap = new Dictionary<int, int>();
            int resultVertIdx = 0;
            Report("Elevations", 0, meshOut.Vertices.Count);
            int elevationIndex = 0;
            foreach (var v in meshOut.Vertices)
            {
                if ((elevationIndex++ & 1023) == 0)
                {
                    Report("Elevations", elevationIndex, meshOut.Vertices.Count);
                }
                // Any vertex within 1e-9 of a frame side is skipped, not only corners; input
                // endpoints lie at least the 2% margin inside the frame, so they are never skipped
                // here.
                if (IsBBoxVertex(v, bMinX, bMinY, bMaxX, bMaxY)) continue;

                double worldX = v.X + cX;
                double worldY = v.Y + cY;
                double z;
                // A Vertex3D is an input endpoint and keeps its source Z; other vertices come from
                // the triangulation itself and take Z from the segment they lie on through
                // ComputeZ.
                if (v is Vertex3D tagged)
                {
                    z = tagged.Z;
                }
                else
                {
                    z = ComputeZ(worldX, worldY, segs);
                }
                result.Vertices.Add(new TriPoint(worldX, worldY, z));
                // Skipped frame vertices get no entry, and faces touching them are rejected before
                // any lookup, so the lookups below never miss.
                vertexIdxMap[v.ID] = resultVertIdx;
                resultVertIdx++;
            }

            // ─── 6. Triangles — skip si toca BBox ───
            Report("Faces", 0, meshOut.Triangles.Count);
            // ToDictionary throws if two output vertices share an ID.
            var vertexMap = meshOut.Vertices.ToDictionary(v => v.ID, v => v);
            int faceIndex = 0;
            foreach (var face in meshOut.Triangles)
            {
                if ((faceIndex++ & 4095) == 0)
                {
                    Report("Faces", faceIndex, meshOut.Triangles.Count);
                }
                var w1 = vertexMap[face.GetVertexID(0)];
                var w2 = vertexMap[face.GetVertexID(1)];
                var w3 = vertexMap[face.GetVertexID(2)];

                // Uses the same side-based test as the vertex loop, so face rejection and vertex
                // skipping always agree.
                if (IsBBoxVertex(w1, bMinX, bMinY, bMaxX, bMaxY) ||
                    IsBBoxVertex(w2, bMinX, bMinY, bMaxX, bMaxY) ||
                    IsBBoxVertex(w3, bMinX, bMinY, bMaxX, bMaxY))
                    continue;

                int i = vertexIdxMap[w1.ID],
                    j = vertexIdxMap[w2.ID],
                    k = vertexIdxMap[w3.ID];
                if (i != j && j != k && k != i)
                    result.Triangles.Add((i, j, k));
            }
            // The final report carries the triangle count as both processed and total.
            Report("Done", result.Triangles.Count, result.Triangles.Count);
            return result;
        }

        // =====================================================================
        //  Helpers
        // =====================================================================
        private static bool OutsideXY(TriPoint p, double minX, double minY, double maxX, double maxY)
        {
            // Bounds are inclusive: a point lying exactly on minX or maxY counts as inside.
            return p.X < minX || p.X > maxX || p.Y < minY || p.Y > maxY;
        }

        /// <summary>
        /// True for a vertex on or within 1e-9 of any side of the box, so a frame vertex at x =
        /// bMinX = -510 matches even if its Y is mid-range.
        /// </summary>
        private bool IsBBoxVertex(Vertex v, double minX, double minY, double maxX, double maxY)
        {
            return v.X <= minX + 1e-9
                || v.X >= maxX - 1e-9
                || v.Y <= minY + 1e-9
                || v.Y >= maxY - 1e-9;
        }

        /// <summary>
        /// Keeps the first occurrence of each undirected XY segment: after A→B, both a repeated A→B
        /// and a reversed B→A are dropped, even if their Z differs.
        /// </summary>
        private List<TriSegment> CleanSegments(List<TriSegment> segs, CancellationToken cancellation = default, IProgress<TriangulationProgress> progress = null)
        {
            var cleaned = new List<TriSegment>();
            var seen = new HashSet<string>();
            int n = 0;
            foreach (var s in segs)
            {
                if ((n++ & 8191) == 0)
                {
                    cancellation.ThrowIfCancellationRequested();
                    if (progress != null) progress.Report(new TriangulationProgress("Cleaning", n, segs.Count));
                }

                // The degenerate test uses exact equality, not the 1e-9 tolerance used in the
                // regular methods.
                if (s.P0.X == s.P1.X && s.P0.Y == s.P1.Y) continue;
                // Keys are formatted text of the raw doubles, so two values match only when they
                // format identically.
                string kSimple = $"{s.P0.X}_{s.P0.Y}_{s.P1.X}_{s.P1.Y}";
                string kRev = $"{s.P1.X}_{s.P1.Y}_{s.P0.X}_{s.P0.Y}";
                if (seen.Contains(kSimple) || seen.Contains(kRev)) continue;
                // Only the forward key is stored; checking both orientations on lookup covers
                // reversed duplicates.
                seen.Add(kSimple);
                cleaned.Add(s);
            }
            return cleaned;
        }

        /// <summary>Z interpolado lineal sobre una TriSegment proyectada en XY.</summary>
        private double InterpolateZOnSegment(double x, double y, TriSegment s)
        {
            double dx = s.P1.X - s.P0.X;
            double dy = s.P1.Y - s.P0.Y;
            double lenSq = dx * dx + dy * dy;
            if (lenSq == 0) return s.P0.Z;
            // t is not clamped, so points past an end extrapolate the slope; ComputeZ only calls
            // this for points within 1e-6 of the segment.
            double t = ((x - s.P0.X) * dx + (y - s.P0.Y) * dy) / lenSq;
            return s.P0.Z + t * (s.P1.Z - s.P0.Z);
        }

        /// <summary>Distancia perpendicular de un punto a un segmento (para snap a constrained edge).</summary>
        private double DistancePointSegment(double px, double py, double ax, double ay, double bx, double by)
        {
            double dx = bx - ax, dy = by - ay;
            double t = ((px - ax) * dx + (py - ay) * dy) / (dx * dx + dy * dy);
            // Clamping t to [0,1] measures distance to the nearest point of the segment, not to
            // its infinite line.
            t = Math.Max(0, Math.Min(1, t));
            double proj_x = ax + t * dx;
            double proj_y = ay + t * dy;
            double ddx = px - proj_x;
            double ddy = py - proj_y;
            return Math.Sqrt(ddx * ddx + ddy * ddy);
        }

        /// <summary>Z de fallback: snap a la primera constrained edge que contiene el punto, o Z del primer segmento.</summary>
        private double ComputeZ(double x, double y, List<TriSegment> segs)
        {
            const double eps = 1e-6;
            foreach (var s in segs)
            {
                if (DistancePointSegment(x, y, s.P0.X, s.P0.Y, s.P1.X, s.P1.Y) < eps)
                    return InterpolateZOnSegment(x, y, s);
            }
            return segs[0].P0.Z;
        }

        /// <summary>
        /// Deduplicates endpoints by exact (X, Y, Z), keeping first-seen order; two points with the
        /// same XY but different Z both survive.
        /// </summary>
        private List<TriPoint> ExtractPoints(List<TriSegment> segs)
        {
            var outPts = new List<TriPoint>();
            var seen = new HashSet<(double, double, double)>();
            foreach (var s in segs)
            {
                var k0 = (s.P0.X, s.P0.Y, s.P0.Z);
                var k1 = (s.P1.X, s.P1.Y, s.P1.Z);
                if (!seen.Contains(k0)) { outPts.Add(s.P0); seen.Add(k0); }
                if (!seen.Contains(k1)) { outPts.Add(s.P1); seen.Add(k1); }
            }
            return outPts;
        }

        // =====================================================================
        //  API Público
        // =====================================================================

        public TriangulationResult Triangulate(List<TriPoint> points, TriangulationOptions options)
        {
            var result = new TriangulationResult();
            // At least three points are required; smaller input returns an empty result.
            if (points == null || points.Count < 3) return result;

            double minX = double.MaxValue, minY = double.MaxValue;
            double maxX = double.MinValue, maxY = double.MinValue;
            foreach (var p in points)
            {
                if (p.X < minX) minX = p.X;
                if (p.Y < minY) minY = p.Y;
                if (p.X > maxX) maxX = p.X;
                if (p.Y > maxY) maxY = p.Y;
            }
            // The bbox center is subtracted only from the copies given to Delaunator; the result
            // keeps the caller's original points.
            double offsetX = (minX + maxX) * 0.5;
            double offsetY = (minY + maxY) * 0.5;

            // Shifted copies keep the input order, so Delaunator's indices are also indices into
            // result.Vertices.
            var dPoints = points.Select(p => new DPoint(p.X - offsetX, p.Y - offsetY))
                                .ToArray<IPoint>();
            var delaunator = new Delaunator(dPoints);

            result.Vertices.AddRange(points);

            // Delaunator.Triangles is a flat array of index triples, so triangle t uses entries
            // 3t, 3t + 1 and 3t + 2.
            int[] tris = delaunator.Triangles;
            for (int i = 0; i < tris.Length; i += 3)
            {
                // Delaunator: índices a b c son CCW en (x,y) -> orientación matemática positiva
                // Invertimos el orden para obtener CW en X, Y (CCW en Y, X)
                result.Triangles.Add((tris[i], tris[i + 2], tris[i + 1]));
            }
            return result;
        }

        /// <summary>Variante anterior de Triangulate, sin desplazamiento al centro del bbox.</summary>
        public TriangulationResult Triangulate_antes(List<TriPoint> points, TriangulationOptions options)
        {
            var result = new TriangulationResult();
            if (points == null || points.Count < 3) return result;

            // Raw world coordinates go to Delaunator with no centering shift; index handling is
            // the same as in Triangulate.
            var dPoints = points.Select(p => new DPoint(p.X, p.Y))
                                .ToArray<IPoint>();
            var delaunator = new Delaunator(dPoints);

            result.Vertices.AddRange(points);

            int[] tris = delaunator.Triangles;
            for (int i = 0; i < tris.Length; i += 3)
            {
                result.Triangles.Add((tris[i], tris[i + 2], tris[i + 1]));
            }
            return result;
        }

        public TriangulationResult TriangulateSurface(List<TriSegment> segs, TriangulationOptions opts)
        {
            // SurfaceConstrained mode keeps segments as edges; any other mode triangulates only
            // the deduplicated endpoints, so segments need not appear as mesh edges.
            if (opts.Mode == TriangulationMode.SurfaceConstrained)
                return TriangulateSurfaceConstrained(segs, opts);
            var pts = ExtractPoints(segs);
            return Triangulate(pts, opts);
        }

        /// <summary>
        /// Re-malla uniforme sobre el bounding box de segs.
        ///
        /// Pipeline: densifica cada segmento con muestras espaciadas a lo sumo
        /// gridSize/2. Luego por cada punto de la grilla interpola Z ponderado por
        /// la inversa de la distancia al cuadrado de las 8 muestras más cercanas.
        /// Cada celda de la grilla se divide en dos triángulos.
        /// </summary>
        public TriangulationResult TriangulateRegularSurface(List<TriSegment> segs, double gridSize, bool constrained)
        {
            var outTin = new TriangulationResult();
            // One segment and a positive gridSize are enough; the third parameter does not change
            // the output.
            if (segs == null || segs.Count < 1 || gridSize <= 0) return outTin;

            // The grid spans the exact segment bounds with no padding, starting at minX, minY.
            double minX = segs.Min(s => Math.Min(s.P0.X, s.P1.X));
            double minY = segs.Min(s => Math.Min(s.P0.Y, s.P1.Y));
            double maxX = segs.Max(s => Math.Max(s.P0.X, s.P1.X));
            double maxY = segs.Max(s => Math.Max(s.P0.Y, s.P1.Y));

            // Densificar: inyectar puntos a lo largo de cada segmento espaciados
            // a lo sumo gridSize/2.
            var denseSamples = new List<TriPoint>();
            // XY starting points of all segments; a P1 found here is added later as that segment's
            // P0, so chained segments do not produce the shared point twice.
            var starts = new HashSet<(double, double)>(segs.Select(s => (s.P0.X, s.P0.Y)));
            foreach (var s in segs)
            {
                denseSamples.Add(s.P0);
                double dx = s.P1.X - s.P0.X;
                double dy = s.P1.Y - s.P0.Y;
                double dz = s.P1.Z - s.P0.Z;
                double len = Math.Sqrt(dx * dx + dy * dy);
                // Step length is at most gridSize/2. For example, length 7 with gridSize 2 gives 7
                // steps of 1. P1 is added here only when it is not another segment's P0.
                int steps = Math.Max(1, (int)(len / (gridSize * 0.5)));
                for (int i = 1; i < steps; i++)
                {
                    double t = i / (double)steps;
                    // Interior samples blend X, Y and Z with the same t, so densified points lie
                    // on the 3D segment.
                    denseSamples.Add(new TriPoint(s.P0.X + t * dx, s.P0.Y + t * dy, s.P0.Z + t * dz));
                }
                if (!starts.Contains((s.P1.X, s.P1.Y)))
                    denseSamples.Add(s.P1);
            }

            // With width 10 and gridSize 2, Ceiling(5) + 1 gives 6 columns at offsets 0, 2, ...,
            // 10.
            int cols = (int)Math.Ceiling((maxX - minX) / gridSize) + 1;
            int rows = (int)Math.Ceiling((maxY - minY) / gridSize) + 1;
            // Holds each grid point's index in Vertices; since points are added row by row, the
            // index equals r * cols + c.
            var idxGrid = new int[cols, rows];

            for (int r = 0; r < rows; r++)
                for (int c = 0; c < cols; c++)
                {
                    double x = minX + c * gridSize;
                    double y = minY + r * gridSize;
                    // Each grid point sorts every dense sample by distance, so cost grows with
                    // rows * cols times the sample count.
                    double z = ComputeGridZ(x, y, denseSamples);
                    idxGrid[c, r] = outTin.Vertices.Count;
                    outTin.Vertices.Add(new TriPoint(x, y, z));
                }

            // Triangulo: dos triangulos por celda cerrada.
            for (int r = 0; r < rows - 1; r++)
                for (int c = 0; c < cols - 1; c++)
                {
                    // p0 and p1 are the lower corners of the cell, p2 and p3 the upper ones, in
                    // grid index terms.
                    int p0 = idxGrid[c, r];
                    int p1 = idxGrid[c + 1, r];
                    int p2 = idxGrid[c, r + 1];
                    int p3 = idxGrid[c + 1, r + 1];
                    // Both triangles share the diagonal p0–p3, so every cell is split the same
                    // way.
                    outTin.Triangles.Add((p0, p1, p3));
                    outTin.Triangles.Add((p0, p3, p2));
                }

            return outTin;
        }

        /// <summary>
        /// Takes the 8 nearest samples by squared XY distance and averages their Z with weights 1 /
        /// d²; fewer than 8 samples means all are used.
        /// </summary>
        private double ComputeGridZ(double x, double y, List<TriPoint> samples)
        {
            var nb = samples
                .Select(p => {
                    double dx = p.X - x, dy = p.Y - y;
                    double d2 = dx * dx + dy * dy;
                    return new { P = p, D2 = d2 };
                })
                .OrderBy(a => a.D2)
                .Take(8)
                .ToList();

            if (nb.Count == 0) return 0;
            // A sample within squared distance 1e-9 is taken as an exact hit and its Z is returned
            // unweighted.
            if (nb[0].D2 < 1e-9) return nb[0].P.Z;

            double sumNum = 0, sumDen = 0;
            foreach (var n in nb)
            {
                // The 1e-9 term keeps weights finite; samples at squared distances 1 (Z 10) and 4
                // (Z 20) give weights about 1 and 0.25, so Z = (10 + 5) / 1.25 = 12.
                double w = 1.0 / (n.D2 + 1e-9);
                sumNum += w * n.P.Z;
                sumDen += w;
            }
            return sumNum / sumDen;
        }
    }
}
