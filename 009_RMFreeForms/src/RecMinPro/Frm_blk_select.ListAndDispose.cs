/*
 * Removes an external Access block database, chosen from the grid's context menu, from the
 * in-memory list and the grid, then saves the remaining list; the form's disposal releases its
 * designer components.
 */
using System;
using System.Windows.Forms;
using System.IO;
using RMFreeCore.Localization;
using RMFreeCore.Models;

namespace RecMinPro
{
    public partial class Frm_blk_select : Form
    {
        private void QuitarDeLaListaToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (CurrentDepositInfo == null) return;

            // Stops when no row is current or the row's tag holds no block entry.
            if (!(DGW1.CurrentRow?.Tag is DbBlkInfo blockInfo))
                return;

            string projectBlocksDirectory = NormalizarDirectorio(Path.Combine(CurrentDepositInfo.Directorio, "blks"));
            // Only MDB or MDBFREE entries outside the project's "blks" folder can be removed;
            // paths are normalized and compared ignoring case.
            if (blockInfo.TipoDb is not (BlockDatabaseType.MDB or BlockDatabaseType.MDBFREE) ||
                string.Equals(NormalizarDirectorio(blockInfo.Directorio), projectBlocksDirectory, StringComparison.OrdinalIgnoreCase))
            {
                MessageBox.Show(TranslateBlockForm("ExternalDb.ProjectDatabase"), TranslateBlockForm("MessageBox.Title"));
                return;
            }

            if (MessageBox.Show(
                    LocalizationService.T("FrmBlockSelect", "ExternalDb.ConfirmRemove", blockInfo.NombreDbBlks),
                    TranslateBlockForm("MessageBox.Title"),
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question) != DialogResult.Yes)
                return;

            string directory = NormalizarDirectorio(blockInfo.Directorio);
            // Drops every entry with the same directory and name, so duplicates go too.
            list_DB_BLKs.RemoveAll(db => string.Equals(NormalizarDirectorio(db.Directorio), directory, StringComparison.OrdinalIgnoreCase) &&
                db.NombreDbBlks.Equals(blockInfo.NombreDbBlks, StringComparison.OrdinalIgnoreCase));

            // Walking backwards keeps the indexes of rows not yet visited valid after RemoveAt.
            for (int index = DGW1.Rows.Count - 1; index >= 0; index--)
            {
                if (DGW1.Rows[index].Tag is DbBlkInfo listedBlock && !list_DB_BLKs.Contains(listedBlock))
                    DGW1.Rows.RemoveAt(index);
            }

            // Saving after both removals keeps the stored list in step with the grid.
            GuardarOtrasBasesAccess();
        }

        // Me aseguro de liberar recursos de Windows Forms cuando el formulario se cierre
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
