/*
 * Builds ore-control reports from haul trips and zone assay data fetched through the API, and
 * lists trips whose material and unload point disagree. LoadZonas fills the shared AppData tables:
 * zones, load areas, cleaned field metadata with display decimals, and a per-zone grade lookup.
 * The two Procesar methods read those tables, so a load must finish before they run. Each Procesar
 * method fetches trips for a date range, keeps mineral, marginal and ROM trips, and emits display
 * rows with tonnage-weighted grade averages. Both methods also store the fetched trips in
 * LastTrips.
 */
using OreControl.Models;
using OreControl.Services;
using QuavaRex.Display;

namespace OreControl.Mining
{
    /// <summary>
    /// Holds the API client and the connection, whose token and work id go with every fetch. Every
    /// result is either returned to the caller or written to the static AppData tables.
    /// </summary>
    public class MiningService
    {
        private readonly ApiService _api;
        private readonly AppConnection _conn;

        // Viajes del último análisis — para lazy loading del tab Viajes
        public List<ShiftTrip> LastTrips { get; private set; } = new();

        /// <summary>
        /// Only stores the dependencies; nothing is fetched until a Load or Procesar method is
        /// called.
        /// </summary>
        public MiningService(ApiService api, AppConnection conn)
        {
            _api = api;
            _conn = conn;
        }

        // --------------------------------------------------
        // INCIDENCIAS — viajes con descarga o material inconsistente
        // --------------------------------------------------
        public List<string> ObtenerIncidencias(List<ShiftTrip> trips)
        {
            var output = new List<string>();
            // Maps zone id to name from AppData.Zones, so zones must already be loaded.
            // ToDictionary throws if two zones share an id.
            var zoneNames = AppData.Zones.ToDictionary(z => z.id, z => z.name);

            // Viajes descargados en ROM que no son mineral ni marginal
            var sinZona = trips.Where(t =>
                t.unload_point_name?.Contains("ROM", StringComparison.OrdinalIgnoreCase) == true &&
                !(t.material?.Contains("mineral", StringComparison.OrdinalIgnoreCase) == true ||
                  t.material?.Contains("marginal", StringComparison.OrdinalIgnoreCase) == true))
                .ToList();

            // Viajes mineral/marginal descargados fuera de ROM y Acopio
            var zonaConflictiva = trips.Where(t =>
                (t.material?.Contains("mineral", StringComparison.OrdinalIgnoreCase) == true ||
                 t.material?.Contains("marginal", StringComparison.OrdinalIgnoreCase) == true) &&
                !(t.unload_point_name?.Contains("ROM", StringComparison.OrdinalIgnoreCase) == true) &&
                !(t.unload_point_name?.Contains("Acopio", StringComparison.OrdinalIgnoreCase) == true))
                .ToList();

            // The two sets cannot overlap, because one needs a ROM unload point with non-ore
            // material and the other needs ore material with a non-ROM point. Each trip is
            // therefore listed at most once, and all ROM cases come first.
            foreach (var t in sinZona.Concat(zonaConflictiva))
            {
                // A trip with no zone_id is looked up under key 0. Any id not in the map gets the
                // localized unknown-zone label.
                string? zonaNombre = zoneNames.TryGetValue(t.zone_id ?? 0, out var zn) ? zn : OreControlUi.T("UnknownZone");
                string? hora = "";
                // The time stays empty when date_end is missing or cannot be parsed. Otherwise it
                // is shown in local time as day/month hour:minute.
                if (DateTimeOffset.TryParse(t.date_end, out var dt))
                {
                    hora = dt.ToLocalTime().ToString("dd/MM HH:mm");
                }
                // One warning sign marks non-ore material dumped at ROM. Two signs mark mineral or
                // marginal dumped outside ROM and Acopio.
                string accion = sinZona.Contains(t) ? "⚠" : "⚠⚠";
                output.Add($"{accion} {hora} | {t.operator_name} | {t.machinery_name} | {t.material} | {zonaNombre} | {t.unload_point_name}");
            }

            return output;
        }

        // --------------------------------------------------
        // CARGAR ZONAS, ÁREAS Y CARACTERIZACIÓN
        // --------------------------------------------------
        public async Task LoadZonas()
        {
            // The calls are awaited one after another. AppData is updated step by step, so a
            // failing call leaves the earlier tables already replaced.
            AppData.Zones = await _api.GetZonesAsync(_conn.Token, _conn.WorkId);
            AppData.LoadAreas = await _api.GetLoadAreasAsync(_conn.Token, _conn.WorkId);

            AppData.ZoneCharacterization = await _api.GetZoneCharacterizationAsync(_conn.Token, _conn.WorkId);
            var fields = await _api.GetZoneCharacterizationConfigAsync(_conn.Token, _conn.WorkId);
            // Config fields are deduplicated by normalized name. Within each name, an entry with a
            // unit symbol wins, then one with field_type_id 1. Fields still lacking a unit are
            // dropped, and the rest are sorted by name. For example, "Cu" with unit "%" and "cu "
            // without a unit collapse to the "Cu" entry.
            var cleanFields = fields
                .Where(f => !string.IsNullOrWhiteSpace(f.name))
                .GroupBy(f => Norm(f.name))
                .Select(g => g.OrderByDescending(f => !string.IsNullOrWhiteSpace(f.unit_symbol))
                               .ThenByDescending(f => f.field_type_id == 1)
                               .First())
                .Where(f => !string.IsNullOrWhiteSpace(f.unit_symbol))
                .OrderBy(f => f.name)
                .ToList();

            foreach (var f in cleanFields)
            {
                // Non-numeric fields are kept in the list but get no decimals or weight/grade
                // flags here.
                if (!f.IsNumeric) continue;
                string n = Norm(f.name);
                string u = (f.unit_symbol ?? "").ToLowerInvariant();

                // Norm has already trimmed and lowercased the name, so "Peso " and "PESO" both
                // take this branch.
                if (n == "peso" || n == "volumen")
                {
                    f.Decimals = 0;
                    f.IsWeight = true;
                    f.IsGrade = false;
                }
                else if (n == "densidad")
                {
                    f.Decimals = 2;
                    f.IsWeight = false;
                    f.IsGrade = false;
                }
                else
                {
                    // Any numeric field other than weight, volume or density counts as a grade.
                    // "pb" gets 4 decimals, ppm units get 0 and everything else gets 2, so a Cu
                    // value of 1.23456 later shows as "1.23".
                    f.IsGrade = true;
                    if (n == "pb")
                        f.Decimals = 4;
                    else if (u == "ppm")
                        f.Decimals = 0;
                    else
                        f.Decimals = 2;
                }
            }
            // The ToString($"F{Decimals}") calls in the Procesar methods and in both Format
            // helpers read these decimals through ZoneFieldByName.
            AppData.ZoneFieldsClean = cleanFields;

            // Keys are normalized names, and they are unique because the grouping above already
            // merged duplicates. This dictionary decides which characterization fields can enter
            // the zone lookup.
            var allowedFields = cleanFields
                .Where(f => !string.IsNullOrWhiteSpace(f.name))
                .ToDictionary(f => Norm(f.name), f => f);
            AppData.ZoneFieldByName = allowedFields;

            // Construir lookup: zona → campos (filtrados)
            AppData.ZoneCharLookup = AppData.ZoneCharacterization
                .Where(z => string.Equals(z.characterization_name?.Trim(), "LM", StringComparison.OrdinalIgnoreCase))
                .GroupBy(z => z.zone_id)
                .Select(g => g.First())
                .ToList()
                .ToDictionary(
                    z => z.zone_id,
                    z => z.characterization
                        .Where(c => !string.IsNullOrWhiteSpace(c.field_name))
                        .Select(c => new { Key = Norm(c.field_name), Val = c })
                        .Where(x => allowedFields.ContainsKey(x.Key))
                        .GroupBy(x => x.Key)
                        .ToDictionary(
                            g => g.Key,
                            g => g.Select(x => x.Val)
                                  .OrderByDescending(v => v.numeric_value != null)
                                  .ThenByDescending(v => !string.IsNullOrWhiteSpace(v.text_value))
                                  .ThenByDescending(v => !string.IsNullOrWhiteSpace(v.reference_value))
                                  .ThenByDescending(v => v.boolean_value != null)
                                  .First())
                );
        }

        /// <summary>
        /// Loads the same tables as LoadZonas, but builds the zone lookup from every
        /// characterization entry and picks one block of values per zone by its copper value.
        /// </summary>
        public async Task LoadZonas_antes()
        {
            AppData.Zones = await _api.GetZonesAsync(_conn.Token, _conn.WorkId);
            AppData.LoadAreas = await _api.GetLoadAreasAsync(_conn.Token, _conn.WorkId);

            AppData.ZoneCharacterization = await _api.GetZoneCharacterizationAsync(_conn.Token, _conn.WorkId);
            var fields = await _api.GetZoneCharacterizationConfigAsync(_conn.Token, _conn.WorkId);
            var cleanFields = fields
                .Where(f => !string.IsNullOrWhiteSpace(f.name))
                .GroupBy(f => Norm(f.name))
                .Select(g => g.OrderByDescending(f => !string.IsNullOrWhiteSpace(f.unit_symbol))
                             .ThenByDescending(f => f.field_type_id == 1)
                             .First())
                .Where(f => !string.IsNullOrWhiteSpace(f.unit_symbol))
                .OrderBy(f => f.name)
                .ToList();

            foreach (var f in cleanFields)
            {
                if (!f.IsNumeric) continue;
                string n = Norm(f.name);
                string u = (f.unit_symbol ?? "").ToLowerInvariant();

                if (n == "peso" || n == "volumen")
                {
                    f.Decimals = 0;
                    f.IsWeight = true;
                    f.IsGrade = false;
                }
                else if (n == "densidad")
                {
                    f.Decimals = 2;
                    f.IsWeight = false;
                    f.IsGrade = false;
                }
                else
                {
                    f.IsGrade = true;
                    if (n.Equals("pb", StringComparison.OrdinalIgnoreCase))
                        f.Decimals = 4;
                    else if (u == "ppm")
                        f.Decimals = 0;
                    else
                        f.Decimals = 2;
                }
            }
            AppData.ZoneFieldsClean = cleanFields;

            // ZoneFieldByName is assigned here and then replaced four lines below by the same
            // filtered map.
            AppData.ZoneFieldByName = cleanFields.ToDictionary(f => Norm(f.name), f => f);
            var allowedFields = cleanFields
                .Where(f => !string.IsNullOrWhiteSpace(f.name))
                .ToDictionary(f => Norm(f.name), f => f);
            AppData.ZoneFieldByName = allowedFields;

            // ToDictionary is keyed straight on zone_id, so each zone may appear only once in
            // ZoneCharacterization, or the call throws. Each zone's non-blank field values are cut
            // into consecutive blocks of 14, and the block with the highest Cu is kept. For
            // example, 30 values give blocks of 14, 14 and 2. A zone with no values yields an
            // empty inner map.
            AppData.ZoneCharLookup = AppData.ZoneCharacterization.ToDictionary(
                z => z.zone_id,
                z => (z.characterization
                        .Where(c => !string.IsNullOrWhiteSpace(c.field_name))
                        .ToList()
                        .Select((v, i) => new { v, i })
                        .GroupBy(x => x.i / 14)
                        .Select(g => g.Select(x => x.v).ToList())
                        .ToList()
                        .OrderByDescending(BlockCu)
                        .FirstOrDefault() ?? new List<ZoneFieldValue>())
                    .Select(c => new { Key = Norm(c.field_name), Val = c })
                    .Where(x => allowedFields.ContainsKey(x.Key))
                    .GroupBy(x => x.Key)
                    .ToDictionary(
                        g => g.Key,
                        g => g.Select(x => x.Val)
                              .OrderByDescending(v => v.numeric_value != null)
                              .ThenByDescending(v => !string.IsNullOrWhiteSpace(v.text_value))
                              .ThenByDescending(v => !string.IsNullOrWhiteSpace(v.reference_value))
                              .ThenByDescending(v => v.boolean_value != null)
                              .First())
            );
        }

        /// <summary>
        /// Treats a null name as empty, so such names end up with an empty key.
        /// </summary>
        internal static string Norm(string? s) => (s ?? "").Trim().ToLowerInvariant();
        /// <summary>
        /// Returns the numeric Cu value of a block for ordering. A block with no Cu entry, or with
        /// a null Cu value, gets double.MinValue, so it sorts after every block with a real Cu
        /// reading.
        /// </summary>
        internal static double BlockCu(List<ZoneFieldValue> block) => block.FirstOrDefault(x => Norm(x.field_name) == "cu")?.numeric_value ?? double.MinValue;

        // --------------------------------------------------
        // PROCESAR MINERAL Y MARGINAL (por puntos de descarga)
        // --------------------------------------------------
        public async Task<(List<MiningRow> rows, string[] gradeFields)> ProcesarViajesMineralMarginalPorPuntosDescarga(DateTime fechaIni, DateTime fechaFin, string fieldMode, string unloadFilter)
        {
            var output = new List<MiningRow>();
            var incidencias = new List<string>();

            // LastTrips holds the full fetched list, before any material or unload-point filter,
            // for later use by other callers.
            var trips = await _api.GetTripsAsync(_conn.Token, _conn.WorkId, fechaIni, fechaFin);
            LastTrips = trips;

            // A trip is kept if its material mentions mineral or marginal, or if it unloaded at a
            // point containing ROM. A waste trip dumped at ROM is therefore included here.
            var mm = trips.Where(t =>
                (!string.IsNullOrWhiteSpace(t.material) &&
                    (t.material.Contains("mineral", StringComparison.OrdinalIgnoreCase) ||
                     t.material.Contains("marginal", StringComparison.OrdinalIgnoreCase)))
                ||
                (!string.IsNullOrWhiteSpace(t.unload_point_name) &&
                    t.unload_point_name.Contains("ROM", StringComparison.OrdinalIgnoreCase))
            ).ToList();

            var zoneLookup = AppData.Zones.ToDictionary(z => z.id, z => z.name);

            // Trips without a zone are dropped. Trips with no unload point share a localized
            // no-unload label, so the group key is never null. Quantities are summed, with a null
            // quantity counted as 0. The unit is the first non-blank one in the group, or empty if
            // none.
            var data = mm
                .Where(t => t.zone_id != null)
                .GroupBy(t => new { unload_point_name = (t.unload_point_name ?? OreControlUi.T("NoUnload")), zone_id = t.zone_id!.Value })
                .Select(g =>
                {
                    string zoneName = zoneLookup.TryGetValue(g.Key.zone_id, out var zn) ? zn : OreControlUi.T("UnknownZone");
                    string unidad = g.Select(x => x.quantity_unit).FirstOrDefault(u => !string.IsNullOrWhiteSpace(u)) ?? "";
                    return (
                        zone_id: g.Key.zone_id,
                        zone_name: zoneName,
                        unload_point_name: g.Key.unload_point_name,
                        viajes: g.Count(),
                        cantidad: g.Sum(x => x.quantity ?? 0),
                        unidad: unidad
                    );
                })
                .OrderBy(r => r.unload_point_name)
                .ThenBy(r => r.zone_name)
                .ToList();

            // Filtrar por punto de descarga si se especifica
            if (!string.IsNullOrWhiteSpace(unloadFilter) && unloadFilter != "TODOS")
            {
                data = data.Where(r => {
                    if (string.IsNullOrWhiteSpace(r.unload_point_name)) return false;
                    bool isRom = r.unload_point_name.Contains("ROM", StringComparison.OrdinalIgnoreCase);
                    // An ACOPIO point also containing TAJO does not count as stockpile. A name
                    // containing both ROM and ACOPIO satisfies both tests.
                    bool isAcopio = r.unload_point_name.Contains("ACOPIO", StringComparison.OrdinalIgnoreCase) && !r.unload_point_name.Contains("TAJO", StringComparison.OrdinalIgnoreCase);
                    
                    return unloadFilter switch
                    {
                        "ROM" => isRom,
                        "ACOPIO" => isAcopio,
                        "ROM_ACOPIO" => isRom || isAcopio,
                        _ => true
                    };
                }).ToList();
            }

            // Reordenar si piden ROM y Acopio separado (bloques agrupados por zona)
            if (unloadFilter == "ROM_ACOPIO")
            {
                // The sort key puts ROM points first (0), then remaining ACOPIO points (1), then
                // everything else (2). Within each group, rows are sorted by unload point and then
                // by zone. A name containing TAJO and ACOPIO still sorts as 1 here, even though
                // the filter above has already removed it.
                data = data.OrderBy(r => {
                    if (string.IsNullOrWhiteSpace(r.unload_point_name)) return 2;
                    if (r.unload_point_name.Contains("ROM", StringComparison.OrdinalIgnoreCase)) return 0;
                    if (r.unload_point_name.Contains("ACOPIO", StringComparison.OrdinalIgnoreCase)) return 1;
                    return 2;
                }).ThenBy(r => r.unload_point_name)
                  .ThenBy(r => r.zone_name)
                  .ToList();
            }

            // "Corto" gives 4 elements, "Medio" gives 6, and any other mode, including null, gives
            // all 11. The chosen array is returned so the caller knows which grade columns to
            // show.
            string[] gradeFields;
            switch (fieldMode)
            {
                case "Corto":
                    gradeFields = new[] { "cu", "s", "zn", "pb" };
                    break;
                case "Medio":
                    gradeFields = new[] { "cu", "s", "zn", "pb", "sb", "as" };
                    break;
                default:
                    gradeFields = new[] { "cu", "s", "zn", "pb", "sb", "as", "fe", "ag", "bi", "hg", "th" };
                    break;
            }

            // The grand totals keep raw sums of tonnage times grade and the matching tonnages. The
            // final average is then weighted over all trips, not an average of unload-point
            // averages.
            double granTotal = 0, granTotalTonValidas = 0;
            var granSumas = new Dictionary<string, double>();
            var granTonValidas = new Dictionary<string, double>();
            foreach (var f in gradeFields) { granSumas[f] = 0; granTonValidas[f] = 0; }

            // Agrupar por punto de descarga — cada descarga aparece una sola vez
                        var descargas = data.GroupBy(r => r.unload_point_name);

            // Grouping data by unload point keeps the order set above, so each point becomes one
            // block. These accumulators fill for every block but are only output for the
            // ROM_ACOPIO filter.
            double romTon = 0, romTonValidas = 0;
            var romSumas = gradeFields.ToDictionary(f => f, _ => 0.0);
            var romTonValidasByField = gradeFields.ToDictionary(f => f, _ => 0.0);
            double acopioTon = 0, acopioTonValidas = 0;
            var acopioSumas = gradeFields.ToDictionary(f => f, _ => 0.0);
            var acopioTonValidasByField = gradeFields.ToDictionary(f => f, _ => 0.0);

            // Each block emits a title row, one row per zone, a totals row and a spacer, in that
            // order.
            foreach (var descarga in descargas)
            {
                // Título del punto de descarga
                output.Add(new MiningRow { Descarga = descarga.Key, Zona = descarga.Key ?? "", IsTitle = true });

                        // Iterar sobre las zonas de esta descarga - cada fila es una zona con sus viajes
                foreach (var zona in descarga)
                {
                    // The quantity is shown as the total with the trip count, for example "1,250
                    // [8v]". The thousands separator and decimal mark follow the current culture.
                    var fila = new MiningRow { Descarga = descarga.Key, Zona = zona.zone_name, Cantidad = $"{zona.cantidad:N0} [{zona.viajes}v]" };
                    if (AppData.ZoneCharLookup.TryGetValue(zona.zone_id, out var vFields))
                    {
                        foreach (var field in gradeFields)
                        {
                            // A grade is shown only if the zone has a numeric value and the field
                            // has metadata for its decimals. Keys are uppercased, so "cu" appears
                            // under "CU".
                            if (vFields.TryGetValue(field, out var val) && val.numeric_value.HasValue && AppData.ZoneFieldByName.TryGetValue(field, out var fieldMeta))
                            {
                                fila.Leyes[field.ToUpper()] = val.numeric_value.Value.ToString($"F{fieldMeta.Decimals}");
                            }
                        }
                    }
                    output.Add(fila);
                }

                // Totales del punto de descarga
                string zonaUnidad = descarga.First().unidad;
                double totalCant = descarga.Sum(x => x.cantidad);
                // Valid tonnage counts zones with at least one numeric grade among the selected
                // fields. The two tonnages differ only when some zone has no grade at all.
                double totalCantTonValidas = 0;
                foreach (var zona in descarga)
                {
                    if (AppData.ZoneCharLookup.TryGetValue(zona.zone_id, out var zoneFields))
                    {
                        bool anyField = gradeFields.Any(f => zoneFields.TryGetValue(f, out var cf) && cf.numeric_value != null);
                        if (anyField) totalCantTonValidas += zona.cantidad;
                    }
                }

                var sumas = new Dictionary<string, double?>();
                foreach (var field in gradeFields)
                {
                    // This is the tonnage-weighted average over zones that have this field. For
                    // example, 100 t at Cu 1.2 and 300 t at Cu 0.8 give suma 360 and
                    // tonValidasField 400, so the average is 0.9. A zone missing Cu adds nothing
                    // to either value.
                    double suma = 0, tonValidasField = 0;
                    foreach (var zona in descarga)
                    {
                        if (AppData.ZoneCharLookup.TryGetValue(zona.zone_id, out var zoneFields)
                            && zoneFields.TryGetValue(field, out var cf) && cf.numeric_value != null)
                        {
                            suma += zona.cantidad * cf.numeric_value.Value;
                            tonValidasField += zona.cantidad;
                        }
                    }
                    // Null marks a field with no valid tonnage, so the totals row leaves that
                    // grade blank instead of dividing by zero.
                    sumas[field] = tonValidasField > 0 ? suma / tonValidasField : null;
                    granSumas[field] += suma;
                    granTonValidas[field] += tonValidasField;
                    // ROM/Acopio acumulados
                    bool isRom = descarga.Key!.Contains("ROM", StringComparison.OrdinalIgnoreCase);
                    // The same ROM and ACOPIO/TAJO rules as the filter. A point matching both adds
                    // to both the plant and the stockpile sums.
                    bool isAcopio = descarga.Key!.Contains("ACOPIO", StringComparison.OrdinalIgnoreCase) && !descarga.Key!.Contains("TAJO", StringComparison.OrdinalIgnoreCase);
                    if (isRom) { romSumas[field] += suma; romTonValidasByField[field] += tonValidasField; }
                    if (isAcopio) { acopioSumas[field] += suma; acopioTonValidasByField[field] += tonValidasField; }
                }

                // Tonnage, like grade sums, goes to ROM or stockpile by the unload-point name,
                // using the same tests as above.
                granTotal += totalCant;
                granTotalTonValidas += totalCantTonValidas;
                if (descarga.Key!.Contains("ROM", StringComparison.OrdinalIgnoreCase)) { romTon += totalCant; romTonValidas += totalCantTonValidas; }
                if (descarga.Key!.Contains("ACOPIO", StringComparison.OrdinalIgnoreCase) && !descarga.Key!.Contains("TAJO", StringComparison.OrdinalIgnoreCase)) { acopioTon += totalCant; acopioTonValidas += totalCantTonValidas; }

                // The quantity shows total and valid tonnage when they differ. For example, 1,500
                // t with 1,200 t assayed shows "1,500 (1,200)".
                var totFila = new MiningRow
                {
                    Descarga = descarga.Key,
                    Zona = OreControlUi.T("Totals") + " " + descarga.Key,
                    Cantidad = totalCant == totalCantTonValidas ? $"{totalCant:N0}" : $"{totalCant:N0} ({totalCantTonValidas:N0})",
                    IsTotal = true
                };
                foreach (var field in gradeFields)
                {
                    if (sumas.ContainsKey(field) && sumas[field].HasValue && AppData.ZoneFieldByName.TryGetValue(field, out var cm))
                        totFila.Leyes[field.ToUpper()] = sumas[field]!.Value.ToString($"F{cm.Decimals}");
                }
                output.Add(totFila);

                // Blank row between unload points
                output.Add(new MiningRow { IsSpacer = true });
            }

            // Only for the ROM_ACOPIO filter are the plant and stockpile subtotals added after the
            // last spacer. Each subtotal is formatted like a block total, and its grades are
            // divided by their own per-field valid tonnage.
            if (unloadFilter == "ROM_ACOPIO")
            {
                // output.Last() in the loop below is this row, since nothing is added between
                // them. The same holds for the stockpile row.
                output.Add(new MiningRow { Zona = OreControlUi.T("PlantTotal"), Cantidad = romTon == romTonValidas ? $"{romTon:N0}" : $"{romTon:N0} ({romTonValidas:N0})", IsPartialTotal = true });
                foreach (var field in gradeFields)
                {
                    if (romTonValidasByField[field] > 0 && AppData.ZoneFieldByName.TryGetValue(field, out var cm))
                        output.Last().Leyes[field.ToUpper()] = (romSumas[field] / romTonValidasByField[field]).ToString($"F{cm.Decimals}");
                }
                output.Add(new MiningRow { Zona = OreControlUi.T("StockpileTotal"), Cantidad = acopioTon == acopioTonValidas ? $"{acopioTon:N0}" : $"{acopioTon:N0} ({acopioTonValidas:N0})", IsPartialTotal = true });
                foreach (var field in gradeFields)
                {
                    if (acopioTonValidasByField[field] > 0 && AppData.ZoneFieldByName.TryGetValue(field, out var cm))
                        output.Last().Leyes[field.ToUpper()] = (acopioSumas[field] / acopioTonValidasByField[field]).ToString($"F{cm.Decimals}");
                }
                output.Add(new MiningRow { IsSpacer = true });
            }

            // Fila cabecera de leyes
            var headerLeyes = new MiningRow { Zona = "", Cantidad = "TM", IsGranTotal = true };
            // The header row carries field names with units, such as "Cu %", instead of values. It
            // is flagged IsGranTotal and placed just before the grand total row.
            foreach (var field in gradeFields)
            {
                if (AppData.ZoneFieldByName.TryGetValue(field, out var cm))
                {
                    string nombre = cm.name ?? field;
                    string unidad = cm.unit_symbol ?? "";
                    headerLeyes.Leyes[field.ToUpper()] = string.IsNullOrWhiteSpace(unidad) ? nombre : nombre + " " + unidad;
                }
            }
            output.Add(headerLeyes);

            // Fila total general
            var gran = new MiningRow { Zona = OreControlUi.T("Totals"), Cantidad = granTotal == granTotalTonValidas ? $"{granTotal:N0}" : $"{granTotal:N0} ({granTotalTonValidas:N0})", IsGranTotal = true };
            foreach (var field in gradeFields)
            {
                // A field with no valid tonnage in any block is left out of the grand totals row.
                if (granTonValidas[field] > 0 && AppData.ZoneFieldByName.TryGetValue(field, out var cm))
                {
                    double ponderado = granSumas[field] / granTonValidas[field];
                    gran.Leyes[field.ToUpper()] = ponderado.ToString($"F{cm.Decimals}");
                }
            }
            output.Add(gran);

            return (output, gradeFields);
        }

        /// <summary>
        /// Formats one zone's selected grade values from the lookup with each field's decimals,
        /// keyed by uppercased field name. It returns an empty map when the zone is not in the
        /// lookup.
        /// </summary>
        private static Dictionary<string, string> FormatZoneFieldsMineria(int zoneId, string[] gradeFields)
        {
            var result = new Dictionary<string, string>();
            if (!AppData.ZoneCharLookup.TryGetValue(zoneId, out var fields))
            {
                return result;
            }

            foreach (var f in gradeFields)
            {
                if (fields.TryGetValue(f, out var cf))
                {
                    if (cf.numeric_value != null && AppData.ZoneFieldByName.TryGetValue(f, out var meta))
                    {
                        result[f.ToUpper()] = cf.numeric_value.Value.ToString($"F{meta.Decimals}");
                    }
                }
            }

            return result;
        }

        // --------------------------------------------------
        // PROCESAR MINERAL Y MARGINAL (POR ZONA)
        // --------------------------------------------------
        public async Task<(List<MiningZonaRow> rows, string[] gradeFields)> ProcesarViajesMineralMarginalPorZona(DateTime fechaIni, DateTime fechaFin, string fieldMode, string unloadFilter)
        {
            var incidencias = new List<string>();
            var output = new List<MiningZonaRow>();
            // As in the unload-point report, LastTrips receives the unfiltered trip list.
            var trips = await _api.GetTripsAsync(_conn.Token, _conn.WorkId, fechaIni, fechaFin);
            LastTrips = trips;

            // Uses the same inclusion rule as the unload-point report: mineral or marginal
            // material, or a ROM unload point.
            var mm = trips.Where(t =>
                (!string.IsNullOrWhiteSpace(t.material) &&
                    (t.material.Contains("mineral", StringComparison.OrdinalIgnoreCase) ||
                     t.material.Contains("marginal", StringComparison.OrdinalIgnoreCase)))
                ||
                (!string.IsNullOrWhiteSpace(t.unload_point_name) &&
                    t.unload_point_name.Contains("ROM", StringComparison.OrdinalIgnoreCase))
            ).ToList();

            // The grouping below also drops trips without a zone and labels missing unload points
            // the same way.
            var zoneLookup = AppData.Zones.ToDictionary(z => z.id, z => z.name);

            // Agrupar por zona y punto de descarga
            var data = mm
                .Where(t => t.zone_id != null)
                .GroupBy(t => new { zone_id = t.zone_id!.Value, unload_point_name = (t.unload_point_name ?? OreControlUi.T("NoUnload")) })
                .Select(g =>
                {
                    string zoneName = zoneLookup.TryGetValue(g.Key.zone_id, out var zn) ? zn : OreControlUi.T("UnknownZone");
                    string unidad = g.Select(x => x.quantity_unit).FirstOrDefault(u => !string.IsNullOrWhiteSpace(u)) ?? "";
                    return (
                        zone_id: g.Key.zone_id,
                        zone_name: zoneName,
                        unload_point_name: g.Key.unload_point_name,
                        viajes: g.Count(),
                        cantidad: g.Sum(x => x.quantity ?? 0),
                        unidad: unidad
                    );
                }).ToList();

            // Filtrar por punto de descarga si se especifica
            if (!string.IsNullOrWhiteSpace(unloadFilter))
            {
                // Here the filter is a plain case-insensitive substring of the unload point name.
                // "ROM" keeps any point containing ROM, and no special values are recognized.
                data = data.Where(r => !string.IsNullOrWhiteSpace(r.unload_point_name) &&
                                        r.unload_point_name.Contains(unloadFilter, StringComparison.OrdinalIgnoreCase)).ToList();
            }

            // Rows are regrouped by zone and sorted by zone name. Each zone block lists its unload
            // points.
            var zonasAgrupadas = data.GroupBy(r => new { r.zone_id, r.zone_name })
                .OrderBy(g => g.Key.zone_name);

            // Same grade column sets as the unload-point report, chosen by fieldMode.
            string[] gradeFields;
            switch (fieldMode)
            {
                case "Corto":
                    gradeFields = new[] { "cu", "s", "zn", "pb" };
                    break;
                case "Medio":
                    gradeFields = new[] { "cu", "s", "zn", "pb", "sb", "as" };
                    break;
                default:
                    gradeFields = new[] { "cu", "s", "zn", "pb", "sb", "as", "fe", "ag", "bi", "hg", "th" };
                    break;
            }

            double granTotal = 0;
            double granTotalTonValidas = 0;
            var granSumas = new Dictionary<string, double>();
            var granTonValidas = new Dictionary<string, double>();
            foreach (var f in gradeFields) { granSumas[f] = 0; granTonValidas[f] = 0; }

            foreach (var zona in zonasAgrupadas)
            {
                int zonaId = zona.Key.zone_id;
                string zonaName = zona.Key.zone_name;
                // The zone's hauled tonnage adds to the grand total whether or not the zone has
                // grades.
                double zonaCantidad = zona.Sum(x => x.cantidad);
                granTotal += zonaCantidad;

                // Get zone tonnage
                double zonaTon = 0;
                // The zone's reference tonnage is its "peso" value from the lookup. It stays 0
                // when the zone has no LM data or no numeric peso, and then percentages show 0.0%.
                if (AppData.ZoneCharLookup.TryGetValue(zonaId, out var zoneFields))
                {
                    if (zoneFields.TryGetValue("peso", out var pesoVal) && pesoVal.numeric_value != null)
                    {
                        zonaTon = pesoVal.numeric_value.Value;
                    }
                }

                // Every value in this map is a formatted number, so the emptiness test below
                // amounts to "the zone has at least one selected grade".
                var totLeyes = FormatZonaFieldsMineriaZona(zonaId, gradeFields);
                // Only zones with a grade and positive hauled tonnage count toward valid tonnage.
                // Each field's weighted sum uses hauled tonnage, not peso.
                if (totLeyes.Any(x => !string.IsNullOrWhiteSpace(x.Value)) && zonaCantidad > 0)
                {
                    granTotalTonValidas += zonaCantidad;
                    if (AppData.ZoneCharLookup.TryGetValue(zonaId, out var zf))
                    {
                        foreach (var field in gradeFields)
                        {
                            if (zf.TryGetValue(field, out var cf))
                            {
                                if (cf.numeric_value != null)
                                {
                                    granSumas[field] += zonaCantidad * cf.numeric_value.Value;
                                    granTonValidas[field] += zonaCantidad;
                                }
                            }
                        }
                    }
                }

                // Fila del título de la zona
                output.Add(new MiningZonaRow
                {
                    Zona = zonaName ?? "",
                    Cantidad = zonaTon > 0 ? $"{zonaTon:N0}" : "",
                    Leyes = totLeyes,
                    IsTitle = true
                });

                // Detalle por punto de descarga
                foreach (var desc in zona.OrderByDescending(x => x.cantidad))
                {
                    // Detail rows are sorted by quantity, largest first. Each shows its share of
                    // the zone's peso. For example, 250 t hauled against a peso of 1,000 gives
                    // "25.0%", and the share can pass 100% when more was hauled than peso.
                    double porcentajeDesc = 0;
                    if (zonaTon > 0)
                    {
                        porcentajeDesc = desc.cantidad / zonaTon * 100;
                    }
                    output.Add(new MiningZonaRow
                    {
                        Zona = desc.unload_point_name,
                        Cantidad = $"{desc.cantidad:N0} [{desc.viajes}v]",
                        Porcentaje = $"{porcentajeDesc:F1}%"
                    });
                }

                // Fila de totales de la zona
                double zonaPorcentaje = 0;
                // Same ratio for the whole zone. For example, 1,200 t hauled against 1,000 t of
                // peso gives "120.0%".
                if (zonaTon > 0)
                {
                    zonaPorcentaje = zonaCantidad / zonaTon * 100;
                }

                output.Add(new MiningZonaRow
                {
                    Zona = OreControlUi.T("Totals") + " " + zonaName,
                    Cantidad = $"{zonaCantidad:N0}",
                    Porcentaje = $"{zonaPorcentaje:F1}%",
                    IsTotal = true
                });

                output.Add(new MiningZonaRow { IsSpacer = true });
            }

            // Fila cabecera de leyes
            var headerLeyesZona = new MiningZonaRow { Zona = "", Cantidad = "TM", Porcentaje = "", IsGranTotal = true };
            // Header row with field names and units, such as "Pb %". It is flagged IsGranTotal
            // with an empty percentage, placed before the grand total row.
            foreach (var field in gradeFields)
            {
                if (AppData.ZoneFieldByName.TryGetValue(field, out var cm))
                {
                    string nombre = cm.name ?? field;
                    string unidad = cm.unit_symbol ?? "";
                    headerLeyesZona.Leyes[field.ToUpper()] = string.IsNullOrWhiteSpace(unidad) ? nombre : nombre + " " + unidad;
                }
            }

            output.Add(headerLeyesZona);

            // Fila total general
            var gran = new MiningZonaRow { Zona = OreControlUi.T("Totals"), Cantidad = granTotal == granTotalTonValidas ? $"{granTotal:N0}" : $"{granTotal:N0} ({granTotalTonValidas:N0})", IsGranTotal = true };
            // The grand grades are weighted by hauled tonnage over the zones that had each field.
            // A field no zone had stays blank.
            foreach (var field in gradeFields)
            {
                if (granTonValidas[field] > 0 && AppData.ZoneFieldByName.TryGetValue(field, out var cm))
                {
                    double ponderado = granSumas[field] / granTonValidas[field];
                    gran.Leyes[field.ToUpper()] = ponderado.ToString($"F{cm.Decimals}");
                }
            }
            output.Add(gran);

            return (output, gradeFields);

        }

        /// <summary>
        /// Returns the zone's selected grades formatted with each field's decimals, for example
        /// "CU" mapped to "1.25". It is empty when the zone has no lookup entry or no fields, and
        /// it omits non-numeric values and fields without metadata.
        /// </summary>
        private static Dictionary<string, string> FormatZonaFieldsMineriaZona(int zoneId, string[] gradeFields)
        {
            var result = new Dictionary<string, string>();
            if (!AppData.ZoneCharLookup.TryGetValue(zoneId, out var fields) || fields.Count == 0)
            {
                return result;
            }
            foreach (var f in gradeFields)
            {
                if (fields.TryGetValue(f, out var cf))
                {
                    if (cf.numeric_value != null && AppData.ZoneFieldByName.TryGetValue(f, out var meta))
                    {
                        result[f.ToUpper()] = cf.numeric_value.Value.ToString($"F{meta.Decimals}");
                    }
                }
            }
            return result;
        }
    }
}
