/*
 * Tracks process memory through a sampler function that a timer polls every 500 ms and every
 * public call also runs. It keeps session peaks and a bounded history of records. Callers bracket
 * work with BeginOperation and CompleteOperation, keyed by a Guid, and each operation tracks its
 * own peaks from its start sample. When a successful completion leaves nothing running, that
 * operation stays pending for two seconds and is then recorded again as Settled, or earlier as
 * BeforeNextOperation if another operation begins. One lock guards all state shared between the
 * timer callback and callers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Threading;

namespace RMFreeCore.Diagnostics;

/// <summary>
/// Increment is the working-set change across one step; TotalIncrement is the change since the
/// baseline. For example, reference 100, before 150 and after 170 give 20 and 70.
/// </summary>
public sealed record ProcessMemoryRecord(
    string Operation,
    string Source,
    MemoryRecordPhase Phase,
    ProcessMemorySample Before,
    ProcessMemorySample After,
    ProcessMemorySample Reference,
    long PeakWorkingSet,
    long PeakPrivateBytes
)
{
    public long Increment => After.WorkingSet - Before.WorkingSet;
    public long TotalIncrement => After.WorkingSet - Reference.WorkingSet;
}

public sealed class ProcessMemorySession : IDisposable
{
    /// <summary>
    /// At this size the oldest row is dropped and counted in OmittedRows.
    /// </summary>
    public const int HistoryLimit = 10_000;
    private readonly Func<ProcessMemorySample> read;
    private readonly object gate = new();
    private readonly Timer? timer;
    private readonly Dictionary<Guid, Operation> active = [];
    private readonly List<Operation> pending = [];
    private readonly List<ProcessMemoryRecord> history = [];
    private bool disposed;
    /// <summary>
    /// Rises with every added row and is never reset, so a reader can poll it to notice changes
    /// without copying Records.
    /// </summary>
    private long revision;
    private long omitted;
    private ProcessMemorySample current;
    private ProcessMemorySample reference;
    /// <summary>
    /// Start sample for the next Manual row; Mark and every CompleteOperation move it forward.
    /// </summary>
    private ProcessMemorySample previousMark;
    private long peak;
    private long privatePeak;

    public ProcessMemorySession(Func<ProcessMemorySample>? sampler = null, bool startSampling = true)
    {
        read = sampler ?? ProcessMemorySample.Read;
        // The first reading becomes the baseline and seeds both peaks, and the first history row
        // is a Reference row whose before and after are equal.
        current = reference = previousMark = read();
        peak = current.WorkingSet;
        privatePeak = current.PrivateBytes;
        Add(new("", "", MemoryRecordPhase.Reference, current, current, reference, peak, privatePeak));
        // Without the timer, samples are taken only by explicit calls.
        if (startSampling)
            timer = new Timer(_ => SampleSafely(), null, 500, 500);
    }

    public ProcessMemorySample Current { get { lock (gate) return current; } }
    public ProcessMemorySample Reference { get { lock (gate) return reference; } }
    public long PeakWorkingSet { get { lock (gate) return peak; } }
    public long PeakPrivateBytes { get { lock (gate) return privatePeak; } }
    public int ActiveCount { get { lock (gate) return active.Count; } }
    public long Revision { get { lock (gate) return revision; } }
    public long OmittedRows { get { lock (gate) return omitted; } }
    /// <summary>
    /// Returns a copy, so callers can enumerate it while the timer keeps adding rows.
    /// </summary>
    public ProcessMemoryRecord[] Records() { lock (gate) return [.. history]; }

    private void Add(ProcessMemoryRecord row)
    {
        // Rows arrive one at a time, so the count never exceeds the limit.
        if (history.Count == HistoryLimit)
        {
            history.RemoveAt(0);
            omitted++;
        }
        history.Add(row);
        revision++;
    }

    /// <summary>
    /// After is the session's current sample, so callers run Observe first to make the row reflect
    /// the latest reading.
    /// </summary>
    private void Record(Operation op, MemoryRecordPhase phase) => Add(new(
        op.Name,
        op.Source,
        phase,
        op.Before,
        current,
        op.Reference,
        op.Peak,
        op.PrivatePeak
    ));

    /// <summary>
    /// Callers must hold gate. Pending operations are observed too, so a Settled row's peaks cover
    /// the settle window.
    /// </summary>
    private void Observe()
    {
        current = read();
        peak = Math.Max(peak, current.WorkingSet);
        privatePeak = Math.Max(privatePeak, current.PrivateBytes);
        foreach (var op in active.Values)
            op.Observe(current);
        foreach (var op in pending)
            op.Observe(current);
        // The loop walks backward so that RemoveAt does not skip the next entry.
        for (var i = pending.Count - 1; i >= 0; i--)
            if (current.Time >= pending[i].SettleAt)
            {
                Record(pending[i], MemoryRecordPhase.Settled);
                pending.RemoveAt(i);
            }
    }

    /// <summary>
    /// The timer callback ignores the listed sampler failures so they do not escape on the timer
    /// thread; other exceptions still propagate.
    /// </summary>
    private void SampleSafely()
    {
        // The disposed check turns a callback that runs after Dispose into a no-op.
        lock (gate)
            if (!disposed)
                try
                {
                    Observe();
                }
                catch (Exception e) when (e is InvalidOperationException or Win32Exception or NotSupportedException)
                {
                }
    }

    public void Sample()
    {
        lock (gate)
        {
            ObjectDisposedException.ThrowIf(disposed, this);
            Observe();
        }
    }

    public void SetReference()
    {
        lock (gate)
        {
            ObjectDisposedException.ThrowIf(disposed, this);
            // Running operations carry the old reference, so a reset now would leave their rows
            // inconsistent.
            if (active.Count > 0)
                throw new InvalidOperationException("A memory operation is still running.");
            Observe();
            history.Clear();
            // Pending operations are dropped without a Settled row.
            pending.Clear();
            omitted = 0;
            reference = previousMark = current;
            peak = current.WorkingSet;
            privatePeak = current.PrivateBytes;
            Add(new("", "", MemoryRecordPhase.Reference, current, current, reference, peak, privatePeak));
        }
    }

    public Guid BeginOperation(string name, string source)
    {
        lock (gate)
        {
            ObjectDisposedException.ThrowIf(disposed, this);
            Observe();
            // Each pending settle window closes early, with peaks up to this sample.
            foreach (var op in pending)
                Record(op, MemoryRecordPhase.BeforeNextOperation);
            pending.Clear();
            var id = Guid.NewGuid();
            active.Add(id, new(name, source, current, reference));
            return id;
        }
    }

    public void CompleteOperation(Guid id, bool succeeded)
    {
        lock (gate)
        {
            // Unlike the other calls this does not throw after disposal, and it ignores unknown or
            // already completed ids, so repeated or late calls do nothing.
            if (disposed) return;
            Observe();
            if (!active.Remove(id, out var op)) return;
            Record(op, succeeded ? MemoryRecordPhase.After : MemoryRecordPhase.Cancelled);
            previousMark = current;
            // Failed completions and those that leave another operation running get no Settled
            // row.
            if (succeeded && active.Count == 0)
            {
                op.SettleAt = current.Time.AddSeconds(2);
                pending.Add(op);
            }
        }
    }

    public void Mark(string name, string source)
    {
        lock (gate)
        {
            ObjectDisposedException.ThrowIf(disposed, this);
            Observe();
            // The span runs from the previous mark or completion to now, but the peaks are
            // session-wide, not per span.
            Add(new(name, source, MemoryRecordPhase.Manual, previousMark, current, reference, peak, privatePeak));
            previousMark = current;
        }
    }

    public void Dispose()
    {
        lock (gate)
        {
            if (disposed) return;
            disposed = true;
            active.Clear();
            pending.Clear();
        }
        // The timer is disposed outside the lock; the disposed flag already stops further work.
        timer?.Dispose();
    }

    /// <summary>
    /// The peaks start at the Before sample and rise on each Observe while the operation is active
    /// or pending.
    /// </summary>
    private sealed class Operation(string name, string source, ProcessMemorySample before, ProcessMemorySample reference)
    {
        public string Name = name;
        public string Source = source;
        public ProcessMemorySample Before = before;
        public ProcessMemorySample Reference = reference;
        public long Peak = before.WorkingSet;
        public long PrivatePeak = before.PrivateBytes;
        public DateTimeOffset? SettleAt;
        public void Observe(ProcessMemorySample sample)
        {
            Peak = Math.Max(Peak, sample.WorkingSet);
            PrivatePeak = Math.Max(PrivatePeak, sample.PrivateBytes);
        }
    }
}
