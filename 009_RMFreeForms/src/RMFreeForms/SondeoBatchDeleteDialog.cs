/*
 * Shows a checklist of deletion options for the given ids, asks for confirmation, then runs the
 * batch delete and commit inside Work. The click handler reads choices by list position, so the
 * order of keys and the index checks must stay in step.
 */
using System.Drawing;
using System.Windows.Forms;
using RMFreeCore.Models;


namespace RMFreeForms;


/// <summary>
/// Selector y confirmación de borrado tabular.
/// </summary>
public sealed class SondeoBatchDeleteDialog : SondeoBatchForm
{
    private readonly CheckedListBox options = new()
    {
        Dock = DockStyle.Fill,
        CheckOnClick = true,
        BorderStyle = BorderStyle.None,
        HorizontalScrollbar = true
    };
    /// <summary>
    /// The order is significant: each entry's index is the index that GetItemChecked reads in the
    /// click handler.
    /// </summary>
    private readonly string[] keys =
    {
        "DeleteHoles",
        "DeleteLithology",
        "DeleteSamples",
        "DeleteAnalysis",
        "DeleteSurvey",
        "DeleteZones"
    };

    public SondeoBatchDeleteDialog(SondeoDataSourceContext source, IEnumerable<int> ids, bool dark) : base(source, ids, dark, "Delete", true) {
        ClientSize = new Size(980, 570);
        Label h;
        foreach (string key in keys)
            options.Items.Add(T(key));
        body.Controls.Add(options);
        h = Hint("DeleteHint");
        h.Dock = DockStyle.Top;
        body.Controls.Add(h);
        Theme(body);
        apply.Text = T("DeleteForever");
        apply.BackColor = Color.FromArgb(185, 39, 53);
        apply.Click += async (_, _) => {
            // With no snapshot or nothing checked, the handler only reports no changes.
            if (snapshot is null || options.CheckedIndices.Count == 0) {
                status.Text = T("NoChanges");
                return;
            }
            // Button2 (No) is the default, so pressing Enter cancels.
            if (MessageBox.Show(this, T("ConfirmDelete", snapshot.Ids.Count, source.Deposit?.Nombre ?? "", string.Join(", ", options.CheckedItems.Cast<string>())), T("DeleteForever"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) != DialogResult.Yes)
                return;
            await Work(async () => {
                bool holes = options.GetItemChecked(0);
                // Index 3 adds no table name; it only feeds analyticalValuesOnly.
                List<string> types = new();
                if (options.GetItemChecked(1)) types.Add(snapshot.LithologyName);
                if (options.GetItemChecked(2)) types.Add(snapshot.SamplesName);
                if (options.GetItemChecked(4)) types.Add(snapshot.SurveyName);
                if (options.GetItemChecked(5)) types.Add("intersecciones");
                // analyticalValuesOnly is true only when index 3 is checked and indexes 0 and 2
                // are not. For example, checking just index 3 gives true.
                RMFreeCore.Data.Factory.SondeoBatchService.Delete(
                    snapshot,
                    types,
                    wholeHoles: holes,
                    analyticalValuesOnly: !holes &&
                                        !options.GetItemChecked(2) &&
                                        options.GetItemChecked(3));
                // The dialog closes with OK only after Commit completes.
                await Commit();
                DialogResult = DialogResult.OK;
                Close();
            });
        };
        CompleteBatchLayout();
    }
    protected override void Loaded() => status.Text = T("SelectDelete");
}
