/*
 * Drives a WinForms dashboard that signs in to a remote API, asks a MiningService for ore-trip
 * reports over a time window, and shows them as a styled, read-only grid with a panel of notices
 * below it. The Load handler runs the setup in a set order: settings and tooltips, grid setup,
 * combo boxes and their handlers, the timer, then login, connection, zone loading and the first
 * refresh. Later refreshes come from combo changes, buttons and a one-second countdown timer, and
 * all of them pass through RefrescarDatos. RefrescarDatos uses a busy flag and a pending flag so
 * that refreshes never overlap. Time ranges come either from a rolling "last N hours" window or
 * from date pickers filled by month or shift choices. Shift definitions are stored in an XML file
 * in the user's storage folder, and grid and notice preferences are stored in the application
 * settings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Drawing;
using OreControl.Mining;
using OreControl.Models;
using OreControl.Services;
using OreControl.Properties;
using RMFreeCore.Common;
using RMFreeCore.Integrations.Minetrack;
using QuavaRex.Display;


namespace OreControl
{
    /// <summary>
    /// Main form. Its state lives in private fields: the API objects, refresh flags, the countdown,
    /// the report palette and the grade fields of the report currently shown.
    /// </summary>
    public class DashboardForm : Form
    {
        /// <summary>
        /// Item for the hours combo. Hours is the length of the rolling window; ToString returns
        /// the localised display text that the combo shows.
        /// </summary>
        private class TimeRangeOption
        {
            public string Text { get; set; } = "";
            public int Hours { get; set; }
            public override string ToString() => OreControlUi.Display(Text);
        }
        /// <summary>
        /// Saved shift item. Desde and Hasta are times of day. A Hasta that is not later than Desde
        /// means the shift ends on the next day. ToString shows both times, so "Planta Mañana (2P)"
        /// displays as its name followed by "05:00|13:00".
        /// </summary>
        private class TurnoOption
        {
            public string Text { get; set; } = "";
            public TimeSpan Desde { get; set; }
            public TimeSpan Hasta { get; set; }

            /// <summary>
            /// For "Dia entero" Hasta is 24:00, a TimeSpan of one day. With the hh format its hour
            /// part is 00, so that shift displays as "00:00|00:00".
            /// </summary>
            public override string ToString()
                => $"{OreControlUi.Display(Text)} {Desde:hh\\:mm}|{Hasta:hh\\:mm}";
        }
        /// <summary>
        /// Item for the refresh combo. Minutes sets how long the countdown in Timer_Tick runs
        /// between automatic refreshes.
        /// </summary>
        private class RefreshOption
        {
            public string Text { get; set; } = "";
            public int Minutes { get; set; }
            public override string ToString() => OreControlUi.Display(Text);
        }
        /// <summary>
        /// Replaced as a whole by ConectarApi, which disposes any previous instance first.
        /// FormClosed also disposes it.
        /// </summary>
        private ApiService? _api;
        private AppConnection? _conn;
        /// <summary>
        /// Stays null until ConectarApi succeeds. RefrescarDatos and btnActualizarZonas_Click do
        /// nothing while it is null.
        /// </summary>
        private MiningService? _mining;
        private System.Windows.Forms.Timer? _timer;
        /// <summary>
        /// Status text without the countdown. Timer_Tick adds the minutes and seconds left when it
        /// builds the label text.
        /// </summary>
        private string _statusBase = "";
        /// <summary>
        /// True while RefrescarDatos is running. Timer_Tick skips its ticks while this is set, so
        /// the countdown pauses.
        /// </summary>
        private bool _refreshing;
        /// <summary>
        /// Records that a refresh was requested while another was running. The finally block in
        /// RefrescarDatos runs at most one extra refresh for it, however many requests arrived.
        /// </summary>
        private bool _refreshPending;
        /// <summary>
        /// Seconds left before the next automatic refresh. StartTimer and Timer_Tick reset it to
        /// the refresh minutes × 60.
        /// </summary>
        private int _secondsToRefresh;
        private DateTime _lastUpdate;

        /// <summary>
        /// Report palette. button2_Click and the Load handler switch the title, total and
        /// grand-total colours between a tinted set and plain white. BindGrid reads them each time
        /// it rebuilds the grid.
        /// </summary>
        private Color _ColFondo = Color.WhiteSmoke;
        private Color _ColTitle = Color.FromArgb(220, 230, 241);
        private Color _ColGranTotal = Color.LightSteelBlue;
        private Color _ColTotal = Color.Linen;
        /// <summary>
        /// Starts at MinValue so the 30-minute check in RefrescarDatos is true on the first
        /// refresh, and the zones are reloaded then.
        /// </summary>
        private DateTime _lastZoneUpdate= DateTime.MinValue;
        /// <summary>
        /// Point size used for every grid font built in BindGrid. It is loaded from settings and
        /// button3_Click cycles it from 8 to 14.
        /// </summary>
        private int font_size_dgv = 10;
        private readonly Color _ColPartialTotal = Color.FromArgb(255, 242, 204);

        private ToolTip toolTip = new ToolTip();

        /// <summary>
        /// Grade field names returned by the last report query. Their order fixes the order of the
        /// grade columns in BindGrid and of each row's Laws list in the mapping methods.
        /// </summary>
        private readonly List<string> _currentGradeFields = new();

        private ContextMenuStrip? gridMenu;
        private IContainer? components = null;
        private ComboBox cmbHoras;
        private ComboBox cmbModoTiempo;
        private ComboBox cmbRefresco;
        private ComboBox cmbLeyes;
        private ComboBox cmbInforme;
        private Label lblEstado;
        private Button btnRefrescar;
        private Button btnSalir;
        private DataGridView dataGridView1;
        private Label label1;
        private Label label2;
        private Label label3;
        private Label label4;
        private Label label5;
        private DateTimePicker dtDesde;
        private DateTimePicker dtHasta;
        private Label label6;
        private Label label7;
        private ComboBox cbMeses;
        private ComboBox cbTurnos;
        private DateTimePicker dtDia;
        private Panel panel1;
        private Label label9;
        private Label label8;
        private Panel panel2;
        private Button button1;
        private Button button2;
        private Panel panel3;
        private Button btGuardarTurno;
        private Button btBorrarTurno;
        private Button btnActualizarZonas;
        private SplitContainer splitContainer1;
        private TextBox observaciones;
        private Button limpiar;
        private Button button3;
        private CheckBox avisos;

        public event EventHandler? DataRefreshed;

        public int SelectedWorkId { get; set; }
        public int WorkId => _conn?.WorkId ?? 0;
        /// <summary>
        /// Takes a copy of the service's last trips as an array, or returns an empty array before a
        /// connection exists.
        /// </summary>
        public IReadOnlyList<ShiftTrip> Trips => _mining?.LastTrips.ToArray() ?? Array.Empty<ShiftTrip>();
        /// <summary>
        /// Keeps only trips that have a zone and that the Minetrack material check classes as Ore.
        /// It then narrows them by the selected report type using the unload point name. "Descarga"
        /// and "Zonas" fall to the default case and keep every ore trip.
        /// </summary>
        public IReadOnlyList<ShiftTrip> DisplayTrips => Trips.Where(t =>
        {
            bool m = t.zone_id.HasValue && MinetrackProduction.Material(t.material, t.unload_point_name) == MinetrackMaterialState.Ore;
            if (!m)
                return false;

            return SelectedReportType switch
            {
                "Planta" => t.unload_point_name?.Contains("ROM", StringComparison.OrdinalIgnoreCase) == true,
                "Acopios" => IsStockpile(t.unload_point_name),
                "Planta + Acopios" => t.unload_point_name?.Contains("ROM", StringComparison.OrdinalIgnoreCase) == true
                                      || IsStockpile(t.unload_point_name),
                _ => true
            };
        }).ToArray();

        /// <summary>
        /// True only when the unload name contains "ACOPIO" and does not contain "TAJO", ignoring
        /// case. A null name gives false.
        /// </summary>
        private static bool IsStockpile(string? unload)
            => unload?.Contains("ACOPIO", StringComparison.OrdinalIgnoreCase) == true
               && !unload.Contains("TAJO", StringComparison.OrdinalIgnoreCase);

        /// <summary>
        /// Creates the storage folder if needed on every read, so GuardarTurnos can save the file
        /// without checking for the folder first.
        /// </summary>
        private string TurnosFilePath
        {
            get
            {
                string folder = RecMinUserStorage.Default.OreControlDirectory;
                Directory.CreateDirectory(folder);
                return Path.Combine(folder, "turnos.xml");
            }
        }
        private List<TurnoOption> _turnos = new();

        /// <summary>
        /// Datos de las formas
        /// </summary>
        public DashboardForm()
        {
            
            // Designer controls must exist before the localisation, text and handler lines below
            // use them.
            InitializeComponent();
            OreControlUi.Attach(this);
            Text = OreControlUi.T("Title");
            lblEstado.Text = "";
            // Keeps the notices checkbox just left of the zones button and stretches the status
            // label up to it, with a minimum of 120. Example: the zones button at left 1046 and
            // the checkbox 106 wide give the checkbox left 928; with the label at 14 its width is
            // 928 − 14 − 12 = 902.
            Layout += (_, _) =>
            {
                avisos.Left = btnActualizarZonas.Left - avisos.Width - 12;
                lblEstado.Width = Math.Max(120, avisos.Left - lblEstado.Left - 12);
            };
            // DashboardForm_Load holds all startup work. The designer's Load handler is empty.
            Load += DashboardForm_Load;

            // Stops the countdown before disposing it and the API service, so no tick runs on a
            // closed form.
            FormClosed += (_, _) =>
            {
                _timer?.Stop();
                _timer?.Dispose();
                _api?.Dispose();
            };
        }
        // Crea los turnos por defecto
        private List<TurnoOption> CrearTurnosPorDefecto()
        {
            // Used only when no shift file exists yet. CargarTurnos writes this list to disk
            // straight away. Night shifts end earlier than they start, which ActualizarRangoTurno
            // treats as ending on the next day.
            return new List<TurnoOption>
            {
                new TurnoOption { Text="Planta Mañana (2P)", Desde=new TimeSpan(5,0,0),  Hasta=new TimeSpan(13,0,0) },
                new TurnoOption { Text="Planta Tarde (3P)", Desde=new TimeSpan(13,0,0), Hasta=new TimeSpan(21,0,0) },
                new TurnoOption { Text="Planta Noche (1P)", Desde=new TimeSpan(21,0,0), Hasta=new TimeSpan(5,0,0) },

                new TurnoOption { Text="Mina Mañana",       Desde=new TimeSpan(6,30,0), Hasta=new TimeSpan(14,30,0) },
                new TurnoOption { Text="Mina Tarde",        Desde=new TimeSpan(14,30,0), Hasta=new TimeSpan(22,0,0) },
                new TurnoOption { Text="Mina Noche",        Desde=new TimeSpan(22,0,0), Hasta=new TimeSpan(6,30,0) },

                new TurnoOption { Text="Contrata Mañana",   Desde=new TimeSpan(7,30,0), Hasta=new TimeSpan(19,30,0) },
                new TurnoOption { Text="Contrata Tarde",    Desde=new TimeSpan(19,30,0), Hasta=new TimeSpan(7,30,0) },
                new TurnoOption { Text="Dia entero",    Desde=new TimeSpan(0,0,0), Hasta=new TimeSpan(24,0,0) }

            };
        }
        // Normalización de valores mal guardados
        private static string NormalizarNombreTurno(string texto)
        {
            // Turns a null entry into an empty string and trims spaces, so the caller's blank-name
            // check catches a cancelled or empty input box.
            return (texto ?? "")
                .Trim();
        }
        /// <summary>
        /// Must finish before any refresh can run. The new MiningService is built from this
        /// ApiService and the connection that ConnectAsync returns. The credentials are read from
        /// ApiIdentity.Current, which the login dialog is expected to have filled.
        /// </summary>
        private async Task ConectarApi()
        {
            _api?.Dispose();
            _api = new ApiService
                   {
                       SelectedWorkId = SelectedWorkId
                   };

            AppUser u = new AppUser
                        {
                            Email    = ApiIdentity.Current?.Email,
                            Password = ApiIdentity.Current?.Password
                        };

            _conn   = await _api.ConnectAsync(u);
            _mining = new MiningService(_api, _conn);
        }

        // Guarda el xml de definiciión de turnos
        private void GuardarTurnos()
        {
            // Sorts by name (culture-aware, ignoring case) before saving, so both the file and the
            // combo filled by CargarTurnos list shifts alphabetically.
            _turnos = _turnos
                .OrderBy(t => t.Text, StringComparer.CurrentCultureIgnoreCase)
                .ToList();

            // Layout is a Turnos root with one Turno element per shift: the name in the "nombre"
            // attribute and Desde and Hasta as TimeSpan strings such as "05:00:00", or
            // "1.00:00:00" for a 24-hour end.
            var doc = new System.Xml.Linq.XDocument(
                                                     new System.Xml.Linq.XElement("Turnos",
                                                                                  _turnos.Select(t =>
                                                                                                     new System.Xml.Linq.XElement("Turno",
                                                                                                                                  new System.Xml.Linq.XAttribute("nombre", t.Text),
                                                                                                                                  new System.Xml.Linq.XElement("Desde", t.Desde.ToString()),
                                                                                                                                  new System.Xml.Linq.XElement("Hasta", t.Hasta.ToString())
                                                                                                                                 )
                                                                                                    )
                                                                                 )
                                                    );

            doc.Save(TurnosFilePath);
        }
        // Carga el xml de definiciión de turnos
        private void CargarTurnos()
        {
            // On first run the defaults are created and written to disk, so the file exists from
            // then on.
            if (!File.Exists(TurnosFilePath))
            {
                _turnos = CrearTurnosPorDefecto();
                GuardarTurnos();
            }
            else
            {
                var doc = System.Xml.Linq.XDocument.Load(TurnosFilePath);

                // A missing Desde or Hasta becomes midnight, and shifts with a blank name are
                // dropped. A root-less document gives an empty list. A time string that
                // TimeSpan.Parse rejects throws out of this method.
                _turnos = doc.Root?.Elements("Turno")
                             .Select(x => new TurnoOption
                                          {
                                              Text  = (string?)x.Attribute("nombre") ?? "",
                                              Desde = TimeSpan.Parse(x.Element("Desde")?.Value ?? "00:00:00"),
                                              Hasta = TimeSpan.Parse(x.Element("Hasta")?.Value ?? "00:00:00")
                                          })
                             .Where(t => !string.IsNullOrWhiteSpace(t.Text))
                             .ToList()
                          ?? new List<TurnoOption>();
            }

            // The combo holds the TurnoOption objects themselves, so selection handlers can read
            // Desde and Hasta directly.
            cbTurnos.Items.Clear();
            cbTurnos.Items.AddRange(_turnos.ToArray());
        }

        // Recorre todos los controles de la forma y les aplica el resize de la fuente
        private void EscalarControles(Control parent, float factor)
        {
            // Walks the tree depth-first and gives each control a new font at size × factor.
            // Example: a factor of 1.5 turns a 9 pt font into 13.5 pt.
            foreach (Control ctrl in parent.Controls)
            {
                ctrl.Font = new Font(ctrl.Font.FontFamily, ctrl.Font.Size * factor);

                if (ctrl.Controls.Count > 0)
                    EscalarControles(ctrl, factor);
            }
        }
        // Copia el contenido de la tabla de datos al cortapapeles
        private void CopiarSeleccion(object? sender, EventArgs e)
        {
            // Copies only when at least one cell is selected. The header text is included because
            // PrepararGrid sets that copy mode.
            if (dataGridView1.GetCellCount(DataGridViewElementStates.Selected) > 0)
                Clipboard.SetDataObject(dataGridView1.GetClipboardContent());
        }
        // carga los datos de la tabla de datos principal
        private void PrepararGrid()
        {
            // Locks the grid into a read-only, cell-selection view. The copy mode set here
            // overrides the designer's mode without headers. The CellFormatting handler is
            // attached once here and then runs for every rebuild that BindGrid makes.
            dataGridView1.AllowUserToAddRows = false;
            dataGridView1.AllowUserToDeleteRows = false;
            dataGridView1.AllowUserToResizeRows = false;
            dataGridView1.ReadOnly = true;
            dataGridView1.RowHeadersVisible = false;
            dataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None;
            dataGridView1.BackgroundColor = SystemColors.Control;
            dataGridView1.BorderStyle = BorderStyle.None;
            dataGridView1.ColumnHeadersVisible = true;
            dataGridView1.CellFormatting += DataGridView1_CellFormatting;
            dataGridView1.MultiSelect = true;
            dataGridView1.SelectionMode = DataGridViewSelectionMode.CellSelect;
            dataGridView1.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText;
        }
        // Inicia los combos con los datos configurados
        private void InicializarCombos()
        {
            cmbHoras.Items.Clear();
            // Hour spans offered for the "Últimas horas" window; 720 hours is the one-month
            // option.
            cmbHoras.Items.AddRange(new object[]
                                    {
                                        new TimeRangeOption {Text = "1 hora", Hours = 1},
                                        new TimeRangeOption {Text = "2 horas", Hours = 2},
                                        new TimeRangeOption {Text = "3 horas", Hours = 3},
                                        new TimeRangeOption {Text = "6 horas", Hours = 6},
                                        new TimeRangeOption {Text = "8 horas", Hours = 8},
                                        new TimeRangeOption {Text = "12 horas", Hours = 12},
                                        new TimeRangeOption {Text = "1 día", Hours = 24},
                                        new TimeRangeOption {Text = "2 días", Hours = 48},
                                        new TimeRangeOption {Text = "1 semana", Hours = 168},
                                        new TimeRangeOption {Text = "1 mes", Hours = 720},
                                    });

            cbMeses.Items.Clear();
            // Index order matters: ActualizarRangoMes turns the selected index + 1 into the month
            // number.
            cbMeses.Items.AddRange(
                                   new object[]
                                   {
                                       "Enero",
                                       "Febrero",
                                       "Marzo",
                                       "Abril",
                                       "Mayo",
                                       "Junio",
                                       "Julio",
                                       "Agosto",
                                       "Septiembre",
                                       "Octubre",
                                       "Noviembre",
                                       "Diciembre"
                                   });

            // No month is selected at start, so the date pickers keep their own values until the
            // user chooses one.
            cbMeses.SelectedIndex = -1;

            cbMeses.SelectedIndexChanged += (_, _) =>
            {
                ActualizarRangoMes();
            };

            // Fills the shift combo from the XML file, creating the file on first run.
            CargarTurnos();

            cmbInforme.Items.Clear();
            // These strings must match the report-type checks in DisplayTrips and RefrescarDatos
            // exactly. "Zonas" is the only one that leads to the per-zone query.
            cmbInforme.Items.AddRange(new object[]
                                      {
                                          "Descarga",
                                          "Planta",
                                          "Acopios",
                                          "Planta + Acopios",
                                          "Zonas"
                                      });

            cmbLeyes.Items.Clear();
            cmbLeyes.Items.AddRange(new object[]
                                    {
                                        "Corto",
                                        "Medio",
                                        "Todos"
                                    });

            cmbRefresco.Items.Clear();
            cmbRefresco.Items.AddRange(new object[]
                                       {
                                           new RefreshOption {Text = "1 min", Minutes = 1},
                                           new RefreshOption {Text = "2 min", Minutes = 2},
                                           new RefreshOption {Text = "5 min", Minutes = 5},
                                           new RefreshOption {Text = "10 min", Minutes = 10},
                                           new RefreshOption {Text = "30 min", Minutes = 30}
                                       });

            cmbModoTiempo.Items.Clear();
            cmbModoTiempo.Items.AddRange(new object[] {"Últimas horas", "Entre fechas"});

            // Defaults are selected before the refresh handlers below are attached, so setting
            // them does not start a refresh before the API is connected.
            SelectHoursByValue(12);
            SelectComboByText(cmbInforme, "Planta");
            SelectComboByText(cmbLeyes, "Medio");
            SelectRefreshByValue(5);
            SelectComboByText(cmbModoTiempo, "Últimas horas");

            cmbHoras.SelectedIndexChanged += async (_, _) => await RefrescarDatos();
            cmbInforme.SelectedIndexChanged += async (_, _) => await RefrescarDatos();
            cmbLeyes.SelectedIndexChanged += async (_, _) => await RefrescarDatos();
            // A new refresh period only restarts the countdown. It does not fetch data at once.
            cmbRefresco.SelectedIndexChanged += (_, _) => StartTimer();
            // Switching modes clears the month and shift choices, shows the matching panel, and
            // then stops or restarts the countdown. _timer must already exist here; it does,
            // because the Load handler calls InicializarTimer straight after this method and users
            // can only change the combo after Load.
            cmbModoTiempo.SelectedIndexChanged += async (_, _) =>
            {
                UpdateTimeControlsVisibility();
                cbMeses.SelectedIndex = -1;
                cbTurnos.SelectedIndex = -1;

                if (SelectedTimeMode == "Entre fechas")
                    _timer!.Stop();
                else
                    StartTimer();

                await RefrescarDatos();
            };

            cbMeses.SelectedIndexChanged += async (_, _) =>
            {
                ActualizarRangoMes();
                await RefrescarDatos();
            };

            // Choosing a shift moves the date pickers to that shift on the day in dtDia before
            // fetching data.
            cbTurnos.SelectedIndexChanged += async (_, _) =>
            {
                ActualizarRangoTurno();
                await RefrescarDatos();
            };

            // Changing the day refreshes only when a shift is chosen in date mode. Otherwise it
            // just moves the pickers, or does nothing if no shift is selected.
            dtDia.ValueChanged += async (_, _) =>
            {
                ActualizarRangoTurno();

                if (SelectedTimeMode == "Entre fechas" &&
                    cbTurnos.SelectedIndex >= 0)
                {
                    await RefrescarDatos();
                }
            };
        }
        // Inicia el temporizador de actualización
        private void InicializarTimer()
        {
            // One-second ticks drive the countdown in Timer_Tick. The timer is only started by
            // StartTimer.
            _timer          =  new System.Windows.Forms.Timer();
            _timer.Interval =  1000;
            _timer.Tick     += Timer_Tick;
        }
        // Actualiza las fechas con turno elegido
        private void ActualizarRangoTurno()
        {
            // Does nothing without a selected shift, so clearing the combo leaves the pickers as
            // they are.
            if (cbTurnos.SelectedItem is not TurnoOption turno)
                return;

            DateTime baseFecha = dtDia.Value.Date;

            DateTime desde = baseFecha + turno.Desde;
            DateTime hasta = baseFecha + turno.Hasta;

            // An overnight end moves to the next day. Example: "Planta Noche" on day D runs from D
            // 21:00 to D+1 05:00. "Dia entero" has an end of 24:00, which is later than 00:00, so
            // it runs from D 00:00 to D+1 00:00 without this step.
            if (turno.Hasta <= turno.Desde)
                hasta = hasta.AddDays(1);

            dtDesde.Value = desde;
            dtHasta.Value = hasta;

            // Month and shift choices exclude each other; the most recent one sets the pickers.
            cbMeses.SelectedIndex = -1;
        }
        // Actualiza las fechas por mes elegido
        private void ActualizarRangoMes()
        {
            if (cbMeses.SelectedIndex < 0)
                return;

            // Compares the selected month with the current month. A month that has not yet come
            // this year is taken from last year, so choosing November in March gives last year's
            // November, and choosing March in March gives this year's.
            int mesSeleccionado = cbMeses.SelectedIndex + 1;

            int añoActual = DateTime.Now.Month;

            int año = (mesSeleccionado <= añoActual)
                          ? DateTime.Now.Year
                          : DateTime.Now.Year - 1;

            DateTime inicio = new DateTime(año, mesSeleccionado, 1, 0, 0, 0);

            // The range ends at 23:59:00 on the last day of the month; DaysInMonth handles leap
            // years.
            DateTime fin = new DateTime(año,
                                        mesSeleccionado,
                                        DateTime.DaysInMonth(año, mesSeleccionado),
                                        23,
                                        59,
                                        0);

            dtDesde.Value = inicio;
            dtHasta.Value = fin;

            // Clears any shift choice so the combo does not show a range it no longer matches.
            cbTurnos.SelectedIndex = -1;
        }
        // Seleccciona opcion por texto en un combobox
        private void SelectComboByText(ComboBox combo, string text)
        {
            // Compares each item's ToString with the text, ignoring case. If nothing matches, the
            // current selection stays as it is.
            for (int i = 0; i < combo.Items.Count; i++)
                if (string.Equals(combo.Items[i]?.ToString(), text, StringComparison.OrdinalIgnoreCase))
                {
                    combo.SelectedIndex = i;
                    return;
                }
        }
        // Selecciona por horas un combobox
        private void SelectHoursByValue(int hours)
        {
            // Matches on the hour value rather than the display text, so localised labels do not
            // affect it.
            for (int i = 0; i < cmbHoras.Items.Count; i++)
                if (cmbHoras.Items[i] is TimeRangeOption opt && opt.Hours == hours)
                {
                    cmbHoras.SelectedIndex = i;
                    return;
                }
        }
        // Selecciona por tiempo de refresco un combobox
        private void SelectRefreshByValue(int minutes)
        {
            for (int i = 0; i < cmbRefresco.Items.Count; i++)
                if (cmbRefresco.Items[i] is RefreshOption opt && opt.Minutes == minutes)
                {
                    cmbRefresco.SelectedIndex = i;
                    return;
                }
        }

        #region Variables definidas por combobox
        // Modo de calculo de tiempo
        private void UpdateTimeControlsVisibility()
        {
            // panel1 holds the date, month and shift controls; panel2 holds the hours and refresh
            // combos. Only one of them is visible at a time.
            bool usarFechas = SelectedTimeMode == "Entre fechas";
            panel1.Visible = usarFechas;
            panel2.Visible = !usarFechas;
        }
        // Periodo de tiempo a utilizar
        private TimeRangeOption SelectedHours
            => cmbHoras.SelectedItem as TimeRangeOption ?? new TimeRangeOption {Text = "12 horas", Hours = 12};
        private string SelectedReportType
            => cmbInforme.SelectedItem?.ToString() ?? "Planta";
        // Tipo de medios a presentar
        private string SelectedFieldMode
            => cmbLeyes.SelectedItem?.ToString() ?? "Medio";
        // Tiempo de refresco
        private RefreshOption SelectedRefresh
            => cmbRefresco.SelectedItem as RefreshOption ?? new RefreshOption {Text = "5 min", Minutes = 5};
        private string SelectedTimeMode
            => cmbModoTiempo.SelectedItem?.ToString() ?? "Últimas horas";

        #endregion

        // Inicia el temporizador para calcular los refrescos del programa
        private void StartTimer()
        {
            // Always stops and reloads the countdown first, so calling this in date mode also
            // halts a running countdown.
            _timer!.Stop();
            _secondsToRefresh = SelectedRefresh.Minutes * 60;

            // Date mode has no auto-refresh. The timer stays stopped and the label shows the
            // status without a countdown.
            if (SelectedTimeMode == "Entre fechas")
            {
                lblEstado.Text = _statusBase;
                return;
            }

            _timer.Start();
        }
        // Actualiza informe cuando el timer manda una actualización
        private async void Timer_Tick(object? sender, EventArgs e)
        {
            // Ticks during a refresh are skipped without counting down, so a slow query does not
            // eat into the next interval.
            if (_refreshing)
                return;

            _secondsToRefresh--;

            // At zero the count is reloaded before refreshing. A successful refresh in hours mode
            // calls StartTimer again, which reloads it once more.
            if (_secondsToRefresh <= 0)
            {
                _secondsToRefresh = SelectedRefresh.Minutes * 60;
                await RefrescarDatos();
                return;
            }

            // Example: 125 seconds left gives min 2 and seg 5 for the "NextRefresh" text.
            if (SelectedTimeMode == "Últimas horas")
            {
                int min = _secondsToRefresh / 60;
                int seg = _secondsToRefresh % 60;

                lblEstado.Text = OreControlUi.T("NextRefresh", _statusBase, min, seg);
            }
            else
            {
                lblEstado.Text = _statusBase;
            }
        }
        // Recupera el rango de fechas para calcular el informe
        private (DateTime Desde, DateTime Hasta) GetRangoFechas()
        {
            // The rolling window ends at UtcNow. Date mode passes the picker values as they are.
            if (SelectedTimeMode == "Últimas horas")
            {
                DateTime hasta = DateTime.UtcNow;
                DateTime desde = hasta.AddHours(-SelectedHours.Hours);
                return (desde, hasta);
            }
            else
            {
                DateTime desde = dtDesde.Value;
                DateTime hasta = dtHasta.Value;
                return (desde, hasta);
            }
        }
        // Escribe el texto de status
        private string BuildStatusBase()
        {
            // Reads _lastUpdate, which RefrescarDatos sets just before calling this method, so the
            // status shows the time of the refresh that just finished.
            if (SelectedTimeMode == "Últimas horas")
            {
                return OreControlUi.T("StatusHours",
                                      OreControlUi.Display(SelectedReportType),
                                      OreControlUi.Display(SelectedHours.Text),
                                      _lastUpdate);
            }

            var (desde, hasta) = GetRangoFechas();

            return OreControlUi.T("StatusDates",
                                  OreControlUi.Display(SelectedReportType),
                                  desde,
                                  hasta,
                                  _lastUpdate);
        }
        // Rutina de refresco del informe 
        private async Task RefrescarDatos()
        {
            // A call that arrives during a refresh marks one more refresh as pending. A call made
            // before connection returns and also clears the pending flag, because _refreshing is
            // false then.
            if (_refreshing || _mining == null)
            {
                _refreshPending = _refreshing;
                return;
            }

            try
            {
                _refreshing = true;
                lblEstado.Text = OreControlUi.T("Updating");

                // The grid is cleared before the query, so an error leaves it empty rather than
                // showing the previous report.
                dataGridView1.Columns.Clear();
                dataGridView1.Rows.Clear();

                var (desde, hasta) = GetRangoFechas();

                if (SelectedReportType == "Descarga" || SelectedReportType == "Planta" ||
                    SelectedReportType == "Acopios" || SelectedReportType == "Planta + Acopios")
                {
                    // Turns the report type into the filter string the mining service takes. The
                    // default arm is never reached through the condition above.
                    var reportFilter = SelectedReportType switch
                                       {
                                           "Descarga"         => "TODOS",
                                           "Planta"           => "ROM",
                                           "Acopios"          => "ACOPIO",
                                           "Planta + Acopios" => "ROM_ACOPIO",
                                           _                  => null
                                       };

                    if (reportFilter != null)
                    {
                        var (rows, fields) = await _mining.ProcesarViajesMineralMarginalPorPuntosDescarga(
                                                                                                          desde,
                                                                                                          hasta,
                                                                                                          SelectedFieldMode,
                                                                                                          reportFilter);

                        // The form may have been closed while the query was awaited. Each later
                        // IsDisposed check stops work on disposed controls.
                        if (IsDisposed)
                            return;

                        // The field list must be replaced before mapping, because the mapping
                        // methods and BindGrid read it to build the grade columns.
                        _currentGradeFields.Clear();
                        _currentGradeFields.AddRange(fields);

                        BindGrid(rows.Select(MapFromMiningRow).ToList(), false);
                    }
                }
                else
                {
                    // "Zonas" uses the per-zone query with an empty filter, and its rows get the
                    // extra percentage column.
                    var (rows, fields) = await _mining.ProcesarViajesMineralMarginalPorZona(
                                                                                            desde,
                                                                                            hasta,
                                                                                            SelectedFieldMode,
                                                                                            "");
                    if (IsDisposed)
                        return;

                    _currentGradeFields.Clear();
                    _currentGradeFields.AddRange(fields);

                    BindGrid(rows.Select(MapFromMiningZonaRow).ToList(), true);
                }

                if (IsDisposed)
                    return;

                // Raised after the grid is bound, so subscribers see the report and Trips from
                // this refresh.
                DataRefreshed?.Invoke(this, EventArgs.Empty);

                if (IsDisposed)
                    return;

                // Notices are computed from the service's LastTrips only while the checkbox is on.
                if (avisos.Checked)
                    AñadirIncidencias(_mining.ObtenerIncidencias(_mining.LastTrips));
                
                // Zone definitions are reloaded at most once every 30 minutes during refreshes;
                // btnActualizarZonas reloads them on demand.
                if ((DateTime.Now - _lastZoneUpdate).TotalMinutes > 30)
                {
                    await _mining.LoadZonas();
                    _lastZoneUpdate = DateTime.Now;
                }


                if (IsDisposed)
                    return;

                _lastUpdate = DateTime.Now;
                _statusBase = BuildStatusBase();
                lblEstado.Text = _statusBase;

                // Restarts the countdown only after a successful refresh in hours mode. After an
                // error it is not restarted here.
                if (SelectedTimeMode == "Últimas horas")
                    StartTimer();
            }
            catch (Exception ex)
            {
                if (IsDisposed)
                    return;

                // Errors appear both in the status label and in a modal message box.
                lblEstado.Text = OreControlUi.T("ErrorPrefix") + ex.Message;
                MessageBox.Show(ex.Message, OreControlUi.T("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Clearing the busy flag before the re-run lets the pending refresh pass the guard
                // at the top.
                _refreshing = false;
                if (_refreshPending && !IsDisposed)
                {
                    _refreshPending = false;
                    await RefrescarDatos();
                }
            }
        }
        // Actualiza el cuandro de avisos con las incidencias calculadas
        private void AñadirIncidencias(IEnumerable<string> incidencias)
        {
            // Skipped when notices are switched off.
            if (!avisos.Checked)
                return;

            if (incidencias == null)
                return;

            // Existing lines, ignoring case, form the duplicate set. Lines added in this call join
            // it, so repeated notices are written once.
            var existentes = new HashSet<string>(observaciones.Lines, StringComparer.OrdinalIgnoreCase);

            observaciones.SuspendLayout();


            foreach (var i in incidencias)
            {
                if (!existentes.Contains(i))
                {
                    observaciones.AppendText(i + Environment.NewLine);
                    existentes.Add(i);
                }
            }


            observaciones.ResumeLayout();
        }
        #region Generación del informe
        //Mapealdo de viajes
        private GridRowVm MapFromMiningRow(MiningRow r)
        {
            // Copies the row flags straight across; Col3 stays empty because this report has no
            // percentage column.
            var vm = new GridRowVm
                     {
                         Col1        = r.Zona,
                         Col2        = r.Cantidad,
                         IsTitle     = r.IsTitle,
                         IsGranTotal = r.IsGranTotal,
                         IsHeader    = r.IsHeader,
                         IsTotal     = r.IsTotal,
                         IsPartialTotal = r.IsPartialTotal,
                         IsSpacer=r.IsSpacer
                     };

            // Adds one value per current grade field in the same order, using an empty string when
            // the row has no value. BindGrid relies on Laws having exactly as many items as
            // _currentGradeFields.
            foreach (var f in _currentGradeFields)
            {
                // Row grade values are looked up by the upper-case field name.
                var lookup = f.ToUpperInvariant();
                vm.Laws.Add(r.Leyes.TryGetValue(lookup, out var value) ? value : "");
            }

            return vm;
        }

        /// <summary>
        /// Same mapping for per-zone rows, adding the percentage and report-header flag.
        /// IsColumnHeader maps to IsHeader.
        /// </summary>
        private GridRowVm MapFromMiningZonaRow(MiningZonaRow r)
        {
            var vm = new GridRowVm
                     {
                         Col1              = r.Zona,
                         Col2              = r.Cantidad,
                         Col3              = r.Porcentaje,
                         IsTitle           = r.IsTitle,
                         IsGranTotal       = r.IsGranTotal,
                         IsHeader          = r.IsColumnHeader,
                         IsTotal           = r.IsTotal,
                         IsReportHeader    = r.IsReportHeader,
                         IsSpacer=r.IsSpacer
                     };

            foreach (var f in _currentGradeFields)
            {
                var lookup = f.ToUpperInvariant();
                vm.Laws.Add(r.Leyes.TryGetValue(lookup, out var value) ? value : "");
            }

            return vm;

        }
        #endregion
        #region Formato del informe
        /// <summary>
        /// Row data shared by both report types. BindGrid stores it in each grid row's Tag, and the
        /// CellFormatting handler reads it back from there.
        /// </summary>
        private sealed class GridRowVm
        {
            public string Col1 { get; set; } = "";
            public string Col2 { get; set; } = "";
            public string Col3 { get; set; } = "";
            public List<string> Laws { get; } = new();
            public bool IsTitle { get; set; }
            public bool IsGranTotal { get; set; }
            public bool IsHeader { get; set; }
            public bool IsTotal { get; set; }
            public bool IsSpacer { get; set; }
            public bool IsReportHeader { get; set; }
            public bool IsPartialTotal { get; set; }
        } // Clase de la fila
        // Aplica el resto de toques de formato a la tabla del informe
        private void BindGrid(List<GridRowVm> rows, bool isZonaReport)
        {
            // Rebuilds the columns from scratch on every call, so a switch between report types
            // changes the column set.
            dataGridView1.Columns.Clear();
            dataGridView1.Rows.Clear();

            dataGridView1.EnableHeadersVisualStyles = false;
            // Header colour follows the grand-total colour, so the white palette also makes the
            // headers white.
            dataGridView1.ColumnHeadersDefaultCellStyle.BackColor = OreControlUi.ThemeColor(_ColGranTotal);
            dataGridView1.ColumnHeadersDefaultCellStyle.ForeColor = OreControlUi.Ink;
            dataGridView1.ColumnHeadersDefaultCellStyle.Font      = new Font("Segoe UI", font_size_dgv, FontStyle.Bold);
            dataGridView1.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

            dataGridView1.Columns.Add(new DataGridViewTextBoxColumn
                                      {
                                          Name = "col1",
                                          HeaderText = isZonaReport ? OreControlUi.T("ZoneUnload") : OreControlUi.T("UnloadZone"),
                                          Width = 220,
                                          SortMode = DataGridViewColumnSortMode.NotSortable
                                      });
            dataGridView1.Columns["col1"].HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft;

            dataGridView1.Columns.Add(new DataGridViewTextBoxColumn
                                      {
                                          Name       = "col2",
                                          HeaderText = "TM",
                                          Width      = 110,
                                          SortMode   = DataGridViewColumnSortMode.NotSortable,
                                          DefaultCellStyle = new DataGridViewCellStyle
                                                             {
                                                                 Alignment = DataGridViewContentAlignment.MiddleRight,
                                                                 Font      = new Font("Consolas", font_size_dgv)
                                                             }
                                      });
            dataGridView1.Columns["col2"].HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight;

            // The percentage column exists only in the zone report. Rows add Col3 under the same
            // condition below so the cells stay aligned.
            if (isZonaReport)
            {
                dataGridView1.Columns.Add(new DataGridViewTextBoxColumn
                                          {
                                              Name       = "col3",
                                              HeaderText = "%",
                                              Width      = 70,
                                              SortMode   = DataGridViewColumnSortMode.NotSortable,
                                              DefaultCellStyle = new DataGridViewCellStyle
                                                                 {
                                                                     Alignment = DataGridViewContentAlignment.MiddleRight,
                                                                     Font      = new Font("Consolas", font_size_dgv)
                                                                 }
                                          });
            }

            // Grade columns are created only for fields found in AppData.ZoneFieldByName; other
            // fields are skipped. The header is the field's name followed by its unit symbol when
            // one exists.
            foreach (var f in _currentGradeFields)
            {
                if (!AppData.ZoneFieldByName.TryGetValue(f, out var field))
                    continue;

                string title  = field.name ?? f;
                string unit   = field.unit_symbol ?? "";
                string header = string.IsNullOrWhiteSpace(unit) ? title : $"{title} {unit}";
                
                dataGridView1.Columns.Add(new DataGridViewTextBoxColumn
                                          {
                                              Name = "law_" + f.ToUpper(),
                                              HeaderText = header,
                                              Width = 70,
                                              SortMode = DataGridViewColumnSortMode.NotSortable,
                                              DefaultCellStyle = new DataGridViewCellStyle
                                                                 {
                                                                     Alignment = DataGridViewContentAlignment.MiddleRight,
                                                                     Font      = new Font("Consolas", font_size_dgv)
                                                                 }
                                          });
            }

            foreach (var row in rows)
            {
                // Spacer rows are added empty. Setting the grid-wide default font to 6 pt affects
                // only cells with no font of their own, so spacers come out short while the other
                // rows set their own font below.
                if (row.IsSpacer)
                {
                  var rowIndex         = dataGridView1.Rows.Add();
                  dataGridView1.DefaultCellStyle.Font     = new Font("Segoe UI", 6);
                  dataGridView1.Rows[rowIndex].DefaultCellStyle.BackColor = _ColFondo;
                  continue;
                }

                var list = new List<object?> { row.Col1, row.Col2 };


                if (isZonaReport)
                    list.Add(row.Col3);


                // Only the grade fields that got a column above give a cell.
                list.AddRange(row.Laws.Where((_, i) => AppData.ZoneFieldByName.ContainsKey(_currentGradeFields[i])));

                int idx  = dataGridView1.Rows.Add(list.ToArray());
                var dgvRow = dataGridView1.Rows[idx];

                // The Tag is what DataGridView1_CellFormatting checks; rows without it, such as
                // spacers, keep their default formatting.
                dgvRow.Tag                             = row;
                dgvRow.DefaultCellStyle.BackColor      = Color.White;
                dgvRow.DefaultCellStyle.ForeColor      = Color.Black;
                dgvRow.DefaultCellStyle.Font           = new Font("Segoe UI", font_size_dgv, FontStyle.Regular);

                if (row.IsHeader)
                    dgvRow.DefaultCellStyle.Font = new Font("Segoe UI", font_size_dgv, FontStyle.Bold);

                if (row.IsTitle)
                {
                    dgvRow.DefaultCellStyle.BackColor = _ColTitle;
                    dgvRow.DefaultCellStyle.Font      = new Font("Segoe UI", font_size_dgv, FontStyle.Bold);
                }

                // Total styles are checked in order: grand total, then partial total, then total.
                // The first match sets the colour and overrides a title background.
                if (row.IsGranTotal)
                {
                    dgvRow.DefaultCellStyle.BackColor = _ColGranTotal;
                    dgvRow.DefaultCellStyle.Font      = new Font("Segoe UI", font_size_dgv, FontStyle.Bold);
                }
                else if (row.IsPartialTotal)
                {
                    dgvRow.DefaultCellStyle.BackColor = _ColPartialTotal;
                    dgvRow.DefaultCellStyle.Font      = new Font("Segoe UI", font_size_dgv, FontStyle.Bold);
                }
                else if (row.IsTotal)
                {
                    dgvRow.DefaultCellStyle.BackColor = _ColTotal;
                    dgvRow.DefaultCellStyle.Font      = new Font("Segoe UI", font_size_dgv, FontStyle.Bold);
                }

                if (row.IsReportHeader)
                    dgvRow.DefaultCellStyle.Font = new Font("Segoe UI", font_size_dgv, FontStyle.Bold);
            }

            // Leaves no cell highlighted after a rebuild.
            dataGridView1.ClearSelection();
        }
        // Da formato a las celdas
        private void DataGridView1_CellFormatting(object? sender,
                                                  DataGridViewCellFormattingEventArgs e)
        {
            // Header cells have a negative index and are skipped.
            if (e.RowIndex < 0 || e.ColumnIndex < 0)
                return;

            if (dataGridView1.Rows[e.RowIndex].Tag is not GridRowVm row)
                return;

            // The first column is left-aligned and every other column right-aligned, whatever the
            // row type.
            if (e.ColumnIndex == 0)
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
            else
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;

            // Bold is reapplied at paint time for header, title, total and report-header rows.
            // Grand and partial totals get their bold font in BindGrid.
            if (row.IsHeader || row.IsTitle || row.IsTotal || row.IsReportHeader)
            {
                e.CellStyle.Font = new Font(e.CellStyle.Font ?? dataGridView1.Font, FontStyle.Bold);
            }
        }
        #endregion formato informe
        /// Eventoss de controles
        /// <summary>
        /// Botón ejecución de calculo del informe
        /// </summary>
        private async void btnRefrescar_Click(object sender, EventArgs e)
        {
            // Goes through the same guard, so a click during a refresh only queues one more
            // refresh.
            await RefrescarDatos();
        }
        private void btnSalir_Click(object sender, EventArgs e)
        {
            Close();
        }
        private void cmbModoTiempo_SelectedIndexChanged(object sender, EventArgs e)
        {

        }
        /// <summary>
        /// Cambio de visualiccción de grid
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            // Cycles through None, SingleVertical, SingleHorizontal, Single and back to None. Any
            // other current style is left unchanged, and the enum value is then saved.
            if (dataGridView1.CellBorderStyle==DataGridViewCellBorderStyle.None)
                dataGridView1.CellBorderStyle = DataGridViewCellBorderStyle.SingleVertical;
            else if (dataGridView1.CellBorderStyle==DataGridViewCellBorderStyle.SingleVertical)
                dataGridView1.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal;
            else if(dataGridView1.CellBorderStyle==DataGridViewCellBorderStyle.SingleHorizontal)
                dataGridView1.CellBorderStyle=DataGridViewCellBorderStyle.Single;
            else if(dataGridView1.CellBorderStyle == DataGridViewCellBorderStyle.Single)
                dataGridView1.CellBorderStyle = DataGridViewCellBorderStyle.None;

            Settings.Default.GridBorderStyle = (int)dataGridView1.CellBorderStyle;
            Settings.Default.Save();

        }
        /// <summary>
        /// Cambio de visualización de color de grid
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private async void button2_Click(object sender, EventArgs e)
        {

            // Toggles between the tinted palette and an all-white one. The saved mode is 1 for
            // tinted and 0 for white, the same values the Load handler reads.
            if (_ColGranTotal.Equals(Color.LightSteelBlue))
            {
                _ColTitle     = Color.White;
                _ColGranTotal = Color.White;
                _ColTotal     = Color.White;

            }
            else
            {
                _ColTitle     = Color.FromArgb(220, 230, 241);
                _ColGranTotal = Color.LightSteelBlue;
                _ColTotal     = Color.Linen;

            }
            Settings.Default.GridColorMode=_ColGranTotal.Equals(Color.LightSteelBlue)?1:0;
            Settings.Default.Save();
            // The grid is rebuilt by the refresh, because colours are applied only in BindGrid.
            dataGridView1.Rows.Clear();
            await RefrescarDatos();
        }
        /// <summary>
        /// Guarda un turno en el xml
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private async void btGuardarTurno_Click(object sender, EventArgs e)
        {
            string prompt = OreControlUi.T("ShiftName");
            string title = OreControlUi.T("SaveShift");
            // The input box starts with the selected shift's name, so saving again over a shift is
            // quick. Cancelling returns an empty string, which ends the method below.
            string? entrada = Microsoft.VisualBasic.Interaction.InputBox(
                                                                         prompt,
                                                                         title,
                                                                         (cbTurnos.SelectedItem is TurnoOption selected) ? selected.Text : "");

            string nombre = NormalizarNombreTurno(entrada);

            if (string.IsNullOrWhiteSpace(nombre))
                return;

            // Only the times of day are taken from the pickers; their dates are dropped.
            var desde = dtDesde.Value.TimeOfDay;
            var hasta = dtHasta.Value.TimeOfDay;

            // Names match ignoring case, so "mina noche" updates "Mina Noche" after confirmation
            // instead of adding a second entry.
            var existente = _turnos.FirstOrDefault(t =>
                                                        string.Equals(t.Text, nombre, StringComparison.OrdinalIgnoreCase));

            if (existente != null)
            {
                var r = MessageBox.Show(
                                        OreControlUi.T("OverwritePrompt", nombre),
                                        OreControlUi.T("OverwriteShift"),
                                        MessageBoxButtons.YesNo,
                                        MessageBoxIcon.Question);

                if (r != DialogResult.Yes)
                    return;

                existente.Desde = desde;
                existente.Hasta=hasta;
            }
            else
            {
                _turnos.Add(new TurnoOption
                            {
                                Text  = nombre,
                                Desde = desde,
                                Hasta = hasta
                            });
            }
            // Saving re-sorts the list and reloading rebuilds the combo items, so the saved shift
            // has to be found again by name.
            GuardarTurnos();

            CargarTurnos();

            for (int i = 0; i < cbTurnos.Items.Count; i++)
                if (cbTurnos.Items[i] is TurnoOption opt &&
                    string.Equals(opt.Text, nombre, StringComparison.OrdinalIgnoreCase))
                {
                    // Selecting the shift fires the cbTurnos handler, which moves the pickers to
                    // the shift on the day in dtDia and requests a refresh.
                    cbTurnos.SelectedIndex = i;
                    break;
                }

            if (SelectedTimeMode == "Entre fechas")
                await RefrescarDatos();
        }
        /// <summary>
        /// Eliminar un turno
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private async void btBorrarTurno_Click(object sender, EventArgs e)
        {
            // Needs a selected shift; otherwise it tells the user and stops.
            if (cbTurnos.SelectedItem is not TurnoOption turno)
            {
                MessageBox.Show(
                                OreControlUi.T("SelectShift"),
                                OreControlUi.T("DeleteShift"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information);
                return;
            }

            var r = MessageBox.Show(
                                    OreControlUi.T("DeletePrompt", turno.Text),
                                    OreControlUi.T("ConfirmDelete"),
                                    MessageBoxButtons.YesNo,
                                    MessageBoxIcon.Question);

            if (r != DialogResult.Yes)
                return;

            // Removes every entry with the same name, ignoring case.
            _turnos.RemoveAll(t =>
                                  string.Equals(t.Text,
                                                turno.Text,
                                                StringComparison.OrdinalIgnoreCase));

            GuardarTurnos();
            CargarTurnos();

            // After the reload nothing matches the deleted shift, so the selection is cleared on
            // purpose.
            cbTurnos.SelectedIndex = -1;

            if (SelectedTimeMode == "Entre fechas")
                await RefrescarDatos();
        }
        /// <summary>
        /// Actualiza la definición de zonas en caso de que se hayan modificado desde la web
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private async void btnActualizarZonas_Click(object sender, EventArgs e)
        {
            // Reloads zone definitions outside the refresh cycle. Errors are shown only in the
            // status label, without a message box.
            if (_mining == null)
                return;

            lblEstado.Text = OreControlUi.T("UpdatingZones");

            try
            {
                await _mining.LoadZonas();
            }
            catch (Exception ex)
            {
                if (IsDisposed)
                    return;

                lblEstado.Text = OreControlUi.T("ErrorPrefix") + ex.Message;
                return;
            }

            if (IsDisposed)
                return;

            lblEstado.Text = OreControlUi.T("ZonesUpdated");
        }

        private void DashboardForm_Load_1(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Programación inicial del programa
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private async void DashboardForm_Load(object sender, EventArgs e)
        {
            // Any exception in the setup below, including connection and login failures, falls
            // through to the catch block, which offers one more login attempt.
            try
            {
                // The grid context menu has a single Copy item, which calls CopiarSeleccion.
                gridMenu = new ContextMenuStrip();

                // Configuración de tooltip de controles
                toolTip.SetToolTip(button1,OreControlUi.T("BorderStyle"));
                toolTip.SetToolTip(button2,OreControlUi.T("ReportColors"));
                toolTip.SetToolTip(btnRefrescar,OreControlUi.T("RefreshNow"));
                toolTip.SetToolTip(btGuardarTurno,OreControlUi.T("SaveShiftHint"));
                toolTip.SetToolTip(btBorrarTurno,OreControlUi.T("DeleteShiftHint"));
                toolTip.SetToolTip(btnActualizarZonas,OreControlUi.T("ReadZones"));

                // Efectos en los botones
                button1.FlatAppearance.MouseOverBackColor = Color.LightSteelBlue;
                button2.FlatAppearance.MouseOverBackColor = Color.LightSteelBlue;
                btnRefrescar.FlatAppearance.MouseOverBackColor = Color.LightSteelBlue;
                btGuardarTurno.FlatAppearance.MouseOverBackColor = Color.LightSteelBlue;
                btBorrarTurno.FlatAppearance.MouseOverBackColor = Color.LightSteelBlue;

                // Información de la versión
                var version = "v1.0.1";

                this.Text = OreControlUi.T("Title") + " " + version;

                // ajuste de grid
                font_size_dgv = Settings.Default.SizeDGV;

                // The size tooltip shows the stored grid font size, which BindGrid uses from the
                // first report on.
                toolTip.SetToolTip(button3,OreControlUi.T("Size")+font_size_dgv.ToString());

                //avisos
                avisos.Checked = Settings.Default.Avisos;

                // Menú contextual del grid
                var miCopiar = new ToolStripMenuItem(OreControlUi.T("Copy"));
                miCopiar.Click += CopiarSeleccion;
                gridMenu.Items.Add(miCopiar);

                dataGridView1.ContextMenuStrip = gridMenu;
                

                // PrepararGrid runs before InicializarCombos, so the CellFormatting handler is in
                // place before any report is bound.
                lblEstado.Text = OreControlUi.T("Connecting");
                PrepararGrid();

                // Actualización de turnos del día
                dtDia.ValueChanged += async (_, _) =>
                {
                    ActualizarRangoTurno();

                    if (SelectedTimeMode == "Entre fechas" &&
                        cbTurnos.SelectedIndex >= 0)
                    {
                        await RefrescarDatos();
                    }
                };

                // Establecimiento del tipo de borde al grid
                if (Settings.Default.GridBorderStyle==0)
                    Settings.Default.GridBorderStyle=5;
                // A stored 0 is first replaced by 5, which is
                // DataGridViewCellBorderStyle.SingleVertical, and the result is applied to the
                // grid.
                dataGridView1.CellBorderStyle=(DataGridViewCellBorderStyle)Settings.Default.GridBorderStyle;

                // Establecimiento del tipo de color del grid
                if (Settings.Default.GridColorMode==0)
                {
                    // Colour mode 0 gives the white palette and any other value gives the tinted
                    // one, the same meaning that button2_Click saves.
                    _ColTitle     =Color.White;
                    _ColGranTotal = Color.White;
                    _ColTotal = Color.White;

                }
                else
                {
                    _ColTitle     = Color.FromArgb(220, 230, 241);
                    _ColGranTotal = Color.LightSteelBlue;
                    _ColTotal     = Color.Linen;

                }

                // Combos first, then the timer, then panel visibility. The mode handler attached
                // in InicializarCombos uses _timer, which only exists after InicializarTimer.
                InicializarCombos();
                InicializarTimer();
                UpdateTimeControlsVisibility();

                // Login
                if (string.IsNullOrWhiteSpace(ApiIdentity.Current?.Email) ||
                    string.IsNullOrWhiteSpace(ApiIdentity.Current?.Password))
                {
                    // The login dialog appears only when no email or password is stored; closing
                    // it without OK closes the form.
                    using var login = new FrmApiLogin();
                    if (login.ShowDialog() != DialogResult.OK)
                    {
                        Close();
                        return;
                    }
                }

                // Connect, load zones, then the first refresh. RefrescarDatos does nothing until
                // _mining has been set here.
                await ConectarApi();

                await _mining.LoadZonas();

                if (IsDisposed)
                    return;

                lblEstado.Text = OreControlUi.T("Connected");
                await RefrescarDatos();
            }
            catch
            {

                // Second attempt: show the login dialog again, then repeat the connect, zones and
                // refresh sequence once. If it fails again the error is shown and the form closes.
                if (IsDisposed)
                    return;
                using var login = new FrmApiLogin();
                if (login.ShowDialog() != DialogResult.OK)
                {
                    Close();
                    return;
                }
                try
                {
                    await ConectarApi();

                    await _mining.LoadZonas();

                    if (IsDisposed)
                        return;

                    lblEstado.Text = OreControlUi.T("Connected");
                    await RefrescarDatos();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(OreControlUi.T("ConnectionFailed")+ex.Message, OreControlUi.T("ConnectionError"), MessageBoxButtons.OK, MessageBoxIcon.Error);
                    Close();
                }

            }
        }
        /// <summary>
        /// Limpiar el panel de avisos
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void limpiar_Click(object sender, EventArgs e)
        {
            // Clears the notices box, so notices already shown can be added again on the next
            // refresh.
            observaciones.Clear();
        }

        private void dataGridView1_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {

        }
        /// <summary>
        /// Cambio del tamaño del texto del grid del informe
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void button3_Click(object sender, EventArgs e)
        {

            // Cycles through 8 to 14: 14 + 1 = 15 wraps to 8. The new size is saved and shows at
            // the next grid rebuild.
            font_size_dgv=font_size_dgv+1;
            if (font_size_dgv==15) font_size_dgv = 8;
            toolTip.SetToolTip(button3, OreControlUi.T("Size") + font_size_dgv);

            Settings.Default.SizeDGV = font_size_dgv;
            Settings.Default.Save();

        }
        /// <summary>
        /// Activar/Desactivar panel de incidencias
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void avisos_CheckedChanged(object sender, EventArgs e)
        {
            // The notices panel is shown only while the checkbox is on. The choice is saved, and
            // the Load handler reads it back into the checkbox.
            if (avisos.Checked)
                splitContainer1.Panel2Collapsed = false;
            else
                splitContainer1.Panel2Collapsed = true;
            Settings.Default.Avisos = avisos.Checked;
            Settings.Default.Save();
        }

        private void cbMeses_SelectedIndexChanged(object sender, EventArgs e)
        {

        }

        private void cmbInforme_SelectedIndexChanged(object sender, EventArgs e)
        {
            
        }

        /// <summary>
        /// Disposes the designer component container before the base form's cleanup.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();

            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds and lays out every control. The date-range panel starts hidden and the
        /// hours/refresh panel visible until UpdateTimeControlsVisibility switches them. The
        /// notices checkbox starts checked, and the Load handler then sets it from settings.
        /// </summary>
        private void InitializeComponent()
        {
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
            DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(DashboardForm));
            cmbHoras = new ComboBox();
            cmbModoTiempo = new ComboBox();
            cmbRefresco = new ComboBox();
            cmbLeyes = new ComboBox();
            cmbInforme = new ComboBox();
            lblEstado = new Label();
            btnRefrescar = new Button();
            btnSalir = new Button();
            dataGridView1 = new DataGridView();
            label1 = new Label();
            label2 = new Label();
            label3 = new Label();
            label4 = new Label();
            label5 = new Label();
            dtDesde = new DateTimePicker();
            dtHasta = new DateTimePicker();
            label6 = new Label();
            label7 = new Label();
            cbMeses = new ComboBox();
            cbTurnos = new ComboBox();
            dtDia = new DateTimePicker();
            panel1 = new Panel();
            btGuardarTurno = new Button();
            btBorrarTurno = new Button();
            panel3 = new Panel();
            label9 = new Label();
            label8 = new Label();
            panel2 = new Panel();
            button1 = new Button();
            button2 = new Button();
            btnActualizarZonas = new Button();
            splitContainer1 = new SplitContainer();
            limpiar = new Button();
            observaciones = new TextBox();
            button3 = new Button();
            avisos = new CheckBox();
            ((ISupportInitialize)dataGridView1).BeginInit();
            panel1.SuspendLayout();
            panel3.SuspendLayout();
            panel2.SuspendLayout();
            ((ISupportInitialize)splitContainer1).BeginInit();
            splitContainer1.Panel1.SuspendLayout();
            splitContainer1.Panel2.SuspendLayout();
            splitContainer1.SuspendLayout();
            SuspendLayout();
            // 
            // cmbHoras
            // 
            cmbHoras.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbHoras.Font = new Font("Segoe UI", 9F);
            cmbHoras.FormattingEnabled = true;
            cmbHoras.Location = new Point(7, 112);
            cmbHoras.Margin = new Padding(4, 3, 4, 3);
            cmbHoras.Name = "cmbHoras";
            cmbHoras.Size = new Size(135, 23);
            cmbHoras.TabIndex = 0;
            // 
            // cmbModoTiempo
            // 
            cmbModoTiempo.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbModoTiempo.Font = new Font("Segoe UI", 9F);
            cmbModoTiempo.FormattingEnabled = true;
            cmbModoTiempo.Location = new Point(13, 40);
            cmbModoTiempo.Margin = new Padding(4, 3, 4, 3);
            cmbModoTiempo.Name = "cmbModoTiempo";
            cmbModoTiempo.Size = new Size(144, 23);
            cmbModoTiempo.TabIndex = 1;
            cmbModoTiempo.SelectedIndexChanged += cmbModoTiempo_SelectedIndexChanged;
            // 
            // cmbRefresco
            // 
            cmbRefresco.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbRefresco.Font = new Font("Segoe UI", 9F);
            cmbRefresco.FormattingEnabled = true;
            cmbRefresco.Location = new Point(7, 40);
            cmbRefresco.Margin = new Padding(4, 3, 4, 3);
            cmbRefresco.Name = "cmbRefresco";
            cmbRefresco.Size = new Size(135, 23);
            cmbRefresco.TabIndex = 2;
            // 
            // cmbLeyes
            // 
            cmbLeyes.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbLeyes.Font = new Font("Segoe UI", 9F);
            cmbLeyes.FormattingEnabled = true;
            cmbLeyes.Location = new Point(220, 110);
            cmbLeyes.Margin = new Padding(4, 3, 4, 3);
            cmbLeyes.Name = "cmbLeyes";
            cmbLeyes.Size = new Size(167, 23);
            cmbLeyes.TabIndex = 3;
            // 
            // cmbInforme
            // 
            cmbInforme.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbInforme.Font = new Font("Segoe UI", 9F);
            cmbInforme.FormattingEnabled = true;
            cmbInforme.Location = new Point(167, 40);
            cmbInforme.Margin = new Padding(4, 3, 4, 3);
            cmbInforme.Name = "cmbInforme";
            cmbInforme.Size = new Size(220, 23);
            cmbInforme.TabIndex = 4;
            cmbInforme.SelectedIndexChanged += cmbInforme_SelectedIndexChanged;
            // 
            // lblEstado
            // 
            lblEstado.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            lblEstado.Font = new Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, 0);
            lblEstado.Location = new Point(14, 808);
            lblEstado.Margin = new Padding(4, 0, 4, 0);
            lblEstado.Name = "lblEstado";
            lblEstado.Size = new Size(863, 60);
            lblEstado.TabIndex = 7;
            lblEstado.Text = "label1";
            lblEstado.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // btnRefrescar
            // 
            btnRefrescar.AutoSize = true;
            btnRefrescar.BackColor = SystemColors.Control;
            btnRefrescar.FlatAppearance.BorderSize = 0;
            btnRefrescar.FlatStyle = FlatStyle.Flat;
            btnRefrescar.Font = new Font("Microsoft Sans Serif", 9.75F);
            btnRefrescar.Image = Resources.refresh;
            btnRefrescar.Location = new Point(116, 92);
            btnRefrescar.Margin = new Padding(4, 3, 4, 3);
            btnRefrescar.Name = "btnRefrescar";
            btnRefrescar.Size = new Size(43, 50);
            btnRefrescar.TabIndex = 8;
            btnRefrescar.UseVisualStyleBackColor = false;
            btnRefrescar.Click += btnRefrescar_Click;
            // 
            // btnSalir
            // 
            btnSalir.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnSalir.AutoSize = true;
            btnSalir.Font = new Font("Microsoft Sans Serif", 9.75F);
            btnSalir.Location = new Point(1229, 812);
            btnSalir.Margin = new Padding(4, 3, 4, 3);
            btnSalir.Name = "btnSalir";
            btnSalir.Size = new Size(104, 48);
            btnSalir.TabIndex = 9;
            btnSalir.Text = "Salir";
            btnSalir.UseVisualStyleBackColor = true;
            btnSalir.Click += btnSalir_Click;
            // 
            // dataGridView1
            // 
            dataGridView1.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells;
            dataGridView1.BorderStyle = BorderStyle.None;
            dataGridView1.CellBorderStyle = DataGridViewCellBorderStyle.None;
            dataGridView1.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
            dataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = SystemColors.Control;
            dataGridViewCellStyle1.Font = new Font("Segoe UI", 14.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
            dataGridViewCellStyle1.ForeColor = SystemColors.WindowText;
            dataGridViewCellStyle1.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = DataGridViewTriState.True;
            dataGridView1.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            dataGridView1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = SystemColors.Window;
            dataGridViewCellStyle2.Font = new Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, 0);
            dataGridViewCellStyle2.ForeColor = SystemColors.ControlText;
            dataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = DataGridViewTriState.False;
            dataGridView1.DefaultCellStyle = dataGridViewCellStyle2;
            dataGridView1.Dock = DockStyle.Fill;
            dataGridView1.Location = new Point(0, 0);
            dataGridView1.Margin = new Padding(4, 3, 4, 3);
            dataGridView1.Name = "dataGridView1";
            dataGridViewCellStyle3.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = SystemColors.Control;
            dataGridViewCellStyle3.Font = new Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point, 0);
            dataGridViewCellStyle3.ForeColor = SystemColors.WindowText;
            dataGridViewCellStyle3.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = DataGridViewTriState.True;
            dataGridView1.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
            dataGridView1.SelectionMode = DataGridViewSelectionMode.CellSelect;
            dataGridView1.Size = new Size(1317, 538);
            dataGridView1.TabIndex = 10;
            dataGridView1.CellContentClick += dataGridView1_CellContentClick;
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Font = new Font("Segoe UI", 9F);
            label1.Location = new Point(7, 82);
            label1.Margin = new Padding(4, 0, 4, 0);
            label1.Name = "label1";
            label1.Size = new Size(38, 15);
            label1.TabIndex = 11;
            label1.Text = "Horas";
            // 
            // label2
            // 
            label2.AutoSize = true;
            label2.Font = new Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, 0);
            label2.Location = new Point(167, 8);
            label2.Margin = new Padding(4, 0, 4, 0);
            label2.Name = "label2";
            label2.Size = new Size(49, 15);
            label2.TabIndex = 12;
            label2.Text = "Informe";
            // 
            // label3
            // 
            label3.AutoSize = true;
            label3.Font = new Font("Segoe UI", 9F);
            label3.Location = new Point(220, 82);
            label3.Margin = new Padding(4, 0, 4, 0);
            label3.Name = "label3";
            label3.Size = new Size(36, 15);
            label3.TabIndex = 13;
            label3.Text = "Leyes";
            // 
            // label4
            // 
            label4.AutoSize = true;
            label4.Font = new Font("Segoe UI", 9F);
            label4.Location = new Point(7, 8);
            label4.Margin = new Padding(4, 0, 4, 0);
            label4.Name = "label4";
            label4.Size = new Size(52, 15);
            label4.TabIndex = 14;
            label4.Text = "Refresco";
            // 
            // label5
            // 
            label5.AutoSize = true;
            label5.Font = new Font("Segoe UI", 9F);
            label5.Location = new Point(13, 8);
            label5.Margin = new Padding(4, 0, 4, 0);
            label5.Name = "label5";
            label5.Size = new Size(39, 15);
            label5.TabIndex = 15;
            label5.Text = "Modo";
            // 
            // dtDesde
            // 
            dtDesde.CustomFormat = "yyyy/MM/dd HH:mm";
            dtDesde.Font = new Font("Segoe UI", 9F);
            dtDesde.Format = DateTimePickerFormat.Custom;
            dtDesde.Location = new Point(4, 112);
            dtDesde.Margin = new Padding(4, 3, 4, 3);
            dtDesde.Name = "dtDesde";
            dtDesde.Size = new Size(197, 23);
            dtDesde.TabIndex = 16;
            // 
            // dtHasta
            // 
            dtHasta.CustomFormat = "yyyy/MM/dd HH:mm";
            dtHasta.Font = new Font("Segoe UI", 9F);
            dtHasta.Format = DateTimePickerFormat.Custom;
            dtHasta.Location = new Point(211, 112);
            dtHasta.Margin = new Padding(4, 3, 4, 3);
            dtHasta.Name = "dtHasta";
            dtHasta.Size = new Size(198, 23);
            dtHasta.TabIndex = 17;
            // 
            // label6
            // 
            label6.AutoSize = true;
            label6.Font = new Font("Segoe UI", 9F);
            label6.Location = new Point(4, 82);
            label6.Margin = new Padding(4, 0, 4, 0);
            label6.Name = "label6";
            label6.Size = new Size(42, 15);
            label6.TabIndex = 18;
            label6.Text = "Desde:";
            // 
            // label7
            // 
            label7.AutoSize = true;
            label7.Font = new Font("Segoe UI", 9F);
            label7.Location = new Point(211, 83);
            label7.Margin = new Padding(4, 0, 4, 0);
            label7.Name = "label7";
            label7.Size = new Size(40, 15);
            label7.TabIndex = 19;
            label7.Text = "Hasta:";
            // 
            // cbMeses
            // 
            cbMeses.DropDownStyle = ComboBoxStyle.DropDownList;
            cbMeses.Font = new Font("Segoe UI", 9F);
            cbMeses.FormattingEnabled = true;
            cbMeses.Location = new Point(4, 40);
            cbMeses.Margin = new Padding(4, 3, 4, 3);
            cbMeses.Name = "cbMeses";
            cbMeses.Size = new Size(130, 23);
            cbMeses.TabIndex = 20;
            cbMeses.SelectedIndexChanged += cbMeses_SelectedIndexChanged;
            // 
            // cbTurnos
            // 
            cbTurnos.DropDownStyle = ComboBoxStyle.DropDownList;
            cbTurnos.DropDownWidth = 220;
            cbTurnos.Font = new Font("Segoe UI", 9F);
            cbTurnos.FormattingEnabled = true;
            cbTurnos.Location = new Point(4, 35);
            cbTurnos.Margin = new Padding(4, 3, 4, 3);
            cbTurnos.Name = "cbTurnos";
            cbTurnos.Size = new Size(187, 23);
            cbTurnos.TabIndex = 21;
            // 
            // dtDia
            // 
            dtDia.CustomFormat = "yyyy/MM/dd";
            dtDia.Font = new Font("Segoe UI", 9F);
            dtDia.Format = DateTimePickerFormat.Custom;
            dtDia.Location = new Point(204, 35);
            dtDia.Margin = new Padding(4, 3, 4, 3);
            dtDia.Name = "dtDia";
            dtDia.Size = new Size(141, 23);
            dtDia.TabIndex = 22;
            // 
            // panel1
            // 
            panel1.Controls.Add(btGuardarTurno);
            panel1.Controls.Add(btBorrarTurno);
            panel1.Controls.Add(panel3);
            panel1.Controls.Add(label8);
            panel1.Controls.Add(dtDesde);
            panel1.Controls.Add(dtHasta);
            panel1.Controls.Add(cbMeses);
            panel1.Controls.Add(label6);
            panel1.Controls.Add(label7);
            panel1.Font = new Font("Microsoft Sans Serif", 9.75F);
            panel1.Location = new Point(554, 0);
            panel1.Margin = new Padding(4, 3, 4, 3);
            panel1.Name = "panel1";
            panel1.Size = new Size(526, 160);
            panel1.TabIndex = 23;
            panel1.Visible = false;
            // 
            // btGuardarTurno
            // 
            btGuardarTurno.AutoSize = true;
            btGuardarTurno.FlatAppearance.BorderSize = 0;
            btGuardarTurno.FlatStyle = FlatStyle.Flat;
            btGuardarTurno.Image = Resources.icon_save_16;
            btGuardarTurno.Location = new Point(453, 110);
            btGuardarTurno.Margin = new Padding(1, 2, 1, 2);
            btGuardarTurno.Name = "btGuardarTurno";
            btGuardarTurno.Size = new Size(33, 37);
            btGuardarTurno.TabIndex = 27;
            btGuardarTurno.UseVisualStyleBackColor = true;
            btGuardarTurno.Click += btGuardarTurno_Click;
            // 
            // btBorrarTurno
            // 
            btBorrarTurno.AutoSize = true;
            btBorrarTurno.FlatAppearance.BorderSize = 0;
            btBorrarTurno.FlatStyle = FlatStyle.Flat;
            btBorrarTurno.Image = Resources.remove;
            btBorrarTurno.Location = new Point(417, 110);
            btBorrarTurno.Margin = new Padding(1, 2, 1, 2);
            btBorrarTurno.Name = "btBorrarTurno";
            btBorrarTurno.Size = new Size(33, 37);
            btBorrarTurno.TabIndex = 26;
            btBorrarTurno.UseVisualStyleBackColor = true;
            btBorrarTurno.Click += btBorrarTurno_Click;
            // 
            // panel3
            // 
            panel3.BorderStyle = BorderStyle.FixedSingle;
            panel3.Controls.Add(dtDia);
            panel3.Controls.Add(label9);
            panel3.Controls.Add(cbTurnos);
            panel3.Location = new Point(144, 3);
            panel3.Margin = new Padding(4, 3, 4, 3);
            panel3.Name = "panel3";
            panel3.Size = new Size(376, 82);
            panel3.TabIndex = 25;
            // 
            // label9
            // 
            label9.AutoSize = true;
            label9.Font = new Font("Segoe UI", 9F);
            label9.Location = new Point(14, 3);
            label9.Margin = new Padding(4, 0, 4, 0);
            label9.Name = "label9";
            label9.Size = new Size(80, 15);
            label9.TabIndex = 24;
            label9.Text = "Turno del día:";
            // 
            // label8
            // 
            label8.AutoSize = true;
            label8.Font = new Font("Segoe UI", 9F);
            label8.Location = new Point(4, 10);
            label8.Margin = new Padding(4, 0, 4, 0);
            label8.Name = "label8";
            label8.Size = new Size(32, 15);
            label8.TabIndex = 23;
            label8.Text = "Mes:";
            // 
            // panel2
            // 
            panel2.Controls.Add(label4);
            panel2.Controls.Add(cmbHoras);
            panel2.Controls.Add(cmbRefresco);
            panel2.Controls.Add(label1);
            panel2.Font = new Font("Microsoft Sans Serif", 9.75F);
            panel2.Location = new Point(397, 0);
            panel2.Margin = new Padding(4, 3, 4, 3);
            panel2.Name = "panel2";
            panel2.Size = new Size(149, 158);
            panel2.TabIndex = 24;
            // 
            // button1
            // 
            button1.AutoSize = true;
            button1.FlatAppearance.BorderSize = 0;
            button1.FlatStyle = FlatStyle.Flat;
            button1.Font = new Font("Microsoft Sans Serif", 9.75F);
            button1.Image = (Image)resources.GetObject("button1.Image");
            button1.Location = new Point(64, 88);
            button1.Margin = new Padding(4, 3, 4, 3);
            button1.Name = "button1";
            button1.Size = new Size(43, 50);
            button1.TabIndex = 25;
            button1.TextImageRelation = TextImageRelation.ImageAboveText;
            button1.UseVisualStyleBackColor = true;
            button1.Click += button1_Click;
            // 
            // button2
            // 
            button2.AutoSize = true;
            button2.FlatAppearance.BorderSize = 0;
            button2.FlatStyle = FlatStyle.Flat;
            button2.Font = new Font("Microsoft Sans Serif", 9.75F);
            button2.Image = Resources.coloresgrid;
            button2.Location = new Point(13, 88);
            button2.Margin = new Padding(4, 3, 4, 3);
            button2.Name = "button2";
            button2.Size = new Size(43, 50);
            button2.TabIndex = 26;
            button2.UseVisualStyleBackColor = true;
            button2.Click += button2_Click;
            // 
            // btnActualizarZonas
            // 
            btnActualizarZonas.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnActualizarZonas.AutoSize = true;
            btnActualizarZonas.Font = new Font("Microsoft Sans Serif", 9.75F);
            btnActualizarZonas.Location = new Point(1046, 812);
            btnActualizarZonas.Margin = new Padding(4, 3, 4, 3);
            btnActualizarZonas.Name = "btnActualizarZonas";
            btnActualizarZonas.Size = new Size(174, 48);
            btnActualizarZonas.TabIndex = 27;
            btnActualizarZonas.Text = "Actualizar zonas";
            btnActualizarZonas.UseVisualStyleBackColor = true;
            btnActualizarZonas.Click += btnActualizarZonas_Click;
            // 
            // splitContainer1
            // 
            splitContainer1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            splitContainer1.BorderStyle = BorderStyle.FixedSingle;
            splitContainer1.Location = new Point(14, 163);
            splitContainer1.Margin = new Padding(4, 3, 4, 3);
            splitContainer1.Name = "splitContainer1";
            splitContainer1.Orientation = Orientation.Horizontal;
            splitContainer1.Panel1.Controls.Add(dataGridView1);
            splitContainer1.Panel2.Controls.Add(limpiar);
            splitContainer1.Panel2.Controls.Add(observaciones);
            splitContainer1.Size = new Size(1319, 642);
            splitContainer1.SplitterDistance = 540;
            splitContainer1.SplitterWidth = 5;
            splitContainer1.TabIndex = 28;
            // 
            // limpiar
            // 
            limpiar.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            limpiar.FlatAppearance.BorderSize = 0;
            limpiar.FlatStyle = FlatStyle.Flat;
            limpiar.Image = Resources.eraser;
            limpiar.Location = new Point(1277, 2);
            limpiar.Margin = new Padding(1, 2, 1, 2);
            limpiar.Name = "limpiar";
            limpiar.Size = new Size(33, 35);
            limpiar.TabIndex = 27;
            limpiar.UseVisualStyleBackColor = true;
            limpiar.Click += limpiar_Click;
            // 
            // observaciones
            // 
            observaciones.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            observaciones.Font = new Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, 0);
            observaciones.Location = new Point(0, 0);
            observaciones.Margin = new Padding(4, 3, 4, 3);
            observaciones.Multiline = true;
            observaciones.Name = "observaciones";
            observaciones.ScrollBars = ScrollBars.Both;
            observaciones.Size = new Size(1271, 111);
            observaciones.TabIndex = 0;
            // 
            // button3
            // 
            button3.AutoSize = true;
            button3.BackColor = SystemColors.Control;
            button3.FlatAppearance.BorderSize = 0;
            button3.FlatStyle = FlatStyle.Flat;
            button3.Font = new Font("Microsoft Sans Serif", 12F, FontStyle.Bold, GraphicsUnit.Point, 0);
            button3.Location = new Point(167, 95);
            button3.Margin = new Padding(4, 3, 4, 3);
            button3.Name = "button3";
            button3.Size = new Size(44, 50);
            button3.TabIndex = 29;
            button3.Text = "A";
            button3.UseVisualStyleBackColor = false;
            button3.Click += button3_Click;
            // 
            // avisos
            // 
            avisos.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            avisos.AutoSize = true;
            avisos.Checked = true;
            avisos.CheckState = CheckState.Checked;
            avisos.Font = new Font("Segoe UI", 9.75F, FontStyle.Regular, GraphicsUnit.Point, 0);
            avisos.Location = new Point(931, 832);
            avisos.Margin = new Padding(4, 3, 4, 3);
            avisos.Name = "avisos";
            avisos.Size = new Size(106, 21);
            avisos.TabIndex = 30;
            avisos.Text = "Activar avisos";
            avisos.UseVisualStyleBackColor = true;
            avisos.CheckedChanged += avisos_CheckedChanged;
            // 
            // DashboardForm
            // 
            AutoScaleDimensions = new SizeF(10F, 25F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(1349, 875);
            Controls.Add(avisos);
            Controls.Add(button3);
            Controls.Add(splitContainer1);
            Controls.Add(btnActualizarZonas);
            Controls.Add(button2);
            Controls.Add(button1);
            Controls.Add(panel2);
            Controls.Add(panel1);
            Controls.Add(label5);
            Controls.Add(label3);
            Controls.Add(label2);
            Controls.Add(btnSalir);
            Controls.Add(btnRefrescar);
            Controls.Add(lblEstado);
            Controls.Add(cmbInforme);
            Controls.Add(cmbLeyes);
            Controls.Add(cmbModoTiempo);
            Icon = (Icon)resources.GetObject("$this.Icon");
            Margin = new Padding(4, 3, 4, 3);
            Name = "DashboardForm";
            Text = "Zalrirel Mining - Control de mineral";
            Load += DashboardForm_Load_1;
            ((ISupportInitialize)dataGridView1).EndInit();
            panel1.ResumeLayout(false);
            panel1.PerformLayout();
            panel3.ResumeLayout(false);
            panel3.PerformLayout();
            panel2.ResumeLayout(false);
            panel2.PerformLayout();
            splitContainer1.Panel1.ResumeLayout(false);
            splitContainer1.Panel2.ResumeLayout(false);
            splitContainer1.Panel2.PerformLayout();
            ((ISupportInitialize)splitContainer1).EndInit();
            splitContainer1.ResumeLayout(false);
            ResumeLayout(false);
            PerformLayout();
        }

        protected override void OnLoad(EventArgs e)
        {
            // Docks the eraser button on the right and lets the notices box fill the rest.
            // BringToFront makes the box dock last, so it takes only the space the button leaves.
            limpiar.Dock = DockStyle.Right;
            limpiar.Width = Math.Max(32, limpiar.Width);
            observaciones.Dock = DockStyle.Fill;
            observaciones.BringToFront();
            DialogLayout.Fit(this);
            // base.OnLoad raises Load, which runs DashboardForm_Load up to its first await.
            // DialogLayout.Fit runs both before and after that.
            base.OnLoad(e);
            DialogLayout.Fit(this);
        }
    }
}
