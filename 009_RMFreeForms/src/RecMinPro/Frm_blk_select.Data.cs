/*
 * Loads a block model table into a project as a colored block group, and drives the deposit, block
 * table, legend and saved SQL controls that prepare that load. Picking a deposit reloads its block
 * tables and legend lists and then reselects the remembered table row. Selecting a row reads that
 * table's origin, block sizes and schema, fills the field combos and then lists the SQL texts
 * saved for it. Saved SQL lives in a table inside the block database: "SQL" keyed by block table
 * name for MDBFREE, "_blks_sqls" keyed by database name for every other type. The _trabajando flag
 * is set around programmatic selection changes so that DGW1_SelectionChanged and
 * leer_blktabla_info return at once instead of reloading.
 */
using MelviLor;
using RMFreeCore.Common;
using RMFreeCore.Data.Abstractions;
using RMFreeCore.Data;
using RMFreeCore.Data.Blocks;
using RMFreeCore.Data.Factory;
using RMFreeCore.Data.Infrastructure;
using RMFreeCore.IO.Db;
using RMFreeCore.IO.Xml;
using RMFreeCore.Localization;
using RMFreeCore.Models;
using RMFreeForms;
using GarmeRen;
using System.Data;
using System.Globalization;

namespace RecMinPro;

// ReSharper disable All
public partial class Frm_blk_select
{
    #region Create block project

    /// <summary>
    /// Gets the block geometry and field definitions, then either hands the whole import to
    /// ImportDensityModel when a density model table applies, or creates a new block group and
    /// streams the selected table's rows into it on a worker thread. Along the way it tracks the
    /// min and max of the color field, applies the chosen legend and remembers the table, the SQL,
    /// the deposit and the color choices.
    /// </summary>
    private async Task ImportarBloquesAlProyecto(
        ProyectoGeom project,
        DbBlkInfo databaseInfo,
        DepositInfo deposit)
    {
        BlockInfo blockInfo = BlkTablesService.ReadBlockInformation(databaseInfo);

        var fields = CrearDefinicionCampos(databaseInfo, blockInfo);

        // When the model fields can't be resolved automatically, the user confirms them, starting
        // from whatever density table was found. Cancelling leaves the project untouched, and a
        // confirmation is stored so later imports can resolve the fields from preferences.
        if (!ResolveModelFields(databaseInfo, blockInfo, fields, out string? densityModelTable))
        {
            if (!ConfirmModelFields(blockInfo, fields, out densityModelTable, densityModelTable))
                return;

            _selectionPreferences.RememberModelFields(deposit, databaseInfo, blockInfo, densityModelTable);
        }
        else if (!string.IsNullOrEmpty(densityModelTable))
        {
            // Only the automatic path calls AddDensityWeightField; the confirmed path goes on
            // without it.
            AddDensityWeightField(blockInfo, fields);
        }

        // The flags are set after any field additions, so a field added just above can also be
        // marked. The match ignores case, and a field that matches neither name ends with both
        // flags false.
        foreach (BlockFieldDef field in fields)
        {
            field.IsPeso = field.Name.Equals(blockInfo.FieldWeight, StringComparison.OrdinalIgnoreCase);
            field.IsLito = field.Name.Equals(blockInfo.FieldLithology, StringComparison.OrdinalIgnoreCase);
        }

        // The density model import replaces everything below: no group is created here and no
        // table, SQL, deposit or color choice is remembered by this method on that path.
        if (!string.IsNullOrEmpty(densityModelTable))
        {
            await ImportDensityModel(
                project,
                databaseInfo,
                blockInfo,
                fields,
                densityModelTable,
                deposit);
            return;
        }

        // AddGroup returns the group's index. Every block created below stores that index and is
        // added to the group by it.
        int groupIndex = project.Bloques.AddGroup(
            databaseInfo.NombreTablaBlks,
            new Point3D(blockInfo.OrigenX, blockInfo.OrigenY, blockInfo.OrigenZ),
            blockInfo.Type);

        BlockGroup group = project.Bloques.Groups[groupIndex];

        group.Fields.AddRange(fields);
        group.ColorArgb = Color.SandyBrown.ToArgb();
        group.Active = true;
        group.Visible = true;

        // An empty name means no color field, so selectedField below stays null and blocks keep
        // the group color.
        string selectedFieldName = camposcol.SelectedItem?.ToString() ?? "";

        group.ColorFieldName = selectedFieldName;
        group.ColorLegendName = leyen_current;

        project.EnsureDrawItem(TipoEntidad.Bloque, groupIndex);

        IBlockDataSource dataSource = BlockDataSourceFactory.Create(databaseInfo.TipoDb);

        project.Bloques.EnsureBlockCapacity(10000);

        string requestedSql = sqltxt.Text;
        // Only the condition part of the typed SQL is used. An empty condition becomes null, so
        // CountBlocks, ReadBlocks and the stored DataSourceContext all see "no filter" the same
        // way.
        string selectionCondition = BlockDatabaseUpdater.SelectionCondition(requestedSql);
        string? whereClause = selectionCondition.Length == 0 ? null : selectionCondition;

        group.DataSourceContext = new BlockDataSourceContext
        {
            BlockInformation = blockInfo,
            DatabaseInfo = databaseInfo,
            WhereClause = whereClause
        };

        int total = dataSource.CountBlocks(databaseInfo, whereClause);

        bar1.Minimum = 0;
        // Math.Max keeps Maximum at least 1, so a count of 0 still gives the bar a range.
        bar1.Maximum = Math.Max(1, total);
        bar1.Value = 0;
        bar1.Visible = true;
        bar1.BringToFront();

        estado.Text = LocalizationService.T("FrmBlockSelect", "Status.ReadingBlocks", 0, total);

        // The Progress instance is created on the UI thread, so reports sent from the worker task
        // run back on it and may touch the controls. The value is clamped because ProgressBar
        // throws when Value goes above Maximum, for example if more rows are read than the earlier
        // count returned.
        IProgress<int> progress = new Progress<int>(value =>
        {
            bar1.Value = Math.Min(value, bar1.Maximum);

            estado.Text = LocalizationService.T(
                "FrmBlockSelect",
                "Status.ReadingBlocks",
                value,
                total);
        });

        // Null when no field is selected or when the combo text names none of the definitions.
        BlockFieldDef? selectedField = fields.FirstOrDefault(field =>
            field.Name.Equals(selectedFieldName, StringComparison.OrdinalIgnoreCase));

        // Chosen once for the whole import: it decides how every block's color value is parsed and
        // whether min and max statistics are collected.
        bool selectedFieldIsNumeric =
            selectedField is not null &&
            IsNumericBlockField(selectedField);

        // Only the three grid indices and, if there is one, the color column are requested, which
        // keeps each record small.
        List<string> selectedColumns =
        [
            "idx",
            "idy",
            "idz"
        ];

        if (selectedField is not null &&
            !string.IsNullOrWhiteSpace(selectedFieldName))
        {
            selectedColumns.Add(selectedField.Name);
        }

        // The read runs off the UI thread. minimumValue, maximumValue and hasStatistics are local
        // to this lambda and are copied to the group only after ReadBlocks returns. An exception
        // thrown in the callback ends the task and is rethrown at this await.
        await Task.Run(() =>
        {
            int blocksRead = 0;
            bool hasStatistics = false;
            double minimumValue = 0;
            double maximumValue = 0;

            dataSource.ReadBlocks(
                databaseInfo,
                selectedColumns,
                record =>
                {
                    // Indices are converted with the invariant culture. A missing or non-numeric
                    // index throws and stops the whole import.
                    int ix = Convert.ToInt32(
                        record["idx"],
                        CultureInfo.InvariantCulture);

                    int iy = Convert.ToInt32(
                        record["idy"],
                        CultureInfo.InvariantCulture);

                    int iz = Convert.ToInt32(
                        record["idz"],
                        CultureInfo.InvariantCulture);

                    // The center is origin plus index times size on each axis, e.g. OrigenX 1000,
                    // SizeX 10 and idx 3 give X = 1030. Each block starts active with the group
                    // color and no color value until SetBlockColorValue fills one.
                    var block = new BlockEntity
                    {
                        GroupIndex = groupIndex,
                        Idx = ix,
                        Idy = iy,
                        Idz = iz,
                        SizeX = blockInfo.SizeX,
                        SizeY = blockInfo.SizeY,
                        SizeZ = blockInfo.SizeZ,
                        Center = new Point3D(
                            blockInfo.OrigenX + (ix * blockInfo.SizeX),
                            blockInfo.OrigenY + (iy * blockInfo.SizeY),
                            blockInfo.OrigenZ + (iz * blockInfo.SizeZ)),
                        Active = true,
                        ColorArgb = group.ColorArgb,
                        ColorNumericValue = 0,
                        ColorTextValue = null,
                        HasColorValue = false
                    };

                    if (selectedField is not null)
                    {
                        // Passed by ref so the values SetBlockColorValue sets are on this block
                        // before it is added to the group.
                        SetBlockColorValue(
                            ref block,
                            record[selectedField.Name],
                            selectedFieldIsNumeric);
                    }

                    if (selectedFieldIsNumeric && block.HasColorValue)
                    {
                        double value = block.ColorNumericValue;

                        // NaN and infinite values are skipped so they can't become a bound. The
                        // first finite value seeds both bounds, e.g. 5, NaN, 2, 9 give min 2 and
                        // max 9.
                        if (!double.IsNaN(value) &&
                            !double.IsInfinity(value))
                        {
                            if (!hasStatistics)
                            {
                                minimumValue = value;
                                maximumValue = value;
                                hasStatistics = true;
                            }
                            else
                            {
                                if (value < minimumValue)
                                {
                                    minimumValue = value;
                                }

                                if (value > maximumValue)
                                {
                                    maximumValue = value;
                                }
                            }
                        }
                    }

                    project.Bloques.AddBlockToGroup(groupIndex, block);

                    blocksRead++;

                    // A report is sent every 50000 blocks. Nothing is reported at the end; the bar
                    // is filled after the await instead.
                    if (blocksRead % 50000 == 0)
                    {
                        progress.Report(blocksRead);
                    }
                },
                whereClause);

            // With no finite numeric value, or a text color field, hasStatistics stays false and
            // both bounds stay 0.
            group.ColorFieldHasStatistics = hasStatistics;
            group.ColorFieldMinimum = minimumValue;
            group.ColorFieldMaximum = maximumValue;
        });

        bar1.Value = bar1.Maximum;

        estado.Text = LocalizationService.T(
            "FrmBlockSelect",
            "Status.BlocksLoaded",
            total);

        // The numeric legend combo wins; the text legend combo is used only when the numeric one
        // has no selection.
        string legendName =
            leyennum.SelectedItem?.ToString()
            ?? leyentxt.SelectedItem?.ToString()
            ?? "";

        // A legend is applied only when there is both a color field and a legend name. If the
        // legend file has no such definition, null is returned and the blocks keep the color given
        // while reading.
        if (selectedField is not null && !string.IsNullOrWhiteSpace(legendName))
        {
            LegendDefinition? legend = LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, legendName);

            if (legend is not null)
            {
                AplicarLeyenda(
                    project,
                    groupIndex,
                    selectedField.Name,
                    legend);
            }
        }

        // Recomputed after the blocks are added so the project's 3D limits include the new group.
        project.RecalcularLimites3D();

        // The table and SQL are remembered even when no blocks matched. The deposit and color
        // choices are remembered only when the group received blocks.
        _selectionPreferences.RememberTable(deposit, databaseInfo);
        RememberBlockSql(databaseInfo, requestedSql);

        if (group.Count > 0)
        {
            project.RememberDeposit(deposit);
            _colorPreferences.RememberBlocks(
                deposit,
                group.ColorFieldName,
                group.ColorLegendName);
        }
    }

    #endregion

    #region Read deposits and block tables

    /// <summary>
    /// Runs only when the user commits a deposit. Block tables are reloaded first, then the legend
    /// lists are rebuilt under _trabajando so their selection churn doesn't trigger reloads, and
    /// only then is the remembered table row restored.
    /// </summary>
    private void listDeposits_SelectionChangeCommitted(object sender, EventArgs e)
    {
        if (listDeposits.SelectedItem is not DepositInfo depInfo)
            return;

        CurrentDepositInfo = depInfo;
        _proyecto.RememberDeposit(depInfo);
        _selectionPreferences.RememberDeposit(depInfo);
        LeerTablasDeBloques();

        _trabajando = true;
        leer_leyendas_Pro();
        leer_leyendas_Free();
        _trabajando = false;

        RestoreBlockTableSelection(depInfo);
    }

    /// <summary>
    /// The index found in list_DB_BLKs is used directly as a row of DGW1, so the grid rows must
    /// follow the list order. The selection is changed with _trabajando set so the grid's own event
    /// does nothing; the handler is then called once by hand.
    /// </summary>
    private void RestoreBlockTableSelection(DepositInfo deposit)
    {
        int index = _selectionPreferences.FindTableIndex(deposit, list_DB_BLKs);

        if (index < 0)
        {
            return;
        }

        DataGridViewRow row = DGW1.Rows[index];

        _trabajando = true;

        try
        {
            DGW1.ClearSelection();

            // CurrentCell needs a visible cell; First throws if the row has none, and the finally
            // block still clears the flag.
            DGW1.CurrentCell = row.Cells
                .Cast<DataGridViewCell>()
                .First(cell => cell.Visible);

            row.Selected = true;
        }
        finally
        {
            _trabajando = false;
        }

        // Called after the flag is cleared so that the table information and SQL list load exactly
        // once for the restored row.
        DGW1_SelectionChanged(DGW1, EventArgs.Empty);
    }

    private void MostrarInformacionBloque(BlockInfo blkInfo)
    {
        // One row per axis, E, N and Z, each with its origin and block size.
        Grid1.Rows.Clear();

        Grid1.Rows.Add("E", blkInfo.OrigenX, blkInfo.SizeX);
        Grid1.Rows.Add("N", blkInfo.OrigenY, blkInfo.SizeY);
        Grid1.Rows.Add("Z", blkInfo.OrigenZ, blkInfo.SizeZ);
    }

    /// <summary>
    /// The summary is cleared before the _trabajando check, so even suppressed selection changes
    /// clear it. Zero or several selected rows reset the current table and the lists tied to it.
    /// </summary>
    private void DGW1_SelectionChanged(object sender, EventArgs e)
    {
        ClearModelFieldsSummary();

        if (_trabajando) return;

        if (DGW1.SelectedRows.Count != 1)
        {
            CurrentDbBlkInfo = null;
            posibles.Items.Clear();
            RefreshQueryMemory();
            return;
        }

        int selectedIndex = DGW1.SelectedRows[0].Index;

        // Ignores a row that has no matching entry in list_DB_BLKs.
        if (selectedIndex < 0 || selectedIndex >= list_DB_BLKs.Count)
            return;

        // Must run before LeerSqls, because it sets CurrentDbBlkInfo, which LeerSqls reads.
        leer_blktabla_info();
        LeerSqls();
        RefreshQueryMemory();
    }

    /// <summary>
    /// Both a color field and a current legend are required before loading. After the load, the
    /// other Access bases are saved and the form closes with OK. Being async void, an exception
    /// from the load goes to the UI thread's handler and the form stays open.
    /// </summary>
    private async void leer_bloques_Click(object sender, EventArgs e)
    {
        if (camposcol.SelectedIndex < 0 || string.IsNullOrWhiteSpace(leyen_current))
        {
            MessageBox.Show(
                TranslateBlockForm("Validation.FieldOrLegendMissing"),
                TranslateBlockForm("Validation.Title"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning);
            return;
        }

        await LeerBloquesSeleccion();
        GuardarOtrasBasesAccess();

        DialogResult = DialogResult.OK;
        Close();
    }

    /// <summary>
    /// Returns the characters that open and close a quoted identifier and the delimiter for string
    /// literals for the table's database type. Unknown types get no identifier quoting and
    /// single-quoted strings.
    /// </summary>
    private (string Open, string Close, string StringDelimiter) ObtenerSeparadores(DbBlkInfo dbInfo)
    {
        switch (dbInfo.TipoDb)
        {
            case BlockDatabaseType.MDB:
            case BlockDatabaseType.MDBFREE:
                // Access normalmente usa corchetes
                return ("[", "]", "\"");

            case BlockDatabaseType.Firebird:
                // Firebird usa comillas dobles
                return ("\"", "\"", "'");

            case BlockDatabaseType.PostgreSql:
                // PostgreSQL usa comillas dobles
                return ("\"", "\"", "'");

            default:
                return ("", "", "'");
        }
    }

    #endregion

    #region Color legends

    /// <summary>
    /// Splits the legend previews from the drawing folder into numeric and text lists, each ordered
    /// by name, and binds the names to the two combos with nothing selected. It replaces each
    /// combo's preview controller and then restores the remembered block colors.
    /// </summary>
    private void leer_leyendas_Pro()
    {
        var legendas = LegendsXmlReader.LoadLegendPreviews(RecMinPaths.AppDrawPath);

        List<LegendPreviewData> numericLegends = legendas
            .Where(preview => preview.IsNumeric)
            .OrderBy(preview => preview.Name)
            .ToList();

        List<LegendPreviewData> textLegends = legendas
            .Where(preview => !preview.IsNumeric)
            .OrderBy(preview => preview.Name)
            .ToList();

        List<string> numericNames = numericLegends
            .Select(preview => preview.Name)
            .ToList();

        List<string> textNames = textLegends
            .Select(preview => preview.Name)
            .ToList();

        // New list copies are bound, so each reload hands the combos a fresh data source.
        leyennum.DataSource = new List<string>(numericNames);
        leyentxt.DataSource = new List<string>(textNames);

        leyennum.SelectedIndex = -1;
        leyentxt.SelectedIndex = -1;

        // The earlier controllers are disposed before new ones are made, so each combo keeps only
        // one preview controller across reloads.
        _numericLegendPreviewController?.Dispose();
        _textLegendPreviewController?.Dispose();

        _numericLegendPreviewController = new LegendComboPreviewController(
            leyennum,
            numericLegends,
            numeric: true);

        _textLegendPreviewController = new LegendComboPreviewController(
            leyentxt,
            textLegends,
            numeric: false);

        RestoreBlockColors();
    }


    /// <summary>
    /// Colour names are read from colores.mdb in the RecMin_Files folder under the user's Documents
    /// folder and ordered with the default string comparer.
    /// </summary>
    private void leer_leyendas_Free()
    {
        string mdbPath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
            @"RecMin_Files\colores.mdb");

        List<string> freeNames = ColoursMdbReader.LoadColourNames(mdbPath);

        var ordered = freeNames
            .OrderBy(n => n)
            .ToList();
    }

    #endregion

    #region SQL storage

    /// <summary>
    /// Counts the saved SQL rows for the current table and name. A null or DBNull result, or a
    /// count of 0, gives false, as does a missing table or a blank name. Errors from the engine are
    /// not caught here.
    /// </summary>
    private bool ExisteSql(string nombreSql)
    {
        if (CurrentDbBlkInfo is null || string.IsNullOrWhiteSpace(nombreSql))
            return false;

        using IDatabaseEngine engine = DatabaseEngineFactory.Create(CurrentDbBlkInfo);

        string sql;
        string tabla;

        // The key differs by type: MDBFREE stores SQL per block table name, while the other types
        // store it per database name in "_blks_sqls".
        if (CurrentDbBlkInfo.TipoDb == BlockDatabaseType.MDBFREE)
        {
            tabla = CurrentDbBlkInfo.NombreTablaBlks;

            sql = $"""
                SELECT COUNT(*)
                FROM {engine.EscapeIdentifier("SQL")}
                WHERE {engine.EscapeIdentifier("BLKNOMBRE")} = @tabla
                AND {engine.EscapeIdentifier("NOMBRE")} = @nombre
            """;
        }
        else
        {
            tabla = CurrentDbBlkInfo.NombreDbBlks;

            sql = $"""
                SELECT COUNT(*)
                FROM {engine.EscapeIdentifier("_blks_sqls")}
                WHERE {engine.EscapeIdentifier("name_table")} = @tabla
                AND {engine.EscapeIdentifier("name_sql")} = @nombre
            """;
        }

        // Values go in as parameters and only the fixed identifiers pass through EscapeIdentifier.
        List<IDataParameter> parameters =
        [
            engine.CreateParameter("@tabla", tabla),
            engine.CreateParameter("@nombre", nombreSql)
        ];

        object result = engine.ExecuteScalar(sql, parameters);

        return result != null &&
               result != DBNull.Value &&
               Convert.ToInt32(result) > 0;
    }

    /// <summary>
    /// Saves the SQL text box under the given name for the current table, updating the existing row
    /// or inserting a new one. It needs a current table, a name and non-blank text, and it asks
    /// before replacing. It returns true only after a successful write.
    /// </summary>
    private bool GuardarSql(string nombreSql)
    {
        if (CurrentDbBlkInfo is null ||
            string.IsNullOrWhiteSpace(nombreSql) ||
            string.IsNullOrWhiteSpace(sqltxt.Text))
        {
            return false;
        }

        // Existence is checked first so the same call decides between UPDATE and INSERT and
        // whether to ask the user.
        bool replace = ExisteSql(nombreSql);

        if (replace &&
            MessageBox.Show(
                TranslateBlockForm("Sql.ReplaceConfirm"),
                TranslateBlockForm("MessageBox.Title"),
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question) != DialogResult.Yes)
        {
            return false;
        }

        try
        {
            using IDatabaseEngine engine = DatabaseEngineFactory.Create(CurrentDbBlkInfo);

            string sql;
            string tableName;

            if (CurrentDbBlkInfo.TipoDb == BlockDatabaseType.MDBFREE)
            {
                tableName = CurrentDbBlkInfo.NombreTablaBlks;

                if (replace)
                {
                    sql = $"""
                        UPDATE {engine.EscapeIdentifier("SQL")}
                        SET {engine.EscapeIdentifier("SQLTXT")} = @sqltxt
                        WHERE {engine.EscapeIdentifier("BLKNOMBRE")} = @tabla
                        AND {engine.EscapeIdentifier("NOMBRE")} = @nombre
                    """;
                }
                else
                {
                    sql = $"""
                        INSERT INTO {engine.EscapeIdentifier("SQL")}
                        ({engine.EscapeIdentifier("BLKNOMBRE")},
                         {engine.EscapeIdentifier("NOMBRE")},
                         {engine.EscapeIdentifier("SQLTXT")})
                        VALUES (@tabla, @nombre, @sqltxt)
                    """;
                }
            }
            else
            {
                tableName = CurrentDbBlkInfo.NombreDbBlks;

                if (replace)
                {
                    sql = $"""
                        UPDATE {engine.EscapeIdentifier("_blks_sqls")}
                        SET {engine.EscapeIdentifier("sqltxt")} = @sqltxt
                        WHERE {engine.EscapeIdentifier("name_table")} = @tabla
                        AND {engine.EscapeIdentifier("name_sql")} = @nombre
                    """;
                }
                else
                {
                    sql = $"""
                        INSERT INTO {engine.EscapeIdentifier("_blks_sqls")}
                        ({engine.EscapeIdentifier("name_table")},
                         {engine.EscapeIdentifier("name_sql")},
                         {engine.EscapeIdentifier("sqltxt")})
                        VALUES (@tabla, @nombre, @sqltxt)
                    """;
                }
            }

            List<IDataParameter> parameters =
            [
                engine.CreateParameter("@tabla", tableName),
                engine.CreateParameter("@nombre", nombreSql),
                engine.CreateParameter("@sqltxt", sqltxt.Text)
            ];

            engine.ExecuteNonQuery(sql, parameters);

            // The list is reloaded from the database so it includes a newly inserted name.
            LeerSqls();

            // Dejar seleccionado el SQL guardado
            int index = listsqls.FindStringExact(nombreSql);

            // If the saved name isn't found in the reloaded list, it is still shown as the combo
            // text.
            if (index >= 0)
            {
                listsqls.SelectedIndex = index;
            }
            else
            {
                listsqls.Text = nombreSql;
            }

            return true;
        }
        catch (Exception ex)
        {
            MessageBox.Show(
                ex.Message,
                TranslateBlockForm("MessageBox.Title"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error);

            // A database error is shown to the user and reported as false instead of being thrown.
            return false;
        }
    }

    /// <summary>
    /// Fills listsqls with the distinct saved SQL names for the current table, in order. The list
    /// and its text are cleared before the query, so a failed query leaves the combo empty after
    /// the error message.
    /// </summary>
    private void LeerSqls()
    {
        if (CurrentDbBlkInfo is null)
            return;

        listsqls.Items.Clear();
        listsqls.SelectedIndex = -1;
        listsqls.Text = string.Empty;

        try
        {
            using IDatabaseEngine engine = DatabaseEngineFactory.Create(CurrentDbBlkInfo);

            string sql;
            string tablaSqls;
            string campoNombre;

            if (CurrentDbBlkInfo.TipoDb == BlockDatabaseType.MDBFREE)
            {
                tablaSqls = "SQL";
                campoNombre = "NOMBRE";

                sql = $"""
                    SELECT DISTINCT {engine.EscapeIdentifier(campoNombre)}
                    FROM {engine.EscapeIdentifier(tablaSqls)}
                    WHERE {engine.EscapeIdentifier("BLKNOMBRE")} = @name
                    ORDER BY {engine.EscapeIdentifier(campoNombre)}
                """;
            }
            else
            {
                tablaSqls = "_blks_sqls";
                campoNombre = "name_sql";

                sql = $"""
                    SELECT DISTINCT {engine.EscapeIdentifier(campoNombre)}
                    FROM {engine.EscapeIdentifier(tablaSqls)}
                    WHERE {engine.EscapeIdentifier("name_table")} = @name
                    ORDER BY {engine.EscapeIdentifier(campoNombre)}
                """;
            }

            // The parameter uses the same key choice as the queries above: block table name for
            // MDBFREE, database name otherwise.
            IDataParameter param = engine.CreateParameter(
                "@name",
                CurrentDbBlkInfo.TipoDb == BlockDatabaseType.MDBFREE
                    ? CurrentDbBlkInfo.NombreTablaBlks
                    : CurrentDbBlkInfo.NombreDbBlks);

            DataTable result = engine.ExecuteQuery(sql, new[] { param });

            foreach (DataRow row in result.Rows)
            {
                // A DBNull name becomes an empty string in the list.
                listsqls.Items.Add(row[campoNombre]?.ToString());
            }
        }
        catch (Exception ex)
        {
            MessageBox.Show(
                LocalizationService.T(
                    "FrmBlockSelect",
                    "Error.ReadingSqlList",
                    ex.Message),
                TranslateBlockForm("MessageBox.Title"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error);
        }
    }

    /// <summary>
    /// Loads the SQL text saved under the name into the text box. When add is false the box is
    /// cleared first; when true the text is appended. A newline goes between texts only if the box
    /// already holds non-blank text, e.g. "A" plus a row "B" gives "A", a newline, then "B".
    /// </summary>
    private void LeerSql(string nombreSql, bool @add)
    {
        if (CurrentDbBlkInfo is null || string.IsNullOrWhiteSpace(nombreSql))
            return;

        try
        {
            using IDatabaseEngine engine = DatabaseEngineFactory.Create(CurrentDbBlkInfo);

            string sql;
            string tableName;

            if (CurrentDbBlkInfo.TipoDb == BlockDatabaseType.MDBFREE)
            {
                tableName = CurrentDbBlkInfo.NombreTablaBlks;

                sql = $"""
                    SELECT {engine.EscapeIdentifier("SQLTXT")}
                    FROM {engine.EscapeIdentifier("SQL")}
                    WHERE {engine.EscapeIdentifier("BLKNOMBRE")} = @tabla
                    AND {engine.EscapeIdentifier("NOMBRE")} = @nombre
                    ORDER BY {engine.EscapeIdentifier("NOMBRE")}
                """;
            }
            else
            {
                tableName = CurrentDbBlkInfo.NombreDbBlks;

                sql = $"""
                    SELECT {engine.EscapeIdentifier("sqltxt")}
                    FROM {engine.EscapeIdentifier("_blks_sqls")}
                    WHERE {engine.EscapeIdentifier("name_table")} = @tabla
                    AND {engine.EscapeIdentifier("name_sql")} = @nombre
                    ORDER BY {engine.EscapeIdentifier("name_sql")}
                """;
            }

            List<IDataParameter> parameters =
            [
                engine.CreateParameter("@tabla", tableName),
                engine.CreateParameter("@nombre", nombreSql)
            ];

            DataTable result = engine.ExecuteQuery(sql, parameters);

            if (!@add)
            {
                sqltxt.Clear();
            }

            foreach (DataRow row in result.Rows)
            {
                // A DBNull text comes out as an empty string.
                string text = row[0]?.ToString() ?? string.Empty;

                if (!string.IsNullOrWhiteSpace(sqltxt.Text))
                {
                    sqltxt.AppendText(Environment.NewLine);
                }

                sqltxt.AppendText(text);
            }
        }
        catch (Exception ex)
        {
            MessageBox.Show(
                LocalizationService.T(
                    "FrmBlockSelect",
                    "Error.ReadingSql",
                    ex.Message),
                TranslateBlockForm("MessageBox.Title"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error);
        }
    }

    #endregion

    #region Block tables
    /// <summary>
    /// Makes the selected grid row the current block table, shows its geometry, reads its schema
    /// and rebuilds the field combos and SQL helpers from it. The whole body runs with _trabajando
    /// set so that combo changes it causes don't start another reload. The finally block always
    /// clears the flag, the status text and the wait cursor.
    /// </summary>
    private void leer_blktabla_info()
    {
        if (_trabajando || CurrentDepositInfo is null || DGW1.SelectedRows.Count == 0)
            return;

        int selectedIndex = DGW1.SelectedRows[0].Index;

        if (selectedIndex < 0 || selectedIndex >= list_DB_BLKs.Count)
            return;

        _trabajando = true;

        try
        {
            CurrentDbBlkInfo = list_DB_BLKs[selectedIndex];

            Cursor = Cursors.WaitCursor;
            estado.Text = TranslateBlockForm("Status.ReadingDatabaseInformation");

            BlockInfo blkInfo =
                BlkTablesService.ReadBlockInformation(CurrentDbBlkInfo);

            MostrarInformacionBloque(blkInfo);

            using IDatabaseEngine engine =
                DatabaseEngineFactory.Create(CurrentDbBlkInfo);

            // The schema is kept in _currentSchema, which both the field combos and
            // PopulateSqlChangeFields use.
            List<DbColumnInfo> schema =
                engine.GetTableSchema(
                    CurrentDbBlkInfo.NombreTablaBlks);

            _currentSchema = schema;
            // The field definitions are built here from the schema just read.
            RefreshModelFieldsSummary(blkInfo, CrearDefinicionCampos(CurrentDbBlkInfo, blkInfo, schema));
            PopulateSqlChangeFields();

            // DataSource is cleared before setting the members and rebinding, so the new schema
            // list is bound from scratch.
            campossel.DataSource = null;
            campossel.DisplayMember = "Name";
            campossel.ValueMember = "Name";
            campossel.DataSource = _currentSchema;

            if (campossel.Items.Count > 0)
            {
                campossel.SelectedIndex = 0;
            }

            camposcol.Items.Clear();
            camposcol.SelectedIndex = -1;
            camposcol.Text = string.Empty;

            // The id and grid index columns are left out of the color field choices, matched
            // without case; the import reads idx, idy and idz by itself.
            foreach (DbColumnInfo col in _currentSchema)
            {
                if (!col.Name.Equals("id", StringComparison.OrdinalIgnoreCase) &&
                    !col.Name.Equals("idx", StringComparison.OrdinalIgnoreCase) &&
                    !col.Name.Equals("idy", StringComparison.OrdinalIgnoreCase) &&
                    !col.Name.Equals("idz", StringComparison.OrdinalIgnoreCase))
                {
                    camposcol.Items.Add(col.Name);
                }
            }

            // Both combos end with no selection, whatever was picked just above.
            campossel.SelectedIndex = -1;
            camposcol.SelectedIndex = -1;

            (string sepIni, string sepFin, string sepTxt) =
                ObtenerSeparadores(CurrentDbBlkInfo);

            // Kept in form fields so later SQL text for this table uses the right quoting.
            sepacampos_ini = sepIni;
            sepacampos_fin = sepFin;
            sepatxt = sepTxt;

            RestoreBlockColors();
        }
        finally
        {
            _trabajando = false;
            estado.Text = string.Empty;
            Cursor = Cursors.Default;
        }
    }
    /// <summary>
    /// A column counts as text when its CLR type is string or its SQL type name contains CHAR or
    /// TEXT in any case, such as VARCHAR or LONGTEXT. A null SqlTypeName counts as text only when
    /// the CLR type is string.
    /// </summary>
    private bool EsCampoTexto(DbColumnInfo col)
    {
        return col.DataType == typeof(string) ||
               (col.SqlTypeName?.ToUpper().Contains("CHAR") ?? false) ||
               (col.SqlTypeName?.ToUpper().Contains("TEXT") ?? false);
    }


    private void DGW1_CellContentClick(object sender, DataGridViewCellEventArgs e)
    {

    }

    private void listDeposits_SelectedIndexChanged(object sender, EventArgs e)
    {

    }
    #endregion
}
