namespace GalvaRo.Surfaces {
    /// <summary>
    /// Statistics reported by an implicit-surface sampler.
    /// </summary>
    public sealed record ImplicitSamplingStatistics(long Cells, long Evaluations, double MinimumStep, double MaximumStep, int Retries);
}
