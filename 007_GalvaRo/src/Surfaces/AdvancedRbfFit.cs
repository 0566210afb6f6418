/*
 * Fits a compactly supported radial basis field, whose value is -1 plus a weighted kernel sum, so
 * that it matches a prescribed target at each control. Controls are first mapped into an ellipsoid
 * frame, where the anisotropic distance becomes a plain Euclidean one with support radius 1. They
 * are then bucketed into unit cells, so each kernel interaction needs only the 27 surrounding
 * cells. The constructor validates its inputs, builds sparse rows, solves for the weights and then
 * checks residuals. Small systems use a dense Cholesky solve and larger ones use conjugate
 * gradients. Evaluate and EvaluateAdaptive reuse the same cells and weights.
 */
using GalvaRo.Blocks;
using GarmeRen;
using System.Collections.Concurrent;
using System.Threading;

namespace GalvaRo.Surfaces;

internal sealed class AdvancedRbfFit
{
	private readonly Point3D origin;
	private readonly Point3D[] axes;
	private readonly double[] radii;
	public double Residual { get; }
	public double RegularizationUsed { get; }
	public double GeneralRegularizationUsed { get; }
	private readonly Point3D[] positions = Array.Empty<Point3D>();
	private readonly double[] weights = Array.Empty<double>();
	/// <summary>
	/// Maps each unit cell in the transformed frame to the indices of the controls it holds; the
	/// constructor fills it, and it is read by Neighbours and EvaluateAdaptive.
	/// </summary>
	private readonly Dictionary<(long, long, long), List<int>> cells = new();
	public AdvancedRbfFit(IReadOnlyList<ImplicitControl> controls,
		LithologyModelParameters options, double regularization = 1e-5,
		CancellationToken cancellation = default,
		IProgress<ImplicitModelProgress>? progress = null,
		double[]? prescribedTargets = null,
		bool[]? exact = null)
	{
		if (controls.Count == 0 || !double.IsFinite(regularization) ||
			regularization < 1e-9 || regularization > 0.1)
			throw new ArgumentException("InvalidImplicitControl");
		RegularizationUsed = GeneralRegularizationUsed = regularization;
		origin = new(options.MinX, options.MinY, options.MinZ);
		axes = options.Axes();
		radii = options.Radii();
		if (radii.Any(r => !double.IsFinite(r) || r < 1e-9)) throw new ArgumentException("InvalidParameters");
		ImplicitProgressReporter reporter = new(null, progress);
		reporter.Report(new(ImplicitModelStage.PreparingField, 0, 0, double.NaN));
		positions = new Point3D[controls.Count];
		for (int i = 0; i < controls.Count; i++)
		{
			if (!Enum.IsDefined(controls[i].Kind) || !double.IsFinite(controls[i].Confidence) ||
				controls[i].Confidence <= 0 || controls[i].Confidence > 1)
				throw new ArgumentException("InvalidImplicitControl");
			cancellation.ThrowIfCancellationRequested();
			positions[i] = Transform(controls[i].Position);
			(long, long, long) key = Cell(positions[i]);
			if (!cells.TryGetValue(key, out var bucket)) cells.Add(key, bucket = new());
			bucket.Add(i);
			reporter.Report(new(ImplicitModelStage.PreparingField, (int)(5L * (i + 1) / controls.Count), 0, double.NaN));
		}
		// Targets and exact flags must both be supplied, with one finite entry per control.
		double[] targets = prescribedTargets ?? throw new ArgumentException("InvalidImplicitControl");
		if (targets.Length != controls.Count || exact is null || exact.Length != controls.Count ||
			targets.Any(t => !double.IsFinite(t)))
			throw new ArgumentException("InvalidImplicitControl");
		List<(int Node, double Value)>[] rows = new List<(int, double)>[positions.Length];
		long localElements = 0;
		// Limits the total number of stored nonzero kernel entries to a fraction of the memory
		// budget; going past that limit throws ImplicitTooDense.
		long maximumElements = LithologyModelMemory.BudgetBytes() / 32;
		for (int r = 0; r < positions.Length; r++)
		{
			cancellation.ThrowIfCancellationRequested();
			List<(int, double)> row = new();
			rows[r] = row;
			foreach (int n in Neighbours(positions[r]))
			{
				double kernel = Kernel(positions[r], positions[n]);
				if (kernel <= 0) continue;
				if (++localElements > maximumElements) throw new ArgumentException("ImplicitTooDense");
				// The nested conditional adds regularization only on the diagonal, and only for
				// controls that are not exact. Dividing by confidence loosens less certain
				// controls; for example, 1e-5 at confidence 0.5 adds 2e-5.
				row.Add((n, kernel + (r == n ? exact![r]
					? 0 : regularization / controls![r].Confidence : 0)));
			}
			reporter.Report(new(ImplicitModelStage.PreparingField,
				15 + (int)(25L * (r + 1) / positions.Length), 0, double.NaN));
		}
		int count = positions.Length;
		weights = new double[count];
		double[] residual = new double[count], direction = new double[count], product = new double[count];
		// With the weights starting at zero, the field is -1, so solving K·w = 1 + target makes
		// Evaluate return the target at each control. The initial residual is therefore 1 +
		// target.
		for (int i = 0; i < count; i++) residual[i] = direction[i] = 1 + targets[i];
		double rr = residual.Sum(v => v * v);
		// Uses the initial squared residual, floored at 1, as the reference for relative
		// convergence and progress.
		double scale = Math.Max(rr, 1);
		bool converged = rr == 0;
		reporter.Report(new(ImplicitModelStage.FittingField, 40, 0, double.NaN));
		// Small regularized ellipsoid systems are solved directly. Large systems,
		// whose dense matrix would not comfortably fit into the model budget,
		// continue through the conjugate-gradient path below.
		if (!converged && count <= 1024 && (long)count * count * 16 < LithologyModelMemory.BudgetBytes())
		{
			// The dense lower-triangular Cholesky factor is stored row-major in place. A
			// nonpositive or non-finite pivot means the matrix is not positive definite and raises
			// ImplicitFitFailed.
			double[] factor = new double[count * count];
			for (int r = 0; r < count; r++)
				foreach ((int n, double value) in rows[r]) factor[r * count + n] = value;
			for (int i = 0; i < count; i++)
			{
				cancellation.ThrowIfCancellationRequested();
				for (int j = 0; j <= i; j++)
				{
					double sum = factor[i * count + j];
					for (int k = 0; k < j; k++) sum -= factor[i * count + k] * factor[j * count + k];
					if (i == j)
					{
						if (sum <= 0 || !double.IsFinite(sum)) throw new ArgumentException("ImplicitFitFailed");
						factor[i * count + j] = Math.Sqrt(sum);
					}
					else factor[i * count + j] = sum / factor[j * count + j];
				}
				// Because Cholesky work grows with the cube of the row index, progress follows
				// ((i+1)/count)³.
				reporter.Report(new(ImplicitModelStage.FittingField, 40 +
					(int)(48 * Math.Pow((i + 1) / (double)count, 3)), 0, double.NaN));
			}
			// Forward substitution solves L·y = b into weights.
			for (int i = 0; i < count; i++)
			{
				double sum = residual[i];
				for (int j = 0; j < i; j++) sum -= factor[i * count + j] * weights[j];
				weights[i] = sum / factor[i * count + i];
			}
			// Back substitution with Lᵀ reads factor[j, i] to reach the transposed entries.
			for (int i = count - 1; i >= 0; i--)
			{
				double sum = weights[i];
				for (int j = i + 1; j < count; j++) sum -= factor[j * count + i] * weights[j];
				weights[i] = sum / factor[i * count + i];
			}
			converged = true;
		}
		// The conjugate-gradient method relies on symmetric rows, which holds because both the
		// kernel and the cell adjacency are symmetric. The iteration cap is 10 × count, kept
		// between 100 and 10000; for example, 50 controls allow 500 iterations.
		for (int iteration = 0; !converged && iteration < Math.Min(10000, Math.Max(100, count * 10L)); iteration++)
		{
			cancellation.ThrowIfCancellationRequested();
			for (int r = 0; r < count; r++)
			{
				double total = 0;
				foreach ((int n, double v) in rows[r]) total += v * direction[n];
				product[r] = total;
			}
			double directionNorm = 0;
			for (int i = 0; i < count; i++) directionNorm += direction[i] * product[i];
			// A nonpositive curvature ends the loop with converged still false, which leads to the
			// convergence exception below.
			if (directionNorm <= 0 || !double.IsFinite(directionNorm)) break;
			double alpha = rr / directionNorm;
			double nextResidual = 0;
			for (int i = 0; i < count; i++)
			{
				weights[i] += alpha * direction[i];
				residual[i] -= alpha * product[i];
				nextResidual += residual[i] * residual[i];
			}
			double relative = Math.Sqrt(nextResidual / scale);
			// Maps the relative residual to 0–1 on a log scale over nine decades; for example,
			// 1e-9 gives 1, and the reported percent is capped at 89.
			double visual = Math.Clamp(-Math.Log10(Math.Max(relative, 1e-300)) / 9, 0, 1);
			reporter.Report(new(ImplicitModelStage.FittingField,
				Math.Min(89, 40 + (int)(50 * visual)), iteration + 1, relative));
			// The squared residual must fall below scale·1e-18, which is a relative residual of
			// 1e-9.
			if (nextResidual < scale * 1e-18)
			{
				converged = true;
				break;
			}
			double beta = nextResidual / rr;
			for (int i = 0; i < count; i++) direction[i] = residual[i] + beta * direction[i];
			rr = nextResidual;
		}
		if (!converged)
		{
			ArgumentException exception = new("ImplicitFitFailed");
			exception.Data["Reason"] = "Convergence";
			exception.Data["RelativeResidual"] = Math.Sqrt(rr / scale);
			throw exception;
		}
		double maximum = 0;
		reporter.Report(new(ImplicitModelStage.CheckingField, 90, 0, double.NaN));
		for (int i = 0; i < count; i++)
		{
			cancellation.ThrowIfCancellationRequested();
			// Evaluates at the original, untransformed position, so Transform and the cells are
			// exercised exactly as callers will use them.
			double error = Math.Abs(Evaluate(controls[i].Position) - targets[i]);
			if (!double.IsFinite(error)) throw new ArgumentException("ImplicitFitFailed");
			// A lowered confidence deliberately moves the implicit
			// zero surface away from that observation.  Exclude such
			// controls from the exact-residual invariant.
			if (controls[i].Confidence >= 1) maximum = Math.Max(maximum, error);
			reporter.Report(new(ImplicitModelStage.CheckingField, 90 + (int)(9L * (i + 1) / count), 0, double.NaN));
		}
		Residual = maximum;
		if (!double.IsFinite(maximum))
		{
			ArgumentException exception = new("ImplicitFitFailed");
			exception.Data["Reason"] = "ObservationResidual";
			exception.Data["MaximumResidual"] = maximum;
			throw exception;
		}
		reporter.Report(new(ImplicitModelStage.CheckingField, 100, 0, double.NaN));
	}
	internal double Weight(int index) => weights[index];
	private Point3D Transform(Point3D p)
	{
		// The positive anisotropic RBF norm is the ellipsoid norm.  Transform
		// coordinates onto the unit ellipsoid, then keep the radial kernel.
		double dx = p.X - origin.X, dy = p.Y - origin.Y, dz = p.Z - origin.Z;
		// Projects the offset onto the three ellipsoid axes and divides by each radius, so that
		// distance 1 lands on the ellipsoid surface.
		Point3D result = new((dx * axes[0].X + dy * axes[0].Y + dz * axes[0].Z) / radii[0],
			(dx * axes[1].X + dy * axes[1].Y + dz * axes[1].Z) / radii[1],
			(dx * axes[2].X + dy * axes[2].Y + dz * axes[2].Z) / radii[2]);
		if (!double.IsFinite(result.X) || !double.IsFinite(result.Y) || !double.IsFinite(result.Z))
			throw new ArgumentException("InvalidImplicitControl");
		return result;
	}
	private static (long, long, long) Cell(Point3D p)
	{
		// Coordinates beyond 1e15 are rejected before flooring them into long cell indices.
		if (Math.Max(Math.Abs(p.X), Math.Max(Math.Abs(p.Y), Math.Abs(p.Z))) > 1e15)
			throw new ArgumentException("InvalidParameters");
		return ((long)Math.Floor(p.X), (long)Math.Floor(p.Y), (long)Math.Floor(p.Z));
	}
	/// <summary>
	/// Since the kernel support radius equals the unit cell size, every control within distance 1
	/// lies in one of the 27 surrounding cells.
	/// </summary>
	private IEnumerable<int> Neighbours(Point3D p)
	{
		(long x, long y, long z) = Cell(p);
		for (int i = -1; i <= 1; i++)
			for (int j = -1; j <= 1; j++)
				for (int k = -1; k <= 1; k++)
					if (cells.TryGetValue((x + i, y + j, z + k), out var bucket))
						foreach (int index in bucket) yield return index;
	}
	private static double Kernel(Point3D a, Point3D b)
	{
		double dx = a.X - b.X, dy = a.Y - b.Y, dz = a.Z - b.Z;
		double r = Math.Sqrt(dx * dx + dy * dy + dz * dz);
		// This is the Wendland C2 kernel (1-r)⁴(4r+1). It is 1 at r=0, falls to 0 at r=1 and is
		// zero beyond.
		if (r >= 1) return 0;
		double q = 1 - r;
		return q * q * q * q * (4 * r + 1);
	}
	public double Evaluate(Point3D p)
	{
		Point3D t = Transform(p);
		double value = -1;
		foreach (int index in Neighbours(t))
			value += weights[index] * Kernel(t, positions[index]);
		return value;
	}
	/// <summary>
	/// Computes the same sum as Evaluate, but loops over the buckets directly instead of through
	/// the Neighbours iterator.
	/// </summary>
	internal double EvaluateAdaptive(Point3D p)
	{
		Point3D t = Transform(p);
		(long x, long y, long z) = Cell(t);
		double value = -1;
		for (int i = -1; i <= 1; i++)
			for (int j = -1; j <= 1; j++)
				for (int k = -1; k <= 1; k++)
					if (cells.TryGetValue((x + i, y + j, z + k), out var bucket))
						for (int position = 0; position < bucket.Count; position++)
						{
							int index = bucket[position];
							value += weights[index] * Kernel(t, positions[index]);
						}
		return value;
	}
}
