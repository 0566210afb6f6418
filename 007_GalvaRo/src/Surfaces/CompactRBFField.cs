/*
 * Fits a compact-support radial-basis field to implicit control points and evaluates it at query
 * points. The constructor either hands the whole job to a local-ellipsoid field, or maps the
 * controls into a frame where the kernel radius is one. It then buckets them in a unit hash grid
 * and derives a target value for each control from its kind and its nearest-contact distance. It
 * assembles a sparse kernel matrix and solves for weights, by dense Cholesky when the system is
 * small or by conjugate gradient otherwise, then checks the fit against the targets. Evaluation
 * sums kernels over the 27 surrounding cells, offset by -1. FitStationary retries construction
 * with regularization shrunk ten-fold each time.
 */
using GalvaRo.Blocks;
using GarmeRen;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace GalvaRo.Surfaces
{
    /// <summary>Compact-support radial-basis field backed by a 3D hash grid.</summary>
    public sealed class CompactRbfField
    {
        /// <summary>
        /// Origin, axes and radii define the affine map used by Transform. Every stored position
        /// and every query passes through it.
        /// </summary>
        private readonly Point3D origin;
        private readonly Point3D[] axes;
        private readonly double[] radii;
        /// <summary>
        /// Control positions in the transformed frame, indexed like the controls. These and the
        /// weights stay empty when the local field is in use.
        /// </summary>
        private readonly Point3D[] positions = Array.Empty<Point3D>();
        private readonly double[] weights = Array.Empty<double>();
        /// <summary>
        /// Maps each unit grid cell to the indices of the controls whose transformed positions fall
        /// in it. Because the kernel radius is one, every control within reach of a point lies in
        /// the 3x3x3 block of cells around it.
        /// </summary>
        private readonly Dictionary<(long, long, long), List<int>> cells = new Dictionary<(long, long, long), List<int>>();
        /// <summary>Gets the deterministic local ellipsoids used by the optional local anisotropy path.</summary>
        public IReadOnlyList<ImplicitLocalEllipsoid> LocalEllipsoids => local?.Active ?? Array.Empty<ImplicitLocalEllipsoid>();
        /// <summary>
        /// When non-null, all evaluation is delegated to it, and the grid, positions and weights
        /// are never filled.
        /// </summary>
        private readonly LocalEllipsoidField local;
        /// <summary>Gets the maximum observation residual for extracted fit.</summary>
        public double Residual { get; }
        /// <summary>Gets the stationary diagonal regularization used, including an accepted positive-floor rebuild.</summary>
        public double RegularizationUsed { get; }
        /// <summary>Gets the general-purpose positive-floor regularization used by a local base field.</summary>
        public double GeneralRegularizationUsed { get; }
        /// <summary>Builds the field by a dense Cholesky or conjugate-gradient solve.</summary>
        public CompactRbfField(IReadOnlyList<ImplicitControl> controls, LithologyModelParameters options, double regularization = 1e-5, CancellationToken cancellation = default, IProgress<ImplicitModelProgress> progress = null, IReadOnlyList<ImplicitLocalEllipsoid> localEllipsoids = null)
        {
            // Regularization must be finite and within [1e-9, 0.1], and at least one control is
            // required.
            if (controls.Count == 0 || !double.IsFinite(regularization) || regularization < 1e-9 || regularization > .1) throw new ArgumentException("InvalidImplicitControl");
            // Both regularization values start as the requested one. Only the local path replaces
            // them.
            GeneralRegularizationUsed = RegularizationUsed = regularization;
            origin = new Point3D(options.MinX, options.MinY, options.MinZ); axes = options.Axes(); radii = options.Radii();
            // Radii divide coordinates in Transform, so zero, tiny or non-finite radii are
            // rejected here.
            if (radii.Any(r => !double.IsFinite(r) || r < 1e-9)) throw new ArgumentException("InvalidParameters");
            var reporter = new ImplicitProgressReporter(null, progress);
            if (options.UseLocalEllipsoids && localEllipsoids != null && localEllipsoids.Count > 0)
            {
                // If Create returns null, construction falls through to the stationary fit below.
                local = LocalEllipsoidField.Create(controls, options, localEllipsoids, regularization, cancellation, progress);
                if (local != null) { Residual = local.Residual; RegularizationUsed = local.RegularizationUsed; GeneralRegularizationUsed = local.GeneralRegularizationUsed; return; }
            }
            reporter.Report(new ImplicitModelProgress(ImplicitModelStage.PreparingField, 0, 0, double.NaN));
            positions = new Point3D[controls.Count];
            for (int i = 0; i < controls.Count; i++)
            {
                // Confidence must lie in (0, 1], because it later divides the diagonal
                // regularization.
                if (!Enum.IsDefined(controls[i].Kind) || !double.IsFinite(controls[i].Confidence) || controls[i].Confidence <= 0 || controls[i].Confidence > 1) throw new ArgumentException("InvalidImplicitControl");
                cancellation.ThrowIfCancellationRequested();
                positions[i] = Transform(controls[i].Position); var c = Cell(positions[i]);
                if (!cells.TryGetValue(c, out var list)) cells.Add(c, list = new List<int>());
                // Progress runs from 0 to 5 over this loop. For example, with 200 controls,
                // control 100 reports 5*100/200 = 2.
                list.Add(i); reporter.Report(new ImplicitModelProgress(ImplicitModelStage.PreparingField, (int)(5L * (i + 1) / controls.Count), 0, double.NaN));
            }
            var contacts = Enumerable.Range(0, controls.Count).Where(i => controls[i].Kind == ImplicitControlKind.Contact).ToHashSet();
            var distances = new double[controls.Count];
            for (int i = 0; i < controls.Count; i++)
            {
                cancellation.ThrowIfCancellationRequested();
                // The distance starts at 1, the kernel radius, so the scale factor is capped at 1
                // in transformed units. Contacts and unscaled controls keep exactly 1.
                double d = 1;
                if (controls[i].ScaleByContactDistance && controls[i].Kind != ImplicitControlKind.Contact)
                    foreach (var j in Neighbours(positions[i]))
                    {
                        // A contact is counted when this control is soft or the contact is hard,
                        // so a full-confidence control only measures to full-confidence contacts.
                        if (contacts.Contains(j) && (controls[i].Confidence < 1 || controls[j].Confidence >= 1))
                        {
                            var pa = positions[i]; var pb = positions[j];
                            double ex = pa.X - pb.X, ey = pa.Y - pb.Y, ez = pa.Z - pb.Z;
                            d = Math.Min(d, Math.Sqrt(ex * ex + ey * ey + ez * ez));
                        }
                    }
                // The numeric value of Kind scales and signs the target. The sign check after
                // solving relies on this.
                distances[i] = (int)controls[i].Kind * d;
                reporter.Report(new ImplicitModelProgress(ImplicitModelStage.PreparingField, 5 + (int)(10L * (i + 1) / controls.Count), 0, double.NaN));
            }

            // Build the sparse stationary operator once. This avoids a dense matrix.
            var rows = new List<(int J, double V)>[positions.Length];
            // Caps the total number of non-zero matrix entries by the memory budget. Exceeding it
            // aborts with ImplicitTooDense.
            long pairs = 0, capacity = LithologyModelMemory.BudgetBytes() / 32; // int + double + row overhead.
            for (int i = 0; i < positions.Length; i++)
            {
                cancellation.ThrowIfCancellationRequested();
                var row = new List<(int, double)>(); rows[i] = row;
                foreach (var j in Neighbours(positions[i]))
                {
                    var value = Kernel(positions[i], positions[j]);
                    // Entries at distance one or more are zero and are left out to keep the rows
                    // sparse. The diagonal is always kept, since Kernel(p, p) is 1.
                    if (value <= 0) continue;
                    if (++pairs > capacity) throw new ArgumentException("ImplicitTooDense");
                    // The diagonal gets regularization divided by confidence, so softer controls
                    // are smoothed more. For example, 1e-5 at confidence 0.5 adds 2e-5. The kernel
                    // and the neighbour relation are both symmetric, which the Cholesky and CG
                    // solves require.
                    row.Add((j, value + (i == j ? regularization / controls[i].Confidence : 0)));
                }
                reporter.Report(new ImplicitModelProgress(ImplicitModelStage.PreparingField, 15 + (int)(25L * (i + 1) / positions.Length), 0, double.NaN));
            }

            // Sparse CG solves K*w = 1 + distance. Kernel sparsity and the checked pair capacity prevent a dense workspace.
            int n = positions.Length; weights = new double[n]; double[] residual = new double[n], direction = new double[n], op = new double[n];
            for (int i = 0; i < n; i++)
            {
                // Weights start at zero, so the initial residual equals the right-hand side 1 +
                // distance, and the first search direction is that residual.
                residual[i] = direction[i] = 1 + distances[i];
            }
            double r0 = residual.Sum(v => v * v), rTr = r0;
            // Scale is at least 1, so the relative residual never divides by a near-zero norm. A
            // zero right-hand side is already solved by zero weights.
            double scale = Math.Max(r0, 1); bool solved = r0 == 0;
            reporter.Report(new ImplicitModelProgress(ImplicitModelStage.FittingField, 40, 0, double.NaN));

            // Dense Cholesky solve for small systems that fit in the memory budget.
            if (!solved && n <= 1024 && (long)n * n * 16 < LithologyModelMemory.BudgetBytes())
            {
                var L = new double[n * n];
                // Copies the sparse rows into a dense matrix. The Cholesky factor then overwrites
                // its lower triangle in place.
                for (int i = 0; i < n; i++) foreach (var entry in rows[i]) L[i * n + entry.J] = entry.V;
                for (int i = 0; i < n; i++)
                {
                    cancellation.ThrowIfCancellationRequested();
                    for (int j = 0; j <= i; j++)
                    {
                        double s = L[i * n + j];
                        for (int k = 0; k < j; k++) s -= L[i * n + k] * L[j * n + k];
                        // A non-positive or non-finite pivot means the matrix is not positive
                        // definite, and the fit fails instead of taking a square root of it.
                        if (i == j) { if (s <= 0 || !double.IsFinite(s)) throw new ArgumentException("ImplicitFitFailed"); L[i * n + j] = Math.Sqrt(s); } else L[i * n + j] = s / L[j * n + j];
                    }

                    // The cubic maps the Cholesky work done through row i, which grows roughly
                    // with i cubed, onto the 40 to 88 progress range.
                    reporter.Report(new ImplicitModelProgress(ImplicitModelStage.FittingField, 40 + (int)(48 * Math.Pow((double)(i + 1) / n, 3)), 0, double.NaN));
                }
                // Forward substitution solves L y = b into weights. Only the lower triangle is
                // read, so stale upper entries from the copy do not matter.
                for (int i = 0; i < n; ++i) { double v = residual[i]; for (int j = 0; j < i; ++j) { v -= L[i * n + j] * weights[j]; } weights[i] = v / L[i * n + i]; }
                // Backward substitution solves the transpose of L against y in place, reading
                // column i of L as row entries L[j, i].
                for (int i = n - 1; i >= 0; --i) { double v = weights[i]; for (int j = i + 1; j < n; ++j) { v -= L[j * n + i] * weights[j]; } weights[i] = v / L[i * n + i]; }
                solved = true;
            }
            // The iteration cap is min(10000, max(100, 10n)). For example, n = 50 gives 500
            // iterations and n = 5000 gives 10000.
            for (int it = 0; !solved && it < Math.Min(10000L, Math.Max(100L, n * 10L)); it++)
            {
                cancellation.ThrowIfCancellationRequested();
                // Computes op = K * direction using the sparse rows.
                for (int i = 0; i < n; i++) { double sum = 0; foreach (var entry in rows[i]) sum += entry.V * direction[entry.J]; op[i] = sum; }
                // A non-positive curvature d^T K d means the matrix is not positive definite.
                // Breaking leaves solved false, so the constructor throws below.
                double denominator = 0; for (int i = 0; i < n; i++) denominator += direction[i] * op[i]; if (denominator <= 0 || !double.IsFinite(denominator)) break;
                double alpha = rTr / denominator;
                double nextR = 0; for (int i = 0; i < n; i++) { weights[i] += alpha * direction[i]; residual[i] -= alpha * op[i]; nextR += residual[i] * residual[i]; }
                // Maps the relative residual onto progress logarithmically: 1 maps to 0 and 1e-9
                // maps to 1.
                double relative = Math.Sqrt(nextR / scale); var progressValue = Math.Clamp(-Math.Log10(Math.Max(relative, 1e-300)) / 9, 0, 1);
                reporter.Report(new ImplicitModelProgress(ImplicitModelStage.FittingField, Math.Min(89, 40 + (int)(50 * progressValue)), it + 1, relative));
                // Stops once the relative residual, sqrt(nextR / scale), drops below 1e-9.
                if (nextR < scale * 1e-18) { solved = true; break; }
                double beta = nextR / rTr; for (int i = 0; i < n; i++) { direction[i] = residual[i] + beta * direction[i]; }
                rTr = nextR;
            }
            // Reports the last relative residual in the exception data.
            if (!solved) throw new ArgumentException("ImplicitFitFailed") { Data = { ["Reason"] = "Convergence", ["RelativeResidual"] = Math.Sqrt(rTr / scale) } };
            double max = 0;
            // The sign check below runs only when some control has confidence below one.
            bool hasConflict = controls.Any(c => c.Confidence < 1);
            reporter.Report(new ImplicitModelProgress(ImplicitModelStage.CheckingField, 90, 0, double.NaN));
            for (int i = 0; i < n; i++)
            {
                cancellation.ThrowIfCancellationRequested();
                // A hard, non-contact control must evaluate with the same sign as its kind.
                // Otherwise the soft data conflict with it.
                var value = Evaluate(controls[i].Position); if (hasConflict && controls[i].Confidence >= 1 && controls[i].Kind != ImplicitControlKind.Contact && value * (int)controls[i].Kind <= 0) throw new ArgumentException("ImplicitLinkDataConflict");
                // Evaluate returns -1 plus the kernel sum, and the solve targeted 1 + distance, so
                // at a control the value should equal distances[i]. Only hard controls count
                // toward the maximum.
                var residualValue = Math.Abs(value - distances[i]); if (!double.IsFinite(residualValue)) throw new ArgumentException("ImplicitFitFailed"); if (controls[i].Confidence >= 1) max = Math.Max(max, residualValue);
                reporter.Report(new ImplicitModelProgress(ImplicitModelStage.CheckingField, 90 + (int)(9L * (i + 1) / n), 0, double.NaN));
            }
            // The residual is stored before the check, and any hard residual above 0.2 rejects the
            // fit.
            Residual = max; if (!double.IsFinite(max) || max > .2) throw new ArgumentException("ImplicitFitFailed") { Data = { ["Reason"] = "ObservationResidual", ["MaximumResidual"] = max } };
            reporter.Report(new ImplicitModelProgress(ImplicitModelStage.CheckingField, 100, 0, double.NaN));
        }

        /// <summary>
        /// Passes no local ellipsoids, so every attempt takes the stationary path. Each retry
        /// divides lambda by ten, down to a floor of 1e-9.
        /// </summary>
        internal static CompactRbfField FitStationary(IReadOnlyList<ImplicitControl> controls, LithologyModelParameters options, double regularization, bool adjust, CancellationToken token, IProgress<ImplicitModelProgress> progress)
        {
            double lambda = regularization;
            while (true)
            {
                token.ThrowIfCancellationRequested();
                try
                {
                    var result = new CompactRbfField(controls, options, lambda, token, progress);
                    // Returns when no adjustment is asked for, when no hard non-contact control
                    // has the wrong sign, or when lambda has reached the floor.
                    if (!adjust || !controls.Any(c => c.Confidence >= 1 && c.Kind != ImplicitControlKind.Contact && result.EvaluateAdaptive(c.Position) * (int)c.Kind <= 0) || lambda <= 1e-9) return result;
                }
                catch (ArgumentException e) when (adjust && lambda > 1e-9 && (e.Message == "ImplicitFitFailed" || e.Message == "ImplicitLinkDataConflict")) { }
                // Only fit failures and link conflicts are retried. At the floor, the exception
                // propagates to the caller.
                lambda = Math.Max(1e-9, lambda * .1);
            }
        }

        /// <summary>
        /// Projects the offset from the origin onto each axis and divides by that axis radius, so
        /// the unit sphere here corresponds to the ellipsoid in world space.
        /// </summary>
        private Point3D Transform(Point3D p)
        {
            double dx = p.X - origin.X, dy = p.Y - origin.Y, dz = p.Z - origin.Z;
            var transformed = new Point3D((dx * axes[0].X + dy * axes[0].Y + dz * axes[0].Z) / radii[0],
                (dx * axes[1].X + dy * axes[1].Y + dz * axes[1].Z) / radii[1],
                (dx * axes[2].X + dy * axes[2].Y + dz * axes[2].Z) / radii[2]);
            if (!double.IsFinite(transformed.X) || !double.IsFinite(transformed.Y) || !double.IsFinite(transformed.Z)) throw new ArgumentException("InvalidImplicitControl");
            return transformed;
        }
        private static (long, long, long) Cell(Point3D p)
        {
            // Bounds coordinates so that Math.Floor fits in a long.
            if (Math.Max(Math.Abs(p.X), Math.Max(Math.Abs(p.Y), Math.Abs(p.Z))) > 1e15) throw new ArgumentException("InvalidParameters");
            return ((long)Math.Floor(p.X), (long)Math.Floor(p.Y), (long)Math.Floor(p.Z));
        }
        /// <summary>
        /// Yields every control in the 3x3x3 block of cells around p. This covers all controls
        /// within kernel range, plus some beyond it whose kernel is zero.
        /// </summary>
        private IEnumerable<int> Neighbours(Point3D p)
        {
            var c = Cell(p);
            for (int dx = -1; dx <= 1; dx++) for (int dy = -1; dy <= 1; dy++) for (int dz = -1; dz <= 1; dz++)
                    if (cells.TryGetValue((c.Item1 + dx, c.Item2 + dy, c.Item3 + dz), out var list)) foreach (var i in list) yield return i;
        }
        private static double Kernel(Point3D a, Point3D b)
        {
            double dx = a.X - b.X, dy = a.Y - b.Y, dz = a.Z - b.Z;
            // The kernel is zero for r >= 1 and 1 at r = 0. For example, r = 0.5 gives 0.5^4 * 3 =
            // 0.1875.
            var r = Math.Sqrt(dx * dx + dy * dy + dz * dz); if (r >= 1) return 0; var t = 1 - r; return t * t * t * t * (4 * r + 1);
        }
        /// <summary>Evaluates one query coordinate.</summary>
        public double Evaluate(Point3D p)
        {
            // Evaluation goes through the local field whenever one was built.
            if (local != null) return local.Evaluate(p);
            var x = Transform(p); double value = -1;
            foreach (var i in Neighbours(x)) value += weights[i] * Kernel(x, positions[i]);
            return value;
        }
        /// <summary>Evaluates one query coordinate by walking the neighbouring cells directly.</summary>
        internal double EvaluateAdaptive(Point3D p)
        {
            // Computes the same sum as Evaluate without the iterator, over the same 27 cells.
            if (local != null) return local.Evaluate(p);
            var x = Transform(p); var center = Cell(x); double value = -1;
            for (int dx = -1; dx <= 1; dx++) for (int dy = -1; dy <= 1; dy++) for (int dz = -1; dz <= 1; dz++)
                    if (cells.TryGetValue((center.Item1 + dx, center.Item2 + dy, center.Item3 + dz), out var list)) for (int k = 0; k < list.Count; k++) { int i = list[k]; value += weights[i] * Kernel(x, positions[i]); }
            return value;
        }
    }

    /// <summary>Persistent endpoint/path/thickness constraint between two mapped lithological intervals.</summary>
    public sealed record ImplicitIntervalLink(LithologySegment First, double FirstFraction, LithologySegment Second, double SecondFraction, double Thickness)
    {
        /// <summary>Gets an optional local range.</summary>
        public double? LocalRange { get; init; }
        /// <summary>Returns a copy with the given local range.</summary>
        public ImplicitIntervalLink WithLocalRange(double range) => this with { LocalRange = range };
        /// <summary>Gets the optional fixed path on the first interval.</summary>
        public Point3D[] FirstPath { get; init; }
        /// <summary>Gets the optional fixed path on the second interval.</summary>
        public Point3D[] SecondPath { get; init; }
        /// <summary>Gets a true geological contact of the first segment at the path start.</summary>
        public bool FirstStartContact { get; init; } = true;
        /// <summary>Gets a true geological contact of the first segment at the path end.</summary>
        public bool FirstEndContact { get; init; } = true;
        /// <summary>Gets a true geological contact of the second segment at the path start.</summary>
        public bool SecondStartContact { get; init; } = true;
        /// <summary>Gets a true geological contact of the second segment at the path end.</summary>
        public bool SecondEndContact { get; init; } = true;
        /// <summary>Gets the midpoint traversed by the first path.</summary>
        public Point3D Start => ImplicitIntervalLinks.PathPoint(FirstPath ?? new[] { First.A, First.B }, .5);
        /// <summary>Gets the midpoint traversed by the second path.</summary>
        public Point3D End => ImplicitIntervalLinks.PathPoint(SecondPath ?? new[] { Second.A, Second.B }, .5);
    }
}
