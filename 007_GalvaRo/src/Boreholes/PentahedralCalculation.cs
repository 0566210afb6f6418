/*
 * Finds where each active hole's trace crosses a triangulated surface inside a chosen zone. At
 * each crossing it derives three along-hole intervals: a geological interval above the cutoff,
 * that interval widened to a minimum true thickness, and that widened interval extended by
 * overbreak. Each interval carries grades, true thickness and a positional shift. Prepare produces
 * a Preparation holding one Intersection per zone occurrence, failures included, and Interpolate
 * consumes it. Interpolate spreads thickness, grades and shift onto every mesh vertex by
 * inverse-distance weighting, giving three displaced surface variants whose normals and face areas
 * come from Geometry.
 */
using GarmeRen;
using System.Globalization;

namespace GalvaRo.Boreholes
{
    public static class PentahedralCalculation
    {
        /// <summary>
        /// Shared tolerance for comparing depths, grades, metal sums and vector lengths; some
        /// geometric tests below use their own fixed tolerances instead.
        /// </summary>
        private const double Eps = 1e-9;

        /// <summary>
        /// Index is what Samples passes to GetAssayValue. The first field in the array is the one
        /// Geological tests against the cutoff and the one Metal reads by default.
        /// </summary>
        public sealed record GradeField(
            string Name,
            int Index,
            int? ElementId = null
        );

        /// <summary>
        /// A confidence level tested in Interpolate: a vertex qualifies when at least
        /// MinimumIntersections references lie within Radius and their angular spread, in degrees,
        /// reaches MinimumSpread.
        /// </summary>
        public sealed record Category(
            double Radius,
            int MinimumIntersections = 1,
            double MinimumSpread = 0
        );

        /// <summary>
        /// MinimumThickness, Overbreak and MaximumWaste are true thicknesses; Prepare converts them
        /// to and from along-hole lengths with the crossing's sine. Radius bounds the horizontal
        /// search in Interpolate, Power shapes the grade and thickness weights and PositionPower
        /// shapes the shift weights.
        /// </summary>
        public sealed record Parameters(
            double Cutoff,
            double MinimumThickness,
            double Overbreak,
            double MaximumWaste,
            double Density,
            double Radius,
            double Power,
            double PositionPower,
            Category[] Categories
        );


        private static Point3D Add(Point3D a, Point3D b) => new(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        private static Point3D Sub(Point3D a, Point3D b) => new(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        private static Point3D Mul(Point3D a, double s) => new(a.X * s, a.Y * s, a.Z * s);
        private static double Dot(Point3D a, Point3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;

        private static Point3D Cross(Point3D a, Point3D b) => new(
            a.Y * b.Z - a.Z * b.Y,
            a.Z * b.X - a.X * b.Z,
            a.X * b.Y - a.Y * b.X
        );

        private static double Length(Point3D a) => Math.Sqrt(Dot(a, a));
        /// <summary>
        /// Divides by the length, so a zero vector yields non-finite components; Prepare checks
        /// face cross products against Eps before normalising them.
        /// </summary>
        private static Point3D Unit(Point3D a) => Mul(a, 1 / Length(a));
        private static Point3D Mid(Point3D a, Point3D b) => Mul(Add(a, b), 0.5);

        /// <summary>
        /// Throws ArgumentException on the first broken rule. Both Prepare and Interpolate call it,
        /// so settings stored in a Preparation are rechecked before interpolation.
        /// </summary>
        public static void Validate(Parameters p)
        {
            // Every scalar must be finite and non-negative, while density, search radius and both
            // exponents must be strictly positive and the exponents at most 20.
            if (
                new[]
                {
                    p.Cutoff,
                    p.MinimumThickness,
                    p.Overbreak,
                    p.MaximumWaste,
                    p.Density,
                    p.Radius,
                    p.Power,
                    p.PositionPower,
                }.Any(x => !double.IsFinite(x) || x < 0)
                || p.Density <= 0
                || p.Radius <= 0
                || p.Power <= 0
                || p.PositionPower <= 0
                || p.Power > 20
                || p.PositionPower > 20
            )
            {
                throw new ArgumentException(
                    "Parámetros inválidos: densidad, radio y exponentes deben ser positivos (exponentes ≤ 20); el resto no puede ser negativo."
                );
            }

            // Allows one to four categories. Each radius must be in (0, Radius], each minimum
            // count at least 1, each spread within [0, 180], and radii must never decrease in
            // array order: 50, 100, 100 passes while 100, 50 fails.
            int n = p.Categories.Length;
            if (
                n < 1
                || n > 4
                || p.Categories.Any(c =>
                    !double.IsFinite(c.Radius)
                    || c.Radius <= 0
                    || c.Radius > p.Radius
                    || c.MinimumIntersections < 1
                    || !double.IsFinite(c.MinimumSpread)
                    || c.MinimumSpread < 0
                    || c.MinimumSpread > 180
                )
                || p.Categories.Zip(p.Categories.Skip(1), (a, b) => a.Radius > b.Radius).Any(x => x)
            )
            {
                throw new ArgumentException(
                    "Defina de una a cuatro categorías con radios crecientes dentro del radio de búsqueda, número mínimo positivo y ángulo entre 0 y 180°."
                );
            }
        }

        /// <summary>
        /// Turns any assay value into a finite, non-negative double. Null, non-numeric strings,
        /// unconvertible types, NaN and infinities all become 0, and negatives are clamped to 0, so
        /// "-0.5" gives 0.
        /// </summary>
        private static double Value(object? value)
        {
            if (value is null)
            {
                return 0;
            }

            try
            {
                double x = Convert.ToDouble(value, CultureInfo.InvariantCulture);
                return double.IsFinite(x) ? Math.Max(0, x) : 0;
            }
            catch (FormatException) { return 0; }
            catch (InvalidCastException) { return 0; }
        }

        /// <summary>
        /// A contiguous piece of the zone with one grade per GradeField, in the same order as the
        /// fields array.
        /// </summary>
        private sealed record Sample(double From, double To, double[] Grades);

        /// <summary>
        /// Builds a gap-free, ordered cover of [from, to] from the hole's assays. Assays are kept
        /// only if finite, of positive length and overlapping the window, and are then clipped to
        /// it. For example, window 10–20 with assays 12–15 and 15–22 gives 10–12 with zero grades,
        /// then 12–15, then 15–20.
        /// </summary>
        private static Sample[] Samples(
            Sondeo h,
            double from,
            double to,
            GradeField[] fields
        )
        {
            var source = h.Assays
                .Where(s =>
                    double.IsFinite(s.Desde)
                    && double.IsFinite(s.Hasta)
                    && s.Hasta > s.Desde
                    && s.Hasta > from
                    && s.Desde < to
                )
                .OrderBy(s => s.Desde)
                .ToArray();

            var output = new List<Sample>();
            double current = from;

            foreach (SondeoIntervaloMulti s in source)
            {
                double start = Math.Max(from, s.Desde),
                    finish = Math.Min(to, s.Hasta);

                // Overlap up to Eps is tolerated so touching intervals with rounding noise pass. A
                // real overlap aborts this occurrence, and Prepare records the message.
                if (start < current - Eps)
                {
                    throw new ArgumentException("Muestras solapadas dentro de la zona.");
                }

                // A gap before this assay becomes a zero-grade sample, so averages over the zone
                // count unsampled length as barren.
                if (start > current)
                {
                    output.Add(new Sample(current, start, new double[fields.Length]));
                }

                output.Add(
                    new Sample(
                        start,
                        finish,
                        fields
                            .Select(f => Value(s.GetAssayValue(f.Index)?.Value))
                            .ToArray()
                    )
                );
                // Advances the cursor to the clipped end so the next sample starts no earlier than
                // here.
                current = finish;
            }

            // Pads the tail after the last assay with zero grades, so the samples always end
            // exactly at to.
            if (current < to)
            {
                output.Add(new Sample(current, to, new double[fields.Length]));
            }

            return output.ToArray();
        }

        /// <summary>
        /// Returns grade × overlap length summed over samples for one field; dividing by the window
        /// length gives its length-weighted average. Example: samples 10–12 at grade 0 and 12–15 at
        /// grade 2 give Metal(11, 14) = 0·1 + 2·2 = 4, an average of 4/3. Parts of the window
        /// outside the samples add nothing.
        /// </summary>
        private static double Metal(
            Sample[] samples,
            double from,
            double to,
            int field = 0
        )
        {
            return samples.Sum(s =>
                Math.Max(0, Math.Min(to, s.To) - Math.Max(from, s.From)) * s.Grades[field]
            );
        }

        /// <summary>
        /// Picks the along-hole interval holding the most metal of the first field whose average
        /// still meets the cutoff. Candidates start and end on runs of above-cutoff samples, and
        /// internal waste is allowed only within the limits checked below.
        /// </summary>
        private static (double From, double To) Geological(
            Sample[] samples,
            double sine,
            Parameters p
        )
        {
            var candidates = new List<(double From, double To)>();

            // Samples must reach the cutoff and be above zero, so zero-grade gap samples are never
            // runs even when Cutoff is 0. Touching samples merge into one run.
            foreach (
                Sample s in samples.Where(s => s.Grades[0] >= p.Cutoff && s.Grades[0] > 0)
            )
            {
                if (
                    candidates.Count > 0
                    && Math.Abs(candidates[^1].To - s.From) < Eps
                )
                {
                    candidates[^1] = (candidates[^1].From, s.To);
                }
                else
                {
                    candidates.Add((s.From, s.To));
                }
            }

            // Prepare catches this and stores the message as the occurrence's diagnostic.
            if (candidates.Count == 0)
            {
                throw new ArgumentException(
                    "No hay un intervalo mineralizado que cumpla la ley de corte."
                );
            }

            (double From, double To) best = candidates[0];
            // Starts below any achievable metal, so the first single run, which always averages at
            // least the cutoff, is taken. Later spans must beat it by more than Eps, so ties keep
            // the earlier span.
            double bestMetal = -1;

            // Span i..j is grown one run at a time. Growth stops at the first joint where the
            // waste gap's true thickness (gap × sine) exceeds MaximumWaste, or where either bridge
            // across it averages below cutoff. One bridge runs from the previous run's start to
            // the next run's start, the other from the previous run's end to the next run's end.
            // Earlier joints were checked on earlier passes. Example: runs 10–12 and 13–15 with
            // sine 0.5 give a waste of 0.5, so MaximumWaste 0.4 stops the growth.
            for (int i = 0; i < candidates.Count; i++)
            {
                for (int j = i; j < candidates.Count; j++)
                {
                    if (j > i)
                    {
                        (double From, double To) previous = candidates[j - 1],
                            next = candidates[j];

                        if (
                            (next.From - previous.To) * sine > p.MaximumWaste + Eps
                            || Metal(samples, previous.From, next.From) / (next.From - previous.From) < p.Cutoff - Eps
                            || Metal(samples, previous.To, next.To) / (next.To - previous.To) < p.Cutoff - Eps
                        )
                        {
                            break;
                        }
                    }

                    (double From, double To) span = (candidates[i].From, candidates[j].To);
                    double m = Metal(samples, span.From, span.To);

                    // The whole span must also average at least the cutoff, because the joint
                    // tests alone do not guarantee it.
                    if (
                        m / (span.To - span.From) >= p.Cutoff - Eps
                        && m > bestMetal + Eps
                    )
                    {
                        best = span;
                        bestMetal = m;
                    }
                }
            }

            return best;
        }

        /// <summary>
        /// Widens the geological interval to exactly length along-hole when it is shorter; longer
        /// intervals come back unchanged. The start is kept in [geo.To − length, geo.From] so the
        /// window still contains geo, and chosen to maximise metal.
        /// </summary>
        private static (double From, double To) Minimum(
            Sample[] samples,
            (double From, double To) geo,
            double length
        )
        {
            if (geo.To - geo.From >= length - Eps)
            {
                return geo;
            }

            double min = geo.To - length,
                max = geo.From,
                middle = (min + max) / 2;

            // Metal as a function of start changes slope only where a window edge meets a sample
            // boundary. The maximum therefore lies at a range end or at a boundary aligned with
            // the window's start or end, which are the clamped candidates added here. Example: geo
            // 12–13 and length 3 give min 10, max 12, middle 11.
            var starts = new List<double> { min, max, middle };

            foreach (Sample s in samples)
            {
                foreach (double v in new[] { s.From, s.To })
                {
                    starts.Add(Math.Clamp(v, min, max));
                    starts.Add(Math.Clamp(v - length, min, max));
                }
            }

            // Starts from the centred window. A candidate replaces it only with more metal, or
            // equal metal and a start closer to centre, so ties stay symmetric around geo.
            double start = middle,
                best = Metal(samples, start, start + length);

            foreach (double candidate in starts)
            {
                double value = Metal(samples, candidate, candidate + length);

                if (
                    value > best + Eps
                    || (
                        Math.Abs(value - best) <= Eps
                        && Math.Abs(candidate - middle) < Math.Abs(start - middle)
                    )
                )
                {
                    start = candidate;
                    best = value;
                }
            }

            return (start, start + length);
        }

        /// <summary>
        /// The hole trace as a polyline with an along-hole depth per station, used to turn depths
        /// into 3D points.
        /// </summary>
        private sealed class Path
        {
            /// <summary>
            /// Copy of the hole's 3D stations, in their given order.
            /// </summary>
            public readonly Point3D[] Points;
            /// <summary>
            /// Strictly increasing depths, one per point, which At's binary search relies on.
            /// </summary>
            public readonly double[] Depths;

            public Path(Sondeo h)
            {
                Points = h.Puntos3D.ToArray();
                Depths = new double[Points.Length];

                if (
                    Points.Length < 2
                    || Points.Any(p =>
                        !double.IsFinite(p.X)
                        || !double.IsFinite(p.Y)
                        || !double.IsFinite(p.Z)
                    )
                )
                {
                    throw new ArgumentException("Trayectoria incompleta.");
                }

                // Uses Desviaciones distances only when there is one per point, each finite and
                // strictly increasing. Otherwise depths are the cumulative 3D chord lengths
                // starting at 0.
                bool geochemical =
                    h.Desviaciones.Count == Points.Length
                    && h.Desviaciones.All(d => double.IsFinite(d.Distancia))
                    && h.Desviaciones.Zip(h.Desviaciones.Skip(1), (a, b) => b.Distancia > a.Distancia).All(x => x);

                for (int i = 0; i < Depths.Length; i++)
                {
                    Depths[i] = geochemical
                        ? h.Desviaciones[i].Distancia
                        : i == 0
                            ? 0
                            : Depths[i - 1]
                                + Length(Sub(Points[i], Points[i - 1]));
                }

                // Either source must end strictly increasing; coincident consecutive stations give
                // a zero chord and are rejected here.
                if (Depths.Zip(Depths.Skip(1), (a, b) => b <= a).Any(x => x))
                {
                    throw new ArgumentException(
                        "La trayectoria tiene estaciones repetidas."
                    );
                }
            }

            /// <summary>
            /// Interpolates linearly between the two stations that bracket depth, and returns a
            /// station exactly when depth matches one. Example: depths 0, 10, 20 and depth 15 give
            /// ~index 2 and fraction 0.5 between points 1 and 2.
            /// </summary>
            public Point3D At(double depth)
            {
                int index = Array.BinarySearch(Depths, depth);

                if (index >= 0)
                {
                    return Points[index];
                }

                // Clamping to [1, n−1] makes depths before the first or after the last station
                // extrapolate along the first or last segment. Depth 25 in the example uses
                // fraction 1.5 past point 1, landing 5 beyond the last station.
                index = Math.Clamp(~index, 1, Points.Length - 1);

                return Add(
                    Points[index - 1],
                    Mul(
                        Sub(Points[index], Points[index - 1]),
                        (depth - Depths[index - 1]) / (Depths[index] - Depths[index - 1])
                    )
                );
            }
        }

        /// <summary>
        /// A uniform grid over the surface's local XY extent where each cell lists the faces whose
        /// padded bounding box touches it. Queries return a superset of faces near a segment's
        /// horizontal footprint, and the caller does the exact test.
        /// </summary>
        private sealed class FaceLocator
        {
            /// <summary>
            /// The surface whose faces are indexed, and whose frame maps query points into grid
            /// space.
            /// </summary>
            private readonly PentahedralPreparation.Surface mesh;
            /// <summary>
            /// Face indices per cell, stored row by row as y * side + x. Cells touched by no face
            /// stay null.
            /// </summary>
            private readonly List<int>[] cells;
            /// <summary>
            /// Cells per axis, so the grid has side × side cells.
            /// </summary>
            private readonly int side;
            private readonly double minX,
                minY,
                maxX,
                maxY,
                stepX,
                stepY,
                tolerance;

            public FaceLocator(
                PentahedralPreparation.Surface surface,
                CancellationToken token
            )
            {
                mesh = surface;

                Point3D[] points = mesh
                    .Vertices.Select(mesh.Coordinates.Local)
                    .ToArray();
                minX = points.Min(p => p.X);
                minY = points.Min(p => p.Y);
                maxX = points.Max(p => p.X);
                maxY = points.Max(p => p.Y);
                // Padding scaled to the surface size, never less than Eps; an extent of 2000 gives
                // 2e-6.
                tolerance = Math.Max(1, Math.Max(maxX - minX, maxY - minY)) * Eps;
                // Aims for about four faces per cell within 8..128 cells per axis. For example,
                // 10000 faces give √2500 + 1 = 51, and 100 faces give 6, which is clamped to 8.
                side = Math.Clamp((int)Math.Sqrt(mesh.Faces.Length / 4.0) + 1, 8, 128);
                // The tolerance floor keeps a step above zero when the surface is flat along an
                // axis, so X and Y never divide by zero.
                stepX = Math.Max(tolerance, (maxX - minX) / side);
                stepY = Math.Max(tolerance, (maxY - minY) / side);
                cells = new List<int>[side * side];

                // Registers each face in every cell its padded XY bounding box covers, checking
                // for cancellation per face.
                for (int f = 0; f < mesh.Faces.Length; f++)
                {
                    token.ThrowIfCancellationRequested();
                    PentahedralPreparation.Face face = mesh.Faces[f];

                    Point3D a = points[face.A],
                        b = points[face.B],
                        c = points[face.C];

                    for (
                        int x = X(Math.Min(a.X, Math.Min(b.X, c.X)) - tolerance);
                        x <= X(Math.Max(a.X, Math.Max(b.X, c.X)) + tolerance);
                        x++
                    )
                        for (
                            int y = Y(
                                Math.Min(a.Y, Math.Min(b.Y, c.Y)) - tolerance
                            );
                            y <= Y(Math.Max(a.Y, Math.Max(b.Y, c.Y)) + tolerance);
                            y++
                        )
                        {
                            (cells[y * side + x] ??= []).Add(f);
                        }
                }
            }

            /// <summary>
            /// Maps a coordinate to a column, clamping values outside the extent to the border
            /// cells; Y does the same for rows.
            /// </summary>
            private int X(double v) =>
                Math.Clamp((int)Math.Floor((v - minX) / stepX), 0, side - 1);

            private int Y(double v) =>
                Math.Clamp((int)Math.Floor((v - minY) / stepY), 0, side - 1);

            /// <summary>
            /// Works only in the surface frame's XY, so a segment's local Z is ignored. Boxes
            /// wholly outside the extent return nothing, and the HashSet keeps faces spread over
            /// several cells from appearing twice.
            /// </summary>
            public IEnumerable<PentahedralPreparation.Face> Query(
                Point3D start,
                Point3D end
            )
            {
                Point3D a = mesh.Coordinates.Local(start),
                    b = mesh.Coordinates.Local(end);
                double mix = Math.Min(a.X, b.X) - tolerance,
                    max = Math.Max(a.X, b.X) + tolerance,
                    miy = Math.Min(a.Y, b.Y) - tolerance,
                    may = Math.Max(a.Y, b.Y) + tolerance;

                if (max < minX || mix > maxX || may < minY || miy > maxY)
                {
                    return [];
                }

                var ids = new HashSet<int>();

                for (int x = X(mix); x <= X(max); x++)
                    for (int y = Y(miy); y <= Y(may); y++)
                    {
                        List<int>? cell = cells[y * side + x];
                        if (cell != null)
                        {
                            ids.UnionWith(cell);
                        }
                    }

                return ids.Select(i => mesh.Faces[i]);
            }
        }

        /// <summary>
        /// Validates the settings and fields, then visits every zone occurrence of each active
        /// hole. Zone names match case-insensitively through SondeoZoneDisplay.Name, and
        /// occurrences are taken in order of Desde. Any ArgumentException inside one occurrence is
        /// caught and recorded as a diagnostic, so one bad hole does not stop the rest. The method
        /// throws only when there are no occurrences at all.
        /// </summary>
        public static Preparation Prepare(
            PentahedralPreparation.Surface mesh,
            IReadOnlyList<Sondeo> holes,
            string zone,
            GradeField[] fields,
            Parameters settings,
            CancellationToken token = default
        )
        {
            Validate(settings);

            // Requires at least one field, non-blank names, non-negative indexes and names unique
            // ignoring case. The first field is the cutoff element used by Geological.
            if (
                fields.Length == 0
                || fields.Any(f => string.IsNullOrWhiteSpace(f.Name) || f.Index < 0)
                || fields
                    .Select(f => f.Name)
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .Count() != fields.Length
            )
            {
                throw new ArgumentException(
                    "Seleccione el elemento de corte y los elementos numéricos a interpolar, con nombres únicos."
                );
            }

            if (mesh.Faces.Length == 0)
            {
                throw new ArgumentException("Triangulación vacía.");
            }

            var locator = new FaceLocator(mesh, token);
            var intersections = new List<Intersection>();
            // Counts active holes visited so far, giving each Intersection a 1-based HoleNumber.
            int selectedHoles = 0;

            foreach (
                Sondeo h in holes.Where(h => h.Active)
            )
            {
                selectedHoles++;
                int occurrence = 0;

                foreach (
                    SondeoIntervalo z in h.Zonas
                        .Where(z =>
                            SondeoZoneDisplay
                                .Name(z)
                                .Equals(zone, StringComparison.OrdinalIgnoreCase)
                        )
                        .OrderBy(z => z.Desde)
                )
                {
                    token.ThrowIfCancellationRequested();
                    occurrence++;
                    // Ids are 1-based and sequential across all holes, and failed occurrences also
                    // consume an id.
                    int id = intersections.Count + 1;

                    try
                    {
                        var path = new Path(h);
                        double[] depths = path.Depths;

                        // The zone must lie within the trajectory's depth range, with Eps slack at
                        // both ends.
                        if (
                            !double.IsFinite(z.Desde)
                            || !double.IsFinite(z.Hasta)
                            || z.Hasta <= z.Desde
                            || z.Desde < depths[0] - Eps
                            || z.Hasta > depths[^1] + Eps
                        )
                        {
                            throw new ArgumentException("Zona fuera de la trayectoria.");
                        }

                        // Reference point at mid-zone. Interpolate locates each intersection by
                        // this point, and every interval shift is measured from it.
                        double middle = (z.Desde + z.Hasta) / 2;
                        Point3D reference = path.At(middle);
                        var crossings = new List<(double Chainage, Point3D Point, Point3D Normal, Point3D Direction)>();
                        // Clips each trajectory segment to the zone and tests it against the
                        // nearby faces. Face vertices are used in their original coordinates; the
                        // locator's local frame is only for the grid.
                        for (int i = 1; i < path.Points.Length; i++)
                        {
                            double start = Math.Max(z.Desde, depths[i - 1]),
                                finish = Math.Min(z.Hasta, depths[i]);

                            if (finish <= start)
                            {
                                continue;
                            }

                            Point3D u = path.At(start),
                                v = path.At(finish);

                            Point3D direction = Unit(Sub(v, u));

                            foreach (PentahedralPreparation.Face face in locator.Query(u, v))
                            {
                                token.ThrowIfCancellationRequested();

                                Point3D A = mesh.Vertices[face.A],
                                    B = mesh.Vertices[face.B],
                                    C = mesh.Vertices[face.C];

                                Point3D cross = Cross(Sub(B, A), Sub(C, A));

                                if (Length(cross) < Eps)
                                {
                                    continue;
                                }

                                Point3D normal = Unit(cross);
                                // A near-zero denominator means the segment is parallel to the
                                // face plane, so there is no single crossing point.
                                double denominator = Dot(Sub(v, u), normal);

                                if (Math.Abs(denominator) < Eps)
                                {
                                    continue;
                                }

                                // Parameter along u→v where the plane is crossed. A tiny overshoot
                                // is accepted and clamped into [0, 1] for both the point and its
                                // depth.
                                double t = Dot(Sub(A, u), normal) / denominator;

                                if (t < -1e-9 || t > 1 + 1e-9)
                                {
                                    continue;
                                }

                                Point3D p = Add(u, Mul(Sub(v, u), Math.Clamp(t, 0, 1)));

                                // The face plane is hit; the crossing counts only if the point
                                // also lies inside the triangle.
                                if (!Inside(p, A, B, C))
                                {
                                    continue;
                                }

                                // The crossing's depth is interpolated linearly within the clipped
                                // segment, matching how Path.At places points. A crossing on an
                                // edge shared by two faces is recorded twice at the same depth.
                                crossings.Add((
                                    start + (finish - start) * Math.Clamp(t, 0, 1),
                                    p,
                                    normal,
                                    direction
                                ));
                            }
                        }

                        if (crossings.Count == 0)
                        {
                            throw new ArgumentException(
                                "La zona no corta la triangulación seleccionada."
                            );
                        }

                        // Takes the crossing nearest mid-zone. Any other crossing more than 1e-5
                        // away in depth means the zone cuts the surface more than once and is
                        // rejected, while duplicates from shared edges pass.
                        var crossing = crossings
                            .OrderBy(c =>
                                Math.Abs(c.Chainage - middle)
                            )
                            .First();

                        if (crossings.Any(c => Math.Abs(c.Chainage - crossing.Chainage) > 1e-5))
                        {
                            throw new ArgumentException("La misma ocurrencia corta varias veces la superficie; revise la triangulación o separe los intervalos.");
                        }
                        // |normal · direction| is the sine of the angle between the hole and the
                        // surface, and true thickness is along-hole length × sine. A hole at 30°
                        // to the plane gives 0.5, so 4 m along-hole is 2 m true.
                        double sine = Math.Abs(Dot(crossing.Normal, crossing.Direction));

                        // Too small a sine would blow up the divisions by sine below.
                        if (sine < 1e-5)
                        {
                            throw new ArgumentException(
                                "Intersección casi paralela a la capa; no se puede calcular la potencia real."
                            );
                        }

                        // Minimum widens geo to MinimumThickness / sine along-hole, then dig adds
                        // Overbreak / sine on each side. With sine 0.5, thickness 2 becomes 4 m
                        // and overbreak 0.25 becomes 0.5 m per side. Dig may extend beyond the
                        // zone, where Metal finds no samples.
                        Sample[] samples = Samples(
                            h,
                            z.Desde,
                            z.Hasta,
                            fields
                        );
                        (double From, double To) geo = Geological(
                            samples,
                            sine,
                            settings
                        );
                        (double From, double To) real = Minimum(
                            samples,
                            geo,
                            settings.MinimumThickness / sine
                        );
                        (double From, double To) dig = (
                            real.From - settings.Overbreak / sine,
                            real.To + settings.Overbreak / sine
                        );

                        // Builds the three intervals as categories 1 (geological), 2 (minimum) and
                        // 3 (overbreak). Each carries its apparent length, true thickness and
                        // per-field average grade, plus start, end and centre points and the
                        // centre's offset from the reference.
                        var traceIntervals = new[] { geo, real, dig }
                            .Select((span, index) =>
                            {
                                double length = span.To - span.From;
                                Point3D start = path.At(span.From),
                                    end = path.At(span.To),
                                    traceCenter = path.At((span.From + span.To) / 2);

                                return new Interval(
                                    index + 1,
                                    span.From,
                                    span.To,
                                    length,
                                    length * sine,
                                    Enumerable
                                        .Range(0, fields.Length)
                                        .Select(f =>
                                            Metal(
                                                samples,
                                                span.From,
                                                span.To,
                                                f
                                            ) / length
                                        )
                                        .ToArray(),
                                    start,
                                    end,
                                    traceCenter,
                                    Sub(traceCenter, reference)
                                );
                            })
                            .ToArray();

                        intersections.Add(
                            new Intersection(
                                id,
                                selectedHoles,
                                h.Id,
                                h.Nombre,
                                occurrence,
                                z.Desde,
                                z.Hasta,
                                Math.Asin(sine) * 180 / Math.PI,
                                reference,
                                crossing.Point,
                                crossing.Normal,
                                traceIntervals,
                                ""
                            )
                        );
                    }
                    catch (ArgumentException e)
                    {
                        // A failed occurrence keeps its identity and message but has no intervals;
                        // Interpolate skips it by requiring exactly three intervals.
                        intersections.Add(
                            new Intersection(
                                id,
                                selectedHoles,
                                h.Id,
                                h.Nombre,
                                occurrence,
                                z.Desde,
                                z.Hasta,
                                0,
                                default,
                                default,
                                default,
                                [],
                                e.Message
                            )
                        );
                    }
                }
            }

            if (intersections.Count == 0)
            {
                throw new ArgumentException(
                    "No hay intersecciones con la zona seleccionada."
                );
            }

            return new Preparation(mesh, zone, fields, settings, [.. intersections]);
        }

        /// <summary>
        /// Barycentric point-in-triangle test from dot products, where d is the Gram determinant of
        /// the two edges. Degenerate triangles give d ≤ 0 and fail. The 1e-8 slack accepts points
        /// on edges, which is how one crossing can match two adjacent faces.
        /// </summary>
        private static bool Inside(Point3D p, Point3D a, Point3D b, Point3D c)
        {
            Point3D v0 = Sub(b, a),
                v1 = Sub(c, a),
                v2 = Sub(p, a);
            double d00 = Dot(v0, v0),
                d01 = Dot(v0, v1),
                d11 = Dot(v1, v1),
                d20 = Dot(v2, v0),
                d21 = Dot(v2, v1),
                d = d00 * d11 - d01 * d01;

            if (d <= 0)
            {
                return false;
            }

            double v = (d11 * d20 - d01 * d21) / d,
                w = (d00 * d21 - d01 * d20) / d;
            return v >= -1e-8 && w >= -1e-8 && v + w <= 1 + 1e-8;
        }

        /// <summary>
        /// Category follows the order Prepare builds: 1 geological, 2 minimum, 3 overbreak.
        /// TrueThickness is Apparent × sine, and Shift is Center minus the intersection's
        /// Reference.
        /// </summary>
        public sealed record Interval(
            int Category,
            double From,
            double To,
            double Apparent,
            double TrueThickness,
            double[] Grades,
            Point3D Start,
            Point3D End,
            Point3D Center,
            Point3D Shift
        );

        /// <summary>
        /// Diagnostic is empty on success. On failure it holds the error message, Intervals is
        /// empty and the points are default.
        /// </summary>
        public sealed record Intersection(
            int Id,
            int HoleNumber,
            string HoleId,
            string HoleName,
            int Occurrence,
            double ZoneFrom,
            double ZoneTo,
            double Angle,
            Point3D Reference,
            Point3D Cut,
            Point3D Normal,
            Interval[] Intervals,
            string Diagnostic
        );

        public sealed record Preparation(
            PentahedralPreparation.Surface Mesh,
            string Zone,
            GradeField[] Fields,
            Parameters Settings,
            Intersection[] Intersections
        );

        /// <summary>
        /// One row per vertex and contributing intersection. Spread is the vertex's spread over all
        /// intersections within the radius, repeated on each of its rows.
        /// </summary>
        public sealed record Contribution(
            int IntersectionId,
            int Vertex,
            double Distance,
            double Spread,
            double Weight,
            double PositionWeight
        );

        /// <summary>
        /// Confidence is the 1-based category the vertex met, or 0 if none. Without contributors
        /// Calculated is false, thickness is 0, grades are zeros and the shift is zero.
        /// </summary>
        public sealed record VertexResult(
            bool Calculated,
            int Confidence,
            double Thickness,
            double[] Grades,
            Point3D Position,
            Point3D Shift
        );

        /// <summary>
        /// Category here is the interval kind, 1 to 3, that produced this displaced mesh, not a
        /// vertex confidence level.
        /// </summary>
        public sealed record Variant(
            int Category,
            PentahedralPreparation.Surface Mesh,
            Point3D[] Normals,
            int[] NormalCounts,
            double[] Areas,
            VertexResult[] Vertices
        );

        public sealed record Result(
            Preparation Source,
            Contribution[] Contributions,
            Variant[] Variants
        );

        /// <summary>
        /// Interpolates each valid intersection's three intervals onto every vertex of the surface.
        /// Distances are measured in the surface frame's local XY.
        /// </summary>
        public static Result Interpolate(
            Preparation source,
            CancellationToken token = default
        )
        {
            Parameters p = source.Settings;
            Validate(p);

            // Only intersections with all three intervals take part; failed occurrences are
            // dropped.
            Intersection[] intersections = source
                .Intersections.Where(i => i.Intervals.Length == 3)
                .ToArray();

            if (intersections.Length == 0)
            {
                throw new ArgumentException(
                    "No hay intersecciones válidas para interpolar."
                );
            }

            PentahedralPreparation.Frame frame = source.Mesh.Coordinates;
            Point3D[] local = intersections
                .Select(i => frame.Local(i.Reference))
                .ToArray();

            // Hashes a point into square buckets of side Radius; Math.Floor keeps negative
            // coordinates in the right bucket, so X = −0.5 with radius 100 gives −1.
            static (long X, long Y) Cell(Point3D q, Parameters p)
            {
                return (
                    (long)Math.Floor(q.X / p.Radius),
                    (long)Math.Floor(q.Y / p.Radius)
                );
            }

            var buckets = new Dictionary<(long, long), List<int>>();

            for (int i = 0; i < local.Length; i++)
            {
                (long, long) key = Cell(local[i], p);
                if (!buckets.TryGetValue(key, out List<int>? l))
                {
                    buckets[key] = l = [];
                }

                l.Add(i);
            }

            VertexResult[][] byCategory = [.. Enumerable
                .Range(0, 3)
                .Select(_ => new VertexResult[source.Mesh.Vertices.Length])];

            var contributions = new List<Contribution>();

            for (int v = 0; v < source.Mesh.Vertices.Length; v++)
            {
                token.ThrowIfCancellationRequested();

                Point3D vertex = source.Mesh.Vertices[v];
                Point3D q = frame.Local(vertex);
                (long X, long Y) cell = Cell(q, p);
                var nearby = new List<int>();

                // Because buckets are Radius wide, every reference within Radius of the vertex
                // lies in the 3×3 block around its bucket. The exact distance filter follows.
                for (int dx = -1; dx <= 1; dx++)
                    for (int dy = -1; dy <= 1; dy++)
                    {
                        if (
                            buckets.TryGetValue(
                                (cell.X + dx, cell.Y + dy),
                                out List<int>? l
                            )
                        )
                        {
                            nearby.AddRange(l);
                        }
                    }

                (int Index, double Distance)[] all = [.. nearby.Select(i => (i, Distance: Math.Sqrt(Math.Pow(local[i].X - q.X, 2) + Math.Pow(local[i].Y - q.Y, 2)))).Where(c => c.Distance <= p.Radius)];

                // Sorts the bearings of the given references around the vertex into [0, 360). For
                // each bearing it finds the neighbours of its opposite by binary search, wrapping
                // at both ends, and keeps the largest circular separation seen, capped at 180.
                // Fewer than two references give 0. For example, bearings 0 and 90 give 90, and
                // bearings 10 and 190 give 180.
                double Spread(IEnumerable<int> indices)
                {
                    double[] angles = [.. indices.Select(i => ((Math.Atan2(local[i].Y - q.Y, local[i].X - q.X) * 180 / Math.PI) + 360) % 360).Order()];
                    double spread = 0;

                    if (angles.Length >= 2)
                    {
                        foreach (double angle in angles)
                        {
                            double opposite = (angle + 180) % 360;
                            int at = Array.BinarySearch(angles, opposite);

                            if (at < 0)
                            {
                                at = ~at;
                            }

                            foreach (int j in new[] { at % angles.Length, (at - 1 + angles.Length) % angles.Length })
                            {
                                double difference = Math.Abs(angle - angles[j]);
                                spread = Math.Max(spread, Math.Min(difference, 360 - difference));
                            }
                        }
                    }

                    return spread;
                }

                // Categories are tried in array order, so with rising radii the first one met
                // wins. Zero means none was met.
                int chosen = 0;

                for (int c = 0; c < p.Categories.Length; c++)
                {
                    Category category = p.Categories[c];
                    (int Index, double Distance)[] qualified = [.. all.Where(i => i.Distance <= category.Radius)];

                    if (qualified.Length >= category.MinimumIntersections)
                    {
                        if (Spread(qualified.Select(i => i.Index)) + Eps >= category.MinimumSpread)
                        {
                            chosen = c + 1;
                            break;
                        }
                    }
                }

                // With any reference at the vertex, only those exact references are used, with
                // equal weights. Otherwise the weights are (min distance / distance)^power
                // normalised to sum 1, so raw values stay in (0, 1]. Distances 10 and 20 with
                // power 2 give raw 1 and 0.25, then weights 0.8 and 0.2.
                static double[] Weights(
                    (int Index, double Distance)[] used,
                    (int Index, double Distance)[] exact,
                    PentahedralCalculation.Parameters p
                )
                {
                    if (used.Length == 0)
                    {
                        return [];
                    }
                    if (exact.Length != 0)
                    {
                        return [.. used.Select(_ => 1d / used.Length)];
                    }
                    double min = used.Min(c => c.Distance);
                    double[] raw = [.. used.Select(c => Math.Pow(min / c.Distance, p.Power))];
                    double sum = raw.Sum(); return [.. raw.Select(w => w / sum)];
                }
                (int Index, double Distance)[] exact = [.. all.Where(c => c.Distance <= 1e-7)], contributing = exact.Length != 0 ? exact : all;
                // Position weights reuse the same rule through a copy of the settings whose Power
                // is PositionPower.
                double[]
                    weights = Weights(contributing, exact, p),
                    positionWeights = Weights(contributing, exact, p with
                    {
                        Power = p.PositionPower
                    });
                double vertexSpread = Spread(all.Select(c => c.Index));

                for (int k = 0; k < contributing.Length; k++)
                {
                    contributions.Add(
                        new Contribution(
                            intersections[contributing[k].Index].Id,
                            v,
                            contributing[k].Distance,
                            vertexSpread,
                            weights[k],
                            positionWeights[k]
                        )
                    );
                }

                // For each interval kind, thickness is the weighted true thickness, and each grade
                // is the weighted grade × thickness divided by that thickness. Weights 0.8 and 0.2
                // on thicknesses 2 and 4 with grades 1 and 3 give thickness 2.4 and grade (1.6 +
                // 2.4) / 2.4 ≈ 1.67.
                for (int c = 0; c < 3; c++)
                {
                    double[] w = [.. contributing.Select(i => intersections[i.Index].Intervals[c].TrueThickness)];
                    double[] g = [.. Enumerable
                        .Range(0, source.Fields.Length)
                        .Select(f =>
                            contributing
                                .Select(
                                    (i, k) =>
                                        intersections[i.Index].Intervals[c].Grades[f]
                                        * intersections[i.Index].Intervals[c].TrueThickness
                                        * weights[k]
                                )
                                .Sum()
                        )];
                    double thickness = contributing
                        .Select((i, k) => w[k] * weights[k])
                        .Sum();

                    // With zero thickness the grade sums stay as computed, which avoids dividing
                    // by zero.
                    if (thickness > 0)
                    {
                        for (int f = 0; f < g.Length; f++)
                        {
                            g[f] /= thickness;
                        }
                    }

                    // The shift is the position-weighted mean of the interval-centre offsets, and
                    // it moves the vertex. With no contributors it stays zero.
                    Point3D shift = new(0, 0, 0);

                    for (int k = 0; k < contributing.Length; k++)
                    {
                        shift = Add(shift, Mul(intersections[contributing[k].Index].Intervals[c].Shift, positionWeights[k]));
                    }

                    byCategory[c][v] = new VertexResult(
                        contributing.Length != 0,
                        chosen,
                        thickness,
                        g,
                        Add(vertex, shift),
                        shift
                    );
                }
            }

            // For each interval kind, copies the mesh with the moved vertices and the same faces,
            // then computes unit normals and face areas on it.
            Variant[] variants = [.. byCategory
                .Select((vertices, k) =>
                {
                    var representation = source.Mesh with
                    {
                        Vertices = [.. vertices.Select(v => v.Position)],
                    };

                    (Point3D[] normals, int[] counts, double[] areas) =
                        Geometry(
                            representation,
                            true
                        );
                    return new Variant(
                        k + 1,
                        representation,
                        normals,
                        counts,
                        areas,
                        vertices
                    );
                })];

            return new Result(
                source,
                [.. contributions],
                variants
            );
        }

        /// <summary>
        /// Face areas are half the cross-product length. Faces at or below Eps are skipped, keeping
        /// area 0 and adding no normal. Each face normal is flipped to lie on the same side as the
        /// frame's normal before being summed into its three vertices. Sums are then made unit
        /// length or averaged by count, and vertices in no valid face keep their initial normal
        /// with count 0.
        /// </summary>
        public static (
            Point3D[] Normals,
            int[] Counts,
            double[] Areas
        ) Geometry(
            PentahedralPreparation.Surface mesh,
            bool normalize = false
        )
        {
            var normals = new Point3D[mesh.Vertices.Length];
            int[] counts = new int[normals.Length];
            double[] areas = new double[mesh.Faces.Length];

            for (int f = 0; f < mesh.Faces.Length; f++)
            {
                PentahedralPreparation.Face face = mesh.Faces[f];

                Point3D cross = Cross(
                    Sub(
                        mesh.Vertices[face.B],
                        mesh.Vertices[face.A]
                    ),
                    Sub(
                        mesh.Vertices[face.C],
                        mesh.Vertices[face.A]
                    )
                );

                double length = Length(cross);

                if (length <= Eps)
                {
                    continue;
                }

                areas[f] = length / 2;
                Point3D n = Mul(cross, 1 / length);

                if (Dot(n, mesh.Coordinates.Normal) < 0)
                {
                    n = Mul(n, -1);
                }

                foreach (int v in new[] { face.A, face.B, face.C })
                {
                    normals[v] = Add(normals[v], n);
                    counts[v]++;
                }
            }

            for (int v = 0; v < normals.Length; v++)
            {
                if (counts[v] > 0)
                {
                    normals[v] = normalize
                        ? Unit(normals[v])
                        : Mul(normals[v], 1.0 / counts[v]);
                }
            }

            return (normals, counts, areas);
        }
    }
}
