/*
 * Holds the event handlers and helpers of the block selection form. One group of handlers builds a
 * SQL filter line by line from a field, an operator and a value, and saves, loads or deletes named
 * filters for the current block table. Another keeps list_DB_BLKs and the DGW1 grid in step: every
 * block table added goes into both, and the grid row's Tag holds the same DbBlkInfo, with
 * duplicates rejected. A third group moves colour legends between the Access colours file, the
 * GlobalColourLegends.xml file and the blocks of a project group. The _trabajando flag silences
 * the legend combo handlers, and leyen_current records the last legend that loaded.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using MelviLor;
using RMFreeCore.Common;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.IO.Db;
using RMFreeCore.IO.Xml;
using RMFreeCore.Models;
using GarmeRen;


namespace RecMinPro
{


    public partial class Frm_blk_select : Form
    {

        #region ControladorDeEventos

        /// <summary>
        /// Appends one condition, made of quoted field name, operator and value, as a new line of
        /// sqltxt. Nothing happens unless all three inputs have text, the selected field is a
        /// DbColumnInfo and a current block table exists.
        /// </summary>
        private void der_Click(object sender, EventArgs e)
        {
            if (!string.IsNullOrWhiteSpace(campossel.Text)
                && !string.IsNullOrWhiteSpace(opera.Text)
                && !string.IsNullOrWhiteSpace(valor.Text))
            {
                if (campossel.SelectedItem is not DbColumnInfo database)
                {
                    return;
                }
                if (CurrentDbBlkInfo == null)
                {
                    return;
                }

                (string start, string end, string valueEncapsulation) = ObtenerSeparadores(CurrentDbBlkInfo);
                // When the closing quote is not empty, each copy of it inside the name is doubled.
                // With "[" and "]" as quotes, the column a]b becomes [a]]b].
                string databaseFieldName = start +
                                       (end.Length == 0
                                           ? database.Name
                                           : database.Name.Replace(end, end + end))
                                       + end;

                string query;

                // Text fields get their value wrapped in the value quote, with inner quotes
                // doubled: using ' the value O'Brien becomes 'O''Brien'. A value typed already
                // starting with the quote is used as typed, and non-text fields always take the
                // value verbatim.
                if (EsCampoTexto(database))
                {
                    if (!valor.Text.StartsWith(valueEncapsulation))
                    {
                        query =
                            $"{databaseFieldName} {opera.Text} {valueEncapsulation}{valor.Text.Replace(valueEncapsulation, valueEncapsulation + valueEncapsulation)}{valueEncapsulation}";
                    }
                    else
                    {
                        query = $"{databaseFieldName} {opera.Text} {valor.Text}";
                    }
                }
                else
                {
                    query = $"{databaseFieldName} {opera.Text} {valor.Text}";
                }

                // A newline goes in only when text is already present, so the first condition does
                // not start with a blank line.
                if (!string.IsNullOrWhiteSpace(sqltxt.Text))
                {
                    sqltxt.AppendText(Environment.NewLine);
                }

                sqltxt.AppendText(query);
            }
        }

        /// <summary>
        /// async void so the click handler can await the distinct-value load without blocking the
        /// UI thread.
        /// </summary>
        private async void campos_posibles_Click(object sender, EventArgs e)
        {
            await LoadDistinctValuesAsync();
        }

        private void posibles_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Copies the picked distinct value into the value box, or empties it when the
            // selection is cleared.
            valor.Text = posibles.SelectedItem?.ToString() ?? string.Empty;
        }

        private void cerrar_Click(object sender, EventArgs e)
        {
            // The list of extra Access databases is written out before the form closes with a
            // Cancel result.
            GuardarOtrasBasesAccess();
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void groupBox1_Enter(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Strips a leading "Free " prefix, in any case, and trims, so "Free Ore " and "Ore" both
        /// give "Ore". This lets a Free legend match its imported copy in the XML file.
        /// </summary>
        static string NormalizeName(string name)
        {
            if (name.StartsWith("Free ", StringComparison.OrdinalIgnoreCase))
                return name.Substring(5).Trim();

            return name.Trim();
        }

        static string ToRgbaString(int argb)
        {
            Color c = Color.FromArgb(argb);
            // Alpha is scaled from 0–255 to 0–1 and written in invariant culture, so A=255 gives 1
            // and A=0 gives 0 whatever the locale.
            double alpha = c.A / 255.0;
            return $"rgba({c.R},{c.G},{c.B},{alpha.ToString(System.Globalization.CultureInfo.InvariantCulture)})";
        }

        /// <summary>
        /// Two legends count as the same intervals when they have the same number of items and
        /// their sorted minimum values pair up within 1e-6. Item order and colours do not matter.
        /// </summary>
        static bool SameIntervals(LegendDefinition a, LegendDefinition b)
        {
            if (a.Items.Count != b.Items.Count)
                return false;

            var aMinimums = a.Items.Select(x => x.MinValue).OrderBy(x => x).ToList();
            var bMinimums = b.Items.Select(x => x.MinValue).OrderBy(x => x).ToList();

            for (int i = 0; i < aMinimums.Count; i++)
            {
                if (Math.Abs(aMinimums[i].Value - bMinimums[i].Value) > 1e-6)
                    return false;
            }

            return true;
        }

        static string ToRgbaStringFromVb6Ole(int oleColor, float alpha = 1f)
        {
            // The low byte is red, the next is green and the third is blue, and the top byte is
            // ignored. 0x00FF8000 gives rgba(0,128,255,1).
            int r = oleColor & 0xFF;
            int g = (oleColor >> 8) & 0xFF;
            int b = (oleColor >> 16) & 0xFF;

            r = Math.Clamp(r, 0, 255);
            g = Math.Clamp(g, 0, 255);
            b = Math.Clamp(b, 0, 255);

            return $"rgba({r},{g},{b},{alpha})";
        }

        /// <summary>
        /// Merges the legends stored in the Access colours file under the user's documents folder
        /// into the numeric legends of GlobalColourLegends.xml. Nothing is changed when the XML
        /// file does not exist.
        /// </summary>
        public static void ImportFreeLegendsToPro()
        {
            string freeMdb = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
                "RecMin_Files",
                "colores.mdb"
                );

            string appPath = RecMinPaths.AppDrawPath;
            string proXmlPath = Path.Combine(appPath, "GlobalColourLegends.xml");

            var freeLegends = ColoursMdbReader.LoadFreeLegends(freeMdb);

            if (!File.Exists(proXmlPath))
                return;

            var doc = System.Xml.Linq.XDocument.Load(proXmlPath);
            var ns = (System.Xml.Linq.XNamespace)"http://lanritra.es/recminpro/xml/colours/namespace";

            // The existing nodes are collected once, before any are added. Legends appended during
            // this run are therefore not compared with later Free legends.
            var existingLegends = doc
                .Descendants(ns + "NumericColourLegend")
                .ToList();

            foreach (var free in freeLegends)
            {
                string freeName = NormalizeName(free.Name);

                bool alreadyExists = false;

                foreach (var proNode in existingLegends)
                {
                    string proName = proNode.Attribute("name")?.Value ?? "";
                    string proNorm = NormalizeName(proName);

                    if (!freeName.Equals(proNorm, StringComparison.OrdinalIgnoreCase))
                        continue;

                    // The candidate is read back from the XML file on disk, not from the in-memory
                    // document, and is tested by intervals. Only a match on both name and
                    // intervals counts as already present; a name match alone does not stop the
                    // new node being added.
                    var proLegend = RMFreeCore.IO.Xml.LegendsXmlReader
                        .LoadLegendDefinition(Path.GetDirectoryName(proXmlPath), proName);

                    if (proLegend != null && SameIntervals(free, proLegend))
                    {
                        alreadyExists = true;
                        break;
                    }
                }

                if (alreadyExists)
                    continue;

                // 👉 Convertir Free → NumericColourLegend PRO
                var newLegendNode =
                    new System.Xml.Linq.XElement(ns + "NumericColourLegend",
                        new System.Xml.Linq.XAttribute("name", "Free " + free.Name),
                        new System.Xml.Linq.XAttribute("mode", "fixedRange"),
                        new System.Xml.Linq.XElement(ns + "NullColour", "rgba(128,128,128,1.000000)"),
                        free.Items.Select(i =>
                            new System.Xml.Linq.XElement(ns + "Colour",
                                new System.Xml.Linq.XAttribute("key",
                                    i.MinValue!.Value.ToString(System.Globalization.CultureInfo.InvariantCulture)),
                                    ToRgbaStringFromVb6Ole(i.ColorArgb)
                            )
                        )
                    );

                // Insertar dentro de ColourLegendSet
                var legendSet = doc.Descendants(ns + "ColourLegendSet").First();
                legendSet.Add(newLegendNode);
            }

            // Saved once, after every Free legend has been handled.
            doc.Save(proXmlPath);
        }
        private void todos_CheckedChanged(object sender, EventArgs e)
        {
            if (todos.Checked)
            {
                sqltxt.Text = "";
                sqltxt.Enabled = false;
                campossel.Enabled = false;
                opera.Enabled = false;
                valor.Enabled = false;
                der.Enabled = false;
                campos_posibles.Enabled = false;
            }
            else
            {
                sqltxt.Enabled = true;
                campossel.Enabled = true;
                opera.Enabled = true;
                valor.Enabled = true;
                der.Enabled = true;
                campos_posibles.Enabled = true;
            }
        }

        /// <summary>
        /// Both this and the next handler act only when a filter name is typed in the list box, and
        /// they differ only in the flag passed to LeerSql.
        /// </summary>
        private void tolist_Click(object sender, EventArgs e)
        {
            if (!string.IsNullOrWhiteSpace(listsqls.Text))
            {
                LeerSql(listsqls.Text, false);
            }
        }

        private void addtolist_Click(object sender, EventArgs e)
        {
            if (!string.IsNullOrWhiteSpace(listsqls.Text))
            {
                LeerSql(listsqls.Text, true);
            }
        }

        private void Grid1_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
        }

        #endregion

        /// <summary>
        /// Finds the first numeric or alphanumeric legend whose name attribute matches exactly and
        /// converts it to a LegendDefinition. Returns null when the XML file or the legend is
        /// missing.
        /// </summary>
        public static LegendDefinition LoadLegendDefinition(string appPath, string legendName)
        {
            string xmlPath = Path.Combine(appPath, "GlobalColourLegends.xml");
            if (!File.Exists(xmlPath))
                return null;

            var doc = System.Xml.Linq.XDocument.Load(xmlPath);
            var ns = (System.Xml.Linq.XNamespace)"http://lanritra.es/recminpro/xml/colours/namespace";

            var legendNode = doc.Descendants()
                .FirstOrDefault(x =>
                    (x.Name == ns + "NumericColourLegend" || x.Name == ns + "AlphanumericColourLegend") &&
                    x.Attribute("name")?.Value == legendName);

            if (legendNode == null)
                return null;

            var item = new LegendDefinition
            {
                Name = legendName,
                IsNumeric = legendNode.Name == ns + "NumericColourLegend",
                IsInterval = legendNode.Attribute("mode")?.Value == "fixedRange",

                NullColor = ParseRgba(legendNode.Element(ns + "NullColour")?.Value),
            };

            // Each Colour key is parsed as an invariant-culture number for numeric legends, or
            // kept as an exact text value otherwise. Its inner text is the rgba colour.
            foreach (var cNode in legendNode.Elements(ns + "Colour"))
            {
                var key = cNode.Attribute("key")?.Value;

                item.Items.Add(new LegendItem
                {
                    ExactValue = item.IsNumeric ? null : key,
                    MinValue = item.IsNumeric ? double.Parse(key, System.Globalization.CultureInfo.InvariantCulture) : null,
                    ColorArgb = ParseRgba(cNode.Value)
                });
            }
            // Numeric items are sorted by descending minimum, so keys 0, 10, 5 end up as 10, 5, 0.
            if(item.IsNumeric)
                item.Items = item.Items.OrderByDescending(i => i.MinValue).ToList();

            return item;
        }

        /// <summary>
        /// Recolours every block of one group from the named field's values through the legend,
        /// then records the field and legend names on the group. An invalid project, group index,
        /// field name, or a numeric legend on a non-numeric field leaves everything unchanged.
        /// </summary>
        private void AplicarLeyenda(
            ProyectoGeom project,
            int groupIndex,
            string campoNombre,
            LegendDefinition legend)
        {
            if (project?.Bloques == null || legend == null)
                return;

            if (groupIndex < 0 || groupIndex >= project.Bloques.Groups.Count)
                return;

            var grupo = project.Bloques.Groups[groupIndex];

            var campo = grupo.Fields
                .FirstOrDefault(fieldDefinition => fieldDefinition.Name.Equals(campoNombre, StringComparison.OrdinalIgnoreCase));

            if (campo == null)
                return;

            bool campoNumericoReal = IsNumericBlockField(campo);

            if (!campoNumericoReal && legend.IsNumeric)
                return;

            var lookup = new LegendColorLookup(legend);

            for (int bloque = 0; bloque < project.Bloques.Blocks.Count; bloque++)
            {
                var entidad = project.Bloques.Blocks[bloque];

                if (entidad.GroupIndex != groupIndex)
                    continue;

                // Blocks without a colour value get the legend's null colour. The rest go through
                // the numeric lookup when the field is truly numeric and through the text lookup
                // otherwise.
                entidad.ColorArgb = !entidad.HasColorValue ? legend.NullColor : campoNumericoReal ? lookup.Numeric(entidad.ColorNumericValue) : lookup.Text(entidad.ColorTextValue);

                // Writing the entity back by index keeps the update in the list when the element
                // type is a value type.
                project.Bloques.Blocks[bloque] = entidad;
            }

            grupo.ColorFieldName = campoNombre;
            grupo.ColorLegendName = legend.Name;
        }


        /// <summary>
        /// Turns "rgba(r,g,b,a)" into a packed ARGB integer, with alpha scaled from 0–1 to 0–255
        /// and truncated. "rgba(128,128,128,0.5)" gives alpha 127, and blank input gives
        /// Color.Gray.
        /// </summary>
        private static int ParseRgba(string rgba)
        {
            if (string.IsNullOrWhiteSpace(rgba))
                return Color.Gray.ToArgb();

            string clean = rgba.Replace("rgba(", "").Replace(")", "");

            string[] v = clean.Split(',');

            int r = int.Parse(v[0]);
            int g = int.Parse(v[1]);
            int b = int.Parse(v[2]);
            int a = (int)(255 * double.Parse(v[3], System.Globalization.CultureInfo.InvariantCulture));

            return Color.FromArgb(a, r, g, b).ToArgb();
        }

        private void button1_Click_1(object sender, EventArgs e)
        {
            ImportFreeLegendsToPro();
        }


        private void leyennum_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Skipped while _trabajando is set, so filling the combos in code does not trigger
            // previews.
            if (_trabajando) return;

            string selectedName = leyennum.SelectedItem as string;
            if (string.IsNullOrWhiteSpace(selectedName))
            {
                MostrarPreviewLeyenda(null); // opcional: limpiar preview
                return;
            }

            // evitas conflicto con el otro combo
            leyentxt.SelectedIndex = -1;

            MostrarPreviewLeyenda(selectedName);
        }

        private void leyentxt_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (_trabajando) return;

            string selectedName = leyentxt.SelectedItem as string;
            if (string.IsNullOrWhiteSpace(selectedName))
            {
                MostrarPreviewLeyenda(null);
                return;
            }

            leyennum.SelectedIndex = -1;

            MostrarPreviewLeyenda(selectedName);
        }

        /// <summary>
        /// Sets leyen_current only when the named legend loads from the drawing path. A missing
        /// legend leaves the previous value. With no name, leyen_current is cleared only when
        /// neither combo has a selection.
        /// </summary>
        private void MostrarPreviewLeyenda(string legendName)
        {
            if (_trabajando) return;

            if (string.IsNullOrWhiteSpace(legendName))
            {
                // No hay leyenda seleccionada → sin preview directo
                if (leyennum.SelectedIndex < 0 && leyentxt.SelectedIndex < 0)
                    leyen_current = "";
                return;
            }

            var legend = LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, legendName);
            if (legend == null)
                return;

            leyen_current = legendName;
        }

        /// <summary>
        /// Joins the folder and file name into an absolute path, or returns the plain join if
        /// normalising throws. Returns an empty string when either part is blank.
        /// </summary>
        private static string ObtenerRutaCompletaAccess(DbBlkInfo dbInfo)
        {
            if (string.IsNullOrWhiteSpace(dbInfo.Directorio) || string.IsNullOrWhiteSpace(dbInfo.NombreDbBlks))
                return string.Empty;

            try
            {
                return Path.GetFullPath(Path.Combine(dbInfo.Directorio, dbInfo.NombreDbBlks));
            }
            catch
            {
                return Path.Combine(dbInfo.Directorio, dbInfo.NombreDbBlks);
            }
        }

        /// <summary>
        /// Two entries are the same block table when type and table name match, ignoring case.
        /// Access types also need the same full file path, while server types need the same
        /// database name and host.
        /// </summary>
        private static bool SonMismaTablaDeBloques(DbBlkInfo first, DbBlkInfo second)
        {
            if (first.TipoDb != second.TipoDb)
                return false;

            if (!string.Equals(first.NombreTablaBlks, second.NombreTablaBlks, StringComparison.OrdinalIgnoreCase))
                return false;

            switch (first.TipoDb)
            {
                case BlockDatabaseType.MDB:
                case BlockDatabaseType.MDBFREE:
                    {
                        // Two Access entries that both lack a folder or file name yield empty
                        // paths and therefore compare as equal.
                        string firstPath = ObtenerRutaCompletaAccess(first);
                        string secondPath = ObtenerRutaCompletaAccess(second);
                        return string.Equals(firstPath, secondPath, StringComparison.OrdinalIgnoreCase);
                    }

                default:
                    if (!string.Equals(first.NombreDbBlks, second.NombreDbBlks, StringComparison.OrdinalIgnoreCase))
                        return false;

                    return string.Equals(
                        first.Conexion?.Host,
                        second.Conexion?.Host,
                        StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>
        /// Returns true only when the entry is new and has been added to both list_DB_BLKs and the
        /// grid. Callers use this to count what was really added.
        /// </summary>
        private bool AñadirDbBlkALaLista(DbBlkInfo blk)
        {
            if (blk == null)
            {
                return false;
            }

            bool duplicate = list_DB_BLKs.Any(existing => SonMismaTablaDeBloques(existing, blk));
            if (duplicate)
            {
                return false;
            }

            list_DB_BLKs.Add(blk);

            // The fourth column shows the folder for Access tables and the server host for the
            // rest.
            int rowIndex = blk.TipoDb is BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE
                ? DGW1.Rows.Add(blk.TipoDb, blk.NombreTablaBlks, blk.NombreDbBlks, blk.Directorio)
                : DGW1.Rows.Add(blk.TipoDb, blk.NombreTablaBlks, blk.NombreDbBlks, blk.Conexion.Host);

            DataGridViewRow row = DGW1.Rows[rowIndex];
            // The row keeps its DbBlkInfo in Tag, which the context menu handler checks.
            row.Tag = blk;
            ApplyBlockRowTheme(row, blk);

            return true;
        }

        private void ApplyBlockRowTheme(DataGridViewRow row, DbBlkInfo blk)
        {
            if (row == null || blk == null)
            {
                return;
            }

            Color normalBackColor = _darkMode
                ? Color.FromArgb(50, 50, 50)
                : SystemColors.Window;
            Color normalForeColor = _darkMode
                ? Color.FromArgb(235, 235, 235)
                : SystemColors.ControlText;
            Color externalBackColor = _darkMode
                ? Color.FromArgb(70, 70, 70)
                : Color.Gainsboro;
            Color externalForeColor = _darkMode
                ? Color.FromArgb(245, 245, 245)
                : SystemColors.ControlText;

            // Only MDBFREE rows get the contrasting shade, in both light and dark mode.
            bool isExternal = blk.TipoDb == BlockDatabaseType.MDBFREE;
            row.DefaultCellStyle.BackColor = isExternal ? externalBackColor : normalBackColor;
            row.DefaultCellStyle.ForeColor = isExternal ? externalForeColor : normalForeColor;
        }

        private void dellist_Click(object sender, EventArgs e)
        {
            // Clears only the editor text; saved filters are not touched.
            sqltxt.Clear();
        }

        /// <summary>
        /// After a Yes confirmation, deletes the named filter stored for the current block table,
        /// then reloads the filter list and empties the name and text. Any failure is shown in a
        /// message box.
        /// </summary>
        private void EliminarSql(string nombreSql)
        {
            if (CurrentDbBlkInfo == null || string.IsNullOrWhiteSpace(nombreSql))
            {
                return;
            }

            if (MessageBox.Show(TranslateBlockForm("Sql.DeleteConfirm"), TranslateBlockForm("MessageBox.Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes)
            {
                return;
            }

            try
            {
                using (IDatabaseEngine engine = DatabaseEngineFactory.Create(CurrentDbBlkInfo))
                {
                    string tableName;
                    string query;

                    // MDBFREE keeps filters in the SQL table keyed by block table name, while the
                    // other types use _blks_sqls keyed by database name. Values go in as
                    // parameters and identifiers are escaped by the engine.
                    if (CurrentDbBlkInfo.TipoDb == BlockDatabaseType.MDBFREE)
                    {
                        tableName = CurrentDbBlkInfo.NombreTablaBlks;

                        query = $@"
                    DELETE FROM {engine.EscapeIdentifier("SQL")}
                    WHERE {engine.EscapeIdentifier("BLKNOMBRE")} = @tabla
                    AND {engine.EscapeIdentifier("NOMBRE")} = @nombre";
                    }
                    else
                    {
                        tableName = CurrentDbBlkInfo.NombreDbBlks;

                        query = $@"
                    DELETE FROM {engine.EscapeIdentifier("_blks_sqls")}
                    WHERE {engine.EscapeIdentifier("name_table")} = @tabla
                    AND {engine.EscapeIdentifier("name_sql")} = @nombre";
                    }

                    var parameters = new List<IDataParameter>
                    {
                        engine.CreateParameter("@tabla", tableName),
                        engine.CreateParameter("@nombre", nombreSql)
                    };

                    engine.ExecuteNonQuery(query, parameters);
                }

                LeerSqls();
                listsqls.SelectedIndex = -1;
                listsqls.Text = string.Empty;
                sqltxt.Clear();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, TranslateBlockForm("MessageBox.Title"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void delsql_Click(object sender, EventArgs e)
        {
            string nombre = listsqls.Text.Trim();

            if (string.IsNullOrWhiteSpace(nombre))
            {
                return;
            }

            EliminarSql(nombre);
        }

        /// <summary>
        /// A save needs both a filter name and non-empty SQL text; otherwise the user is told what
        /// is missing.
        /// </summary>
        private void savesql_Click(object sender, EventArgs e)
        {
            string nombre = listsqls.Text.Trim();

            if (string.IsNullOrWhiteSpace(nombre))
            {
                MessageBox.Show(
                    TranslateBlockForm("Sql.NameRequired"),
                    TranslateBlockForm("MessageBox.Title"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information);

                listsqls.Focus();
                return;
            }

            if (string.IsNullOrWhiteSpace(sqltxt.Text))
            {
                MessageBox.Show(TranslateBlockForm("Sql.Empty"), TranslateBlockForm("MessageBox.Title"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            GuardarSql(nombre);
        }

        private async void cuantos_Click(object sender, EventArgs e)
        {
            await CountQueryAsync();
        }

        /// <summary>
        /// async void fire-and-forget: after the delay (3 s by default) the status text is cleared
        /// only if no SQL is being written and no newer message has replaced it.
        /// </summary>
        private async void MostrarMensajeTemporal(string texto, int segundos = 3)
        {
            estado.Text = texto;
            await Task.Delay(segundos * 1000);

            if (!_sqlWriting && estado.Text == texto)
                estado.Text = "";
        }

        /// <summary>
        /// Reads the block tables found in one Access file for the current project, adds the new
        /// ones and reports how many were added. The extra-database list is saved only when at
        /// least one table was added.
        /// </summary>
        private void AñadirBaseAccessExterna(string filePath)
        {
            if (CurrentDepositInfo == null)
            {
                MessageBox.Show(TranslateBlockForm("ExternalDb.SelectProject"), TranslateBlockForm("MessageBox.Title"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            if (string.IsNullOrWhiteSpace(filePath) || !File.Exists(filePath))
            {
                MessageBox.Show(RMFreeCore.Localization.LocalizationService.T("FrmBlockSelect", "ExternalDb.FileNotFound", filePath ?? string.Empty), TranslateBlockForm("MessageBox.Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            try
            {
                Cursor = Cursors.WaitCursor;
                estado.Text = TranslateBlockForm("ExternalDb.Analyzing");

                List<DbBlkInfo> detectedModels = BlkTablesService.GetBlockTablesFromAccessFile(
                    CurrentDepositInfo,
                    filePath);

                if (detectedModels.Count == 0)
                {
                    MessageBox.Show(TranslateBlockForm("ExternalDb.NoBlockModels"), TranslateBlockForm("MessageBox.Title"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }

                int added = 0;
                foreach (DbBlkInfo model in detectedModels)
                {
                    if (AñadirDbBlkALaLista(model))
                    {
                        added++;
                    }
                }

                if (added == 0)
                {
                    MessageBox.Show(TranslateBlockForm("ExternalDb.AlreadyIncluded"), TranslateBlockForm("MessageBox.Title"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }

                GuardarOtrasBasesAccess();
                DGW1.ClearSelection();
                estado.Text = added == 1
                    ? TranslateBlockForm("ExternalDb.OneModelAdded")
                    : RMFreeCore.Localization.LocalizationService.T("FrmBlockSelect", "ExternalDb.ModelsAdded", added);
            }
            catch (Exception ex)
            {
                MessageBox.Show(RMFreeCore.Localization.LocalizationService.T("FrmBlockSelect", "ExternalDb.ReadError", ex.Message), TranslateBlockForm("MessageBox.Title"), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Runs on every exit from the try block, including the early returns, so the wait
                // cursor is always reset.
                Cursor = Cursors.Default;
            }
        }

        /// <summary>
        /// Checks whether a file's absolute path matches any Access entry in list_DB_BLKs, ignoring
        /// case. Paths that cannot be normalised count as not registered.
        /// </summary>
        private bool BaseAccessYaRegistrada(string filePath)
        {
            string normalizedPath;
            try
            {
                normalizedPath = Path.GetFullPath(filePath);
            }
            catch
            {
                return false;
            }

            return list_DB_BLKs.Any(db =>
            {
                if (db.TipoDb != BlockDatabaseType.MDB && db.TipoDb != BlockDatabaseType.MDBFREE)
                    return false;

                if (string.IsNullOrWhiteSpace(db.NombreDbBlks) || string.IsNullOrWhiteSpace(db.Directorio))
                    return false;

                string currentPath;
                try
                {
                    currentPath = Path.GetFullPath(Path.Combine(db.Directorio, db.NombreDbBlks));
                }
                catch
                {
                    return false;
                }

                return string.Equals(currentPath, normalizedPath, StringComparison.OrdinalIgnoreCase);
            });
        }

        private void btnAddExternalAccessDb_Click(object sender, EventArgs e)
        {
            if (CurrentDepositInfo == null)
            {
                MessageBox.Show(TranslateBlockForm("ExternalDb.SelectProject"), TranslateBlockForm("MessageBox.Title"));
                return;
            }

            OpenFileDialog1.Filter = TranslateBlockForm("ExternalDb.DialogFilter");
            OpenFileDialog1.Title = TranslateBlockForm("ExternalDb.DialogTitle");
            OpenFileDialog1.FileName = string.Empty;
            OpenFileDialog1.Multiselect = true;
            OpenFileDialog1.CheckFileExists = true;
            OpenFileDialog1.CheckPathExists = true;

            if (OpenFileDialog1.ShowDialog(this) != DialogResult.OK)
            {
                return;
            }

            // Each chosen file is processed on its own, so every file can show its own message.
            foreach (string filePath in OpenFileDialog1.FileNames)
            {
                AñadirBaseAccessExterna(filePath);
            }
        }

        private void ContextMenuStrip2_Opening(object sender, CancelEventArgs e)
        {
            // The menu opens only when the current grid row carries a DbBlkInfo, which means no
            // row at all also cancels it.
            e.Cancel = DGW1.CurrentRow?.Tag is not DbBlkInfo;
            UpdateTableManagementMenu();
        }
    }
}
