/*
 * Filters implicit-model progress before forwarding it to optional percent and detail sinks.
 * Percentages are clamped to 0–100 and never fall below the highest value sent. Reports in an
 * unchanged stage that arrive within 0.15 seconds of the last one sent are dropped, unless they
 * reach 100 or start nonzero iterations.
 */
using System;
using System.Diagnostics;

namespace GalvaRo.Surfaces;

/// <summary>Progress report of the implicit model computation, including numerical diagnostics for convergence monitoring.</summary>
public sealed record ImplicitModelProgress(ImplicitModelStage Stage, int Percent, int Iteration = 0, double RelativeResidual = double.NaN);

/// <summary>Throttles progress reports and keeps the reported percentage from decreasing.</summary>
sealed class ImplicitProgressReporter(IProgress<int>? percent, IProgress<ImplicitModelProgress>? detail) : IProgress<ImplicitModelProgress>
{
    private int maximum = -1, lastPercent = -1, lastIteration;
    private ImplicitModelStage? stage;
    private long lastTick;

    public void Report(ImplicitModelProgress value)
    {
        if (percent is null && detail is null) return;
        int p = Math.Max(maximum, Math.Clamp(value.Percent, 0, 100));
        long now = Stopwatch.GetTimestamp();
        bool firstIteration = value.Iteration > 0 && lastIteration == 0;
        // A report of 40 after 55 was sent goes out as 55; a dropped report does not raise that
        // floor.
        if (stage == value.Stage && !firstIteration && p != 100 && (now - lastTick) / (double)Stopwatch.Frequency < .15) return;
        maximum = p; stage = value.Stage; lastTick = now; lastIteration = value.Iteration;
        if (p != lastPercent) percent?.Report(p);
        lastPercent = p;
        detail?.Report(value with { Percent = p });
    }
}
