/*
 * Keeps a global dark-mode flag and a table that maps the Spanish designer texts to localization
 * keys. Attach walks a form's control tree once. It records the form caption and the known
 * captions, makes combo boxes translate and owner-draw their items, builds inverted copies of
 * button images and hooks grids so they recolor their cells. It then reapplies translated text and
 * theme colors on each culture change and on each SetDarkMode toggle. When the form is disposed,
 * it unsubscribes and frees the inverted images. Display translates known texts through T and
 * passes any other text through unchanged.
 */
using RMFreeCore.Localization;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace OreControl;

public static class OreControlUi
{
    public static bool DarkMode { get; private set; }
    private static event Action? ThemeChanged;
    /// <summary>
    /// Keys are the exact designer texts, compared ordinally, so case, colons, trailing spaces and
    /// newlines must all match. The values are the keys handed to T.
    /// </summary>
    private static readonly Dictionary<string, string> Labels = new(StringComparer.Ordinal)
    {
        ["Zalrirel Mining - Control de mineral"]="Title",["Salir"]="Exit",["Horas"]="Hours",["Informe"]="Report",["Leyes"]="Grades",["Refresco"]="Refresh",["Modo"]="Mode",["Desde:"]="From",["Hasta:"]="To",["Turno del día:"]="DayShift",["Mes:"]="Month",["Actualizar zonas"]="UpdateZones",["Activar avisos"]="EnableAlerts",["Cancelar"]="Cancel",["Aceptar"]="Accept",["Probar"]="Test",["Usuario:"]="User",["Contraseña"]="Password",["Credenciales para conectar con API MineTrack"]="LoginTitle",["Cambiar estilo de bordes"]="BorderStyle",["Cambiar colores del informe"]="ReportColors",["Refrescar"]="RefreshNow",["Guardar o sobrescribir turno"]="SaveShiftHint",["Borrar turno seleccionado"]="DeleteShiftHint",["Leer de nuevo las zonas"]="ReadZones",["Tamaño "]="Size",["Copiar"]="Copy",["Conectando..."]="Connecting",["Conectado"]="Connected",["No se pudo conectar con la API.\n\n"]="ConnectionFailed",["Error conexión"]="ConnectionError",
        ["Planta Mañana (2P)"]="PlantMorning",["Planta Tarde (3P)"]="PlantAfternoon",["Planta Noche (1P)"]="PlantNight",["Mina Mañana"]="MineMorning",["Mina Tarde"]="MineAfternoon",["Mina Noche"]="MineNight",["Contrata Mañana"]="ContractorMorning",["Contrata Tarde"]="ContractorAfternoon",["Dia entero"]="FullDay",["1 hora"]="Hour1",["2 horas"]="Hours2",["3 horas"]="Hours3",["6 horas"]="Hours6",["8 horas"]="Hours8",["12 horas"]="Hours12",["1 día"]="Day1",["2 días"]="Days2",["1 semana"]="Week1",["1 mes"]="Month1",["Enero"]="January",["Febrero"]="February",["Marzo"]="March",["Abril"]="April",["Mayo"]="May",["Junio"]="June",["Julio"]="July",["Agosto"]="August",["Septiembre"]="September",["Octubre"]="October",["Noviembre"]="November",["Diciembre"]="December",["Planta"]="Plant",["Acopios"]="Stockpiles",["Planta + Acopios"]="PlantStockpiles",["Descarga"]="Unload",["Zonas"]="Zones",["Corto"]="Short",["Medio"]="Medium",["Todos"]="All",["Últimas horas"]="LastHours",["Entre fechas"]="BetweenDates",["Actualizando datos..."]="Updating",["Error: "]="ErrorPrefix",["Error"]="Error",["Zona / Descarga"]="ZoneUnload",["Descarga / Zona"]="UnloadZone",["Introduce el nombre del turno."]="ShiftName",["Guardar turno"]="SaveShift",["Sobrescribir turno"]="OverwriteShift",["Selecciona primero un turno para borrar."]="SelectShift",["Borrar turno"]="DeleteShift",["Confirmar borrado"]="ConfirmDelete",["Actualizando zonas..."]="UpdatingZones",["Zonas actualizadas"]="ZonesUpdated",["Conexión correcta"]="ConnectionOK",["Error conexión: "]="ConnectionErrorPrefix",["Introduce usuario y contraseña"]="EnterCredentials",["No se pudieron guardar las credenciales en este equipo."]="SaveCredentialsError",["Zona desconocida"]="UnknownZone",["(sin descarga)"]="NoUnload",["Total Planta (ROM)"]="PlantTotal",["Total Acopios"]="StockpileTotal",["Totales"]="Totals",["La obra seleccionada no está disponible para este usuario."]="WorkUnavailable"
    };

    /// <summary>
    /// Subscribers are notified only when the value actually flips.
    /// </summary>
    public static void SetDarkMode(bool dark) { if (DarkMode == dark) return; DarkMode = dark; ThemeChanged?.Invoke(); }

    /// <summary>
    /// In light mode the color is returned unchanged. In dark mode an empty or transparent color
    /// becomes the background (32,34,37), and any gray, White included, becomes (45,45,48). Other
    /// colors are dimmed to 18 + channel/5 per channel, so LightSteelBlue (176,196,222) becomes
    /// (53,57,62), and no channel can exceed 69.
    /// </summary>
    public static Color ThemeColor(Color color)
    {
        if (!DarkMode) return color;
        if (color.IsEmpty || color.A == 0) return Color.FromArgb(32, 34, 37);
        if (color.R == color.G && color.G == color.B) return Color.FromArgb(45, 45, 48);
        return Color.FromArgb(18 + color.R / 5, 18 + color.G / 5, 18 + color.B / 5);
    }

    public static Color Ink => DarkMode ? Color.WhiteSmoke : Color.Black;

    public static void Attach(Form form)
    {
        // Captions keep the original Spanish text, so each reapply translates from the source
        // rather than from a string that is already translated.
        var captions = new Dictionary<Control, string>();
        captions[form] = form.Text;
        var originalImages = new Dictionary<Button, Image>();
        var darkImages = new Dictionary<Button, Image>();

        void Collect(Control parent)
        {
            foreach (Control c in parent.Controls)
            {
                // Only labels, buttons, check boxes and group boxes whose current text appears in
                // Labels are tracked. The form caption was added above without that check.
                if (c is Label or Button or CheckBox or GroupBox && Labels.ContainsKey(c.Text)) captions[c] = c.Text;
                if (c is ComboBox combo)
                {
                    combo.FormattingEnabled = true;
                    // The displayed text of each item passes through Display, and a null item
                    // shows as an empty string.
                    combo.Format += (_, e) => e.Value = Display(e.Value?.ToString() ?? "");
                    // Owner drawing lets the items use the theme colors chosen below.
                    combo.DrawMode = DrawMode.OwnerDrawFixed;
                    combo.DrawItem += (_, e) =>
                    {
                        bool selected = (e.State & DrawItemState.Selected) != 0;
                        using var bg = new SolidBrush(selected ? (DarkMode ? Color.FromArgb(54, 83, 110) : SystemColors.Highlight) : combo.BackColor);
                        e.Graphics.FillRectangle(bg, e.Bounds);
                        // When there is no item to draw, Index is -1, and the box's own text is
                        // painted instead.
                        string text = e.Index >= 0 ? combo.GetItemText(combo.Items[e.Index]) : combo.Text;
                        TextRenderer.DrawText(e.Graphics, text, combo.Font, e.Bounds,
                            selected && !DarkMode ? SystemColors.HighlightText : Ink,
                            TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
                        e.DrawFocusRectangle();
                    };
                }
                if (c is Button b && b.Image is not null)
                {
                    originalImages[b] = b.Image;
                    // The inverted copy is owned here and disposed along with the form. The
                    // original image is only kept so it can be swapped back.
                    var dark = new Bitmap(b.Image.Width, b.Image.Height);
                    using (var graphics = Graphics.FromImage(dark))
                    using (var attrs = new ImageAttributes())
                    {
                        // The matrix maps each RGB channel to 1 − c and keeps alpha unchanged, so
                        // black pixels turn white and white pixels turn black.
                        attrs.SetColorMatrix(new ColorMatrix(new[] {
                            new[] { -1f,0,0,0,0 }, new[] { 0,-1f,0,0,0 }, new[] { 0,0,-1f,0,0 }, new[] { 0,0,0,1f,0 }, new[] { 1f,1f,1f,0,1f }}));
                        graphics.DrawImage(b.Image, new Rectangle(0,0,dark.Width,dark.Height), 0,0,dark.Width,dark.Height, GraphicsUnit.Pixel, attrs);
                    }
                    darkImages[b]=dark;
                }
                if (c is DataGridView grid)
                {
                    grid.CellFormatting += (_, e) =>
                    {
                        if (e.CellStyle is null) return;
                        // Header rows have index -1, and row colors that were never set are Empty.
                        // Both fall back to White, which ThemeColor turns into (45,45,48) in dark
                        // mode.
                        var source = e.RowIndex >= 0 ? grid.Rows[e.RowIndex].DefaultCellStyle.BackColor : Color.White;
                        e.CellStyle.BackColor = ThemeColor(source.IsEmpty ? Color.White : source);
                        e.CellStyle.ForeColor = Ink;
                    };
                    // Columns added after Attach get their header colors here, because ApplyStyle
                    // only reaches the columns that exist when it runs.
                    grid.ColumnAdded += (_, e) =>
                    {
                        e.Column.HeaderCell.Style.BackColor = ThemeColor(Color.LightSteelBlue);
                        e.Column.HeaderCell.Style.ForeColor = Ink;
                    };
                }
                Collect(c);
            }
        }

        void ApplyText()
        {
            if (form.IsDisposed) return;
            // Culture or theme events may be raised on another thread, so the update is posted
            // back to the form's UI thread.
            if (form.InvokeRequired) { form.BeginInvoke(ApplyText); return; }
            foreach (var item in captions) item.Key.Text = Display(item.Value);
            ApplyStyle(form);
            form.Refresh();
        }

        void ApplyStyle(Control control)
        {
            control.BackColor = DarkMode ? Color.FromArgb(32, 34, 37) : SystemColors.Control;
            control.ForeColor = Ink;
            // Input controls replace the background set just above with a lighter window color.
            if (control is TextBoxBase or ComboBox or ListBox) control.BackColor = DarkMode ? Color.FromArgb(45, 45, 48) : SystemColors.Window;
            if (control is Button button)
            {
                // Visual-style backgrounds would ignore BackColor, so in dark mode they are turned
                // off and the buttons use flat borders.
                button.UseVisualStyleBackColor = !DarkMode;
                button.BackColor = DarkMode ? Color.FromArgb(51, 51, 55) : SystemColors.Control;
                button.FlatStyle = DarkMode ? FlatStyle.Flat : FlatStyle.Standard;
                button.FlatAppearance.BorderColor = DarkMode ? Color.DimGray : SystemColors.ControlDark;
                // Only buttons that had an image when Collect ran get their image swapped.
                if (originalImages.ContainsKey(button)) button.Image = DarkMode ? darkImages[button] : originalImages[button];
            }
            if (control is DataGridView grid)
            {
                // Header visual styles must be off for the header colors set here to show.
                grid.EnableHeadersVisualStyles = false;
                grid.BackgroundColor = DarkMode ? Color.FromArgb(32, 34, 37) : SystemColors.AppWorkspace;
                grid.DefaultCellStyle.BackColor = DarkMode ? Color.FromArgb(45, 45, 48) : Color.White;
                grid.DefaultCellStyle.ForeColor = Ink;
                grid.ColumnHeadersDefaultCellStyle.BackColor = ThemeColor(Color.LightSteelBlue);
                grid.ColumnHeadersDefaultCellStyle.ForeColor = Ink;
                grid.RowHeadersDefaultCellStyle.BackColor = DarkMode ? Color.FromArgb(45, 45, 48) : SystemColors.Control;
                grid.RowHeadersDefaultCellStyle.ForeColor = Ink;
                grid.GridColor = DarkMode ? Color.DimGray : SystemColors.ControlDark;
                foreach (DataGridViewColumn column in grid.Columns) { column.HeaderCell.Style.BackColor = ThemeColor(Color.LightSteelBlue); column.HeaderCell.Style.ForeColor = Ink; }
            }
            foreach (Control child in control.Controls) ApplyStyle(child);
            control.Invalidate();
        }

        Collect(form);
        // The handler is kept in a local so that the same delegate can be removed on dispose.
        // Removing ApplyText also works, because both method-group conversions share the same
        // target and method.
        EventHandler cultureChanged = (_, _) => ApplyText();
        LocalizationService.CultureChanged += cultureChanged;
        ThemeChanged += ApplyText;
        form.Disposed += (_, _) =>
        {
            LocalizationService.CultureChanged -= cultureChanged;
            ThemeChanged -= ApplyText;
            foreach (var image in darkImages.Values) image.Dispose();
        };
        // Applies the current language and theme right away instead of waiting for the next
        // change.
        ApplyText();
    }

    /// <summary>
    /// Every key is looked up in the "OreControl" area.
    /// </summary>
    public static string T(string key, params object[] args) => LocalizationService.T("OreControl", key, args);
    /// <summary>
    /// Text that is not in Labels is returned unchanged, so unknown strings and strings that are
    /// already translated pass straight through.
    /// </summary>
    public static string Display(string text) => Labels.TryGetValue(text, out var key) ? T(key) : text;
}
