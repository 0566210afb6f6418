/*
 * Opens the dashboard form for work 7 over one day and reads each report's grid as rows of
 * strings. Open resets the shared session through Start, stores an identity, shows the form, and
 * switches it to a date range. Each switch starts an asynchronous refresh, and the test waits
 * until the DataRefreshed count grows and the form's _refreshing flag clears. Report then picks a
 * report or refreshes the current one, and returns the header row followed by every cell, with
 * empty or non-text cells as "".
 */
using System.Windows.Forms;
using OreControl;
using OreControl.Models;
using static RecMin.Tests.OreControlSession;

namespace RecMin.Tests;

/// <summary>
/// The dashboard as 015 opens it, for work 7 of minetrack-dashboard.json, over 10 March 2026.
/// </summary>
[Collection("OreControl")]
public class OreControlDashboardTests
{
    /// <summary>
    /// Labels are compared in their translated form so the expected rows follow the interface
    /// language.
    /// </summary>
    private static string T(string key) => OreControlUi.T(key);

    private static DashboardForm Open(out Func<int> refreshes)
    {
        Start();
        // The form reads this identity through the ApiIdentity.Read hook that Start installs.
        Saved = new AppUser { Email = "jefe@mina.test", Password = "s3creta" };
        var form = new DashboardForm { SelectedWorkId = 7 };
        int count = 0;
        form.DataRefreshed += (_, _) => count++;
        refreshes = () => count;
        form.Show();
        // Showing the form starts the first refresh. Waiting for it to end keeps its results from
        // landing after the range is changed.
        Pump(() => count > 0 && !Field<bool>(form, "_refreshing"));
        // Choosing the date-range mode starts a second refresh, which must also finish before the
        // range is set.
        Field<ComboBox>(form, "cmbModoTiempo").SelectedItem = "Entre fechas";
        Pump(() => count > 1 && !Field<bool>(form, "_refreshing"));
        // Setting the range starts no wait here; the next Report call does the waiting. The range
        // covers a single day, from midnight to 23:59:59.
        Field<DateTimePicker>(form, "dtDesde").Value = new DateTime(2026, 3, 10);
        Field<DateTimePicker>(form, "dtHasta").Value = new DateTime(2026, 3, 10, 23, 59, 59);
        return form;
    }

    /// <summary>Chooses the report (or refreshes it when it is already chosen) and returns the grid.</summary>
    private static List<string[]> Report(DashboardForm form, Func<int> refreshes, string report)
    {
        int before = refreshes();
        var combo = Field<ComboBox>(form, "cmbInforme");
        // Selecting the item that is already selected raises no change, so the refresh button is
        // clicked instead to start a new query.
        if (Equals(combo.SelectedItem, report)) Field<Button>(form, "btnRefrescar").PerformClick();
        else combo.SelectedItem = report;
        // Both conditions are needed: the counter shows a refresh finished after this call, and
        // the cleared flag shows no later one is still running.
        Pump(() => refreshes() > before && !Field<bool>(form, "_refreshing"));
        var grid = Field<DataGridView>(form, "dataGridView1");
        return new[] { grid.Columns.Cast<DataGridViewColumn>().Select(c => c.HeaderText).ToArray() }
            .Concat(grid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells.Cast<DataGridViewCell>().Select(c => c.Value as string ?? "").ToArray()))
            .ToList();
    }

    [Fact]
    public void DashboardShowsTripsByUnloadPointWithPlantStockpileAndGrandTotals()
    {
        using var form = Open(out var refreshes);
        var rows = Report(form, refreshes, "Planta + Acopios");
        string[] spacer = { "", "", "", "", "", "" };
        // The bracket counts trips, and the figure in parentheses leaves out the unknown zone.
        // ROM: 2,100 minus 200 gives 1,900. The Cu grade is weighted by tonnes of known zones:
        // (1000 * 1.20 + 900 * 0.60) / 1900 = 0.92. The grand total adds the stockpile's 300: 2100
        // / 2200 = 0.95.
        Assert.Equal(new[]
        {
            new[] { T("UnloadZone"), "TM", "Cu %", "S %", "Pb %", "As ppm" },
            new[] { "ROM Planta", "", "", "", "", "" },
            new[] { T("UnknownZone"), "200 [1v]", "", "", "", "" },
            new[] { "Z-101", "1,000 [1v]", "1.20", "2.00", "0.1235", "812" },
            new[] { "Z-102", "900 [2v]", "0.60", "1.00", "", "" },
            new[] { T("Totals") + " ROM Planta", "2,100 (1,900)", "0.92", "1.53", "0.1235", "812" },
            spacer,
            new[] { "Acopio Norte", "", "", "", "", "" },
            new[] { "Z-101", "300 [1v]", "1.20", "2.00", "0.1235", "812" },
            new[] { T("Totals") + " Acopio Norte", "300", "1.20", "2.00", "0.1235", "812" },
            spacer,
            new[] { T("PlantTotal"), "2,100 (1,900)", "0.92", "1.53", "0.1235", "812" },
            new[] { T("StockpileTotal"), "300", "1.20", "2.00", "0.1235", "812" },
            spacer,
            new[] { "", "TM", "Cu %", "S %", "Pb %", "As ppm" },
            new[] { T("Totals"), "2,400 (2,200)", "0.95", "1.59", "0.1235", "812" },
        }, rows);
        // What 015 reads when the dashboard has refreshed: ore trips with a zone, at ROM or a stockpile.
        Assert.Equal(7, form.WorkId);
        // Each trip's tonnes, largest first. Z-102's 900 in two trips is the 500 and the 400.
        Assert.Equal(new double?[] { 1000, 500, 400, 300, 200 }, form.DisplayTrips.Select(t => t.quantity));
    }

    [Fact]
    public void UnloadReportKeepsTripsWithoutUnloadPointAndWarnsOfMisroutedLoads()
    {
        using var form = Open(out var refreshes);
        // With this box ticked, each misrouted trip writes a line to the observations box.
        Field<CheckBox>(form, "avisos").Checked = true;
        var rows = Report(form, refreshes, "Descarga");
        // Unload point titles: trips without one stand under their own title.
        Assert.Equal(new[] { T("NoUnload"), "Acopio Norte", "ACOPIO TAJO 3", "ROM Planta" }, rows.Where(r => r[0] != "" && r[1] == "").Select(r => r[0]));
        Assert.Contains(new[] { "Z-102", "100 [1v]", "0.60", "1.00", "", "" }, rows);
        // Against the plant report, this adds Z-102's 100 with no unload point and 50 at ACOPIO
        // TAJO 3, giving 2,550, or 2,350 without the unknown 200. Cu: (1350 * 1.20 + 1000 * 0.60)
        // / 2350 = 0.94.
        Assert.Equal(new[] { T("Totals"), "2,550 (2,350)", "0.94", "1.57", "0.1235", "812" }, rows.Last());
        // Waste unloaded at ROM gets one sign, ore unloaded outside ROM and stockpiles two.
        static string At(string time) => DateTimeOffset.Parse(time).ToLocalTime().ToString("dd/MM HH:mm");
        Assert.Equal(new[]
        {
            $"⚠ {At("2026-03-10T10:20:00+00:00")} | Luis | CAM-22 | Estéril | Z-102 | ROM Planta",
            $"⚠⚠ {At("2026-03-10T13:20:00+00:00")} | Eva | CAM-23 | Mineral | Z-102 | ",
        }, Field<TextBox>(form, "observaciones").Lines.Where(l => l != ""));
    }

    [Fact]
    public void ZoneReportTakesTheLmCharacterizationOfEachZone()
    {
        using var form = Open(out var refreshes);
        var rows = Report(form, refreshes, "Zonas");
        string[] spacer = { "", "", "", "", "", "", "" };
        // A zone's first row gives its tonnage and grades. Each percentage is tonnes unloaded over
        // that tonnage: 1,000 / 40,000 = 2.5%, 50 / 40,000 = 0.1%, and Z-101's 1,350 / 40,000 =
        // 3.4%. A zone without tonnage shows 0.0%.
        Assert.Equal(new[]
        {
            new[] { T("ZoneUnload"), "TM", "%", "Cu %", "S %", "Pb %", "As ppm" },
            new[] { T("UnknownZone"), "", "", "", "", "", "" },
            new[] { "ROM Planta", "200 [1v]", "0.0%", "", "", "", "" },
            new[] { T("Totals") + " " + T("UnknownZone"), "200", "0.0%", "", "", "", "" },
            spacer,
            new[] { "Z-101", "40,000", "", "1.20", "2.00", "0.1235", "812" },
            new[] { "ROM Planta", "1,000 [1v]", "2.5%", "", "", "", "" },
            new[] { "Acopio Norte", "300 [1v]", "0.8%", "", "", "", "" },
            new[] { "ACOPIO TAJO 3", "50 [1v]", "0.1%", "", "", "", "" },
            new[] { T("Totals") + " Z-101", "1,350", "3.4%", "", "", "", "" },
            spacer,
            new[] { "Z-102", "10,000", "", "0.60", "1.00", "", "" },
            new[] { "ROM Planta", "900 [2v]", "9.0%", "", "", "", "" },
            new[] { T("NoUnload"), "100 [1v]", "1.0%", "", "", "", "" },
            new[] { T("Totals") + " Z-102", "1,000", "10.0%", "", "", "", "" },
            spacer,
            new[] { "", "TM", "", "Cu %", "S %", "Pb %", "As ppm" },
            new[] { T("Totals"), "2,550 (2,350)", "", "0.94", "1.57", "0.1235", "812" },
        }, rows);
    }

    [Fact]
    public void RefreshQueriesTheChosenRangeAgain()
    {
        using var form = Open(out var refreshes);
        Assert.Contains(new[] { "Z-101", "1,000 [1v]", "1.20", "2.00", "0.1235", "812" }, Report(form, refreshes, "Planta"));
        // Moving the end of the range one day later adds a 999 t trip to Z-101. The second Report
        // call for the same item goes through the refresh button. The totals become 3,099 (2,899),
        // and Cu (1999 * 1.20 + 540) / 2899 = 1.01.
        Field<DateTimePicker>(form, "dtHasta").Value = new DateTime(2026, 3, 11, 23, 59, 59);
        var rows = Report(form, refreshes, "Planta");
        Assert.Contains(new[] { "Z-101", "1,999 [2v]", "1.20", "2.00", "0.1235", "812" }, rows);
        Assert.Equal(new[] { T("Totals"), "3,099 (2,899)", "1.01", "1.69", "0.1235", "812" }, rows.Last());
    }

    [Fact]
    public void ReportChosenDuringARefreshIsShownWhenItEnds()
    {
        using var form = Open(out var refreshes);
        int before = refreshes();
        var combo = Field<ComboBox>(form, "cmbInforme");
        combo.SelectedItem = "Descarga";
        // The second choice is made while the first report's refresh is still running, and the
        // grid must show the last choice, the zone report, once that refresh ends.
        combo.SelectedItem = "Zonas";
        Pump(() => refreshes() > before && !Field<bool>(form, "_refreshing"));
        Assert.Equal(T("ZoneUnload"), Field<DataGridView>(form, "dataGridView1").Columns[0].HeaderText);
    }
}
