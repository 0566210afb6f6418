/*
 * Decides whether a sondeo data source can be used: a quick test from cached state, resolution
 * against the configured deposits, and an asynchronous probe that opens an engine and checks the
 * tables. CheckAsync shares one running probe per source object, reuses its result for 15 seconds
 * and stores it in SourceAvailable, which IsUnavailable reads.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using RMFreeCore.Common;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;

namespace RMFreeCore.Data.Factory
{
    public static class SondeoSourceAvailability
    {
        /// <summary>
        /// &amp;&amp; binds tighter than ||, so the file check applies only to Access deposits, and
        /// only an explicit false in SourceAvailable counts.
        /// </summary>
        public static bool IsUnavailable(SondeoDataSourceContext source)
            => source?.Deposit is null || source.SourceAvailable == false || source.Deposit.IsAccess && !File.Exists(source.Deposit.FileAccess);

        public static SondeoDataSourceContext ResolveConfigured(SondeoDataSourceContext source)
        {
            if (!source.RequireConfiguredDeposit)
                return source;

            var expected = source.Deposit ?? throw new ArgumentException("MissingSource");
            // A configured deposit matches on type and name ignoring case, plus the Access file
            // path ignoring case, or for servers the connection code and an exact geodata name.
            var configured = DepositsXmlReader.LoadDeposits(RecMinPaths.AppDataPath).FirstOrDefault(d => d.TipoBd == expected.TipoBd && string.Equals(d.Nombre, expected.Nombre, StringComparison.OrdinalIgnoreCase) && (d.IsAccess ? string.Equals(d.FileAccess, expected.FileAccess, StringComparison.OrdinalIgnoreCase) : d.IdConnection == expected.IdConnection && string.Equals(d.BdGeodata, expected.BdGeodata, StringComparison.Ordinal)));
            if (configured is null)
                throw new ArgumentException("MissingSource");
            // RequireConfiguredDeposit is cleared so a second call returns the resolved context
            // unchanged.
            var resolved = source.Clone();
            resolved.RequireConfiguredDeposit = false;
            resolved.Deposit = configured;
            resolved.Connection = configured.IsServer ? ConnectionsXmlReader.LoadConnectionByCodigo(RecMinPaths.AppDataPath, configured.IdConnection) : null;
            if (configured.IsServer && resolved.Connection is null)
                throw new ArgumentException("MissingSource");
            return resolved;
        }

        /// <summary>
        /// Blank table names fall back to sondeos and angulos, names compare without case, and a
        /// missing one throws the same MissingSource error as ResolveConfigured.
        /// </summary>
        internal static void ValidateTables(IDatabaseEngine engine, SondeoDataSourceContext source) { var names = engine.ListTableNames(); foreach (var name in new[] { string.IsNullOrWhiteSpace(source.SondeosTable) ? "sondeos" : source.SondeosTable, string.IsNullOrWhiteSpace(source.DeviationsTable) ? "angulos" : source.DeviationsTable }) if (!names.Contains(name, StringComparer.OrdinalIgnoreCase)) throw new ArgumentException("MissingSource"); SondeoTableSetService.ValidateSelection(engine, source); }

        /// <summary>
        /// Keyed by the context object itself, so two equal-looking contexts probe separately.
        /// </summary>
        private static readonly ConditionalWeakTable<SondeoDataSourceContext, Probe> Probes = new();
        private sealed class Probe { public Task<bool> Task; public DateTime Until; }
        public static Task<bool> CheckAsync(SondeoDataSourceContext source, bool force = false)
        {
            if (source?.Deposit is null) return Task.FromResult(false);
            var probe = Probes.GetOrCreateValue(source);
            lock (probe)
            {
                // A running probe is shared even with force; a finished one is reused until Until:
                // finished at 10:00:00, a call at 10:00:10 without force gets that task, while one
                // at 10:00:16 or with force starts another.
                if ((probe.Task is not null && !probe.Task.IsCompleted) || (!force && probe.Task is not null && probe.Until > DateTime.UtcNow))
                    return probe.Task;
                return probe.Task = Task.Run(() =>
                {
                    bool available;
                    try
                    {
                        using var engine = SondeoInformationService.CreateEngine(source);
                        ValidateTables(engine, source);
                        available = true;
                    }
                    catch
                    {
                        // Any failure, from opening the engine to validating tables, yields false
                        // instead of a faulted task.
                        available = false;
                    }
                    source.SourceAvailable = available;
                    lock (probe)
                        probe.Until = DateTime.UtcNow.AddSeconds(15);
                    return available;
                });
            }
        }
    }
}
