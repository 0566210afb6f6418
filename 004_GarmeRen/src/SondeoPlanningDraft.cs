using System.Linq;

namespace GarmeRen
{
    /// <summary>Holds the start and end points of a planned straight drillhole.</summary>
    public sealed class SondeoPlanningDraft
    {
        /// <summary>Gets the start.</summary>
        public double?[] Start { get; } = new double?[3];
        /// <summary>Gets the end.</summary>
        public double?[] End { get; } = new double?[3];

        /// <summary>Discards the current incomplete point while keeping the other one.</summary>
        public void Reset(bool start)
        {
            // Only the chosen endpoint is cleared; the other keeps its coordinates.
            Array.Clear(start ? Start : End);
        }

        /// <summary>Calculates survey values only from two valid straight-hole endpoints.</summary>
        public bool TryCalculate(out double azimuth, out double inclination, out double length)
        {
            azimuth = inclination = length = 0.0;
            // Every coordinate of both points must be set and finite, otherwise the outputs stay
            // at zero and false is returned.
            if (Start.Any(v => !v.HasValue || !double.IsFinite(v.Value))
                || End.Any(v => !v.HasValue || !double.IsFinite(v.Value)))
                return false;

            var dx = End[0]!.Value - Start[0]!.Value;
            var dy = End[1]!.Value - Start[1]!.Value;
            var dz = End[2]!.Value - Start[2]!.Value;
            var horizontal = Math.Sqrt(dx * dx + dy * dy);
            length = Math.Sqrt(horizontal * horizontal + dz * dz);
            // Equal endpoints give zero length, so no hole is produced.
            if (!double.IsFinite(length) || length <= 0.0)
                return false;

            // Azimuth is measured clockwise from +Y toward +X and wrapped into 0..360; a vertical
            // hole gets 0. For example, dx=-1 and dy=0 gives -90, which becomes 270.
            azimuth = horizontal == 0.0
                ? 0.0
                : (Math.Atan2(dx, dy) * 180.0 / Math.PI + 360.0) % 360.0;
            // The sign follows dz, so a hole going down (end below start) has negative
            // inclination.
            inclination = Math.Atan2(dz, horizontal) * 180.0 / Math.PI;
            return true;
        }
    }
}
