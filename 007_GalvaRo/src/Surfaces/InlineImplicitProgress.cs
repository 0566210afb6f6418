/*
 * Adapts a delegate to IProgress, invoking it synchronously on the reporting thread.
 */
using System;

namespace GalvaRo.Surfaces;

sealed class InlineImplicitProgress<T>(Action<T> report) : IProgress<T>
{
    public void Report(T value) => report(value);
}
