/*
 * Loads holes from a freshly provisioned deposit database into the project through the
 * hole-selection form, on each engine. The first test checks that only the chosen hole arrives,
 * with its collar and both samples. The second switches the thread to a decimal-comma culture. It
 * then checks that each sample gets the colour of its own interval in the "Leyes" legend. In both
 * tests the poll selects a hole, clicks button1 and then leer_sondeos, and waits for the form to
 * close.
 */
using System.Globalization;
using MelviLor;
using RMFreeCore.Common;
using RMFreeCore.IO.Xml;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.Models;
using RMFreeForms;

namespace RecMin.Tests;

[Trait("Process", "009Dialogs")] // run in a test process of their own (see .ci/run)
public class DrillholeSelectTests
{
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void SelectedDrillholesAreLoadedIntoTheProjectWithTheirSamples(BlockDatabaseType type)
    {
        using var ui = ModalDriver.OnThisThread(); // before the dialog is made: its constructor may already await
        using var db = new CoreTestDatabases.Scratch(type);
        using (IDatabaseEngine e = db.Open())
        {
            // Provisioning creates the deposit tables that the inserts below fill.
            DepositDatabaseProvisioner.Initialize(e, type);
            string q(string n) => e.EscapeIdentifier(n);
            // Two holes: S-1 at (100, 200, 50) and S-2 at (300, 200, 50).
            e.ExecuteNonQuery($"INSERT INTO {q("sondeos")} ({q("idsondeo")}, {q("sondeo")}, {q("este")}, {q("norte")}, {q("elevacion")}, {q("CL ESTE")}, {q("CL NORTE")}, {q("CL Z")}, {q("plan")}, {q("control")}, {q("cat")}, {q("idsector")}, {q("idgrupo")}) VALUES (11, 'S-1', 100, 200, 50, 100, 200, 50, false, false, 0, 0, 0), (12, 'S-2', 300, 200, 50, 300, 200, 50, false, false, 0, 0, 0)");
            e.ExecuteNonQuery($"INSERT INTO {q("angulos")} VALUES (11, 0, 0, -90), (11, 50, 0, -90), (12, 0, 0, -90), (12, 50, 0, -90)");
            // Only S-1 gets samples: two 10 m intervals with 0.5 and 1.5 for element 1.
            e.ExecuteNonQuery($"INSERT INTO {q("muestras")} ({q("idsondeo")}, {q("desde")}, {q("hasta")}, {q("elemento 1")}) VALUES (11, 0, 10, 0.5), (11, 10, 20, 1.5)");
        }
        DepositInfo deposit = BlockSelectTests.Catalogue(db);
        var project = new ProyectoGeom();
        project.RememberDeposit(deposit);
        using var form = new Frm_sondeos_select(project, false);
        int step = 0;
        ModalDriver.Run(() => form.ShowDialog(), () =>
        {
            var available = FormsDialogTests.All(form).OfType<ListBox>().First(l => l.Name == "sondeos");
            // Waits until the list shows S-1, since the form may fill it after opening.
            if (step == 0 && available.Items.Cast<SondeoTablesService.SondeoListItem>().FirstOrDefault(h => h.Nombre == "S-1") is { } hole)
            {
                available.SelectedItem = hole;
                FormsDialogTests.All(form).OfType<Button>().First(b => b.Name == "button1").PerformClick();
                ModalDriver.Click(FormsDialogTests.All(form).OfType<Button>().First(b => b.Name == "leer_sondeos"));
                step = 1;
            }
            return step == 1 && !form.Visible;
        });

        var hole = Assert.Single(project.Sondeos.Sondeos);
        // Only S-1 arrives, with its collar coordinates and both samples.
        Assert.Equal(("S-1", 100d, 200d, 50d, 2), (hole.Nombre, hole.X0, hole.Y0, hole.Z0, hole.Assays.Count));
    }

    /// <summary>Samples 0.5 and 1.5 of element Cu, coloured by its legend "Leyes" (limits 0, 1, 2) on a machine whose culture writes a decimal comma.</summary>
    [Theory]
    [MemberData(nameof(CoreTestDatabases.Engines), MemberType = typeof(CoreTestDatabases))]
    public void SamplesGetTheirLegendColourUnderADecimalCommaCulture(BlockDatabaseType type)
    {
        using var ui = ModalDriver.OnThisThread();
        using var db = new CoreTestDatabases.Scratch(type);
        using (IDatabaseEngine e = db.Open())
        {
            DepositDatabaseProvisioner.Initialize(e, type);
            string q(string n) => e.EscapeIdentifier(n);
            e.ExecuteNonQuery($"INSERT INTO {q("sondeos")} ({q("idsondeo")}, {q("sondeo")}, {q("este")}, {q("norte")}, {q("elevacion")}, {q("CL ESTE")}, {q("CL NORTE")}, {q("CL Z")}, {q("plan")}, {q("control")}, {q("cat")}, {q("idsector")}, {q("idgrupo")}) VALUES (11, 'S-1', 100, 200, 50, 100, 200, 50, false, false, 0, 0, 0)");
            e.ExecuteNonQuery($"INSERT INTO {q("angulos")} VALUES (11, 0, 0, -90), (11, 50, 0, -90)");
            // Cu is linked to the legend "Leyes" through its colores column.
            e.ExecuteNonQuery($"INSERT INTO {q("elementos")} ({q("elemento")}, {q("nombre")}, {q("colores")}) VALUES (1, 'Cu', 'Leyes')");
            e.ExecuteNonQuery($"INSERT INTO {q("muestras")} ({q("idsondeo")}, {q("desde")}, {q("hasta")}, {q("elemento 1")}) VALUES (11, 0, 10, 0.5), (11, 10, 20, 1.5)");
        }
        // The expected colours are read from this definition's items, whether or not a saved
        // "Leyes" already existed.
        var legend = new LegendDefinition { Name = "Leyes", IsNumeric = true, IsInterval = true, NullColor = unchecked((int)0xFF808080) };
        legend.Items.AddRange(LegendLibrary.GenerateIntervals(0m, 1m, 3));
        if (LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, "Leyes") == null)
            LegendLibrary.Save(RecMinPaths.AppDrawPath, null, legend, LegendLibrary.Fingerprint(RecMinPaths.AppDrawPath));
        var project = new ProyectoGeom();
        project.RememberDeposit(BlockSelectTests.Catalogue(db));
        CultureInfo culture = Thread.CurrentThread.CurrentCulture;
        // es-ES writes 0,5 instead of 0.5, so grades go through a culture with a decimal comma.
        // The finally block restores the thread's culture even when the run fails.
        Thread.CurrentThread.CurrentCulture = new CultureInfo("es-ES");
        try
        {
            using var form = new Frm_sondeos_select(project, false);
            int step = 0;
            ModalDriver.Run(() => form.ShowDialog(), () =>
            {
                var available = FormsDialogTests.All(form).OfType<ListBox>().First(l => l.Name == "sondeos");
                if (step == 0 && available.Items.Count > 0)
                {
                    // Only S-1 exists here, so the first entry is that hole.
                    available.SelectedIndex = 0;
                    FormsDialogTests.All(form).OfType<Button>().First(b => b.Name == "button1").PerformClick();
                    ModalDriver.Click(FormsDialogTests.All(form).OfType<Button>().First(b => b.Name == "leer_sondeos"));
                    step = 1;
                }
                return step == 1 && !form.Visible;
            });
        }
        finally { Thread.CurrentThread.CurrentCulture = culture; }

        // Takes the colour of the first value of each sample.
        var colours = Assert.Single(project.Sondeos.Sondeos).Assays.Select(a => a.Valores[0].ColorArgb);
        // 0.5 falls in the first interval and 1.5 in the second, so the samples take the first two
        // item colours in that order.
        Assert.Equal(new[] { legend.Items[0].ColorArgb, legend.Items[1].ColorArgb }, colours);
    }
}
