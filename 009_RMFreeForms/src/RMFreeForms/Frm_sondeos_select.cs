/*
 * Lets the user pick a deposit, filter its drillholes by group, sector, category, planned state,
 * zone, section or named selection, and move them into a selected list. Picking a deposit refills
 * every filter and table combo while the _trabajando flag holds back list reloads, then lists the
 * matching holes. Reading the list drops holes without a usable survey, stores a database
 * selection under a new GUID, builds each hole's trajectory, intervals and assay colors into a new
 * project group, and closes. A grade-control tab reads rows on a background task behind a debounce
 * timer and cancellation token, and batch actions work on the selected list.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Configuration;
using System.IO;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using GarmeRen;
using System.Windows.Forms;
using MelviLor;
using System.Text.RegularExpressions;
using RMFreeCore;
using RMFreeCore.Common;
using RMFreeCore.Data.Factory;
using RMFreeCore.Models;
using RMFreeCore.IO.Xml;
using QuavaRex.Labels;
namespace RMFreeForms {
    /// <summary>
    /// CurrentDepositInfo is the state every loader and action reads, and most of them return early
    /// while it is null. The sondeos list or the grade grid holds the available holes, and lista
    /// holds the chosen ones.
    /// </summary>
    public class Frm_sondeos_select : Form {
        /// <summary>
        /// Dropdown preview for the right-hand legend combo (leyennum). It is rebuilt each time the
        /// legend list reloads.
        /// </summary>
        private LegendComboPreviewController _rightLegendPreview;
        /// <summary>
        /// Dropdown preview for the left-hand legend combo (leyennum2). It is disposed and rebuilt
        /// together with the right-hand one.
        /// </summary>
        private LegendComboPreviewController _leftLegendPreview;
        /// <summary>
        /// The Initialize* steps create and place the extra controls (grade tabs, batch bar, import
        /// and manage buttons) against the designer controls. They must run before
        /// ApplyLocalization, which writes into those controls, and before
        /// BuildModernOpeningLayout, which re-parents them.
        /// </summary>
        public Frm_sondeos_select(MelviLor.ProyectoGeom proyecto, bool darkMode, DepositColorPreferences colorPreferences = null, RMFreeCore.Configuration.SondeoAppearancePreferences appearancePreferences = null) {
            InitializeComponent();

            // A null project throws at once. Every read later adds groups and holes to this
            // object.
            _proyecto = proyecto ?? throw new ArgumentNullException(nameof(proyecto));
            _darkMode = darkMode;
            // Missing color or appearance preferences are replaced by new default instances, so
            // later code never checks these fields for null.
            _colorPreferences = colorPreferences ?? new DepositColorPreferences();
            _appearancePreferences = appearancePreferences ?? new RMFreeCore.Configuration.SondeoAppearancePreferences();
            InitializeGradeControl();
            InitializeBatchActions();
            InitializeDatabaseImport();
            InitializeNamedSelections();
            ApplyLocalization();
            // Mono's WinForms fails laying out a multi-column list narrower than its border (a
            // negative scroll position), so there the lists keep one column.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT) sondeos.MultiColumn = lista.MultiColumn = false;
            // The layout is rebuilt only after all controls exist and have text, because it moves
            // them into new panels and disposes any left over.
            BuildModernOpeningLayout();
            ApplyFormTheme();
            OpeningWindowSizeMemory.Attach(this, "Drillholes");

            // Both hole lists are multi-column with a fixed pixel column width, so the width is
            // measured again whenever the font changes size.
            foreach (ListBox list in new[] { sondeos, lista })
            {
                list.FontChanged += (_, _) => UpdateHoleListColumnWidth(list);
                // On Windows a DPI change also triggers the measurement. WatchDpi keeps that event
                // out of this method body.
                if (Environment.OSVersion.Platform == PlatformID.Win32NT) WatchDpi(list);
            }
        }

        // Control.DpiChangedAfterParent is missing from Mono's WinForms, so it is reached on Windows only, outside the constructor.
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static void WatchDpi(ListBox list) => list.DpiChangedAfterParent += (_, _) => UpdateHoleListColumnWidth(list);

        /// <summary>
        /// Sets a multi-column list's column width to its widest item text plus padding scaled from
        /// 10 px at 96 DPI. At 144 DPI the padding is 15 px, so a widest name of 80 px gives a 95
        /// px column.
        /// </summary>
        private static void UpdateHoleListColumnWidth(ListBox list)
        {
            // An empty list keeps whatever column width it had before.
            if (list.Items.Count == 0) return;
            int textWidth = 0;
            foreach (object item in list.Items)
                textWidth = Math.Max(textWidth,
                    TextRenderer.MeasureText(list.GetItemText(item), list.Font).Width);
            // Rounds up, so 120 DPI gives ceil(12.5) = 13 px of padding.
            int widthPaddingPx = (int)Math.Ceiling(10 * list.Dpi() / 96.0);
            list.ColumnWidth = textWidth + widthPaddingPx;
        }

        /// <summary>
        /// One row of the warning shown after reading: a hole whose survey had to be extended, its
        /// last surveyed distance, and the depth its data needed.
        /// </summary>
        private sealed class SondeoDesviacionExtendidaInfo {
            public string Nombre { get; init; } = "";
            public double UltimaDesviacion { get; init; }
            public double DistanciaNecesaria { get; init; }
        }

        /// <summary>
        /// Returns the deepest finite Hasta among the hole's lithology and assay intervals, or 0
        /// when it has neither. AbrirSondeosSeleccion compares this with the last survey station.
        /// </summary>
        private static double ObtenerProfundidadMaximaDatos(int idSondeo,
            Dictionary<int, List<LitoIntervalRaw>> litoBySondeo,
            Dictionary<int, List<AssayIntervalRaw>> assaysBySondeo) {
        double maximo = 0;

        if (litoBySondeo.TryGetValue(idSondeo, out List<LitoIntervalRaw> litologias)) {
            foreach (LitoIntervalRaw lito in litologias)
                if (double.IsFinite(lito.Hasta)) maximo = Math.Max(maximo, lito.Hasta);
        }

        if (assaysBySondeo.TryGetValue(idSondeo, out List<AssayIntervalRaw> assays)) {
            foreach (AssayIntervalRaw assay in assays)
                if (double.IsFinite(assay.Hasta)) maximo = Math.Max(maximo, assay.Hasta);
        }

        return maximo;
        }

        /// <summary>
        /// Looks up a text in the "FrmDrillholeSelect" section of the localization service.
        /// </summary>
        private static string TranslateDrillholeForm(string key) => RMFreeCore.Localization.LocalizationService.T("FrmDrillholeSelect", key);

        /// <summary>
        /// Builds the table context for the current deposit from the sample and lithology combos.
        /// When a chosen option carries a catalog table, that catalog replaces the context's
        /// assay-field or lithology-legend table.
        /// </summary>
        private SondeoDataSourceContext SelectedTableSource() {
            var muestras = combomue.SelectedItem as SondeoTablesService.TableOption;
            var litologias = combolito.SelectedItem as SondeoTablesService.TableOption;
            SondeoDataSourceContext source = SondeoTableSetService.Select(SondeoTableSetService.Context(CurrentDepositInfo),
                muestras?.TableName ?? "muestras", litologias?.TableName ?? "litologia");
            // The catalog override is applied only for a non-empty CatalogTable. Otherwise the
            // value SondeoTableSetService.Select produced stays.
            if (!string.IsNullOrEmpty(muestras?.CatalogTable)) source.AssayFieldsTable = muestras.CatalogTable;
            if (!string.IsNullOrEmpty(litologias?.CatalogTable)) source.LithologyLegendTable = litologias.CatalogTable;
            return source;
        }

        /// <summary>
        /// Applies the shared light or dark theme, then the opening-layout theme with leer_sondeos
        /// passed as the highlighted button.
        /// </summary>
        private void ApplyFormTheme() {
            WinFormsThemeHelper.ApplyTheme(this, _darkMode);
            // The tab pages are given the form's themed back color explicitly, so they blend with
            // the form instead of keeping their own background.
            _normalTab.BackColor = _gradeTab.BackColor = BackColor;
            DataOpeningLayout.Theme(this, _darkMode, leer_sondeos);
        }

        private void ApplyLocalization() {
            LocalizeGradeControl();
            LocalizeBatchActions();
            Text = TranslateDrillholeForm("Title");
            label1.Text = TranslateDrillholeForm("Project");
            leer_sondeos.Text = TranslateDrillholeForm("ReadDrillholes");
            cerrar.Text = TranslateDrillholeForm("Close");
            todos.Text = TranslateDrillholeForm("All");
            tod.Text = TranslateDrillholeForm("All");
            label4.Text = TranslateDrillholeForm("Elements");
            label5.Text = TranslateDrillholeForm("Legends");
            label2.Text = TranslateDrillholeForm("Search");
            label3.Text = TranslateDrillholeForm("Group");
            label6.Text = TranslateDrillholeForm("Sector");
            label7.Text = TranslateDrillholeForm("Section");
            label8.Text = TranslateDrillholeForm("Zone");
            label9.Text = TranslateDrillholeForm("Selection");
            label10.Text = TranslateDrillholeForm("Category");
            label11.Text = TranslateDrillholeForm("AlphanumericTable");
            label12.Text = TranslateDrillholeForm("NumericTable");
            plan.Text = TranslateDrillholeForm("Planned");
            real.Text = TranslateDrillholeForm("Completed");
        }

        /// <summary>
        /// Extends a hole's survey to a required depth by copying the last station's azimuth and
        /// inclination. Stations at 0, 50 and 100 with data down to 120 gain a station at 120
        /// oriented like the one at 100. The method returns true and reports 100 as the original
        /// last distance.
        /// </summary>
        private static bool CompletarDesviacionHastaProfundidad(Sondeo sondeo, double distanciaNecesaria,
            out double ultimaDistanciaOriginal) {
            ultimaDistanciaOriginal = 0;

            // A missing list or fewer than two stations leaves the survey alone, returns false and
            // reports 0.
            if (sondeo.Desviaciones == null || sondeo.Desviaciones.Count < 2)
                return false;

            // The survey list is replaced by a sorted copy without non-finite stations. This
            // happens even when the method later returns false.
            sondeo.Desviaciones = sondeo.Desviaciones
                .Where(d => double.IsFinite(d.Distancia) && double.IsFinite(d.Azimut) &&
                            double.IsFinite(d.Inclinacion))
                .OrderBy(d => d.Distancia)
                .ToList();
            // Filtering may leave fewer than two stations, which again means no extension.
            if (sondeo.Desviaciones.Count < 2) return false;

            SondeoDesviacion ultimo = sondeo.Desviaciones[^1];

            ultimaDistanciaOriginal = ultimo.Distancia;

            // A depth that equals the last distance once either side is rounded to single
            // precision counts as already covered. Small float noise in the stored data then does
            // not add a station.
            if ((float)ultimaDistanciaOriginal == distanciaNecesaria ||
                (float)distanciaNecesaria == ultimaDistanciaOriginal) return false;

            // A required depth at or above the last station, up to a 1E-6 margin, needs no
            // extension.
            if (distanciaNecesaria <= ultimo.Distancia + 1E-6) return false;

            // Appending keeps the list sorted, because the new distance is larger than every
            // existing one.
            sondeo.Desviaciones.Add(new SondeoDesviacion {
                Distancia = distanciaNecesaria,
                Azimut = ultimo.Azimut,
                Inclinacion = ultimo.Inclinacion
            });

            return true;
        }

        /// <summary>
        /// Colors one assay field of every hole in a group from a legend, writing ColorArgb on each
        /// value. Null, unparseable and unmatched values get the legend's NullColor.
        /// </summary>
        private void AplicarLeyendaSondeos(ProyectoGeom proj, int groupIndex, int fieldIndex,
        LegendDefinition legend) {
            if (proj == null || legend == null) return;

            // A group index outside the project's groups does nothing.
            if (groupIndex < 0 || groupIndex >= proj.Sondeos.Groups.Count) return;

            // A negative field index, such as an unselected combo's -1, does nothing.
            if (fieldIndex < 0) return;

            foreach (Sondeo sondeo in proj.Sondeos.GetSondeosOfGroup(groupIndex)) {
                if (sondeo?.Assays == null) continue;

                foreach (SondeoIntervaloMulti interval in sondeo.Assays) {
                    // Intervals with fewer values than fieldIndex + 1 are skipped and keep their
                    // current color.
                    if (interval?.Valores == null || fieldIndex >= interval.Valores.Count) continue;

                    SondeoAssayValue valor = interval.Valores[fieldIndex];
                    if (valor == null) continue;

                    object valorVisual = valor.Value;

                    // Both a null and a database null take the legend's null color.
                    if (valorVisual == null || valorVisual == DBNull.Value) {
                        valor.ColorArgb = legend.NullColor;
                        continue;
                    }

                    // For a text legend, the value's string must equal an item's ExactValue
                    // exactly. C# string equality is ordinal and case-sensitive.
                    if (!legend.IsNumeric) {
                        string textoValor = valorVisual.ToString();

                        LegendItem? item = legend.Items.FirstOrDefault(i => i.ExactValue == textoValor);

                        valor.ColorArgb = item != null
                            ? item.ColorArgb
                            : legend.NullColor;

                        continue;
                    }

                    // The value goes through an invariant-culture string and is parsed back with
                    // the invariant culture. A boxed 2.5 becomes "2.5" and parses to 2.5 whatever
                    // the user's decimal separator.
                    if (!double.TryParse(
                        Convert.ToString(valorVisual, CultureInfo.InvariantCulture),
                        NumberStyles.Any,
                        CultureInfo.InvariantCulture,
                        out double valorNumerico)) {
                        valor.ColorArgb = legend.NullColor;
                        continue;
                    }

                    // The first item in list order whose MinValue is at or below the value wins.
                    // With items ordered 5, 1, 0 a value of 3 skips 5 and takes 1, so the item
                    // order decides the bands.
                    LegendItem? itemNumerico = legend.Items.FirstOrDefault(i =>
                        valorNumerico >= i.MinValue
                    );

                    valor.ColorArgb = itemNumerico != null
                        ? itemNumerico.ColorArgb
                        : legend.NullColor;
                }
            }
        }


        /// <summary>
        /// Runs the whole first fill under a wait cursor: localization, legend combos, then
        /// deposits.
        /// </summary>
        private void Frm_sondeos_select_Load(object sender, EventArgs e) {
            Cursor = Cursors.WaitCursor;
            ApplyLocalization();
            // Legends are loaded before deposits. Choosing a deposit ends in
            // RestoreDrillholeColors, which needs the legend combos already filled to select saved
            // legend names.
            leer_leyendas_Pro();
            leer_list_deposit();
            Cursor = Cursors.Default;
            // Posted to run after Load finishes. When no deposit could be preselected but some
            // exist, the deposit dropdown is focused and opened.
            BeginInvoke(() => { if (listDeposits.SelectedIndex < 0 && listDeposits.Items.Count > 0) { listDeposits.Focus(); listDeposits.DroppedDown = true; } });
        }

        /// <summary>
        /// Loads the deposit list from the application data folder and selects the remembered
        /// deposit. It then runs the same refresh a user's pick would.
        /// </summary>
        private void leer_list_deposit() {
            // While the flag is set, binding the combo cannot trigger list or field reloads, and
            // the buttons it controls are disabled.
            _trabajando = true;
            Cursor = Cursors.WaitCursor;
            estado.Text = TranslateDrillholeForm("Status.SearchingProjects");
            try {
                var deposits = RMFreeCore.IO.Xml.DepositsXmlReader.LoadDeposits(RMFreeCore.Common.RecMinPaths.AppDataPath);

                listDeposits.DisplayMember = "Nombre";
                listDeposits.DataSource = deposits;
                estado.Text = listDeposits.Items.Count > 0 ? string.Empty : TranslateDrillholeForm("Status.NoProjects");
                // The selection preferences choose a saved deposit from the loaded list, with the
                // project's default deposit also passed in.
                var savedDepositObj = _selectionPreferences.ResolveDeposit(deposits, _proyecto.DefaultDeposit);

                // With no match, nothing is selected and the form waits for the user.
                listDeposits.SelectedIndex = savedDepositObj != null ? deposits.IndexOf(savedDepositObj) : -1;
            } finally {
                Cursor = Cursors.Default;
                _trabajando = false;
            }

            // Setting SelectedIndex in code does not raise SelectionChangeCommitted, so the
            // handler is called directly to load the filters for the preselected deposit.
            if (listDeposits.SelectedIndex >= 0) {
                try {
                    listDeposits_SelectionChangeCommitted(listDeposits, EventArgs.Empty);
                } catch (Exception ex) {
                    // A failure while loading the deposit's data clears the busy state and shows
                    // the message in the status label instead of ending Load.
                    _trabajando = false;
                    Cursor = Cursors.Default;
                    estado.Text = ex.Message;
                }
            }
        }

        /// <summary>
        /// Switches the form to the chosen deposit, refilling every filter and table combo and then
        /// the hole list.
        /// </summary>
        private void listDeposits_SelectionChangeCommitted(object sender, EventArgs e) {
            DepositInfo selectedDeposit = listDeposits.SelectedItem as DepositInfo;
            if (selectedDeposit == null) return;
            // Deposits are compared by reference. Only a different object clears the grade rows
            // and both hole lists. Re-picking the same deposit keeps the chosen holes.
            bool depositChanged = !ReferenceEquals(CurrentDepositInfo, selectedDeposit);
            if (depositChanged) ResetGradeDeposit();
            CurrentDepositInfo = selectedDeposit;
            // The choice is stored both in the project and in the selection preferences, so the
            // next opening preselects it.
            _proyecto.RememberDeposit(selectedDeposit);
            _selectionPreferences.RememberDeposit(selectedDeposit);


            // The info box shows the file path for file-based deposits, or the database type and
            // name for server deposits.
            if (CurrentDepositInfo.IsAccess)
                info_p.Text = CurrentDepositInfo.FileAccess;
            else
                info_p.Text = CurrentDepositInfo.TipoBd + " / " + CurrentDepositInfo.BdGeodata;

            // Holds back list loads while the combos are refilled. Each SelectedIndex change would
            // otherwise query the holes again.
            _trabajando = true;
            try {
                // Makes sure the selection table exists for this deposit before any combo or
                // selection is read.
                RMFreeCore.Data.Factory.SondeoSelectionsService.EnsureTableAndCleanup(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath);
                cargar_comboSectores();
                cargar_comboGrupos();
                cargar_comboZonas();
                cargar_comboSecciones();
                cargar_comboSelecciones();
                cargar_comboCategorias();
                // The lithology and sample table combos are filled before the element combo,
                // because cargar_comboCamposCol reads the assay-field table from the sample
                // combo's current choice.
                cargar_comboTablasLito();
                cargar_comboTablasMuestras();
                cargar_comboCamposCol();
            } finally {
                // The flag is cleared and the list loaded in finally. Even when a combo load
                // throws, the form leaves the busy state and shows whatever holes the filters
                // allow.
                _trabajando = false;
                cargar_listaSondeos(1);
            }
        }

        /// <summary>
        /// Fills the sample table combo for the deposit and selects the first option. Binding it
        /// raises SelectedIndexChanged, which reloads the element combo unless _trabajando is set.
        /// </summary>
        private void cargar_comboTablasMuestras() {
            if (CurrentDepositInfo == null) return;

            List<SondeoTablesService.TableOption> options = SondeoTablesService.ReadTablasMuestras(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath);
            combomue.DataSource = options;
            combomue.DisplayMember = "Caption";
            combomue.ValueMember = "TableName";
            combomue.SelectedIndex = combomue.Items.Count > 0 ? 0 : -1;
        }

        /// <summary>
        /// Fills the lithology table combo for the deposit and selects the first option when there
        /// is one.
        /// </summary>
        private void cargar_comboTablasLito() {
            if (CurrentDepositInfo == null) return;

            List<SondeoTablesService.TableOption> options = SondeoTablesService.ReadTablasLitologias(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath);
            combolito.DataSource = options;
            combolito.DisplayMember = "Caption";
            combolito.ValueMember = "TableName";
            combolito.SelectedIndex = combolito.Items.Count > 0 ? 0 : -1;
        }

        /// <summary>
        /// Fills both legend combos with the numeric legends only, sorted by name. A localized
        /// default entry sits first in each, and the preview controllers are recreated for the new
        /// list.
        /// </summary>
        private void leer_leyendas_Pro() {
            List<LegendPreviewData> legendPreviews = RMFreeCore.IO.Xml.LegendsXmlReader
                .LoadLegendPreviews(RMFreeCore.Common.RecMinPaths.AppDrawPath)
                .Where(preview => preview.IsNumeric)
                .OrderBy(preview => preview.Name)
                .ToList();

            var leyendasNombres = legendPreviews.Select(preview => preview.Name).ToList();
            // Index 0 is the default entry. SelectedAssayLegend turns it back into an empty legend
            // name.
            leyendasNombres.Insert(0, TranslateDrillholeForm("DefaultElementLegend"));


            // Each combo gets its own copy of the names. Binding two combos to one list object
            // would share a currency manager and make them change selection together.
            leyennum.DataSource = new List<string>(leyendasNombres);
            leyennum.SelectedIndex = 0;
            leyennum2.DataSource = new List<string>(leyendasNombres);
            // The right side starts on the default legend and the left side starts with none.
            leyennum2.SelectedIndex = -1;

            // The old preview controllers are disposed before new ones attach to the same combos.
            _rightLegendPreview?.Dispose();
            _leftLegendPreview?.Dispose();

            _rightLegendPreview = new LegendComboPreviewController(
                leyennum,
                legendPreviews,
                fixedOptions: new[] { leyendasNombres[0] });

            _leftLegendPreview = new LegendComboPreviewController(
                leyennum2,
                legendPreviews,
                fixedOptions: new[] { leyendasNombres[0] });
            // Saved choices are restored once the legend names exist. Before a deposit is chosen,
            // the call returns at once.
            RestoreDrillholeColors();
        }

        /// <summary>
        /// Fills both element combos from the assay-field table that goes with the chosen sample
        /// table, then restores the saved colors for the deposit.
        /// </summary>
        private void cargar_comboCamposCol() {
            if (CurrentDepositInfo == null) return;

            string tablaCampos = SelectedTableSource().AssayFieldsTable;
            List<ElementoInfo> elementos = SondeoTablesService.ReadElementos(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, tablaCampos, RMFreeCore.Common.AppContextGlobal.Usuario);

            // The data source is cleared before the display and value members change, so the new
            // members apply when the list is bound again.
            camposcol.DataSource = null;
            camposcol.DisplayMember = "Display";
            camposcol.ValueMember = "Nombre";
            camposcol.DataSource = elementos;

            if (camposcol.Items.Count > 0)
                camposcol.SelectedIndex = 0;
            else
                camposcol.SelectedIndex = -1;

            // The left combo is bound to a separate copy so its selection does not follow the
            // right combo's.
            List<ElementoInfo> segundosElementos = new List<ElementoInfo>(elementos);
            camposcol2.DataSource = null;
            camposcol2.DisplayMember = "Display";
            camposcol2.ValueMember = "Nombre";
            camposcol2.DataSource = segundosElementos;
            // The left element starts empty, so no left-hand assay display is set up unless the
            // user or the saved preferences choose one.
            camposcol2.SelectedIndex = -1;
            // Restoring runs after both element combos are filled, because it selects the saved
            // element by name among their items.
            RestoreDrillholeColors();
        }

        /// <summary>
        /// Fills the category combo for the deposit and selects its first entry, which then drives
        /// the category filter in the where clause.
        /// </summary>
        private void cargar_comboCategorias() {
            if (CurrentDepositInfo == null) return;

            List<string> categorias = SondeoTablesService.ReadCategorias(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath);

            categoria.DataSource = null;
            categoria.DataSource = categorias;
            categoria.SelectedIndex = categoria.Items.Count > 0 ? 0 : -1;
        }

        /// <summary>
        /// Fills the named-selection combo with nothing chosen. The manage button's state is
        /// refreshed first, even when no deposit is set.
        /// </summary>
        private void cargar_comboSelecciones() {
            UpdateNamedSelectionAvailability();
            if (CurrentDepositInfo == null) return;

            List<string> selecciones = SondeoTablesService.ReadSelecciones(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath);
            seleccion.DataSource = null;
            seleccion.DataSource = selecciones;
            seleccion.SelectedIndex = -1;
        }

        /// <summary>
        /// Fills the section combo with nothing chosen, so the section filter is off until the user
        /// picks one.
        /// </summary>
        private void cargar_comboSecciones() {
            if (CurrentDepositInfo == null) return;

            List<string> secciones = SondeoTablesService.ReadSecciones(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath);

            seccion.DataSource = null;
            seccion.DataSource = secciones;
            seccion.SelectedIndex = -1;
        }

        /// <summary>
        /// Fills the zone combo with zone objects shown by name, with nothing chosen.
        /// </summary>
        private void cargar_comboZonas() {
            if (CurrentDepositInfo == null) return;

            List<ZonaInfo> zonas = SondeoTablesService.ReadZonas(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath);

            zona.DataSource = null;
            zona.DisplayMember = "Nombre";
            zona.ValueMember = "IdZona";
            zona.DataSource = zonas;
            zona.SelectedIndex = -1;
        }

        /// <summary>
        /// Fills the group combo and selects its first group, so the group filter applies from the
        /// start.
        /// </summary>
        private void cargar_comboGrupos() {
            if (CurrentDepositInfo == null) return;

            List<GrupoInfo> grupos = SondeoTablesService.ReadGrupos(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath);

            grupo.DataSource = null;
            grupo.DisplayMember = "Nombre";
            grupo.ValueMember = "IdGrupo";
            grupo.DataSource = grupos;
            grupo.SelectedIndex = grupo.Items.Count > 0 ? 0 : -1;
        }

        /// <summary>
        /// Fills the sector combo with nothing chosen.
        /// </summary>
        private void cargar_comboSectores() {
            if (CurrentDepositInfo == null) return;

            List<SectorInfo> sectores = SondeoTablesService.ReadSectores(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath);

            sector.DataSource = null;
            sector.DisplayMember = "Nombre";
            sector.ValueMember = "IdSector";
            sector.DataSource = sectores;
            sector.SelectedIndex = -1;
        }

        /// <summary>
        /// Builds the SQL filter on the hole table with the "s." alias. Category "3", Planned
        /// checked, sector 7 and group 2 give " s.control = false AND s.cat = 3 AND s.plan = TRUE
        /// AND s.idsector = 7 AND s.idgrupo = 2".
        /// </summary>
        private string GenerarWhereClauseConS() {
            string whereClause = " s.control = false";

            if (!string.IsNullOrWhiteSpace(categoria.Text)) {
                // Category "0", an empty text or text that is not an integer matches holes whose
                // cat is 0 or null. Any other integer matches that category exactly.
                whereClause += categoria.Text == "0" || !int.TryParse(categoria.Text, NumberStyles.Integer, CultureInfo.InvariantCulture, out int categoriaId)
                    ? " AND (s.cat = 0 OR s.cat IS NULL)"
                    : " AND s.cat = " + categoriaId.ToString(CultureInfo.InvariantCulture);
            } else {
                whereClause += " AND (s.cat = 0 OR s.cat IS NULL)";
            }

            // With the All radio checked, neither plan condition is added.
            if (plan.Checked) {
                whereClause += " AND s.plan = TRUE";
            } else if (real.Checked) {
                whereClause += " AND s.plan = FALSE";
            }

            if (sector.SelectedIndex >= 0) {
                SectorInfo sectorInfo = sector.SelectedItem as SectorInfo;
                whereClause += $" AND s.idsector = {sectorInfo.IdSector}";
            }

            if (grupo.SelectedIndex >= 0) {
                GrupoInfo grupoInfo = grupo.SelectedItem as GrupoInfo;
                // A group whose IdGrupo is -99 adds no group condition.
                if (grupoInfo.IdGrupo != -99) {
                    whereClause += $" AND s.idgrupo = {grupoInfo.IdGrupo}";
                }
            }

            return whereClause;
        }

        /// <summary>
        /// Reloads the available holes. tipo 1 uses the plain filter, 2 adds the selected zone, 3
        /// reads the chosen section and 4 the chosen named selection. It does nothing while
        /// _trabajando is set, and in grade-control mode it queues a grade read instead.
        /// </summary>
        private void cargar_listaSondeos(byte tipo = 1) {
            if (CurrentDepositInfo == null) return;

            if (_trabajando) return;
            if (GradeControlActive) { QueueGradeRead(); return; }
            var sondeosCollection = new List<SondeoTablesService.SondeoListItem>();

            string whereClause = GenerarWhereClauseConS();
            string selectionName = "";

            if (tipo == 1) {
                // The plain read queries the hole table without an alias, so every "s." in the
                // clause is removed: " s.control = false" becomes " control = false".
                whereClause = whereClause.Replace("s.", "");
                sondeosCollection = SondeoTablesService.ReadSondeos(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, whereClause);
            } else if (tipo == 2) {
                ZonaInfo zonaItem = zona.SelectedItem as ZonaInfo;
                // The zone read needs a selected zone, because zonaItem is dereferenced without a
                // check.
                whereClause += $" AND i.idzona = {zonaItem.IdZona}";
                sondeosCollection = SondeoTablesService.ReadSondeosZona(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, whereClause);
            } else if (tipo == 3) {
                selectionName = seccion.Text;
                // Sections and named selections are read through the same call. The seleccion flag
                // and the final argument tell them apart.
                whereClause += " AND seleccion = false";
                sondeosCollection = SondeoTablesService.ReadSondeosSeccionSeleccion(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, selectionName, whereClause, false);
            } else if (tipo == 4) {
                selectionName = seleccion.Text;
                whereClause += " AND seleccion = true";
                sondeosCollection = SondeoTablesService.ReadSondeosSeccionSeleccion(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, selectionName, whereClause, true);
            }

            // The list is refilled inside BeginUpdate and EndUpdate, so thousands of adds repaint
            // once.
            sondeos.BeginUpdate();
            sondeos.Items.Clear();
            foreach (var item in sondeosCollection) {
                sondeos.Items.Add(item);
            }
            sondeos.EndUpdate();
            // The column width is measured again for the new names.
            UpdateHoleListColumnWidth(sondeos);

            numsondeos.Text = sondeos.Items.Count.ToString();
        }

        /// <summary>
        /// Closes with Cancel and does not read anything.
        /// </summary>
        private void cerrar_Click(object sender, EventArgs e) {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void listDeposits_SelectedIndexChanged(object sender, EventArgs e) {
        }

        /// <summary>
        /// The read button stores and opens the chosen holes.
        /// </summary>
        private void leer_sondeos_Click(object sender, EventArgs e) {
            guarda_seleccion_sondeos();
        }

        /// <summary>
        /// Opens the chosen holes. It removes duplicates and holes without a valid survey, stores a
        /// selection row and builds the project group. Failures are shown in a message box, and the
        /// button and cursor are restored in finally.
        /// </summary>
        private void guarda_seleccion_sondeos() {
            if (CurrentDepositInfo == null) return;

            // Duplicates by IdSondeo are removed and the first occurrence kept, so a hole is
            // stored only once in the selection.
            List<SondeoTablesService.SondeoListItem> allItems = lista.Items.Cast<SondeoTablesService.SondeoListItem>()
                .GroupBy(item => item.IdSondeo)
                .Select(group => group.First())
                .ToList();
            if (allItems.Count == 0) {
                MessageBox.Show(TranslateDrillholeForm("Selection.Empty"), TranslateDrillholeForm("MessageBox.Title"),
                  MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            Cursor = Cursors.WaitCursor;
            // The read button is disabled during the work, so a second click cannot start a second
            // read.
            leer_sondeos.Enabled = false;
            estado.Text = TranslateDrillholeForm("Status.CheckingDeviations");

            try {
                // Holes with missing or invalid surveys are dropped here and removed from the
                // chosen list. The surveys read for the rest come back for reuse.
                allItems = LimpiarSondeosIncompletos(allItems, out Dictionary<int, List<SondeoDesviacionRaw>> desviacionesPorSondeo);
                if (allItems.Count == 0) {
                    MessageBox.Show(TranslateDrillholeForm("Selection.NoValidDrillholes"),
                        TranslateDrillholeForm("MessageBox.Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                // Each read stores its holes under a new GUID. Every data query in
                // AbrirSondeosSeleccion filters by that id.
                string selectionId = Guid.NewGuid().ToString();
                SondeoTablesService.InsertSelection(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, selectionId, _proyecto.Sesion,
                    RMFreeCore.Common.AppContextGlobal.Usuario, CurrentDepositInfo.Codigo, allItems);

                AbrirSondeosSeleccion(selectionId, desviacionesPorSondeo);
            } catch (Exception ex) {
                MessageBox.Show(RMFreeCore.Localization.LocalizationService.T("FrmDrillholeSelect", "Error.OpeningDrillholes", ex.Message),
                    TranslateDrillholeForm("Error.Title"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            } finally {
                Cursor = Cursors.Default;
                leer_sondeos.Enabled = true;
                estado.Text = string.Empty;
            }
        }

        /// <summary>
        /// "&gt;&gt;&gt;" moves every available hole, from the list or from the grade grid, into
        /// the chosen list.
        /// </summary>
        private void button2_Click(object sender, EventArgs e) {
            MoveAvailableToSelection(true);
        }

        /// <summary>
        /// "&lt;&lt;&lt;" empties the chosen list.
        /// </summary>
        private void button3_Click(object sender, EventArgs e) {
            lista.Items.Clear();
            numlista.Text = lista.Items.Count.ToString();
        }

        /// <summary>
        /// "&lt;" removes the highlighted holes from the chosen list.
        /// </summary>
        private void button4_Click(object sender, EventArgs e) {

            // Matching is by IdSondeo, so any other entry with the same hole id leaves as well.
            var todaviaSeleccionar = lista.SelectedItems.OfType<SondeoTablesService.SondeoListItem>()
            .Select(i => i.IdSondeo)
            .ToHashSet(); 

            var restantes = lista.Items.OfType<SondeoTablesService.SondeoListItem>()
            .Where(i => !todaviaSeleccionar.Contains(i.IdSondeo))
            .Cast<object>()
            .ToArray();

            
            lista.BeginUpdate();
            try {
                lista.Items.Clear();
                lista.Items.AddRange(restantes);
            } finally {
                lista.EndUpdate();
            }

            numlista.Text = lista.Items.Count.ToString();
        }

        /// <summary>
        /// "&gt;" moves only the highlighted available holes.
        /// </summary>
        private void button1_Click_1(object sender, EventArgs e) {
            MoveAvailableToSelection(false);
        }

        /// <summary>
        /// A right-click release on the available list moves its highlighted holes, like "&gt;".
        /// </summary>
        private void sondeos_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Right) return;
            MoveAvailableToSelection(false);
        }

        /// <summary>
        /// Double-clicking a chosen hole with the left button removes it.
        /// </summary>
        private void lista_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Left)
                return;

            // IndexFromPoint returns -1 for a click below the last item, which removes nothing.
            int index = lista.IndexFromPoint(e.Location);
            if (index < 0) return;

            lista.Items.RemoveAt(index);
            numlista.Text = lista.Items.Count.ToString();
        }

        /// <summary>
        /// Double-clicking an available hole adds it alone, unless it is already in the chosen
        /// list.
        /// </summary>
        private void sondeos_DoubleClick(object sender, EventArgs e) {
            if (sondeos.SelectedIndex < 0) return;
            if (sondeos.SelectedItem is not SondeoTablesService.SondeoListItem selected) return;
            AddSelection(new[] { selected });
        }

        /// <summary>
        /// Warns which holes had their survey extended to reach their data. At most 30 are listed,
        /// so 45 holes give 30 lines plus one line saying 15 more.
        /// </summary>
        private void MostrarDesviacionesExtendidas(IReadOnlyCollection<SondeoDesviacionExtendidaInfo> drillholes) {
            if (drillholes == null || drillholes.Count == 0)
                return;

            const int limite = 30;

            var lines = drillholes
                .Take(limite)
                .Select(item => RMFreeCore.Localization.LocalizationService.T("FrmDrillholeSelect", "Deviation.ExtendedDetail",
                    item.Nombre, item.UltimaDesviacion, item.DistanciaNecesaria))
                .ToList();

            if (drillholes.Count > limite)
                lines.Add(RMFreeCore.Localization.LocalizationService.T("FrmDrillholeSelect", "Deviation.MoreItems", drillholes.Count - limite));

            string mensaje = string.Join(Environment.NewLine, lines);

            MessageBox.Show(
                RMFreeCore.Localization.LocalizationService.T("FrmDrillholeSelect", "Deviation.ExtendedMessage", mensaje),
                TranslateDrillholeForm("Deviation.ExtendedTitle"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Warns which holes were left out for an incomplete survey. Each name appears once with a
        /// bullet, names differing only in case count as one, and an empty result shows nothing.
        /// </summary>
        private void MostrarSondeosIncompletos(IEnumerable<SondeoTablesService.SondeoListItem> drillholes)
        {
            if (drillholes == null)
                return;

            string nombres = string.Join(Environment.NewLine, drillholes.Select(item => "• " + item.Nombre).Distinct(StringComparer.OrdinalIgnoreCase));
            if (string.IsNullOrWhiteSpace(nombres))
                return;

            MessageBox.Show(
                RMFreeCore.Localization.LocalizationService.T("FrmDrillholeSelect", "Deviation.IncompleteMessage", nombres),
                TranslateDrillholeForm("Deviation.IncompleteTitle"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Builds a new project group from the stored selection. It reads collars, lithology, zones
        /// and assays, extends each survey to its data, computes the 3D path and interval end
        /// points, and applies legend colors and display defaults. Then it closes the form.
        /// </summary>
        private void AbrirSondeosSeleccion(string selectionId, IReadOnlyDictionary<int, List<SondeoDesviacionRaw>> desviacionesPorSondeo) {
            if (CurrentDepositInfo == null) return;

            // AddGroup returns the new group's index. Every later step reaches the group through
            // that index.
            int groupIdx = _proyecto.Sondeos.AddGroup(TranslateDrillholeForm("Group.DefaultName"));

            string tableAssays = SelectedTableSource().AssaysTable;
            string tableAssayFields = SelectedTableSource().AssayFieldsTable;

            // The element list read here is passed to the assay read and is also used later to
            // define the group's assay fields.
            var elementsInfo = SondeoTablesService.ReadElementos(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, tableAssayFields, RMFreeCore.Common.AppContextGlobal.Usuario);
            Dictionary<int, List<AssayIntervalRaw>> muestrasPorSondeo = SondeoTablesService.ReadMuestrasIntervalsRaw(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, selectionId, tableAssays, elementsInfo)
                .GroupBy(x => x.IdSondeo)
                .ToDictionary(g => g.Key, g => g.ToList());

            var datosSondeos = SondeoTablesService.ReadSelectedSondeosRaw(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, selectionId);
            // Hole names are drawn unless every hole read is a grade-control hole. An empty read
            // also draws them.
            _proyecto.Sondeos.Groups[groupIdx].DrawNames =
                datosSondeos.Count == 0 || datosSondeos.Any(hole => !hole.IsGC);

            string tableLito = SelectedTableSource().LithologyTable;
            string tableLitoLegend = SelectedTableSource().LithologyLegendTable;
            var litoDict = SondeoTablesService.ReadLithologyIntervalsRaw(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, selectionId, tableLito, tableLitoLegend)
                .GroupBy(x => x.IdSondeo)
                .ToDictionary(g => g.Key, g => g.ToList());

            // The zone catalog keeps zones with a positive id and a non-blank name, with the name
            // trimmed.
            _proyecto.Sondeos.Groups[groupIdx].ZoneCatalog = SondeoTablesService.ReadZonas(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath)
                .Where(z => z.IdZona > 0 && !string.IsNullOrWhiteSpace(z.Nombre))
                .Select(z => new SondeoZoneDefinition { Id = z.IdZona, Name = z.Nombre.Trim() })
                .ToList();
            var zonesBySondeo = SondeoTablesService.ReadZoneIntervalsRaw(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, selectionId)
                .GroupBy(z => z.IdSondeo)
                .ToDictionary(g => g.Key, g => g.ToList());
            // The group keeps its own clone of the context, so later changes to this object do not
            // reach the group.
            _proyecto.Sondeos.Groups[groupIdx].DataSourceContext = new SondeoDataSourceContext {
                RequireConfiguredDeposit = true,
                Deposit = CurrentDepositInfo,
                Connection = CurrentDepositInfo.IsServer
                        ? RMFreeCore.IO.Xml.ConnectionsXmlReader.LoadConnectionByCodigo(RMFreeCore.Common.RecMinPaths.AppDataPath, CurrentDepositInfo.IdConnection)
                        : null,
                SelectionId = selectionId,
                AssaysTable = tableAssays,
                AssayFieldsTable = tableAssayFields,
                LithologyTable = tableLito,
                LithologyLegendTable = tableLitoLegend
            }.Clone();
            ProyectoGeom.RememberSondeoTableSource(_proyecto.Sondeos.Groups[groupIdx]);

            var drillholesExtendidos = new List<SondeoDesviacionExtendidaInfo>();

            foreach (SondeoTablesService.SondeoDataRaw sondeoData in datosSondeos) {
                var sondeo = new Sondeo {
                    Id = sondeoData.Id.ToString(),
                    IsGC = sondeoData.IsGC,
                    IsPlanned = sondeoData.IsPlanned,
                    Nombre = sondeoData.Nombre,
                    X0 = sondeoData.X0,
                    Y0 = sondeoData.Y0,
                    Z0 = sondeoData.Z0
                };

                // The survey dictionary is indexed directly. It relies on every hole in the stored
                // selection having an entry, which LimpiarSondeosIncompletos made sure of before
                // the selection was stored.
                foreach (SondeoDesviacionRaw desv in desviacionesPorSondeo[sondeoData.Id]
                             .OrderBy(x => x.Distancia)) {
                    sondeo.Desviaciones.Add(new SondeoDesviacion {
                        Distancia = desv.Distancia,
                        Azimut = desv.Azimut,
                        Inclinacion = desv.Inclinacion
                    });
                }

                // The needed depth is the deepest lithology, assay or zone interval. Zones are
                // checked separately because ObtenerProfundidadMaximaDatos does not look at them.
                double profundidadNecesaria = ObtenerProfundidadMaximaDatos(sondeoData.Id, litoDict, muestrasPorSondeo);
                if (zonesBySondeo.TryGetValue(sondeoData.Id, out var zones))
                    profundidadNecesaria = Math.Max(profundidadNecesaria, zones.Max(z => z.Hasta));

                // The survey is extended before the trajectory is computed. GetPointAtDistance
                // does not extrapolate, so intervals below the last station would otherwise share
                // the last point.
                if (CompletarDesviacionHastaProfundidad(sondeo, profundidadNecesaria, out double ultimaDistancia)) {
                    drillholesExtendidos.Add(new SondeoDesviacionExtendidaInfo {
                        Nombre = sondeo.Nombre,
                        UltimaDesviacion = ultimaDistancia,
                        DistanciaNecesaria = profundidadNecesaria
                    });
                }

                // The path must exist before any interval end point is looked up, because
                // GetPointAtDistance reads Puntos3D.
                sondeo.Puntos3D = CalcularTrayectoria(sondeo.X0, sondeo.Y0, sondeo.Z0, sondeo.Desviaciones);

                if (litoDict.TryGetValue(sondeoData.Id, out List<LitoIntervalRaw> litologias)) {
                    foreach (LitoIntervalRaw lito in litologias) {
                        // Each lithology interval keeps its color from the database and gets its
                        // start and end points on the computed path.
                        sondeo.Lithologias.Add(new SondeoIntervalo {
                            Desde = lito.Desde,
                            Hasta = lito.Hasta,
                            IdItem = lito.IdLito,
                            Valor = lito.NombreCorto,
                            Descripcion = lito.Descripcion,
                            ColorArgb = lito.ColorArgb,
                            PuntoInicio = GetPointAtDistance(sondeo, lito.Desde),
                            PuntoFin = GetPointAtDistance(sondeo, lito.Hasta)
                        });
                    }
                }
                if (zonesBySondeo.TryGetValue(sondeoData.Id, out List<SondeoTablesService.ZoneIntervalRaw> zoneIntervals)) {
                    foreach (SondeoTablesService.ZoneIntervalRaw zone in zoneIntervals) {
                        // Zone colors are derived from the zone name, so a zone name gets the same
                        // color in every hole.
                        sondeo.Zonas.Add(new SondeoIntervalo {
                            Desde = zone.Desde,
                            Hasta = zone.Hasta,
                            IdItem = zone.IdZona,
                            Valor = zone.Nombre,
                            Descripcion = zone.Nombre,
                            ColorArgb = SondeoZoneDisplay.ColorFor(zone.Nombre),
                            PuntoInicio = GetPointAtDistance(sondeo, zone.Desde),
                            PuntoFin = GetPointAtDistance(sondeo, zone.Hasta)
                        });
                    }
                }

                if (muestrasPorSondeo.TryGetValue(sondeoData.Id, out List<AssayIntervalRaw> assayIntervalosInBd)) {
                    foreach (AssayIntervalRaw assayIntervalo in assayIntervalosInBd) {

                        var sondeoInterval = new SondeoIntervaloMulti {
                            Desde = assayIntervalo.Desde,
                            Hasta = assayIntervalo.Hasta,
                            PuntoInicio = GetPointAtDistance(sondeo, assayIntervalo.Desde),
                            PuntoFin = GetPointAtDistance(sondeo, assayIntervalo.Hasta)
                        };

                        // Assay values keep their position as FieldIndex. AplicarLeyendaSondeos
                        // later addresses them by that position.
                        for (int i = 0; i < assayIntervalo.Valores.Count; i++) {
                            sondeoInterval.Valores.Add(new SondeoAssayValue {
                                FieldIndex = i,
                                Value = assayIntervalo.Valores[i]
                            });
                        }

                        sondeo.Assays.Add(sondeoInterval);
                    }
                }
                _proyecto.Sondeos.AddSondeoToGroup(groupIdx, sondeo);
            }

            SondeoGroup grupo = _proyecto.Sondeos.Groups[groupIdx];

            // The assay field definitions are rebuilt in Orden order from the same element list
            // used for the assay read.
            grupo.AssayFields.Clear();

            foreach (ElementoInfo element in elementsInfo.OrderBy(e => e.Orden)) {
                grupo.AssayFields.Add(new SondeoGroup.SondeoAssayFieldDef {
                    Name = element.Nombre,
                    Unit = element.Unidad,
                    Order = element.Orden,
                    IsNumeric = true,
                    UseInCalculations = element.Calculo,
                    IsVisible = element.Tabla,
                    NumDecimals = element.Decimales,
                    DefaultLegendName = element.Colores?.Trim() ?? string.Empty,
                    SourceElementId = element.Elemento,
                    SourceColumnName = "Elemento " + element.Elemento.ToString(CultureInfo.InvariantCulture),
                    SelectionId = selectionId
                });
            }

            // Each field with a default legend name that can be loaded is colored with it first.
            // The right and left choices below can then overwrite those colors.
            for (int i = 0; i < grupo.AssayFields.Count; i++) {
                string nombreLeyenda = grupo.AssayFields[i].DefaultLegendName;
                if (string.IsNullOrWhiteSpace(nombreLeyenda))
                    continue;

                LegendDefinition legend = RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(RMFreeCore.Common.RecMinPaths.AppDrawPath, nombreLeyenda);
                if (legend == null)
                    continue;

                AplicarLeyendaSondeos(_proyecto, groupIdx, i, legend);
            }

            // Right-hand display: the chosen element and legend become the group's first color
            // settings. The display is enabled only when an element is chosen.
            ElementoInfo selectedElement = camposcol.SelectedItem as ElementoInfo;
            string selectedLegend = SelectedAssayLegend(leyennum);
            grupo.ColorFieldName1 = selectedElement?.Nombre ?? "";
            grupo.ColorLegendName1 = selectedLegend ?? "";
            grupo.EnsureAssayDisplaySettings();
            grupo.RightAssayDisplay.FieldName = grupo.ColorFieldName1;
            grupo.RightAssayDisplay.LegendName = grupo.ColorLegendName1;
            grupo.RightAssayDisplay.Enabled = !string.IsNullOrWhiteSpace(grupo.ColorFieldName1);
            // IsInitialized is reset, so the display settings are set up again from these values.
            grupo.RightAssayDisplay.IsInitialized = false;

            if (selectedElement != null && !string.IsNullOrWhiteSpace(selectedLegend)) {
                LegendDefinition legend = RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(RMFreeCore.Common.RecMinPaths.AppDrawPath, selectedLegend);
                if (legend != null) {
                    // The element combo's position is used as the field index into each interval's
                    // values.
                    int fieldIndex = camposcol.SelectedIndex;
                    AplicarLeyendaSondeos(_proyecto, groupIdx, fieldIndex, legend);
                }
            }

            // The left side is handled the same way after the right. When both name the same
            // field, the left legend's colors are the ones left on the values.
            selectedElement = camposcol2.SelectedItem as ElementoInfo;
            selectedLegend = SelectedAssayLegend(leyennum2);
            grupo.ColorFieldName2 = selectedElement?.Nombre ?? "";
            grupo.ColorLegendName2 = selectedLegend ?? "";
            grupo.EnsureAssayDisplaySettings();
            grupo.LeftAssayDisplay.FieldName = grupo.ColorFieldName2;
            grupo.LeftAssayDisplay.LegendName = grupo.ColorLegendName2;
            grupo.LeftAssayDisplay.Enabled = !string.IsNullOrWhiteSpace(grupo.ColorFieldName2);
            grupo.LeftAssayDisplay.IsInitialized = false;

            if (selectedElement != null && !string.IsNullOrWhiteSpace(selectedLegend)) {
                LegendDefinition legend = RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(RMFreeCore.Common.RecMinPaths.AppDrawPath, selectedLegend);
                if (legend != null) {
                    int fieldIndex = camposcol2.SelectedIndex;
                    AplicarLeyendaSondeos(_proyecto, groupIdx, fieldIndex, legend);
                }
            }

            // A group made only of grade-control holes gets a collar radius of 0.15 and a fixed
            // radius of 1.0 on both assay displays.
            if (datosSondeos.Count > 0 && datosSondeos.All(hole => hole.IsGC)) {
                grupo.CollarRadius = 0.15;
                grupo.EnsureAssayDisplaySettings();
                foreach (SondeoAssayDisplaySettings settings in new[] { grupo.RightAssayDisplay, grupo.LeftAssayDisplay }) {
                    settings.UseFixedRadius = true;
                    settings.FixedRadius = 1.0;
                }
            }

            // Appearance defaults from the preferences are applied after the group's own settings
            // above.
            MelviLor.SondeoAppearanceOperations.ApplyDefaults(
                grupo,
                _appearancePreferences);
            // The group is given a draw item, and the project's 3D bounds are computed again to
            // include the new holes.
            _proyecto.EnsureDrawItem(TipoEntidad.Sondeo, groupIdx);
            _proyecto.RecalcularLimites3D();
            // The deposit and its color choices are remembered only when at least one hole was
            // loaded.
            if (grupo.Count > 0) {
                _proyecto.RememberDeposit(CurrentDepositInfo);
                _colorPreferences.RememberDrillholes(
                    CurrentDepositInfo,
                    new DepositColorChoice(grupo.ColorFieldName1, grupo.ColorLegendName1),
                    new DepositColorChoice(grupo.ColorFieldName2, grupo.ColorLegendName2));
            }

            // The extension warning is shown before the form closes, so the user sees it while the
            // form is still open.
            MostrarDesviacionesExtendidas(drillholesExtendidos);
            Close();
        }

        /// <summary>
        /// Returns the point at a depth along the hole by linear interpolation between survey
        /// stations. Puntos3D[i] is taken as the point of station i. Depths above the first station
        /// or below the last one are clamped to the end points.
        /// </summary>
        private static Point3D GetPointAtDistance(Sondeo s, double dist) {
            // With no stations, the first path point is returned, so Puntos3D must hold at least
            // one point.
            if (s.Desviaciones == null || s.Desviaciones.Count == 0) return s.Puntos3D[0];
            if (dist <= s.Desviaciones[0].Distancia) return s.Puntos3D[0];
            if (dist >= s.Desviaciones[^1].Distancia) return s.Puntos3D[^1];

            for (int i = 1; i < s.Desviaciones.Count; i++) {
                double d1 = s.Desviaciones[i - 1].Distancia;
                double d2 = s.Desviaciones[i].Distancia;
                if (dist <= d2) {
                    Point3D p1 = s.Puntos3D[i - 1];
                    Point3D p2 = s.Puntos3D[i];
                    // Stations at 0 and 50 with points at Z 1000 and 960 give, for depth 25, frac
                    // 0.5 and Z 980.
                    double frac = (dist - d1) / (d2 - d1);
                    return new Point3D(
                        p1.X + (p2.X - p1.X) * frac,
                        p1.Y + (p2.Y - p1.Y) * frac,
                        p1.Z + (p2.Z - p1.Z) * frac
                    );
                }
            }
            // Reached only if no later station is at or below the depth. It returns the last point
            // as the clamp does.
            return s.Puntos3D[^1];
        }

        /// <summary>
        /// Computes the 3D path from the collar and the surveys through SondeoTrajectory.Calculate,
        /// with its flag set to false.
        /// </summary>
        private List<Point3D> CalcularTrayectoria(double x0, double y0, double z0, List<SondeoDesviacion> desv) {
            return SondeoTrajectory.Calculate(x0, y0, z0, desv, false);
        }

        private void bar1_Click(object sender, EventArgs e) {

        }

        /// <summary>
        /// A new sample table means new assay fields, so the element combos are refilled. This is
        /// skipped while the deposit's combos load.
        /// </summary>
        private void combomue_SelectedIndexChanged(object sender, EventArgs e) {
            if (_trabajando) return;
            cargar_comboCamposCol();
        }

        /// <summary>
        /// Picking a sector clears the named selection, zone and section, then lists holes with the
        /// plain filter that now includes the sector.
        /// </summary>
        private void sector_SelectionChangeCommitted(object sender, EventArgs e) {
            if (sector.SelectedIndex < 0) return;

            seleccion.SelectedIndex = -1;
            zona.SelectedIndex = -1;
            seccion.SelectedIndex = -1;

            cargar_listaSondeos(1);
        }

        /// <summary>
        /// Picking a zone clears sector, named selection and section, then lists the holes in that
        /// zone.
        /// </summary>
        private void zona_SelectionChangeCommitted(object sender, EventArgs e) {
            if (zona.SelectedIndex < 0) return;

            sector.SelectedIndex = -1;
            seleccion.SelectedIndex = -1;
            seccion.SelectedIndex = -1;

            cargar_listaSondeos(2);
        }

        /// <summary>
        /// Picking a named selection clears sector, section and zone, then lists that selection's
        /// holes. A blank name does nothing.
        /// </summary>
        private void seleccion_SelectionChangeCommitted(object sender, EventArgs e) {
            if (seleccion.SelectedIndex < 0) return;
            if (string.IsNullOrWhiteSpace(seleccion.Text)) return;

            sector.SelectedIndex = -1;
            seccion.SelectedIndex = -1;
            zona.SelectedIndex = -1;

            cargar_listaSondeos(4);
        }

        /// <summary>
        /// Picking a section clears sector, named selection and zone, then lists that section's
        /// holes.
        /// </summary>
        private void seccion_SelectionChangeCommitted(object sender, EventArgs e) {
            if (seccion.SelectedIndex < 0) return;
            if (string.IsNullOrWhiteSpace(seccion.Text)) return;

            sector.SelectedIndex = -1;
            seleccion.SelectedIndex = -1;
            zona.SelectedIndex = -1;

            cargar_listaSondeos(3);
        }

        /// <summary>
        /// Clears sector, named selection, zone and section, then lists every hole that group,
        /// category and planned state allow.
        /// </summary>
        private void todos_Click(object sender, EventArgs e) {

            sector.SelectedIndex = -1;
            seleccion.SelectedIndex = -1;
            zona.SelectedIndex = -1;
            seccion.SelectedIndex = -1;

            cargar_listaSondeos(1);
        }

        /// <summary>
        /// A group change keeps the other filters and reloads with the plain filter.
        /// </summary>
        private void grupo_SelectionChangeCommitted(object sender, EventArgs e) {
            if (grupo.SelectedIndex < 0) return;
            cargar_listaSondeos(1);
        }

        private void categoria_SelectionChangeCommitted(object sender, EventArgs e) {

            if (categoria.SelectedIndex < 0) return;
            cargar_listaSondeos(1);
        }

        /// <summary>
        /// CheckedChanged fires both on the radio being left and on the one being chosen. Reloading
        /// only on the checked one gives one load per switch.
        /// </summary>
        private void tod_CheckedChanged(object sender, EventArgs e) {
            if (tod.Checked) cargar_listaSondeos(1);
        }

        private void plan_CheckedChanged(object sender, EventArgs e) {
            if (plan.Checked) cargar_listaSondeos(1);
        }

        private void real_CheckedChanged(object sender, EventArgs e) {
            if (real.Checked) cargar_listaSondeos(1);
        }

        /// <summary>
        /// A survey is usable when at least two stations have finite distance, azimuth and
        /// inclination and the deepest lies beyond the shallowest. Two stations both at 0 fail.
        /// </summary>
        private static bool DesviacionesValidas(IEnumerable<SondeoDesviacionRaw> desviaciones) {
            if (desviaciones == null) return false;

            var validas = desviaciones
                .Where(d =>
                    !double.IsNaN(d.Distancia) && !double.IsInfinity(d.Distancia) &&
                    !double.IsNaN(d.Azimut) && !double.IsInfinity(d.Azimut) &&
                    !double.IsNaN(d.Inclinacion) && !double.IsInfinity(d.Inclinacion))
                .OrderBy(d => d.Distancia)
                .ToList();
            if (validas.Count < 2) return false;
            return validas[^1].Distancia > validas[0].Distancia;
        }

        /// <summary>
        /// Removes the given holes from the chosen list by id. It walks backwards so removing an
        /// item does not shift the indexes still to be checked.
        /// </summary>
        private void QuitarSondeosDeLista(IEnumerable<SondeoTablesService.SondeoListItem> sondeosAQuitar) {
            var ids = sondeosAQuitar.Select(x => x.IdSondeo).ToHashSet();
            lista.BeginUpdate();
            try {
                for (int i = lista.Items.Count - 1; i >= 0; i--) {
                    if (lista.Items[i] is SondeoTablesService.SondeoListItem item && ids.Contains(item.IdSondeo))
                        lista.Items.RemoveAt(i);
                }
            }
            finally {
                lista.EndUpdate();
            }

            numlista.Text = lista.Items.Count.ToString();
        }

        /// <summary>
        /// Splits the chosen holes into those with a usable survey and those without. The rest are
        /// removed from the list and reported. Surveys for every hole come back through the out
        /// dictionary.
        /// </summary>
        private List<SondeoTablesService.SondeoListItem> LimpiarSondeosIncompletos(
            IEnumerable<SondeoTablesService.SondeoListItem> sondeosSeleccionados, out Dictionary<int, List<SondeoDesviacionRaw>> desviacionesPorSondeo) {
            var validos = new List<SondeoTablesService.SondeoListItem>();
            var invalidos = new List<SondeoTablesService.SondeoListItem>();
            // The out dictionary is set before the early return, so callers always get a non-null
            // dictionary.
            desviacionesPorSondeo = new Dictionary<int, List<SondeoDesviacionRaw>>();

            if (CurrentDepositInfo == null) return validos;

            var listaSondeos = sondeosSeleccionados.ToList();
            // Surveys for all holes are read in one call instead of one per hole.
            desviacionesPorSondeo = SondeoTablesService.ReadDesviacionesBySondeo(CurrentDepositInfo, RMFreeCore.Common.RecMinPaths.AppDataPath, listaSondeos.Select(item => item.IdSondeo));

            foreach (SondeoTablesService.SondeoListItem item in listaSondeos) {
                if (desviacionesPorSondeo.TryGetValue(item.IdSondeo, out List<SondeoDesviacionRaw> desviaciones) &&
                    DesviacionesValidas(desviaciones))
                    validos.Add(item);
                else
                    invalidos.Add(item);
            }

            if (invalidos.Count > 0) {
                QuitarSondeosDeLista(invalidos);
                MostrarSondeosIncompletos(invalidos);
            }

            return validos;
        }
        
        /// <summary>
        /// Import callback supplied by the form's owner. The form passes a clone of the current
        /// table context, and a false result skips the reload that follows.
        /// </summary>
        public Func<SondeoDataSourceContext, bool> ImportData { get; set; }

        /// <summary>
        /// Batch action picker above the chosen list. Index 0 is a header, 1 to 5 open batch
        /// dialogs and 6 opens label printing.
        /// </summary>
        private readonly ComboBox _batchActions = new() { DropDownStyle = ComboBoxStyle.DropDownList, DropDownWidth = 600, Dock = DockStyle.Fill };
        private readonly Button _runBatch = new() { Dock = DockStyle.Fill };
        /// <summary>
        /// The key order sets the action indexes that UpdateBatchAvailability and RunBatchAction
        /// rely on.
        /// </summary>
        private readonly string[] _batchKeys = { "Actions", "Audit", "Properties", "Export", "Formula", "Delete", "Labels" };
        /// <summary>
        /// Opens the table-set editor. It stays disabled until a deposit with sample and lithology
        /// tables is loaded.
        /// </summary>
        private readonly Button _tableSetsLink = new() { Text = "⋯", Enabled = false };
        private readonly ToolTip _tableSetsTip = new();

        /// <summary>
        /// Grade-control mode is on exactly when the second tab of _holeTypes is selected.
        /// </summary>
        private bool GradeControlActive => _holeTypes.SelectedIndex == 1;

        /// <summary>
        /// Looks up a text in the "GradeControlSelect" section, passing any format arguments.
        /// </summary>
        private static string GradeText(string key, params object[] args) => RMFreeCore.Localization.LocalizationService.T("GradeControlSelect", key, args);

        /// <summary>
        /// Builds the grade-control tab: options row, virtual grid and status label. It wires every
        /// option change to a debounced re-read and stops pending reads when the form closes or is
        /// disposed.
        /// </summary>
        private void InitializeGradeControl() {
            // The form grows 80 px taller and gets a 650 px minimum height, making room for the
            // grade options.
            ClientSize = new (ClientSize.Width, ClientSize.Height + 80);
            MinimumSize = new (MinimumSize.Width, 650);
            // The tab control takes the available list's bounds and anchors, and the list moves
            // into the first tab.
            _holeTypes.Bounds = sondeos.Bounds; _holeTypes.Anchor = sondeos.Anchor; Controls.Add(_holeTypes);
            _holeTypes.TabPages.AddRange(new[] { _normalTab, _gradeTab });
            sondeos.Parent = _normalTab; sondeos.Dock = DockStyle.Fill;
            var panel = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 1, RowCount = 3, Padding = new(3) };
            panel.RowStyles.Add(new(SizeType.AutoSize)); panel.RowStyles.Add(new(SizeType.Percent, 100)); panel.RowStyles.Add(new(SizeType.AutoSize));
            var options = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoSize = true, WrapContents = true, Margin = Padding.Empty };
            // The order combo lists the GradeControlOrder names and starts on "ZN".
            _gradeOrder.Items.AddRange(Enum.GetNames<GradeControlOrder>()); _gradeOrder.SelectedItem = "ZN";
            options.Controls.AddRange(new Control[] { _gradeGrouped, _gradeOrder, _gradeLast, _gradeLastCount });
            panel.Controls.Add(options, 0, 0); panel.Controls.Add(_gradeGrid, 0, 1); panel.Controls.Add(_gradeStatus, 0, 2);
            _gradeTab.Controls.Add(panel);
            _gradeGrid.DefaultCellStyle.Padding = Padding.Empty;
            _gradeGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.False;
            _gradeGrid.RowTemplate.MinimumHeight = 2;
            // Rows are kept at the font height plus 3 px. The row-height event returns the same
            // size, keeping rows compact.
            _gradeGrid.RowTemplate.Height = _gradeGrid.Font.Height + 3;
            _gradeGrid.RowHeightInfoNeeded += (_, e) => { e.MinimumHeight = 2; e.Height = _gradeGrid.Font.Height + 3; };
            _gradeGrid.Columns.Add(new DataGridViewTextBoxColumn { Name = "Hole", FillWeight = 38, SortMode = DataGridViewColumnSortMode.NotSortable });
            // Three coordinate columns shown in G10 format. Their headers follow the coordinate
            // order of the loaded query.
            for (int index = 0; index < 3; index++) _gradeGrid.Columns.Add(new DataGridViewTextBoxColumn { Name = $"Coordinate{index}", FillWeight = 21, SortMode = DataGridViewColumnSortMode.NotSortable, DefaultCellStyle = new () { Format = "G10", Alignment = DataGridViewContentAlignment.MiddleRight } });
            // The grid runs in virtual mode and asks GradeCellValue for each cell.
            _gradeGrid.CellValueNeeded += (_, e) => e.Value = GradeCellValue(e.RowIndex, e.ColumnIndex);
            _gradeGrid.CellToolTipTextNeeded += (_, e) => { if (e.RowIndex >= 0 && e.ColumnIndex > 0) e.ToolTipText = GradeText("GroupHint"); };
            // In grouped mode, a left click on the first or second coordinate selects the whole
            // run of rows GroupRange returns for that column. Holding Ctrl adds the run to the
            // current selection.
            _gradeGrid.CellMouseClick += (_, e) => { if (e.Button == MouseButtons.Left && e.RowIndex >= 0 && e.ColumnIndex is >= 1 and <= 2 && (_loadedGradeQuery?.Grouped ?? false)) { var range = GradeControlService.GroupRange(_gradeRows, e.RowIndex, _loadedGradeQuery.Order, e.ColumnIndex); if ((ModifierKeys & Keys.Control) == 0) _gradeGrid.ClearSelection(); for (int index = range.Item1; index <= range.Item2; index++) _gradeGrid.Rows[index].Selected = true; } };
            _gradeGrid.CellDoubleClick += (_, e) => { if (e.RowIndex >= 0) MoveAvailableToSelection(false); };
            _gradeGrid.MouseUp += (_, e) => { if (e.Button == MouseButtons.Right) MoveAvailableToSelection(false); };
            // Switching to the grade tab queues a read. Switching back cancels any read and
            // reloads the list with the filter type the combos imply.
            _holeTypes.SelectedIndexChanged += (_, _) => { if (GradeControlActive) QueueGradeRead(); else { CancelGradeRead(); cargar_listaSondeos(SelectedFilterType()); } };
            _gradeGrouped.CheckedChanged += (_, _) => { UpdateGradeOptions(); QueueGradeRead(); };
            _gradeOrder.SelectedIndexChanged += (_, _) => QueueGradeRead();
            _gradeLast.CheckedChanged += (_, _) => { UpdateGradeOptions(); QueueGradeRead(); };
            _gradeLastCount.ValueChanged += (_, _) => QueueGradeRead();
            // The search box drives only grade reads. It does not touch the normal list.
            bsel.TextChanged += (_, _) => { if (GradeControlActive) QueueGradeRead(); };
            // The timer is stopped before loading, so one burst of changes gives one read.
            _gradeDebounce.Tick += async (_, _) => { _gradeDebounce.Stop(); await LoadGradeControlAsync(); };
            // Closing and disposing both stop the timer and cancel any running read, so no result
            // arrives for a form that is gone.
            FormClosed += (_, _) => { _gradeDebounce.Stop(); CancelGradeRead(); _gradeDebounce.Dispose(); };
            Disposed += (_, _) => { CancelGradeRead(); _gradeDebounce.Dispose(); _gradeTips.Dispose(); };
            UpdateGradeOptions();
            LocalizeGradeControl();
        }

        private void LocalizeGradeControl() {
            _normalTab.Text = GradeText("Normal");
            _gradeTab.Text = GradeText("GradeControl");
            _gradeGrouped.Text = GradeText("Grouped");
            _gradeLast.Text = GradeText("Last");
            _gradeTips.SetToolTip(_gradeOrder, GradeText("OrderHint"));
            _gradeTips.SetToolTip(_gradeLast, GradeText("LastHint"));
            _normalTab.BackColor = _gradeTab.BackColor = BackColor;
            _gradeGrid.Columns[0].HeaderText = GradeText("Hole");
            UpdateGradeColumns(new GradeControlQuery());
        }

        /// <summary>
        /// The order combo shows only in grouped mode. The last-N check and count show only in
        /// ungrouped mode, and the count is enabled only while last-N is checked.
        /// </summary>
        private void UpdateGradeOptions() { _gradeOrder.Visible = _gradeGrouped.Checked; _gradeLast.Visible = !_gradeGrouped.Checked; _gradeLastCount.Visible = !_gradeGrouped.Checked; _gradeLastCount.Enabled = _gradeLast.Checked; }

        /// <summary>
        /// Which list load matches the combos: a zone wins, then a section, then a named selection,
        /// otherwise the plain filter.
        /// </summary>
        private byte SelectedFilterType() { if (zona.SelectedIndex >= 0) return 2; if (seccion.SelectedIndex >= 0) return 3; return seleccion.SelectedIndex >= 0 ? (byte)4 : (byte)1; }

        /// <summary>
        /// Takes a snapshot of every filter for the background read, so the worker never touches
        /// controls. LastCount is null in grouped mode or with last-N off, group -99 means no
        /// group, and the section name comes from the section combo or else the named selection.
        /// </summary>
        private GradeControlQuery CaptureGradeQuery() => new () { Grouped = _gradeGrouped.Checked, Order = Enum.Parse<GradeControlOrder>((string)_gradeOrder.SelectedItem), LastCount = _gradeGrouped.Checked || !_gradeLast.Checked ? null : (int)_gradeLastCount.Value, Category = int.TryParse(categoria.Text, NumberStyles.Integer, CultureInfo.CurrentCulture, out var category) ? category : 0, Planned = plan.Checked ? true : real.Checked ? false : null, SectorId = (sector.SelectedItem as SectorInfo)?.IdSector, GroupId = grupo.SelectedItem is GrupoInfo group && group.IdGrupo != -99 ? group.IdGrupo : null, ZoneId = (zona.SelectedItem as ZonaInfo)?.IdZona, Section = seccion.SelectedIndex >= 0 ? seccion.Text : seleccion.SelectedIndex >= 0 ? seleccion.Text : null, Selection = seleccion.SelectedIndex >= 0, Search = bsel.Text };

        /// <summary>
        /// The field is cleared before Cancel, so a finishing read sees that it is no longer
        /// current.
        /// </summary>
        private void CancelGradeRead() { var cancellation = _gradeCancellation; _gradeCancellation = null; cancellation?.Cancel(); }

        /// <summary>
        /// Cancels any read, empties the grid and restarts the 350 ms timer. Rapid changes keep
        /// pushing the read back. It does nothing while busy, outside grade mode or during
        /// disposal.
        /// </summary>
        private void QueueGradeRead() { if (!_trabajando && GradeControlActive && !IsDisposed && !Disposing) { CancelGradeRead(); SetGradeRows(new(), null); _gradeDebounce.Stop(); _gradeDebounce.Start(); } }

        /// <summary>
        /// Reads grade rows for the current deposit on a worker thread. The result is shown only if
        /// the form, the deposit and this read's token are all still current.
        /// </summary>
        private async Task LoadGradeControlAsync() {
            var deposit = CurrentDepositInfo;
            if (deposit == null || !GradeControlActive || IsDisposed || Disposing) return;
            CancelGradeRead();
            var cancellation = new CancellationTokenSource();
            _gradeCancellation = cancellation;
            var query = CaptureGradeQuery();
            SetGradeRows(new(), null);
            _gradeStatus.Text = GradeText("Loading");
            try {
                // The query was captured on the UI thread, so the worker gets the deposit, the
                // snapshot and the token, and no controls.
                var rows = await Task.Run(() => _readGradeRows(deposit, query, cancellation.Token), cancellation.Token);
                // A result is dropped if the form is going away, the read was cancelled or
                // replaced by a newer one, or the deposit changed meanwhile.
                if (IsDisposed || Disposing || cancellation.IsCancellationRequested || !ReferenceEquals(_gradeCancellation, cancellation) || !ReferenceEquals(CurrentDepositInfo, deposit)) return;
                SetGradeRows(rows, query);
            } catch (OperationCanceledException) {
            } catch (Exception ex) { if (!IsDisposed && !Disposing && ReferenceEquals(_gradeCancellation, cancellation)) _gradeStatus.Text = GradeText("Failed", ex.Message); } finally { if (ReferenceEquals(_gradeCancellation, cancellation)) _gradeCancellation = null; cancellation.Dispose(); }
        }

        /// <summary>
        /// Swaps in new grade rows and the query they came from, then refreshes headers, counts and
        /// the grid.
        /// </summary>
        private void SetGradeRows(List<RMFreeCore.Data.Factory.GradeControlRow> rows, GradeControlQuery query) {
            // RowCount goes to 0 before the list is swapped and then to the new count, so the
            // virtual grid rebuilds its rows against the new list.
            _gradeGrid.RowCount = 0;
            _gradeRows = rows;
            _loadedGradeQuery = query;
            if (query != null) UpdateGradeColumns(query);
            _gradeGrid.RowCount = rows.Count;
            _gradeGrid.ClearSelection();
            _gradeGrid.Invalidate();
            _gradeTab.Text = GradeText("TabCount", rows.Count);
            _gradeStatus.Text = GradeText("Count", rows.Count);
            // The available-holes counter shows the grade count only while the grade tab is
            // active.
            if (GradeControlActive) numsondeos.Text = rows.Count.ToString("N0", CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// Ungrouped rows show East, North, Elevation. Grouped rows start with the two axes named
        /// by Order and end with the remaining one, so Order ZN gives "ZNE". Single needs the Order
        /// name to be two distinct letters of E, N and Z.
        /// </summary>
        private static string CoordinateOrder(GradeControlQuery query) {
            if (!query.Grouped) return "ENZ";
            string first = query.Order.ToString();
            return first + "ENZ".Single(axis => !first.Contains(axis));
        }

        /// <summary>
        /// Retitles the three coordinate columns in the order CoordinateOrder gives.
        /// </summary>
        private void UpdateGradeColumns(GradeControlQuery query) {
            string order = CoordinateOrder(query);
            for (int index = 0; index < 3; index++) _gradeGrid.Columns[index + 1].HeaderText = GradeText(order[index] switch { 'E' => "East", 'N' => "North", _ => "Elevation" });
        }
        /// <summary>
        /// Supplies each virtual cell: the hole name in column 0 and the coordinate for that
        /// column's axis otherwise. In grouped mode, a first coordinate equal to the previous row's
        /// is blanked.
        /// </summary>
        private object GradeCellValue(int row, int column) {
            if (row < 0 || row >= _gradeRows.Count || _loadedGradeQuery == null) return null;
            var line = _gradeRows[row];
            if (column == 0) return line.Name;
            var order = CoordinateOrder(_loadedGradeQuery);
            double? value = line.Coordinate(order[column - 1]);
            // Rows (Z 100, N 50) then (Z 100, N 50) blank both leading columns. A following (Z
            // 100, N 60) blanks only Z. The third coordinate is always shown.
            if (_loadedGradeQuery.Grouped && row > 0 && column <= 2) {
                var previous = _gradeRows[row - 1];
                if (previous.Coordinate(order[0]) == line.Coordinate(order[0]) && (column == 1 || previous.Coordinate(order[1]) == value)) return null;
            }
            return value;
        }

        /// <summary>
        /// Clears everything tied to the previous deposit: pending grade reads, grade rows, both
        /// hole lists and the chosen count.
        /// </summary>
        private void ResetGradeDeposit() { _gradeDebounce.Stop(); CancelGradeRead(); SetGradeRows(new(), null); lista.Items.Clear(); sondeos.Items.Clear(); numlista.Text = "0"; }

        /// <summary>
        /// Collects the holes to move from the grade grid or the available list, then adds them to
        /// the chosen list. Grid rows are taken in row order and turned into list items from their
        /// id and name.
        /// </summary>
        private void MoveAvailableToSelection(bool all) {
            IEnumerable<SondeoTablesService.SondeoListItem> selected = GradeControlActive
                ? (all ? Enumerable.Range(0, _gradeRows.Count) : _gradeGrid.SelectedRows.Cast<DataGridViewRow>().Select(r => r.Index).OrderBy(index => index))
                    .Select(index => new SondeoTablesService.SondeoListItem { IdSondeo = _gradeRows[index].Id, Nombre = _gradeRows[index].Name })
                : all ? sondeos.Items.Cast<SondeoTablesService.SondeoListItem>() : sondeos.SelectedItems.Cast<SondeoTablesService.SondeoListItem>();
            AddSelection(selected);
            // The source selection is cleared after the move, so a second click does not add the
            // same holes again.
            if (GradeControlActive) _gradeGrid.ClearSelection(); else sondeos.ClearSelected();
        }

        /// <summary>
        /// Adds holes to the chosen list, skipping any whose id is already there.
        /// </summary>
        private void AddSelection(IEnumerable<SondeoTablesService.SondeoListItem> items) {
            var known = lista.Items.Cast<SondeoTablesService.SondeoListItem>()
                .Select(item => item.IdSondeo)
                .ToHashSet();
            // HashSet.Add returns false for ids already listed or seen earlier in the batch.
            // ToArray runs the filter once, so duplicates inside the incoming items are dropped
            // too.
            var newItems = items.Where(item => known.Add(item.IdSondeo)).Cast<object>().ToArray();
            lista.BeginUpdate();
            try {
                lista.Items.AddRange(newItems);
                // The column width is measured only when something was added.
                if (newItems.Length > 0) UpdateHoleListColumnWidth(lista);
            } finally {
                lista.EndUpdate();
            }
            numlista.Text = lista.Items.Count.ToString("N0", CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// Narrows the table combos to fit the table-set button and puts the batch picker and run
        /// button in a panel above the chosen list. Batch state is refreshed whenever tables,
        /// action or chosen count change.
        /// </summary>
        private void InitializeBatchActions() {
            combomue.Width -= 36;
            combolito.Width -= 36;
            _tableSetsLink.SetBounds(combolito.Right + 6, combolito.Top, 30, combomue.Bottom - combolito.Top);
            _tableSetsLink.Click += (_, _) => EditTableSets();
            Controls.Add(_tableSetsLink);
            combomue.SelectedIndexChanged += (_, _) => UpdateBatchAvailability();
            combolito.SelectedIndexChanged += (_, _) => UpdateBatchAvailability();
            var actionsPanel = new TableLayoutPanel { Left = lista.Left, Top = lista.Top, Width = lista.Width, Height = 34, Anchor = AnchorStyles.Left | AnchorStyles.Top | AnchorStyles.Right, ColumnCount = 2, RowCount = 1 };
            actionsPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            actionsPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 94));
            actionsPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            actionsPanel.Controls.Add(_batchActions, 0, 0); actionsPanel.Controls.Add(_runBatch, 1, 0); Controls.Add(actionsPanel);
            // The chosen list moves down and shrinks by 42 px to make room for the actions panel.
            lista.Top += 42; lista.Height -= 42;
            _batchActions.SelectedIndexChanged += (_, _) => UpdateBatchAvailability();
            // Watching the chosen count label covers every path that changes the chosen list,
            // because each of them rewrites that label.
            numlista.TextChanged += (_, _) => UpdateBatchAvailability();
            _runBatch.Click += (_, _) => RunBatchAction();
            LocalizeBatchActions();
        }

        /// <summary>
        /// Refills the action names in the current language and keeps the selected position,
        /// falling back to the header at index 0.
        /// </summary>
        private void LocalizeBatchActions() {
            _tableSetsLink.AccessibleName = SondeoTableSetsDialog.T("Manage");
            _tableSetsTip.SetToolTip(_tableSetsLink, SondeoTableSetsDialog.T("Manage"));
            int selectedIndex = Math.Max(0, _batchActions.SelectedIndex);
            _batchActions.Items.Clear();
            foreach (var key in _batchKeys) _batchActions.Items.Add(SondeoBatchForm.T(key));
            _batchActions.SelectedIndex = selectedIndex;
            _runBatch.Text = SondeoBatchForm.T("Run");
            UpdateBatchAvailability();
        }

        /// <summary>
        /// Import needs a deposit, no load in progress, a callback and both table lists. The
        /// table-set editor needs a deposit and both lists. Batch actions need a deposit and at
        /// least one chosen hole.
        /// </summary>
        private void UpdateBatchAvailability() {
            _importData.Enabled = CurrentDepositInfo != null && !_trabajando && ImportData != null && combomue.Items.Count > 0 && combolito.Items.Count > 0;
            _tableSetsLink.Enabled = CurrentDepositInfo != null && combomue.Items.Count > 0 && combolito.Items.Count > 0;
            _batchActions.Enabled = CurrentDepositInfo != null && lista.Items.Count > 0;
            // Running needs an actual action (indexes 1 to 6), not the header at 0.
            _runBatch.Enabled = _batchActions.Enabled && _batchActions.SelectedIndex is > 0 and < 7;
        }

        /// <summary>
        /// Opens the table-set editor for the current tables. When something changed, both table
        /// combos are refilled and the previous choices reselected.
        /// </summary>
        private void EditTableSets() {
            if (!_tableSetsLink.Enabled || CurrentDepositInfo == null) return;
            using var editor = new SondeoTableSetsDialog(SelectedTableSource(), _darkMode);
            editor.ShowDialog(this);
            if (!editor.Changed) return;
            // The current tables are captured before the combos are refilled, so they can be
            // selected again by value.
            var source = SelectedTableSource();
            cargar_comboTablasMuestras();
            cargar_comboTablasLito();
            combomue.SelectedValue = source.AssaysTable;
            combolito.SelectedValue = source.LithologyTable;
            // A set created for this same deposit, matched by code and name, is selected in the
            // sample or lithology combo according to its kind.
            if (editor.CreatedSet is { } created && editor.SelectedSource?.Deposit?.Codigo == CurrentDepositInfo.Codigo && editor.SelectedSource.Deposit.Nombre == CurrentDepositInfo.Nombre) {
                if (created.Kind == SondeoTableSetKind.Samples) combomue.SelectedValue = created.DataTable;
                else combolito.SelectedValue = created.DataTable;
            }
        }

        /// <summary>
        /// Runs the chosen batch action on the distinct ids in the chosen list. After a saved
        /// change, the project, the chosen list and every filter are refreshed.
        /// </summary>
        private void RunBatchAction() {
            if (CurrentDepositInfo == null || lista.Items.Count == 0) return;
            // Action 6 prints labels from the hole names and does not change any data.
            if (_batchActions.SelectedIndex == 6) {
                using var labels = new LabelPrintingDialog(
                    LabelSourceKind.Drillholes,
                    lista.Items.Cast<SondeoTablesService.SondeoListItem>()
                        .Select(h => new LabelSource(h.Nombre, null, null, "", "")),
                    _darkMode);
                labels.ShowDialog(this);
                return;
            }
            // Ids are made distinct, so each hole reaches the dialog once.
            var ids = lista.Items
                .Cast<SondeoTablesService.SondeoListItem>()
                .Select(x => x.IdSondeo)
                .Distinct()
                .ToArray();
            var source = SelectedTableSource();
            SondeoBatchForm dialog = _batchActions.SelectedIndex switch {
                1 => new SondeoBatchAuditDialog(source, ids, _darkMode),
                2 => new SondeoBatchPropertiesDialog(source, ids, _darkMode),
                3 => new SondeoBatchExportDialog(source, ids, _darkMode),
                4 => new SondeoBatchFormulaDialog(source, ids, _darkMode),
                5 => new SondeoBatchDeleteDialog(source, ids, _darkMode),
                _ => null
            };
            try {
                if (dialog == null) return;
                dialog.ShowDialog(this);
                if (dialog.Saved && dialog.ResultSnapshot is { } result) {
                    // A failure applying the changes to the open project only shows a warning. The
                    // list and combos are still refreshed from the database.
                    try { _proyecto.ApplySondeoBatchDatabaseChanges(result); }
                    catch (Exception ex) { MessageBox.Show(this, SondeoBatchForm.T("RefreshFailed", ex.Message), SondeoBatchForm.T("Actions"), MessageBoxButtons.OK, MessageBoxIcon.Warning); }
                    // Holes still present in the collar draft after the action. Affected holes
                    // missing from it were removed.
                    var remaining = result.Collar.Draft.Rows.Cast<DataRow>().Select(r => Convert.ToInt32(r[result.Collar.Column("idsondeo")])).ToHashSet();
                    // A hole is kept if the action did not touch it or it still exists. Kept
                    // affected holes take their possibly new name from the result.
                    var updated = lista.Items.Cast<SondeoTablesService.SondeoListItem>().Where(x => !result.Ids.Contains(x.IdSondeo) || remaining.Contains(x.IdSondeo)).ToArray();
                    lista.Items.Clear(); foreach (var item in updated) { if (result.Ids.Contains(item.IdSondeo)) item.Nombre = result.HoleName(item.IdSondeo); lista.Items.Add(item); } numlista.Text = lista.Items.Count.ToString();
                    cargar_comboCategorias(); cargar_comboSectores(); cargar_comboGrupos(); cargar_comboZonas(); cargar_comboCamposCol(); cargar_listaSondeos(1);
                    if (GradeControlActive) QueueGradeRead();
                }
                UpdateBatchAvailability();
            } finally { dialog?.Dispose(); }
        }

        /// <summary>
        /// Returns the chosen legend name, or "" for the default entry or no selection.
        /// </summary>
        private static string SelectedAssayLegend(ComboBox combo) {
            string text = combo.SelectedItem?.ToString();
            return text == null || text == TranslateDrillholeForm("DefaultElementLegend") ? "" : text;
        }

        /// <summary>
        /// Selects the saved element and legend for each side of the current deposit. With nothing
        /// saved, the right side goes to the default legend and the left side to none.
        /// </summary>
        private void RestoreDrillholeColors() {
            if (CurrentDepositInfo == null) return;
            DepositColorOptions colors = _colorPreferences.Get(CurrentDepositInfo);
            if (colors?.Right == null && colors?.Left == null) {
                leyennum.SelectedIndex = leyennum.Items.Count > 0 ? 0 : -1;
                leyennum2.SelectedIndex = -1;
                return;
            }
            DepositColorChoice right = colors.Right;
            if (right != null) {
                DepositColorPreferences.SelectAvailable(camposcol, right.Field, value => ((ElementoInfo)value).Nombre);
                // An empty saved legend name means the default entry, so the localized default
                // text is selected.
                DepositColorPreferences.SelectAvailable(leyennum, string.IsNullOrWhiteSpace(right.Legend) ? TranslateDrillholeForm("DefaultElementLegend") : right.Legend);
            }
            DepositColorChoice left = colors.Left;
            if (left != null) {
                DepositColorPreferences.SelectAvailable(camposcol2, left.Field, value => ((ElementoInfo)value).Nombre);
                DepositColorPreferences.SelectAvailable(leyennum2, string.IsNullOrWhiteSpace(left.Legend) ? TranslateDrillholeForm("DefaultElementLegend") : left.Legend);
            }
        }


        /// <summary>
        /// Busy flag for deposit loading. Every set refreshes the named-selection and batch
        /// buttons, so they are disabled during loads.
        /// </summary>
        private bool _trabajando {
            get => _loadingDrillholes;
            set {
                _loadingDrillholes = value;
                UpdateNamedSelectionAvailability();
                UpdateBatchAvailability();
            }
        }

        private bool _loadingDrillholes;
        private MelviLor.ProyectoGeom _proyecto;
        private readonly DepositColorPreferences _colorPreferences;
        private readonly RMFreeCore.Configuration.SondeoAppearancePreferences _appearancePreferences;
        /// <summary>
        /// Remembers the last deposit across openings. ResolveDeposit reads it and RememberDeposit
        /// updates it.
        /// </summary>
        private readonly BlockSelectionPreferences _selectionPreferences = new();
        private DepositInfo CurrentDepositInfo;
        private readonly bool _darkMode;
        /// <summary>
        /// Tab control for the available holes. Tab 0 holds the normal list and tab 1 the
        /// grade-control grid.
        /// </summary>
        private readonly TabControl _holeTypes = new DataOpeningLayout.Tabs { Name = "holeTypes" };
        private readonly TabPage _normalTab = new();
        private readonly TabPage _gradeTab = new();
        /// <summary>
        /// Read-only virtual grid with full-row multi-select. Cells come from _gradeRows through
        /// GradeCellValue.
        /// </summary>
        private readonly DataGridView _gradeGrid = new() { Name = "gridcontrol", Dock = DockStyle.Fill, VirtualMode = true, ReadOnly = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false, AllowUserToResizeRows = false, RowHeadersVisible = false, SelectionMode = DataGridViewSelectionMode.FullRowSelect, MultiSelect = true, AutoGenerateColumns = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None };
        private readonly CheckBox _gradeGrouped = new() { AutoSize = true }, _gradeLast = new() { AutoSize = true };
        private readonly ComboBox _gradeOrder = new() { DropDownStyle = ComboBoxStyle.DropDownList, Width = 110 };
        /// <summary>
        /// Number of last holes for the ungrouped last-N option, from 1 up to int.MaxValue,
        /// starting at 10.
        /// </summary>
        private readonly NumericUpDown _gradeLastCount = new() { Minimum = 1, Maximum = int.MaxValue, Value = 10, Width = 85 };
        private readonly Label _gradeStatus = new() { AutoSize = true, Dock = DockStyle.Fill };
        /// <summary>
        /// Debounce delay of 350 ms between the last option change and a grade read.
        /// </summary>
        private readonly System.Windows.Forms.Timer _gradeDebounce = new() { Interval = 350 };
        private readonly ToolTip _gradeTips = new();
        /// <summary>
        /// Rows of the last accepted grade read, indexed by grid row. Grid row counts always come
        /// from this list.
        /// </summary>
        private List<RMFreeCore.Data.Factory.GradeControlRow> _gradeRows = new();
        /// <summary>
        /// Query that produced _gradeRows, or null while empty. It decides column order and
        /// grouping in the grid.
        /// </summary>
        private GradeControlQuery _loadedGradeQuery;
        /// <summary>
        /// Token source of the current grade read, or null. A read compares it by reference to know
        /// whether it is still current.
        /// </summary>
        private CancellationTokenSource _gradeCancellation;
        /// <summary>
        /// Delegate that does the grade read, calling GradeControlService.Read with the application
        /// data path.
        /// </summary>
        private Func<RMFreeCore.Models.DepositInfo, GradeControlQuery, System.Threading.CancellationToken, List<RMFreeCore.Data.Factory.GradeControlRow>> _readGradeRows = (deposit, query, token) => GradeControlService.Read(deposit, RMFreeCore.Common.RecMinPaths.AppDataPath, query, token);
        /// <summary>
        /// Import button. It is enabled only through UpdateBatchAvailability.
        /// </summary>
        private readonly Button _importData = new() { Name = "importDrillholeFiles", Enabled = false };
        private readonly TabControl _openingPages = new DataOpeningLayout.Tabs { Name = "drillholeOpeningPages", Dock = DockStyle.Fill };
        private Label _openingHeading;
        private readonly Button _manageSelections = new() { Text = "⋯", Enabled = false, Name = "manageNamedSelections" };

        private System.ComponentModel.IContainer components = null;
        private Label label1;
        private ComboBox listDeposits;
        private Button leer_sondeos;
        private Button cerrar;
        private TextBox info_p;
        private ListBox sondeos;
        private ListBox lista;
        private Button todos;
        private ComboBox grupo;
        private ComboBox sector;
        private ComboBox seccion;
        private ComboBox zona;
        private ComboBox seleccion;
        private ComboBox categoria;
        private Label label4;
        private ComboBox leyennum;
        private ComboBox camposcol;
        private Label label5;
        private Label estado;
        private ProgressBar bar1;
        private Label label2;
        private TextBox bsel;
        private Button button1;
        private Button button2;
        private Button button3;
        private Button button4;
        private Label label3;
        private Label label6;
        private Label label7;
        private Label label8;
        private Label label9;
        private Label label10;
        private Label numsondeos;
        private Label numlista;
        private ComboBox combolito;
        private ComboBox combomue;
        private Label label11;
        private Label label12;
        private RadioButton real;
        private RadioButton plan;
        private RadioButton tod;
        private ComboBox leyennum2;
        private ComboBox camposcol2;

        /// <summary>
        /// Narrows the deposit combo and places the import button beside it. Availability is
        /// refreshed once the form is shown.
        /// </summary>
        private void InitializeDatabaseImport() {
            listDeposits.Width -= 30;
            _importData.SetBounds(listDeposits.Right + 6, listDeposits.Top - 1, 108, 26);
            _importData.Text = SondeoTableSetsDialog.T("ImportFiles");
            _importData.AccessibleName = SondeoTableSetsDialog.T("ImportFilesTitle");
            _tableSetsTip.SetToolTip(_importData, SondeoTableSetsDialog.T("ImportFilesTitle"));
            Controls.Add(_importData);
            _importData.Click += (_, _) => ImportDatabaseFiles();
            Shown += (_, _) => UpdateBatchAvailability();
        }

        /// <summary>
        /// Hands a copy of the table context to the import callback. After a successful import it
        /// refills the table combos, reselects the previous tables and reloads every filter and the
        /// hole list. Errors are shown as a warning.
        /// </summary>
        private void ImportDatabaseFiles() {
            if (CurrentDepositInfo == null || _trabajando || ImportData == null) return;
            try {
                var source = SelectedTableSource();
                // A clone is passed, so the callback cannot change the context used to reselect
                // tables below.
                if (!ImportData(source.Clone())) return;
                cargar_comboTablasMuestras();
                cargar_comboTablasLito();
                combomue.SelectedValue = source.AssaysTable;
                combolito.SelectedValue = source.LithologyTable;
                cargar_comboCategorias();
                cargar_comboSectores();
                cargar_comboGrupos();
                cargar_comboZonas();
                cargar_comboSecciones();
                cargar_comboCamposCol();
                cargar_listaSondeos(1);
                if (GradeControlActive) QueueGradeRead();
            } catch (Exception ex) {
                MessageBox.Show(this, ex.Message, SondeoTableSetsDialog.T("ImportFilesTitle"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            } finally { UpdateBatchAvailability(); }
        }

        /// <summary>
        /// Moves the designer controls into the shell layout: a context card with deposit and
        /// tables, a Selection tab with filters and the transfer lists, an Appearance tab with both
        /// assay displays, and a footer with status and buttons.
        /// </summary>
        private void BuildModernOpeningLayout() {
            // The controls present before the rebuild are recorded, so those not moved into the
            // new layout can be disposed at the end.
            var oldControls = Controls.Cast<Control>().ToArray();
            var outer = DataOpeningLayout.Shell(this, "DrillholeSubtitle", out _openingHeading);
            // The second shell row, which holds the deposit and table card, is fixed at 110 px.
            outer.RowStyles[1].Height = 110;
            var selectors = DataOpeningLayout.Table(3);
            selectors.ColumnStyles.Clear();
            selectors.ColumnStyles.Add(new(SizeType.Percent, 45));
            selectors.ColumnStyles.Add(new(SizeType.Percent, 27.5f));
            selectors.ColumnStyles.Add(new(SizeType.Percent, 27.5f));
            var projectPanel = DataOpeningLayout.Table(2);
            projectPanel.ColumnStyles.Clear();
            projectPanel.ColumnStyles.Add(new(SizeType.Percent, 100));
            projectPanel.ColumnStyles.Add(new(SizeType.Absolute, 160));
            projectPanel.RowCount = 2;
            projectPanel.RowStyles.Add(new(SizeType.Absolute, 27));
            projectPanel.RowStyles.Add(new(SizeType.Percent, 100));
            DataOpeningLayout.Fill(label1);
            label1.AutoSize = false;
            label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            projectPanel.Controls.Add(label1, 0, 0);
            DataOpeningLayout.Fill(listDeposits);
            listDeposits.Margin = new(0, 0, 0, 7);
            projectPanel.Controls.Add(listDeposits, 0, 1);
            DataOpeningLayout.Fill(_importData);
            _importData.AutoSize = false;
            _importData.MinimumSize = new(0, 40);
            _importData.Padding = new(8, 6, 8, 6);
            _importData.Margin = new(8, 3, 8, 7);
            projectPanel.Controls.Add(_importData, 1, 0);
            projectPanel.SetRowSpan(_importData, 2);
            selectors.Controls.Add(projectPanel, 0, 0);
            selectors.Controls.Add(DataOpeningLayout.Field(label11, combolito), 1, 0);
            var secondary = DataOpeningLayout.Table(2);
            secondary.ColumnStyles.Clear();
            secondary.ColumnStyles.Add(new(SizeType.Percent, 100));
            secondary.ColumnStyles.Add(new(SizeType.Absolute, 40));
            DataOpeningLayout.Fill(combomue);
            DataOpeningLayout.Fill(_tableSetsLink);
            _tableSetsLink.Margin = new(7, 0, 0, 7);
            secondary.Controls.Add(combomue, 0, 0);
            secondary.Controls.Add(_tableSetsLink, 1, 0);
            selectors.Controls.Add(DataOpeningLayout.Field(label12, secondary), 2, 0);
            var selection = DataOpeningLayout.Table(1);
            selection.RowStyles.Add(new(SizeType.Absolute, 64));
            selection.RowStyles.Add(new(SizeType.Percent, 100));
            selection.Controls.Add(selectors, 0, 0);
            DataOpeningLayout.Fill(info_p);
            info_p.ReadOnly = true;
            info_p.TabStop = false;
            info_p.ScrollBars = ScrollBars.Vertical;
            selection.Controls.Add(info_p, 0, 1);
            var context = new DataOpeningLayout.Card { Dock = DockStyle.Fill, Padding = new(14, 5, 14, 8), Margin = new(0, 0, 0, 10) };
            context.Controls.Add(selection);
            outer.Controls.Add(context, 0, 1);
            var selectionPage = new TabPage(DataOpeningLayout.T("Selection")) { Name = "drillholeSelectionPage", Padding = new(0, 10, 0, 0) };
            var appearancePage = new TabPage(DataOpeningLayout.T("Appearance")) { Name = "drillholeAppearancePage", Padding = new(0, 10, 0, 0) };
            _openingPages.TabPages.AddRange(new[] { selectionPage, appearancePage });
            outer.Controls.Add(_openingPages, 0, 2);
            var selectionLayout = DataOpeningLayout.Table(2);
            selectionLayout.ColumnStyles.Clear();
            selectionLayout.ColumnStyles.Add(new(SizeType.Absolute, 256));
            selectionLayout.ColumnStyles.Add(new(SizeType.Percent, 100));
            var namedSelectionPanel = DataOpeningLayout.Table(2);
            namedSelectionPanel.ColumnStyles.Clear();
            namedSelectionPanel.ColumnStyles.Add(new(SizeType.Percent, 100));
            namedSelectionPanel.ColumnStyles.Add(new(SizeType.Absolute, 38));
            DataOpeningLayout.Fill(seleccion);
            DataOpeningLayout.Fill(_manageSelections);
            _manageSelections.Margin = new(6, 0, 0, 7);
            namedSelectionPanel.Controls.Add(seleccion, 0, 0);
            namedSelectionPanel.Controls.Add(_manageSelections, 1, 0);
            var modePanel = DataOpeningLayout.Actions(tod, plan, real);
            modePanel.MinimumSize = new(0, 58);
            var filters = DataOpeningLayout.Column(new Control[] {
                modePanel,
                DataOpeningLayout.Field(label3, grupo),
                DataOpeningLayout.Field(label6, sector),
                DataOpeningLayout.Field(label10, categoria),
                DataOpeningLayout.Field(label8, zona),
                DataOpeningLayout.Field(label7, seccion),
                DataOpeningLayout.Field(label9, namedSelectionPanel),
                DataOpeningLayout.Actions(todos)
            });
            var criteria = DataOpeningLayout.Surface("Filters", DataOpeningLayout.Scroll(filters));
            criteria.Margin = new(0, 0, 12, 10);
            selectionLayout.Controls.Add(criteria, 0, 0);
            var transfer = DataOpeningLayout.Table(3);
            transfer.ColumnStyles.Clear();
            transfer.ColumnStyles.Add(new(SizeType.Percent, 50));
            transfer.ColumnStyles.Add(new(SizeType.Absolute, 55));
            transfer.ColumnStyles.Add(new(SizeType.Percent, 50));
            var availablePanel = DataOpeningLayout.Table(1);
            availablePanel.RowStyles.Add(new(SizeType.Absolute, 54));
            availablePanel.RowStyles.Add(new(SizeType.Percent, 100));
            var drillholeHeaderPanel = DataOpeningLayout.Table(2);
            DataOpeningLayout.Fill(label2);
            label2.AutoSize = false;
            numsondeos.AutoSize = false;
            numsondeos.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            DataOpeningLayout.Fill(numsondeos);
            drillholeHeaderPanel.Controls.Add(label2, 0, 0);
            drillholeHeaderPanel.Controls.Add(numsondeos, 1, 0);
            var eligibleSearch = DataOpeningLayout.Field(drillholeHeaderPanel, bsel);
            eligibleSearch.Height = 54;
            availablePanel.Controls.Add(eligibleSearch, 0, 0);
            DataOpeningLayout.Fill(_holeTypes);
            availablePanel.Controls.Add(_holeTypes, 0, 1);
            transfer.Controls.Add(DataOpeningLayout.Surface("AvailableDrillholes", availablePanel), 0, 0);
            var movement = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, Dock = DockStyle.Fill, WrapContents = false, Padding = new(6, 64, 0, 0) };
            foreach (var control in new[] { button1, button2, button3, button4 }) {
                control.Dock = DockStyle.None;
                control.Anchor = AnchorStyles.None;
                control.AutoSize = false;
                control.Size = new(42, 36);
                control.Margin = new(0, 5, 0, 5);
                movement.Controls.Add(control);
            }
            transfer.Controls.Add(movement, 1, 0);
            var selectedPanel = DataOpeningLayout.Table(1);
            selectedPanel.RowStyles.Add(new(SizeType.Absolute, 42));
            selectedPanel.RowStyles.Add(new(SizeType.Absolute, 26));
            selectedPanel.RowStyles.Add(new(SizeType.Percent, 100));
            var actionsPanel = DataOpeningLayout.Table(2);
            actionsPanel.ColumnStyles.Clear();
            actionsPanel.ColumnStyles.Add(new(SizeType.Percent, 100));
            actionsPanel.ColumnStyles.Add(new(SizeType.Absolute, 92));
            DataOpeningLayout.Fill(_batchActions);
            DataOpeningLayout.Fill(_runBatch);
            _runBatch.Margin = new(7, 0, 0, 7);
            actionsPanel.Controls.Add(_batchActions, 0, 0);
            actionsPanel.Controls.Add(_runBatch, 1, 0);
            selectedPanel.Controls.Add(actionsPanel, 0, 0);
            numlista.AutoSize = false;
            DataOpeningLayout.Fill(numlista);
            selectedPanel.Controls.Add(numlista, 0, 1);
            DataOpeningLayout.Fill(lista);
            selectedPanel.Controls.Add(lista, 0, 2);
            transfer.Controls.Add(DataOpeningLayout.Surface("SelectedDrillholes", selectedPanel), 2, 0);
            selectionLayout.Controls.Add(transfer, 1, 0);
            selectionPage.Controls.Add(selectionLayout);
            var appearanceTable = DataOpeningLayout.Table(2);
            var right = DataOpeningLayout.Column(new[] { DataOpeningLayout.Field(label4, camposcol), DataOpeningLayout.Field(label5, leyennum) });
            var left = DataOpeningLayout.Column(new[] {
                DataOpeningLayout.Field(DataOpeningLayout.Label("Element", 9.5f, false), camposcol2),
                DataOpeningLayout.Field(DataOpeningLayout.Label("Legend", 9.5f, false), leyennum2)
            });
            var rightCard = DataOpeningLayout.Surface("RightAssay", DataOpeningLayout.Scroll(right));
            rightCard.Margin = new(0, 0, 8, 10);
            var leftCard = DataOpeningLayout.Surface("LeftAssay", DataOpeningLayout.Scroll(left));
            leftCard.Margin = new(8, 0, 0, 10);
            appearanceTable.Controls.Add(rightCard, 0, 0);
            appearanceTable.Controls.Add(leftCard, 1, 0);
            appearancePage.Controls.Add(appearanceTable);
            DataOpeningLayout.Footer(outer, estado, bar1, leer_sondeos, cerrar);
            // Every earlier control that ended up without a parent is disposed, except the new
            // shell itself.
            foreach (var old in oldControls) if (old.Parent == null && old != outer) old.Dispose();
            // The row height is set again after the layout change, because the grid's font may
            // have changed.
            _gradeGrid.RowTemplate.Height = _gradeGrid.Font.Height + 3;
            DataOpeningLayout.CompleteLayout(this);
            DataOpeningLayout.Theme(this, _darkMode, leer_sondeos);
            DataOpeningLayout.CompleteDpi(this);
            ResumeLayout(true);
        }
        
        /// <summary>
        /// Narrows the named-selection combo and puts the manage button beside it. The button
        /// starts disabled until a deposit is loaded.
        /// </summary>
        private void InitializeNamedSelections() {
            seleccion.Width -= 34;
            seleccion.DropDownWidth = 280;
            _manageSelections.SetBounds(seleccion.Right + 4, seleccion.Top, 30, seleccion.Height);
            _manageSelections.AccessibleName = SondeoNamedSelectionsDialog.T("Manage");
            _tableSetsTip.SetToolTip(_manageSelections, SondeoNamedSelectionsDialog.T("Manage"));
            _manageSelections.Click += (_, _) => ManageNamedSelections();
            Controls.Add(_manageSelections);
            UpdateNamedSelectionAvailability();
        }

        /// <summary>
        /// Managing named selections needs a deposit and no load in progress.
        /// </summary>
        private void UpdateNamedSelectionAvailability() => _manageSelections.Enabled = CurrentDepositInfo != null && !_trabajando;

        /// <summary>
        /// Opens the named-selection manager. After changes it refills the combo, reselects the
        /// previous name if it still exists and reloads the list from it.
        /// </summary>
        private void ManageNamedSelections() {
            if (CurrentDepositInfo == null || _trabajando) return;
            var context = RMFreeCore.Data.Factory.SondeoTableSetService.Context(CurrentDepositInfo);
            using var dialog = new SondeoNamedSelectionsDialog(context, _darkMode);
            dialog.ShowDialog(this);
            if (!dialog.Changed) return;
            // The chosen name is kept as text, because refilling the combo loses the selection.
            var currentSelection = seleccion.Text;
            cargar_comboSelecciones();
            int index = seleccion.FindStringExact(currentSelection);
            if (index >= 0) seleccion.SelectedIndex = index;
            // A selection that no longer exists falls back to the plain filter. With none chosen
            // before, the list is left as it is.
            if (index >= 0) cargar_listaSondeos(4);
            else if (!string.IsNullOrEmpty(currentSelection)) cargar_listaSondeos(1);
        }

        /// <summary>
        /// Disposes the designer component container, then the form itself.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout with fixed positions and Spanish default texts. ApplyLocalization
        /// replaces the texts and BuildModernOpeningLayout replaces the positions.
        /// </summary>
        private void InitializeComponent() {
            label1 = new Label();
            listDeposits = new ComboBox();
            leer_sondeos = new Button();
            cerrar = new Button();
            info_p = new TextBox();
            sondeos = new ListBox();
            lista = new ListBox();
            todos = new Button();
            grupo = new ComboBox();
            sector = new ComboBox();
            seccion = new ComboBox();
            zona = new ComboBox();
            seleccion = new ComboBox();
            categoria = new ComboBox();
            label4 = new Label();
            leyennum = new ComboBox();
            camposcol = new ComboBox();
            label5 = new Label();
            estado = new Label();
            bar1 = new ProgressBar();
            label2 = new Label();
            bsel = new TextBox();
            button1 = new Button();
            button2 = new Button();
            button3 = new Button();
            button4 = new Button();
            label3 = new Label();
            label6 = new Label();
            label7 = new Label();
            label8 = new Label();
            label9 = new Label();
            label10 = new Label();
            numsondeos = new Label();
            numlista = new Label();
            combolito = new ComboBox();
            combomue = new ComboBox();
            label11 = new Label();
            label12 = new Label();
            tod = new RadioButton();
            plan = new RadioButton();
            real = new RadioButton();
            leyennum2 = new ComboBox();
            camposcol2 = new ComboBox();
            SuspendLayout();
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Location = new System.Drawing.Point(12, 13);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(60, 15);
            label1.TabIndex = 24;
            label1.Text = "Proyecto :";
            // 
            // listDeposits
            // 
            listDeposits.DropDownStyle = ComboBoxStyle.DropDownList;
            listDeposits.FormattingEnabled = true;
            listDeposits.Location = new System.Drawing.Point(79, 10);
            listDeposits.Name = "listDeposits";
            listDeposits.Size = new System.Drawing.Size(334, 23);
            listDeposits.TabIndex = 23;
            listDeposits.SelectedIndexChanged += listDeposits_SelectedIndexChanged;
            listDeposits.SelectionChangeCommitted += listDeposits_SelectionChangeCommitted;
            // 
            // leer_sondeos
            // 
            leer_sondeos.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            leer_sondeos.Location = new System.Drawing.Point(664, 467);
            leer_sondeos.Name = "leer_sondeos";
            leer_sondeos.Size = new System.Drawing.Size(131, 26);
            leer_sondeos.TabIndex = 37;
            leer_sondeos.Text = "Leer Sondeos";
            leer_sondeos.UseVisualStyleBackColor = true;
            leer_sondeos.Click += leer_sondeos_Click;
            // 
            // cerrar
            // 
            cerrar.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            cerrar.Location = new System.Drawing.Point(570, 467);
            cerrar.Name = "cerrar";
            cerrar.Size = new System.Drawing.Size(88, 26);
            cerrar.TabIndex = 38;
            cerrar.Text = "Cerrar";
            cerrar.UseVisualStyleBackColor = true;
            cerrar.Click += cerrar_Click;
            // 
            // info_p
            // 
            info_p.BackColor = SystemColors.ButtonFace;
            info_p.BorderStyle = BorderStyle.None;
            info_p.Location = new System.Drawing.Point(12, 34);
            info_p.Margin = new Padding(3, 2, 3, 2);
            info_p.Multiline = true;
            info_p.Name = "info_p";
            info_p.Size = new System.Drawing.Size(494, 20);
            info_p.TabIndex = 39;
            // 
            // sondeos
            // 
            sondeos.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
            sondeos.FormattingEnabled = true;
            sondeos.ItemHeight = 15;
            sondeos.Location = new System.Drawing.Point(18, 122);
            sondeos.Margin = new Padding(3, 2, 3, 2);
            sondeos.MultiColumn = true;
            sondeos.Name = "sondeos";
            sondeos.SelectionMode = SelectionMode.MultiExtended;
            sondeos.Size = new System.Drawing.Size(378, 244);
            sondeos.TabIndex = 40;
            sondeos.DoubleClick += sondeos_DoubleClick;
            sondeos.MouseUp += sondeos_MouseUp;
            // 
            // lista
            // 
            lista.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            lista.FormattingEnabled = true;
            lista.ItemHeight = 15;
            lista.Location = new System.Drawing.Point(448, 100);
            lista.Margin = new Padding(3, 2, 3, 2);
            lista.MultiColumn = true;
            lista.Name = "lista";
            lista.SelectionMode = SelectionMode.MultiExtended;
            lista.Size = new System.Drawing.Size(349, 334);
            lista.TabIndex = 41;
            lista.MouseDoubleClick += lista_MouseDoubleClick;
            // 
            // todos
            // 
            todos.Location = new System.Drawing.Point(18, 73);
            todos.Margin = new Padding(3, 2, 3, 2);
            todos.Name = "todos";
            todos.Size = new System.Drawing.Size(69, 21);
            todos.TabIndex = 42;
            todos.Text = "Todos";
            todos.UseVisualStyleBackColor = true;
            todos.Click += todos_Click;
            // 
            // grupo
            // 
            grupo.DropDownStyle = ComboBoxStyle.DropDownList;
            grupo.FormattingEnabled = true;
            grupo.Location = new System.Drawing.Point(93, 73);
            grupo.Margin = new Padding(3, 2, 3, 2);
            grupo.Name = "grupo";
            grupo.Size = new System.Drawing.Size(120, 23);
            grupo.TabIndex = 43;
            grupo.SelectionChangeCommitted += grupo_SelectionChangeCommitted;
            // 
            // sector
            // 
            sector.DropDownStyle = ComboBoxStyle.DropDownList;
            sector.FormattingEnabled = true;
            sector.Location = new System.Drawing.Point(217, 73);
            sector.Margin = new Padding(3, 2, 3, 2);
            sector.Name = "sector";
            sector.Size = new System.Drawing.Size(120, 23);
            sector.TabIndex = 44;
            sector.SelectionChangeCommitted += sector_SelectionChangeCommitted;
            // 
            // seccion
            // 
            seccion.DropDownStyle = ComboBoxStyle.DropDownList;
            seccion.FormattingEnabled = true;
            seccion.Location = new System.Drawing.Point(341, 74);
            seccion.Margin = new Padding(3, 2, 3, 2);
            seccion.Name = "seccion";
            seccion.Size = new System.Drawing.Size(120, 23);
            seccion.TabIndex = 45;
            seccion.SelectionChangeCommitted += seccion_SelectionChangeCommitted;
            // 
            // zona
            // 
            zona.DropDownStyle = ComboBoxStyle.DropDownList;
            zona.FormattingEnabled = true;
            zona.Location = new System.Drawing.Point(466, 74);
            zona.Margin = new Padding(3, 2, 3, 2);
            zona.Name = "zona";
            zona.Size = new System.Drawing.Size(120, 23);
            zona.TabIndex = 46;
            zona.SelectionChangeCommitted += zona_SelectionChangeCommitted;
            // 
            // seleccion
            // 
            seleccion.DropDownStyle = ComboBoxStyle.DropDownList;
            seleccion.FormattingEnabled = true;
            seleccion.Location = new System.Drawing.Point(590, 73);
            seleccion.Margin = new Padding(3, 2, 3, 2);
            seleccion.Name = "seleccion";
            seleccion.Size = new System.Drawing.Size(120, 23);
            seleccion.TabIndex = 47;
            seleccion.SelectionChangeCommitted += seleccion_SelectionChangeCommitted;
            // 
            // categoria
            // 
            categoria.DropDownStyle = ComboBoxStyle.DropDownList;
            categoria.FormattingEnabled = true;
            categoria.Location = new System.Drawing.Point(714, 73);
            categoria.Margin = new Padding(3, 2, 3, 2);
            categoria.Name = "categoria";
            categoria.Size = new System.Drawing.Size(82, 23);
            categoria.TabIndex = 48;
            categoria.SelectionChangeCommitted += categoria_SelectionChangeCommitted;
            // 
            // label4
            // 
            label4.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            label4.AutoSize = true;
            label4.Location = new System.Drawing.Point(20, 388);
            label4.Name = "label4";
            label4.Size = new System.Drawing.Size(68, 15);
            label4.TabIndex = 51;
            label4.Text = "Elementos :";
            // 
            // leyennum
            // 
            leyennum.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            leyennum.DropDownStyle = ComboBoxStyle.DropDownList;
            leyennum.FormattingEnabled = true;
            leyennum.Location = new System.Drawing.Point(190, 406);
            leyennum.Name = "leyennum";
            leyennum.Size = new System.Drawing.Size(180, 23);
            leyennum.TabIndex = 50;
            // 
            // camposcol
            // 
            camposcol.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            camposcol.DropDownStyle = ComboBoxStyle.DropDownList;
            camposcol.FormattingEnabled = true;
            camposcol.Location = new System.Drawing.Point(20, 406);
            camposcol.Name = "camposcol";
            camposcol.Size = new System.Drawing.Size(165, 23);
            camposcol.TabIndex = 49;
            // 
            // label5
            // 
            label5.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            label5.AutoSize = true;
            label5.Location = new System.Drawing.Point(190, 388);
            label5.Name = "label5";
            label5.Size = new System.Drawing.Size(62, 15);
            label5.TabIndex = 52;
            label5.Text = "Leyendas :";
            // 
            // estado
            // 
            estado.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            estado.AutoSize = true;
            estado.Location = new System.Drawing.Point(10, 478);
            estado.Name = "estado";
            estado.Size = new System.Drawing.Size(25, 15);
            estado.TabIndex = 55;
            estado.Text = "      ";
            // 
            // bar1
            // 
            bar1.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            bar1.Location = new System.Drawing.Point(514, 444);
            bar1.Margin = new Padding(3, 2, 3, 2);
            bar1.Name = "bar1";
            bar1.Size = new System.Drawing.Size(281, 17);
            bar1.TabIndex = 56;
            bar1.Visible = false;
            bar1.Click += bar1_Click;
            // 
            // label2
            // 
            label2.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            label2.AutoSize = true;
            label2.Location = new System.Drawing.Point(235, 373);
            label2.Name = "label2";
            label2.Size = new System.Drawing.Size(48, 15);
            label2.TabIndex = 57;
            label2.Text = "Buscar :";
            // 
            // bsel
            // 
            bsel.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            bsel.BackColor = SystemColors.Info;
            bsel.Location = new System.Drawing.Point(290, 370);
            bsel.Margin = new Padding(3, 2, 3, 2);
            bsel.Name = "bsel";
            bsel.Size = new System.Drawing.Size(106, 23);
            bsel.TabIndex = 58;
            // 
            // button1
            // 
            button1.Location = new System.Drawing.Point(401, 201);
            button1.Margin = new Padding(3, 2, 3, 2);
            button1.Name = "button1";
            button1.Size = new System.Drawing.Size(42, 24);
            button1.TabIndex = 59;
            button1.Text = ">";
            button1.UseVisualStyleBackColor = true;
            button1.Click += button1_Click_1;
            // 
            // button2
            // 
            button2.Location = new System.Drawing.Point(401, 229);
            button2.Margin = new Padding(3, 2, 3, 2);
            button2.Name = "button2";
            button2.Size = new System.Drawing.Size(42, 24);
            button2.TabIndex = 60;
            button2.Text = ">>>";
            button2.UseVisualStyleBackColor = true;
            button2.Click += button2_Click;
            // 
            // button3
            // 
            button3.Location = new System.Drawing.Point(401, 285);
            button3.Margin = new Padding(3, 2, 3, 2);
            button3.Name = "button3";
            button3.Size = new System.Drawing.Size(42, 24);
            button3.TabIndex = 62;
            button3.Text = "<<<";
            button3.UseVisualStyleBackColor = true;
            button3.Click += button3_Click;
            // 
            // button4
            // 
            button4.Location = new System.Drawing.Point(401, 257);
            button4.Margin = new Padding(3, 2, 3, 2);
            button4.Name = "button4";
            button4.Size = new System.Drawing.Size(42, 24);
            button4.TabIndex = 61;
            button4.Text = "<";
            button4.UseVisualStyleBackColor = true;
            button4.Click += button4_Click;
            // 
            // label3
            // 
            label3.AutoSize = true;
            label3.Location = new System.Drawing.Point(93, 56);
            label3.Name = "label3";
            label3.Size = new System.Drawing.Size(46, 15);
            label3.TabIndex = 63;
            label3.Text = "Grupo :";
            // 
            // label6
            // 
            label6.AutoSize = true;
            label6.Location = new System.Drawing.Point(217, 56);
            label6.Name = "label6";
            label6.Size = new System.Drawing.Size(46, 15);
            label6.TabIndex = 64;
            label6.Text = "Sector :";
            // 
            // label7
            // 
            label7.AutoSize = true;
            label7.Location = new System.Drawing.Point(341, 56);
            label7.Name = "label7";
            label7.Size = new System.Drawing.Size(54, 15);
            label7.TabIndex = 65;
            label7.Text = "Sección :";
            // 
            // label8
            // 
            label8.AutoSize = true;
            label8.Location = new System.Drawing.Point(466, 56);
            label8.Name = "label8";
            label8.Size = new System.Drawing.Size(40, 15);
            label8.TabIndex = 66;
            label8.Text = "Zona :";
            // 
            // label9
            // 
            label9.AutoSize = true;
            label9.Location = new System.Drawing.Point(590, 56);
            label9.Name = "label9";
            label9.Size = new System.Drawing.Size(63, 15);
            label9.TabIndex = 67;
            label9.Text = "Selección :";
            // 
            // label10
            // 
            label10.AutoSize = true;
            label10.Location = new System.Drawing.Point(714, 56);
            label10.Name = "label10";
            label10.Size = new System.Drawing.Size(64, 15);
            label10.TabIndex = 68;
            label10.Text = "Categoría :";
            // 
            // numsondeos
            // 
            numsondeos.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            numsondeos.AutoSize = true;
            numsondeos.Location = new System.Drawing.Point(10, 478);
            numsondeos.Name = "numsondeos";
            numsondeos.Size = new System.Drawing.Size(25, 15);
            numsondeos.TabIndex = 69;
            numsondeos.Text = "      ";
            // 
            // numlista
            // 
            numlista.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            numlista.AutoSize = true;
            numlista.Location = new System.Drawing.Point(448, 444);
            numlista.Name = "numlista";
            numlista.Size = new System.Drawing.Size(25, 15);
            numlista.TabIndex = 70;
            numlista.Text = "      ";
            // 
            // combolito
            // 
            combolito.DropDownStyle = ComboBoxStyle.DropDownList;
            combolito.FormattingEnabled = true;
            combolito.Location = new System.Drawing.Point(621, 7);
            combolito.Margin = new Padding(3, 2, 3, 2);
            combolito.Name = "combolito";
            combolito.Size = new System.Drawing.Size(175, 23);
            combolito.TabIndex = 71;
            // 
            // combomue
            // 
            combomue.DropDownStyle = ComboBoxStyle.DropDownList;
            combomue.FormattingEnabled = true;
            combomue.Location = new System.Drawing.Point(621, 32);
            combomue.Margin = new Padding(3, 2, 3, 2);
            combomue.Name = "combomue";
            combomue.Size = new System.Drawing.Size(175, 23);
            combomue.TabIndex = 72;
            combomue.SelectedIndexChanged += combomue_SelectedIndexChanged;
            // 
            // label11
            // 
            label11.AutoSize = true;
            label11.Location = new System.Drawing.Point(499, 9);
            label11.Name = "label11";
            label11.Size = new System.Drawing.Size(119, 15);
            label11.TabIndex = 73;
            label11.Text = "Tabla alfanuméricos :";
            // 
            // label12
            // 
            label12.AutoSize = true;
            label12.Location = new System.Drawing.Point(517, 35);
            label12.Name = "label12";
            label12.Size = new System.Drawing.Size(100, 15);
            label12.TabIndex = 74;
            label12.Text = "Tabla numéricos :";
            // 
            // tod
            // 
            tod.AutoSize = true;
            tod.Location = new System.Drawing.Point(18, 99);
            tod.Margin = new Padding(3, 2, 3, 2);
            tod.Name = "tod";
            tod.Size = new System.Drawing.Size(57, 19);
            tod.TabIndex = 0;
            tod.Text = "Todos";
            tod.UseVisualStyleBackColor = true;
            tod.CheckedChanged += tod_CheckedChanged;
            // 
            // plan
            // 
            plan.AutoSize = true;
            plan.Location = new System.Drawing.Point(79, 99);
            plan.Margin = new Padding(3, 2, 3, 2);
            plan.Name = "plan";
            plan.Size = new System.Drawing.Size(89, 19);
            plan.TabIndex = 1;
            plan.Text = "Planificados";
            plan.UseVisualStyleBackColor = true;
            plan.CheckedChanged += plan_CheckedChanged;
            // 
            // real
            // 
            real.AutoSize = true;
            real.Checked = true;
            real.Location = new System.Drawing.Point(170, 99);
            real.Margin = new Padding(3, 2, 3, 2);
            real.Name = "real";
            real.Size = new System.Drawing.Size(80, 19);
            real.TabIndex = 2;
            real.TabStop = true;
            real.Text = "Realizados";
            real.UseVisualStyleBackColor = true;
            real.CheckedChanged += real_CheckedChanged;
            // 
            // leyennum2
            // 
            leyennum2.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            leyennum2.DropDownStyle = ComboBoxStyle.DropDownList;
            leyennum2.FormattingEnabled = true;
            leyennum2.Location = new System.Drawing.Point(190, 433);
            leyennum2.Name = "leyennum2";
            leyennum2.Size = new System.Drawing.Size(180, 23);
            leyennum2.TabIndex = 76;
            // 
            // camposcol2
            // 
            camposcol2.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            camposcol2.DropDownStyle = ComboBoxStyle.DropDownList;
            camposcol2.FormattingEnabled = true;
            camposcol2.Location = new System.Drawing.Point(20, 433);
            camposcol2.Name = "camposcol2";
            camposcol2.Size = new System.Drawing.Size(165, 23);
            camposcol2.TabIndex = 75;
            // 
            // Frm_sondeos_select
            // 
            AutoScaleDimensions = new SizeF(7F, 15F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(807, 500);
            Controls.Add(leyennum2);
            Controls.Add(camposcol2);
            Controls.Add(real);
            Controls.Add(plan);
            Controls.Add(tod);
            Controls.Add(label12);
            Controls.Add(label11);
            Controls.Add(combomue);
            Controls.Add(combolito);
            Controls.Add(numlista);
            Controls.Add(numsondeos);
            Controls.Add(label10);
            Controls.Add(label9);
            Controls.Add(label8);
            Controls.Add(label7);
            Controls.Add(label6);
            Controls.Add(label3);
            Controls.Add(button3);
            Controls.Add(button4);
            Controls.Add(button2);
            Controls.Add(button1);
            Controls.Add(bsel);
            Controls.Add(label2);
            Controls.Add(estado);
            Controls.Add(bar1);
            Controls.Add(label5);
            Controls.Add(label4);
            Controls.Add(leyennum);
            Controls.Add(camposcol);
            Controls.Add(categoria);
            Controls.Add(seleccion);
            Controls.Add(zona);
            Controls.Add(seccion);
            Controls.Add(sector);
            Controls.Add(grupo);
            Controls.Add(todos);
            Controls.Add(lista);
            Controls.Add(sondeos);
            Controls.Add(info_p);
            Controls.Add(leer_sondeos);
            Controls.Add(cerrar);
            Controls.Add(label1);
            Controls.Add(listDeposits);
            Margin = new Padding(3, 2, 3, 2);
            MinimumSize = new System.Drawing.Size(823, 442);
            Name = "Frm_sondeos_select";
            Text = "Selección de sondeos";
            Load += Frm_sondeos_select_Load;
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
