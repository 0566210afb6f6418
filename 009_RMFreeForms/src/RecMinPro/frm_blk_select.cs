/*
 * Windows Forms dialog that lets the user pick a deposit, lists the block tables found in that
 * deposit's main database and in extra Access files recorded in blks\otrasbd.csv, and imports a
 * chosen table into the geometry project. Loading reads the deposit list, picks one from saved
 * preferences and runs the deposit selection-commit handler directly. The _trabajando flag stops
 * the list readers from running again while they are still working, and a one-slot semaphore lets
 * only one import run at a time. Static helpers map column CLR types to block field types, build
 * field definitions and turn raw cell values into block colour values. GuardarOtrasBasesAccess
 * writes the external Access list in the same "name;directory" form that LeerOtrasBasesAccess
 * reads back.
 */
using System.Globalization;
using System.Threading.Tasks;
using System.Threading;
using RMFreeCore.Data;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;
using GarmeRen;
using RMFreeForms;

namespace RecMinPro;

    public partial class Frm_blk_select : Form
    {
        // ///////////////////////////////////////////////////////////////////////////
        // VARIABLES PRIVADAS
        // --------------------------------------------------------------------------
        private MelviLor.ProyectoGeom _proyecto;
        /// <summary>
        /// Remembered colour field and legend per deposit; the constructor substitutes a new
        /// instance for null, so after construction it is never null.
        /// </summary>
        private readonly RMFreeForms.DepositColorPreferences _colorPreferences;
        private BlockInfo CurrentBlkInfo;                      // información de los bloques
        private DepositInfo CurrentDepositInfo;       // info proyecto
        private DbBlkInfo CurrentDbBlkInfo;// información de las tablas de bloques de la base de datos correspondiente
        private RMFreeForms.LegendComboPreviewController _numericLegendPreviewController;
        private RMFreeForms.LegendComboPreviewController _textLegendPreviewController;

        // Controles del formulario
        private System.ComponentModel.IContainer components;
        private ComboBox sepa;
        private SaveFileDialog SaveFileDialog1;
        private HelpProvider HelpProvider1;
        private ContextMenuStrip ContextMenuStrip2;
        private ToolStripMenuItem QuitarDeLaListaToolStripMenuItem;
        private DataGridView DGW1;
        private OpenFileDialog OpenFileDialog1;
        private ComboBox listDeposits;
        private DataGridViewTextBoxColumn tipo;
        private DataGridViewTextBoxColumn nombre_tabla;
        private DataGridViewTextBoxColumn nombre_db;
        private DataGridViewTextBoxColumn situacion;
        private Label label1;
        internal DataGridView Grid1;
        internal DataGridViewTextBoxColumn Eje;
        internal DataGridViewTextBoxColumn Origen;
        internal DataGridViewTextBoxColumn Tamaño;
        private Button leer_bloques;
        private ComboBox listsqls;
        private ComboBox campossel;
        private ComboBox opera;
        private ComboBox posibles;
        private TextBox LBsql;
        private TextBox valor;
        private TextBox sqltxt;
        private Button tolist;
        private Button campos_posibles;
        private Button addtolist;
        private Button der;
        private Button cerrar;
        private Button delsql;
        private Button savesql;
        private Button dellist;
        private GroupBox gb5;
        private CheckBox todos;
        private ComboBox camposcol;
        private ComboBox leyennum;
        private ComboBox leyentxt;
        private Label label2;
        private Label label3;
        private Label label4;
        private Button button1;
        private Button cuantos;
        private Label estado;
        private ProgressBar bar1;
        private Button btnAddExternalAccessDb;
        private Panel panel2;
        private Button deleteinsql;
        private Panel panel1;
        private Button fieldchangeinsql;
        private TextBox valuenew;
        private Label label5;
        private ComboBox camposcambio;
        private ToolTip _formulaTips;
        private bool managingTable;

        /// <summary>
        /// Re-selects the saved colour field and legend for the current deposit; it changes nothing
        /// when no deposit is current or no block choice was saved.
        /// </summary>
        private void RestoreBlockColors()
        {
            if (CurrentDepositInfo == null)
                return;

            var preferences = _colorPreferences.Get(CurrentDepositInfo);
            var choice = preferences?.Blocks;
            if (choice == null)
                return;

            RMFreeForms.DepositColorPreferences.SelectAvailable(camposcol, choice.Field);
            RMFreeForms.DepositColorPreferences.SelectAvailable(leyennum, choice.Legend);
            RMFreeForms.DepositColorPreferences.SelectAvailable(leyentxt, choice.Legend);
            // Both legend combos receive the same saved legend; the numeric combo's selection
            // wins, then the text combo's, else the empty string.
            leyen_current = leyennum.SelectedItem as string ?? leyentxt.SelectedItem as string ?? "";
        }

        private readonly RMFreeForms.BlockSelectionPreferences _selectionPreferences = new();
        private readonly bool _darkMode; // ¿tema oscuro?
        private List<DbBlkInfo> list_DB_BLKs = new(); // lista donde se guardarán los datos de las tablas de bloques de las bases de datos
        /// <summary>
        /// Count of one: LeerBloquesSeleccion awaits this before importing, so a second request
        /// waits until the running import releases it.
        /// </summary>
        private readonly SemaphoreSlim _oleDbGate = new(1, 1); // OLE DB no admite concurrencia fiable aquí
        // ///////////////////////////////////////////////////////////////////////////
        // VARIABLES PRIVADAS
        // --------------------------------------------------------------------------
        string leyen_current = ""; //string donde se guarda la leyenda que estamos seleccionando

        int pos_actual = -1; // Número de fila seleccionada en grid campos posibles
        /// <summary>
        /// Set while the deposit list or block tables are being read; LeerTablasDeBloques returns
        /// at once while it is true.
        /// </summary>
        bool _trabajando = false; //confirmación de si estoy trabajando en lecturas de modelos

        string sepacampos_ini = "[";
        string sepacampos_fin = "]";
        string sepatxt = "'";
        List<DbColumnInfo> _currentSchema = new();
        private readonly TabControl _openingPages = new RMFreeForms.DataOpeningLayout.Tabs { Name = "blockOpeningPages", Dock = DockStyle.Fill };
        private readonly ToolTip _openingTips = new();
        private readonly Label _modelFieldsSummary = new() { Dock = DockStyle.Fill, AutoEllipsis = true, TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
        private readonly Button _changeModelFields = new() { AutoSize = true, Dock = DockStyle.Fill, Enabled = false };
        private Label _openingHeading;
        private readonly RMFreeForms.BlockSqlHistory _queryHistory = new();
        private readonly Button _lastSqlButton = new() { Name = "lastBlockSql", AutoSize = false };
        private readonly ContextMenuStrip _queryHistoryMenu = new();
        private bool _readingQueryValues;
        private bool _countingQuery;
        private Func<string, bool> _confirmSqlOperation;
        private Action<string, MessageBoxIcon> _showSqlMessage;
        /// <summary>
        /// Non-readonly delegate fields, so the distinct-value reader and the counter can be
        /// swapped; the default counter builds a data source for the table's database type and
        /// counts the blocks matching the condition.
        /// </summary>
        private Func<DbBlkInfo, string, List<string>> _distinctValuesReader = ReadDistinctValues;
        private Func<DbBlkInfo, string, int> _queryCounter = (table, condition) => BlockDataSourceFactory.Create(table.TipoDb).CountBlocks(table, condition);
        private BlockDatabaseUpdater _sqlUpdater = new(null);
        /// <summary>The selected block table with the typed SQL, as the SQL update and delete run on it.</summary>
        private Func<BlockDataSourceContext?> _sqlContextFactory => () => CurrentDbBlkInfo == null ? null
            : new BlockDataSourceContext { DatabaseInfo = CurrentDbBlkInfo, WhereClause = sqltxt.Text, BlockInformation = CurrentBlkInfo ?? new() };
        private readonly BlockTravel _blockTravel = new();
        
        bool _sqlWriting = false;
        private readonly Button _formulaButton = new() { Text = "ƒx", Width = 32, TabIndex = 50 };
        private readonly ToolStripMenuItem editTable = new();
        private readonly ToolStripMenuItem deleteTable = new();
        private readonly ToolStripMenuItem cloneTable = new();

        // -------------------------------------------------------
        // Inicialización
        // --------------------------------------------------------
        public Frm_blk_select(MelviLor.ProyectoGeom proyecto, bool darkMode, RMFreeForms.DepositColorPreferences colorPreferences = null)
        {
            // Designer controls must exist before the Configure calls touch them; a null project
            // throws ArgumentNullException, but only after those three calls have already run.
            this.InitializeComponent();
            this.ConfigureSqlEditing();
            this.ConfigureModelFields();
            this.ConfigureTableManagement();
            _proyecto = proyecto ?? throw new ArgumentNullException(nameof(proyecto));
            _darkMode = darkMode;
            // A null argument gets a fresh preferences object instead.
            _colorPreferences = colorPreferences ?? new RMFreeForms.DepositColorPreferences();
            this.ConfigureQueryMemory();
            this.ApplyLocalization();
            this.BuildModernOpeningLayout();
            this.ApplyFormTheme();
            // Window size is remembered under the key "Blocks".
            RMFreeForms.OpeningWindowSizeMemory.Attach(this, "Blocks");
        }

        // --------------------------------------------------------
        // Cerrar dialogo
        // --------------------------------------------------------
        private void Button1_Click(System.Object sender, System.EventArgs e)
        {
            // The dialog is closed and then disposed, so this instance cannot be shown again.
            this.Close();                                     // cerramos el dialogo
            this.Dispose();
        }

        /// <summary>
        /// Every lookup goes to the "FrmBlockSelect" section of the localization service.
        /// </summary>
        private static string TranslateBlockForm(string key) => RMFreeCore.Localization.LocalizationService.T("FrmBlockSelect", key);

        // ///////////////////////////////////////////////////////////////////////////
        // DIALOGO SE ESTA CARGANDO LO PRIMERO
        // --------------------------------------------------------
        // ///////////////////////////////////////////////////////////////////////////
        private void ApplyFormTheme()
        {
            // Themes the form, both context menus and the opening layout, then re-themes each grid
            // row whose Tag is a DbBlkInfo; rows with any other Tag are left as they are.
            RMFreeForms.WinFormsThemeHelper.ApplyTheme(this, _darkMode);
            RMFreeForms.WinFormsThemeHelper.ApplyContextMenuTheme(this.ContextMenuStrip2, _darkMode);
            RMFreeForms.WinFormsThemeHelper.ApplyContextMenuTheme(this._queryHistoryMenu, _darkMode);
            RMFreeForms.DataOpeningLayout.Theme(this, _darkMode, this.leer_bloques);
            foreach (DataGridViewRow row in this.DGW1.Rows)
            {
                if (row.Tag is DbBlkInfo db)
                    ApplyBlockRowTheme(row, db);
            }
        }

        /// <summary>
        /// Runs from both the constructor and Load, so all texts are set twice; it only assigns
        /// captions and header texts, so repeating it is harmless.
        /// </summary>
        private void ApplyLocalization()
        {
            this.Text = TranslateBlockForm("Title");
            this.label1.Text = TranslateBlockForm("Project");
            this.leer_bloques.Text = TranslateBlockForm("ReadBlocks");
            this.cerrar.Text = TranslateBlockForm("Close");
            this.button1.Text = TranslateBlockForm("ImportFreeLegends");
            this.ApplySqlEditingLocalization();
            this.label4.Text = TranslateBlockForm("Field");
            this.todos.Text = TranslateBlockForm("OpenAllBlocks");
            this.btnAddExternalAccessDb.Text = TranslateBlockForm("AddExternalAccess");
            this.QuitarDeLaListaToolStripMenuItem.Text = TranslateBlockForm("RemoveFromList");
            this.tipo.HeaderText = TranslateBlockForm("Column.Type");
            this.nombre_db.HeaderText = TranslateBlockForm("Column.DatabaseName");
            this.situacion.HeaderText = TranslateBlockForm("Column.Location");
            this.nombre_tabla.HeaderText = TranslateBlockForm("Column.TableName");
            this.Eje.HeaderText = TranslateBlockForm("Column.Axis");
            this.Origen.HeaderText = TranslateBlockForm("Column.Origin");
            this.Tamaño.HeaderText = TranslateBlockForm("Column.Size");
            this.LocalizeModernOpening();
        }

        /// <summary>
        /// Order matters: texts first, then the default operator, then the deposit list, whose
        /// reading may in turn load block tables.
        /// </summary>
        private void Frm_blk_select_Load(System.Object sender, System.EventArgs e)
        {
            this.Cursor = Cursors.WaitCursor;

            this.ApplyLocalization();

            // seleccionamos el primer elemento del combo de operación
            this.opera.SelectedIndex = 0;

            this.leer_list_deposit();
            this.Cursor = Cursors.Default;
            // BeginInvoke queues the check until Load has returned, so the drop-down opens on a
            // shown form and only when deposits exist but none was preselected.
            this.BeginInvoke(new Action(() =>
            {
                if (this.listDeposits.SelectedIndex < 0 && this.listDeposits.Items.Count > 0)
                {
                    this.listDeposits.Focus();
                    this.listDeposits.DroppedDown = true;
                }
            }));
        }

        /// <summary>
        /// Binds the deposits read from the application data folder to the combo, shows a status
        /// only when the list is empty and selects the deposit chosen by the saved preferences and
        /// the project default, or none (-1).
        /// </summary>
        private void leer_list_deposit()
        {
            this._trabajando = true;
            this.Cursor = Cursors.WaitCursor;
            this.estado.Text = TranslateBlockForm("Status.SearchingProjects");

            try
            {
                var deposits = DepositsXmlReader.LoadDeposits(RMFreeCore.Common.RecMinPaths.AppDataPath);
                this.listDeposits.DisplayMember = "Nombre";
                this.listDeposits.DataSource = deposits;
                this.estado.Text = (this.listDeposits.Items.Count > 0) ? string.Empty : TranslateBlockForm("Status.NoProjects");
                var selected = this._selectionPreferences.ResolveDeposit(deposits, this._proyecto.DefaultDeposit);
                // A deposit that ResolveDeposit returns but that is not in the list also gives
                // IndexOf -1, leaving the combo unselected.
                this.listDeposits.SelectedIndex = selected is null ? -1 : deposits.IndexOf(selected);
            }
            finally
            {
                this.Cursor = Cursors.Default;
                // The flag is cleared before the commit handler below runs, so the handler sees
                // the form as idle.
                this._trabajando = false;
            }

            if (this.listDeposits.SelectedIndex >= 0)
            {
                try
                {
                    // Simula selección de proyecto para inicializar formulario
                    this.listDeposits_SelectionChangeCommitted(this.listDeposits, System.EventArgs.Empty);
                }
                catch (System.Exception ex)
                {
                    // A failure while initialising only shows its message in the status label; the
                    // flag and cursor are reset in case the handler left them set.
                    this._trabajando = false;
                    this.Cursor = Cursors.Default;
                    this.estado.Text = ex.Message;
                }
            }
        }

        /// <summary>
        /// Rebuilds the table list for the selected deposit: tables from the main database first,
        /// then those from external Access files.
        /// </summary>
        private void LeerTablasDeBloques()
        {
            if (this._trabajando)
                return;

            var proyecto = this.listDeposits.SelectedItem as DepositInfo;
            if (proyecto == null)
                return; // no hay proyecto seleccionado

            this._trabajando = true;
            // Set before the try, so the deposit stays current even when reading its tables fails.
            this.CurrentDepositInfo = proyecto;

            try
            {
                this.Cursor = Cursors.WaitCursor;
                this.estado.Text = TranslateBlockForm("Status.ReadingBlockTables");
                this.DGW1.Rows.Clear();
                this.list_DB_BLKs.Clear();

                // 1) Leer tablas de bloques de la BD principal del depósito
                var dbBlks = BlkTablesService.GetBlockTables(this.CurrentDepositInfo);
                foreach (var dbBlk in dbBlks)
                {
                    this.AñadirDbBlkALaLista(dbBlk);
                }

                // 2) Leer otras bases de datos Access (archivo: blks\otrasbd.csv)
                LeerOtrasBasesAccess();
            }
            catch (System.Exception ex)
            {
                // An exception while reading the main database also skips the external files;
                // errors inside LeerOtrasBasesAccess are caught there instead.
                System.Windows.Forms.MessageBox.Show(RMFreeCore.Localization.LocalizationService.T("FrmBlockSelect", "Error.ReadingBlockModels", ex.Message), TranslateBlockForm("MessageBox.Title"),
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
            finally
            {
                // Runs on success and failure alike: no row stays selected, the status is cleared
                // and the form is marked idle again.
                this.DGW1.ClearSelection();
                this.Cursor = Cursors.Default;
                this.estado.Text = string.Empty;
                this._trabajando = false;
            }
        }

        /// <summary>
        /// Reads &lt;deposit directory&gt;\blks\otrasbd.csv line by line; for example
        /// "Bloques.mdb;C:\Datos" opens C:\Datos\Bloques.mdb. Blank lines, lines without ';', empty
        /// parts and files that do not exist are skipped. The first exception stops the remaining
        /// lines and shows a warning, but the tables already added stay in the list.
        /// </summary>
        private void LeerOtrasBasesAccess()
        {
            if (this.CurrentDepositInfo == null)
                return;

            string csvPath = Path.Combine(Path.Combine(this.CurrentDepositInfo.Directorio, $"blks"), "otrasbd.csv");
            if (!File.Exists(csvPath))
                return;

            try
            {
                foreach (var line in File.ReadLines(csvPath))
                {
                    if (string.IsNullOrWhiteSpace(line))
                        continue;

                    // Splits only at the first ';', so "a;b;c" gives name "a" and directory "b;c";
                    // both parts are trimmed.
                    var partes = line.Split(';', 2).Select(p => p.Trim()).ToArray();
                    if (partes.Length != 2)
                        continue;

                    string nombre = partes[0];
                    string directorio = partes[1];
                    if (string.IsNullOrWhiteSpace(nombre) || string.IsNullOrWhiteSpace(directorio))
                        continue;

                    string accessPath = Path.Combine(directorio, nombre);
                    if (!File.Exists(accessPath))
                        continue;

                    var dbBlks = BlkTablesService.GetBlockTablesFromAccessFile(this.CurrentDepositInfo, accessPath);
                    foreach (var dbBlk in dbBlks)
                    {
                        this.AñadirDbBlkALaLista(dbBlk);
                    }
                }
            }
            catch (System.Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(RMFreeCore.Localization.LocalizationService.T("FrmBlockSelect", "ExternalDb.RegistryReadError", ex.Message), TranslateBlockForm("MessageBox.Title"),
                    System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Imports the table of the first selected row; it does nothing without a selected row, a
        /// DbBlkInfo Tag or a current deposit.
        /// </summary>
        private async Task LeerBloquesSeleccion()
        {
            if (this.DGW1.SelectedRows.Count == 0)    // no hay fila seleccionada
                return;

            DbBlkInfo db = this.DGW1.SelectedRows[0].Tag as DbBlkInfo;
            if (db == null)
                return;

            if (this.CurrentDepositInfo == null)
                return;

            // Guardamos la selección 
            this.CurrentDbBlkInfo = db;

            // Waiting here queues repeated clicks instead of running imports over OLE DB at the
            // same time; the finally restores the cursor and releases the slot even when the
            // import throws.
            await this._oleDbGate.WaitAsync();
            try
            {
                this.Cursor = System.Windows.Forms.Cursors.WaitCursor;
                await this.ImportarBloquesAlProyecto(this._proyecto, this.CurrentDbBlkInfo, this.CurrentDepositInfo);
            }
            finally
            {
                this.Cursor = System.Windows.Forms.Cursors.Default;
                this._oleDbGate.Release();
            }
        }

        /// <summary>
        /// Nullable types are unwrapped first, so int? maps like int. Every signed and unsigned
        /// integer type maps to Integer, float to Single, double and decimal to Double; anything
        /// unlisted, such as string or Guid, falls back to String.
        /// </summary>
        private static BlockFieldType GetBlockFieldType(Type fieldType)
        {
            Type t = Nullable.GetUnderlyingType(fieldType) ?? fieldType;
            if (t == typeof(byte) || t == typeof(short) || t == typeof(int) || t == typeof(long) || t == typeof(sbyte) || t == typeof(ushort) || t == typeof(uint) || t == typeof(ulong))
                return BlockFieldType.Integer;
            if (t == typeof(float))
                return BlockFieldType.Single;
            if (t == typeof(double) || t == typeof(decimal))
                return BlockFieldType.Double;
            if (t == typeof(bool))
                return BlockFieldType.Boolean;
            if (t == typeof(DateTime))
                return BlockFieldType.Date;

            return BlockFieldType.String;
        }

        /// <summary>
        /// A null definition counts as non-numeric; Boolean, Date and String fields are non-numeric
        /// as well.
        /// </summary>
        private static bool IsNumericBlockField(BlockFieldDef field)
        {
            if (field == null)
                return false;

            return field.DataType == BlockFieldType.Integer ||
                   field.DataType == BlockFieldType.Single ||
                   field.DataType == BlockFieldType.Double;
        }

        /// <summary>
        /// Passed by ref so the assignments reach the caller's variable; all three colour fields
        /// are reset first, so a null or DBNull value leaves the block with no colour value.
        /// </summary>
        private static void SetBlockColorValue(ref BlockEntity block, object value, bool numericField)
        {
            block.ColorNumericValue = 0;
            block.ColorTextValue = null;
            block.HasColorValue = false;

            if (value == null || value == System.DBNull.Value)
                return;

            if (numericField)
            {
                if (value is IConvertible)
                {
                    try
                    {
                        // Invariant conversion first; NaN or infinity keep the converted number
                        // but leave HasColorValue false.
                        block.ColorNumericValue = Convert.ToDouble(value, CultureInfo.InvariantCulture);
                        block.HasColorValue = !double.IsNaN(block.ColorNumericValue) && !double.IsInfinity(block.ColorNumericValue);
                        return;
                    }
                    catch
                    {
                        // Continúa con parseo textual más abajo
                    }
                }

                // Reached for values that are not IConvertible or whose conversion threw; the text
                // is tried with the invariant culture, then the current one, and "abc", which
                // fails both, leaves HasColorValue false.
                string text = Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
                if (double.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double invariant) ||
                    double.TryParse(text, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out invariant))
                {
                    block.ColorNumericValue = invariant;
                    block.HasColorValue = !double.IsNaN(invariant) && !double.IsInfinity(invariant);
                }
            }
            else
            {
                // Text fields keep the value's current-culture string; an empty string still
                // counts as having a value.
                block.ColorTextValue = Convert.ToString(value, CultureInfo.CurrentCulture);
                block.HasColorValue = block.ColorTextValue != null;
            }
        }

        
        /// <summary>
        /// Builds one definition per table column. When no schema is passed, a connection is opened
        /// just to read the block table's schema and is disposed when the method ends.
        /// </summary>
        private List<BlockFieldDef> CrearDefinicionCampos(DbBlkInfo databaseInfo, BlockInfo blockInfo, IReadOnlyList<DbColumnInfo> schema = null)
        {
            var fields = new List<BlockFieldDef>();

            if (schema == null)
            {
                using var connection = DatabaseEngineFactory.Create(databaseInfo);
                schema = connection.GetTableSchema(databaseInfo.NombreTablaBlks);
            }

            // Index counts only kept columns: with columns idx, idy, idz, ley, lito, ley gets 0
            // and lito gets 1.
            int index = 0;
            foreach (var column in schema)
            {
                string name = column.Name;
                // Excluir siempre campos de coordenadas enteras (índices) para evitar duplicados
                if (name.Equals("idx", System.StringComparison.OrdinalIgnoreCase) ||
                    name.Equals("idy", System.StringComparison.OrdinalIgnoreCase) ||
                    name.Equals("idz", System.StringComparison.OrdinalIgnoreCase))
                    continue;

                // Lithology and weight flags match the block info field names ignoring case, and a
                // null field name matches no column; every field starts with IsLey false and
                // visible.
                var f = new BlockFieldDef
                {
                    Index = index++,
                    Name = name,
                    DataType = GetBlockFieldType(column.DataType),
                    IsLey = false,
                    IsLito = name.Equals(blockInfo.FieldLithology, System.StringComparison.OrdinalIgnoreCase),
                    IsPeso = name.Equals(blockInfo.FieldWeight, System.StringComparison.OrdinalIgnoreCase),
                    IsVisible = true
                };
                fields.Add(f);
            }

            return fields;
        }

        /// <summary>
        /// Rewrites otrasbd.csv from the current list: undeleted MDB or MDBFREE entries with a
        /// directory and file name, except those already in the deposit's own blks folder. Lines
        /// are deduplicated ignoring case and sorted; with no lines left, the file is deleted
        /// rather than written empty.
        /// </summary>
        private void GuardarOtrasBasesAccess()
        {
            if (this.CurrentDepositInfo == null)
                return;

            string depositDir = this.CurrentDepositInfo.Directorio;
            if (string.IsNullOrWhiteSpace(depositDir))
                return;

            string blksDir = Path.Combine(depositDir, $"blks");
            string csvPath = Path.Combine(blksDir, "otrasbd.csv");
            // Both sides are normalized, so "C:\Dep\blks\" and "C:\Dep\blks" count as the same
            // folder.
            string normalizedBlksDirectory = NormalizarDirectorio(blksDir);

            var filas = this.list_DB_BLKs
                .Where(db => !db.Borrada &&
                             (db.TipoDb == BlockDatabaseType.MDB || db.TipoDb == BlockDatabaseType.MDBFREE) &&
                             !string.IsNullOrWhiteSpace(db.Directorio) &&
                             !string.IsNullOrWhiteSpace(db.NombreDbBlks) &&
                             !string.Equals(NormalizarDirectorio(db.Directorio), normalizedBlksDirectory, StringComparison.OrdinalIgnoreCase))
                .Select(db => $"{db.NombreDbBlks};{db.Directorio}")
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .OrderBy(line => line)
                .ToList();

            if (filas.Count == 0)
            {
                if (File.Exists(csvPath))
                    File.Delete(csvPath);
                return;
            }

            // Creates blks when it is missing, since WriteAllLines needs the folder to exist.
            Directory.CreateDirectory(blksDir);
            File.WriteAllLines(csvPath, filas);
        }

        /// <summary>
        /// Whitespace or null gives the empty string; otherwise GetFullPath resolves relative parts
        /// and trailing separators are trimmed. If GetFullPath throws, the raw text is only
        /// trimmed. A root such as "C:\" becomes "C:".
        /// </summary>
        private static string NormalizarDirectorio(string directory)
        {
            if (string.IsNullOrWhiteSpace(directory))
                return string.Empty;

            try
            {
                return Path.GetFullPath(directory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            }
            catch
            {
                return directory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            }
        }

    }
