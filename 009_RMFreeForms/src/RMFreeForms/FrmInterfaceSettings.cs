/*
 * Shows a settings dialog that edits a private copy of interface settings. Changes can be
 * previewed live through an optional callback, and they reach the caller's object only when Accept
 * is clicked. The constructor builds the designer controls and then rebuilds them into a card
 * layout. It registers translatable labels, fills the language list, translates every text, loads
 * the current values and finishes DPI sizing, in that order. The `_loading` flag stops the change
 * handlers while code fills controls. Closing without Accept sends the initial snapshot back
 * through the preview callback. The form listens to the localization service's culture event until
 * it is closed.
 */
namespace RMFreeForms
{
    using QuavaRex.Labels;
    using MelviLor;
    using RMFreeCore.Common;
    using RMFreeCore.Configuration;
    using RMFreeCore.Localization;
    using System.Diagnostics;

    public class FrmInterfaceSettings : Form
    {
        /// <summary>
        /// Combo item that pairs a toolbar size value with its translated caption. ToString shows
        /// the caption followed by the enum's numeric value with a "px" suffix.
        /// </summary>
        private sealed class ToolbarSizeItem
        {
            public ToolbarSizeItem(ToolbarIconSize value, string text)
            {
                Value = value;
                Text = text;
            }
            public ToolbarIconSize Value { get; }
            public string Text { get; }
            public override string ToString() => $"{Text} ({(int)Value} px)";
        }

        /// <summary>
        /// Combo item that carries a culture name but displays only its caption. SelectLanguage
        /// matches items by CultureName.
        /// </summary>
        private sealed class LanguageItem
        {
            public LanguageItem(string cultureName, string text)
            {
                CultureName = cultureName;
                Text = text;
            }
            public string CultureName { get; }
            public string Text { get; }
            public override string ToString() => Text;
        }

        /// <summary>
        /// The caller's settings object. It is written only in btnAccept_Click, through CopyFrom.
        /// </summary>
        private readonly InterfaceSettings _targetSettings;
        /// <summary>
        /// Snapshot taken at construction. It is sent to the preview callback when the dialog
        /// closes without Accept, so the caller can undo earlier previews.
        /// </summary>
        private readonly InterfaceSettings _initialSettings;
        /// <summary>
        /// Every handler writes here, and the theme methods read DarkMode from here. The caller
        /// sees these values only as clones, or after Accept.
        /// </summary>
        private readonly InterfaceSettings _workingSettings;
        /// <summary>
        /// Optional preview callback. ApplyPreview passes it a fresh Clone each time rather than
        /// the working instance.
        /// </summary>
        private readonly Action<InterfaceSettings>? _applyPreview;
        /// <summary>
        /// True while code fills or reselects controls. The change handlers and ApplyPreview return
        /// early so that filling does not write back or fire previews.
        /// </summary>
        private bool _loading;
        /// <summary>
        /// Set by Accept so that OnFormClosing skips sending the initial snapshot.
        /// </summary>
        private bool _accepted;
        /// <summary>
        /// Ensures the initial snapshot is sent at most once, even if closing is raised more than
        /// once.
        /// </summary>
        private bool _restored;
        private System.ComponentModel.IContainer? components;

        /// <summary>
        /// Uses default settings and no preview callback, so ApplyPreview and the close-time
        /// restore do nothing.
        /// </summary>
        public FrmInterfaceSettings()
            : this(new InterfaceSettings(), null)
        {
        }

        public FrmInterfaceSettings(InterfaceSettings settings, Action<InterfaceSettings>? applyPreview)
        {
            // A null settings object is rejected before any clone is taken. The initial and
            // working copies are two separate Clone calls.
            _targetSettings = settings ?? throw new ArgumentNullException(nameof(settings));
            _initialSettings = settings.Clone();
            _workingSettings = settings.Clone();
            _applyPreview = applyPreview;
            // Designer controls must exist before any step below moves, translates or themes them.
            InitializeComponent();
            LocalizationService.CultureChanged += LocalizationService_CultureChanged;
            // The name-font controls get their values before their Changed handler is attached, so
            // this step fires no preview. Its height adjustment does nothing yet because
            // settingsDpiReady is still false.
            InitializeSondeoNameControls();
            // Creates every layout label and registers it in layoutLabels. It must come before
            // ApplyLocalization, which fills those labels by key.
            BuildSettingsLayout();
            LoadAvailableLanguages();
            ApplyLocalization();
            // Loads the radios and selections under `_loading`, then themes the form with the
            // working DarkMode value.
            LoadCurrentSettings();
            // Runs last: it sets settingsDpiReady, and only then does AdjustSettingsPreviewHeight
            // size the window.
            CompleteSettingsDpi();
        }

        /// <summary>
        /// Every text key is looked up under the fixed section "FrmInterfaceSettings".
        /// </summary>
        private string Translate(string key) => LocalizationService.T("FrmInterfaceSettings", key);

        /// <summary>
        /// Runs at construction and again on each culture change. The toolbar items are rebuilt
        /// because their captions are translated.
        /// </summary>
        private void ApplyLocalization()
        {
            Text = Translate("Title");
            // Also translates the recovery folder button and every registered layout label,
            // through LocalizeSettingsLayout.
            LocalizeSondeoNameControls();
            lblToolbarSize.Text = Translate("ToolbarSize");
            lblDarkMode.Text = Translate("DarkMode");
            lblShowActiveInTree.Text = Translate("ShowActiveInTree");
            rbDarkModeNo.Text = Translate("No");
            rbDarkModeYes.Text = Translate("Yes");
            rbShowActiveNo.Text = Translate("No");
            rbShowActiveYes.Text = Translate("Yes");
            lblBackground2D.Text = Translate("Background2D");
            lblBackground3D.Text = Translate("Background3D");
            lblLanguage.Text = Translate("Language");
            btnBackground2D.Text = Translate("ChangeColor");
            btnBackground3D.Text = Translate("ChangeColor");
            btnAccept.Text = Translate("Accept");
            btnCancel.Text = Translate("Cancel");
            ReloadToolbarSizes();
        }

        /// <summary>
        /// The selected size is read before Clear, because clearing the items drops the selection.
        /// SelectToolbarSize restores it by value. The `_loading` guard stops the resulting
        /// SelectedIndexChanged from writing the fallback back into the working settings.
        /// </summary>
        private void ReloadToolbarSizes()
        {
            var selectedSize = _workingSettings.ToolbarSize;
            _loading = true;
            try
            {
                cboToolbarSize.Items.Clear();
                cboToolbarSize.Items.Add(new ToolbarSizeItem(ToolbarIconSize.VerySmall, Translate("Size.VerySmall")));
                cboToolbarSize.Items.Add(new ToolbarSizeItem(ToolbarIconSize.Small, Translate("Size.Small")));
                cboToolbarSize.Items.Add(new ToolbarSizeItem(ToolbarIconSize.Medium, Translate("Size.Medium")));
                cboToolbarSize.Items.Add(new ToolbarSizeItem(ToolbarIconSize.Large, Translate("Size.Large")));
                cboToolbarSize.Items.Add(new ToolbarSizeItem(ToolbarIconSize.VeryLarge, Translate("Size.VeryLarge")));
                SelectToolbarSize(selectedSize);
            }
            finally
            {
                _loading = false;
            }
        }

        /// <summary>
        /// Lists each available culture with its native name, first letter uppercased under that
        /// culture's casing rules. For example, "español" becomes "Español". A null or blank native
        /// name is added unchanged. The stored culture is then reselected under `_loading`.
        /// </summary>
        private void LoadAvailableLanguages()
        {
            var selectedCulture = _workingSettings.CultureName;
            _loading = true;
            try
            {
                cboLanguage.Items.Clear();
                foreach (var culture in LocalizationService.GetAvailableCultures())
                {
                    var nativeName = culture.NativeName;
                    if (!string.IsNullOrWhiteSpace(nativeName))
                    {
                        var first = char.ToUpper(nativeName[0], culture);
                        nativeName = first.ToString() + nativeName.Substring(1);
                    }
                    cboLanguage.Items.Add(new LanguageItem(culture.Name, nativeName!));
                }
                SelectLanguage(selectedCulture);
            }
            finally
            {
                _loading = false;
            }
        }

        /// <summary>
        /// Both radios of each pair are set explicitly, so exactly one of each pair is checked.
        /// ApplyFormTheme runs inside the guarded block, so nothing it triggers sends a preview.
        /// </summary>
        private void LoadCurrentSettings()
        {
            _loading = true;
            try
            {
                SelectToolbarSize(_workingSettings.ToolbarSize);
                rbDarkModeYes.Checked = _workingSettings.DarkMode;
                rbDarkModeNo.Checked = !_workingSettings.DarkMode;
                rbShowActiveYes.Checked = _workingSettings.ShowActiveInTree;
                rbShowActiveNo.Checked = !_workingSettings.ShowActiveInTree;
                SelectLanguage(_workingSettings.CultureName);
                ApplyFormTheme();
            }
            finally
            {
                _loading = false;
            }
        }

        /// <summary>
        /// Linear search by value. If no item matches, the first item is selected. If the list is
        /// empty, the selection is left as it is.
        /// </summary>
        private void SelectToolbarSize(ToolbarIconSize size)
        {
            for (int i = 0; i < cboToolbarSize.Items.Count; i++)
            {
                if (cboToolbarSize.Items[i] is ToolbarSizeItem item && item.Value == size)
                {
                    cboToolbarSize.SelectedIndex = i;
                    return;
                }
            }
            if (cboToolbarSize.Items.Count > 0)
                cboToolbarSize.SelectedIndex = 0;
        }

        /// <summary>
        /// Matches culture names with case-insensitive ordinal comparison, so "ES-es" selects an
        /// "es-ES" item. If no item matches, the first language is selected.
        /// </summary>
        private void SelectLanguage(string cultureName)
        {
            for (int i = 0; i < cboLanguage.Items.Count; i++)
            {
                if (cboLanguage.Items[i] is LanguageItem item &&
                    string.Equals(item.CultureName, cultureName, StringComparison.OrdinalIgnoreCase))
                {
                    cboLanguage.SelectedIndex = i;
                    return;
                }
            }
            if (cboLanguage.Items.Count > 0)
                cboLanguage.SelectedIndex = 0;
        }

        /// <summary>
        /// The swatch panels show the stored packed ARGB integers directly, alpha included.
        /// </summary>
        private void UpdateColorPreviews()
        {
            pnlBackground2D.BackColor = Color.FromArgb(_workingSettings.View2DBackgroundArgb);
            pnlBackground3D.BackColor = Color.FromArgb(_workingSettings.View3DBackgroundArgb);
        }

        /// <summary>
        /// Does nothing while controls are being filled or when no callback was given. Otherwise
        /// the callback receives a clone of the working settings.
        /// </summary>
        private void ApplyPreview()
        {
            if (_loading)
                return;

            _applyPreview?.Invoke(_workingSettings.Clone());
        }

        private void cboToolbarSize_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The type pattern also covers a null SelectedItem, for example right after
            // Items.Clear.
            if (_loading || cboToolbarSize.SelectedItem is not ToolbarSizeItem item)
                return;

            _workingSettings.ToolbarSize = item.Value;
            ApplyPreview();
        }

        /// <summary>
        /// Both radios of the pair raise this event during a switch. The guard skips any moment
        /// when neither is checked. Each run derives the value from the Yes radio alone, so
        /// repeated runs give the same setting.
        /// </summary>
        private void rbDarkMode_CheckedChanged(object sender, EventArgs e)
        {
            if (_loading || (!rbDarkModeNo.Checked && !rbDarkModeYes.Checked))
                return;

            _workingSettings.DarkMode = rbDarkModeYes.Checked;
            // The dialog rethemes itself at once, before the preview reaches the caller.
            ApplyFormTheme();
            ApplyPreview();
        }

        /// <summary>
        /// Paints the two pairs of toggle radios: checked ones get the fixed selected colour, and
        /// unchecked ones get dark or light greys. ApplySettingsLayoutTheme later restyles the same
        /// buttons with the accent palette.
        /// </summary>
        private void UpdateBooleanSelectorStyles()
        {
            var selectedBack = Color.FromArgb(0, 120, 215);
            var unselectedBack = _workingSettings.DarkMode ? Color.FromArgb(60, 60, 60) : Color.FromArgb(238, 238, 238);
            var unselectedFore = _workingSettings.DarkMode ? Color.White : Color.Black;
            var borderColor = _workingSettings.DarkMode ? Color.FromArgb(110, 110, 110) : Color.FromArgb(180, 180, 180);
            SetBooleanButtonStyle(rbDarkModeNo, rbDarkModeNo.Checked, selectedBack, unselectedBack, unselectedFore, borderColor);
            SetBooleanButtonStyle(rbDarkModeYes, rbDarkModeYes.Checked, selectedBack, unselectedBack, unselectedFore, borderColor);
            SetBooleanButtonStyle(rbShowActiveNo, rbShowActiveNo.Checked, selectedBack, unselectedBack, unselectedFore, borderColor);
            SetBooleanButtonStyle(rbShowActiveYes, rbShowActiveYes.Checked, selectedBack, unselectedBack, unselectedFore, borderColor);
        }

        /// <summary>
        /// A selected button's border takes its background colour, so the border disappears. Its
        /// text is drawn in a fixed dark colour whatever the mode.
        /// </summary>
        private static void SetBooleanButtonStyle(RadioButton button, bool selected, Color selectedBack, Color unselectedBack, Color unselectedFore, Color borderColor)
        {
            button.BackColor = selected ? selectedBack : unselectedBack;
            button.ForeColor = selected ? Color.FromArgb(31, 31, 31) : unselectedFore;
            button.FlatAppearance.BorderColor = selected ? selectedBack : borderColor;
            button.FlatAppearance.BorderSize = 1;
        }

        private void rbShowActive_CheckedChanged(object sender, EventArgs e)
        {
            if (_loading || (!rbShowActiveNo.Checked && !rbShowActiveYes.Checked))
                return;

            _workingSettings.ShowActiveInTree = rbShowActiveYes.Checked;
            // The form is rethemed so that the toggle button styles follow the new checked state.
            ApplyFormTheme();
            ApplyPreview();
        }

        private void btnBackground2D_Click(object sender, EventArgs e)
        {
            // The dialog is seeded with the stored 2D colour. Cancelling leaves both the settings
            // and the preview untouched. On OK, ToArgb stores the chosen colour as a packed
            // integer.
            using var dialog = new ColorDialog();
            dialog.FullOpen = true;
            dialog.Color = Color.FromArgb(_workingSettings.View2DBackgroundArgb);
            if (dialog.ShowDialog(this) != DialogResult.OK)
                return;

            _workingSettings.View2DBackgroundArgb = dialog.Color.ToArgb();
            UpdateColorPreviews();
            ApplyPreview();
        }

        private void btnBackground3D_Click(object sender, EventArgs e)
        {
            // Same flow as the 2D button, applied to the 3D background value.
            using var dialog = new ColorDialog();
            dialog.FullOpen = true;
            dialog.Color = Color.FromArgb(_workingSettings.View3DBackgroundArgb);
            if (dialog.ShowDialog(this) != DialogResult.OK)
                return;

            _workingSettings.View3DBackgroundArgb = dialog.Color.ToArgb();
            UpdateColorPreviews();
            ApplyPreview();
        }

        /// <summary>
        /// Only the working copy and the preview change here. The dialog's own texts change only
        /// when ApplyLocalization runs from the CultureChanged handler.
        /// </summary>
        private void cboLanguage_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (_loading || cboLanguage.SelectedItem is not LanguageItem item)
                return;

            _workingSettings.CultureName = item.CultureName;
            ApplyPreview();
        }

        private void btnAccept_Click(object sender, EventArgs e)
        {
            // Copies into the caller's object before `_accepted` is set. OnFormClosing, raised by
            // Close, then skips the restore, so the accepted values are not rolled back in the
            // preview.
            _targetSettings.CopyFrom(_workingSettings);
            _accepted = true;
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Closing without Accept makes OnFormClosing send the initial snapshot. The same path
            // runs for Esc, through CancelButton, and for the title-bar close.
            DialogResult = DialogResult.Cancel;
            Close();
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // Restores the preview only when the dialog was not accepted and has not already been
            // restored. The flag is set before the callback runs.
            if (!_accepted && !_restored)
            {
                _restored = true;
                _applyPreview?.Invoke(_initialSettings.Clone());
            }
            base.OnFormClosing(e);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // Unsubscribes from the type-level event so the service no longer holds this form or
            // calls into it after close.
            LocalizationService.CultureChanged -= LocalizationService_CultureChanged;
            base.OnFormClosed(e);
        }

        private void LocalizationService_CultureChanged(object? sender, EventArgs e)
        {
            // The event can arrive after disposal, and touching disposed controls would throw.
            if (IsDisposed)
                return;

            void UpdateLocalizationAndTheme()
            {
                ApplyLocalization();
                ApplyFormTheme();
            }

            // When the event is raised off the UI thread, the update is queued to the form's
            // thread with BeginInvoke and this call returns at once.
            if (InvokeRequired)
            {
                BeginInvoke(UpdateLocalizationAndTheme);
                return;
            }

            UpdateLocalizationAndTheme();
        }

        /// <summary>
        /// Applies a basic dark or light palette first, then the style passes.
        /// RecMinFormStyle.Apply and ApplySettingsLayoutTheme repaint the control tree with the
        /// card palette, so their colours are the ones left on every control they reach.
        /// UpdateColorPreviews runs again after them so the swatches end with the stored colours.
        /// Invalidate(true) repaints the children too.
        /// </summary>
        private void ApplyFormTheme()
        {
            var dark = _workingSettings.DarkMode;
            var formBack = dark ? Color.FromArgb(32, 32, 32) : SystemColors.Control;
            var inputBack = dark ? Color.FromArgb(50, 50, 50) : SystemColors.Window;
            var buttonBack = dark ? Color.FromArgb(55, 55, 55) : SystemColors.Control;
            var fore = dark ? Color.FromArgb(235, 235, 235) : SystemColors.ControlText;
            var borderColor = dark ? Color.FromArgb(100, 100, 100) : SystemColors.ControlDark;

            ThemeSondeoNameControls(formBack, inputBack, fore);

            BackColor = formBack;
            ForeColor = fore;

            tableMain.BackColor = formBack;
            flowDarkMode.BackColor = formBack;
            flowShowActiveInTree.BackColor = formBack;
            flowBackground2D.BackColor = formBack;
            flowBackground3D.BackColor = formBack;
            panelButtons.BackColor = formBack;

            ApplyLabelTheme(lblToolbarSize, formBack, fore);
            ApplyLabelTheme(lblDarkMode, formBack, fore);
            ApplyLabelTheme(lblShowActiveInTree, formBack, fore);
            ApplyLabelTheme(lblBackground2D, formBack, fore);
            ApplyLabelTheme(lblBackground3D, formBack, fore);
            ApplyLabelTheme(lblLanguage, formBack, fore);

            ApplyComboBoxTheme(cboToolbarSize, dark, inputBack, fore);
            ApplyComboBoxTheme(cboLanguage, dark, inputBack, fore);
            ApplyButtonTheme(btnBackground2D, dark, buttonBack, fore, borderColor);
            ApplyButtonTheme(btnBackground3D, dark, buttonBack, fore, borderColor);
            ApplyButtonTheme(btnAccept, dark, buttonBack, fore, borderColor);
            ApplyButtonTheme(btnCancel, dark, buttonBack, fore, borderColor);

            UpdateColorPreviews();
            UpdateBooleanSelectorStyles();
            RecMinFormStyle.Apply(this, dark);
            ApplySettingsLayoutTheme(dark);
            UpdateColorPreviews();
            Invalidate(true);
        }

        private static void ApplyLabelTheme(Label label, Color background, Color foreground)
        {
            label.BackColor = background;
            label.ForeColor = foreground;
        }

        private static void ApplyComboBoxTheme(ComboBox comboBox, bool dark, Color background, Color foreground)
        {
            comboBox.BackColor = background;
            comboBox.ForeColor = foreground;
            comboBox.FlatStyle = dark ? FlatStyle.Flat : FlatStyle.Standard;
        }

        private static void ApplyButtonTheme(Button button, bool dark, Color background, Color foreground, Color border)
        {
            // In light mode the system draws the button and its FlatAppearance is left untouched.
            // In dark mode a flat style with explicit border and hover colours is used.
            button.UseVisualStyleBackColor = !dark;
            button.FlatStyle = dark ? FlatStyle.Flat : FlatStyle.Standard;
            button.BackColor = background;
            button.ForeColor = foreground;
            if (dark)
            {
                button.FlatAppearance.BorderColor = border;
                button.FlatAppearance.BorderSize = 1;
                button.FlatAppearance.MouseOverBackColor = Color.FromArgb(70, 70, 70);
                button.FlatAppearance.MouseDownBackColor = Color.FromArgb(85, 85, 85);
            }
        }

        protected override void Dispose(bool disposing)
        {
            // Disposes the designer component container only when disposing explicitly and when it
            // exists.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Builds the designer's original seven-row, two-column grid with default texts.
        /// BuildSettingsLayout later dismantles that grid and reuses these controls, and
        /// ApplyLocalization replaces the texts.
        /// </summary>
        private void InitializeComponent()
        {
            tableMain = new TableLayoutPanel();
            flowShowActiveInTree = new FlowLayoutPanel();
            rbShowActiveNo = new RadioButton();
            rbShowActiveYes = new RadioButton();
            lblDarkMode = new Label();
            lblToolbarSize = new Label();
            cboToolbarSize = new ComboBox();
            lblBackground2D = new Label();
            flowBackground2D = new FlowLayoutPanel();
            pnlBackground2D = new Panel();
            btnBackground2D = new Button();
            lblBackground3D = new Label();
            flowBackground3D = new FlowLayoutPanel();
            pnlBackground3D = new Panel();
            btnBackground3D = new Button();
            lblLanguage = new Label();
            cboLanguage = new ComboBox();
            lblShowActiveInTree = new Label();
            flowDarkMode = new FlowLayoutPanel();
            rbDarkModeNo = new RadioButton();
            rbDarkModeYes = new RadioButton();
            panelButtons = new FlowLayoutPanel();
            btnCancel = new Button();
            btnAccept = new Button();
            tableMain.SuspendLayout();
            flowShowActiveInTree.SuspendLayout();
            flowBackground2D.SuspendLayout();
            flowBackground3D.SuspendLayout();
            flowDarkMode.SuspendLayout();
            panelButtons.SuspendLayout();
            SuspendLayout();
            // 
            // tableMain
            // 
            tableMain.ColumnCount = 2;
            tableMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 46.0648155F));
            tableMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 53.9351845F));
            tableMain.Controls.Add(flowShowActiveInTree, 1, 2);
            tableMain.Controls.Add(lblDarkMode, 0, 1);
            tableMain.Controls.Add(lblToolbarSize, 0, 0);
            tableMain.Controls.Add(cboToolbarSize, 1, 0);
            tableMain.Controls.Add(lblBackground2D, 0, 3);
            tableMain.Controls.Add(flowBackground2D, 1, 3);
            tableMain.Controls.Add(lblBackground3D, 0, 4);
            tableMain.Controls.Add(flowBackground3D, 1, 4);
            tableMain.Controls.Add(lblLanguage, 0, 5);
            tableMain.Controls.Add(cboLanguage, 1, 5);
            tableMain.Controls.Add(lblShowActiveInTree, 0, 2);
            tableMain.Controls.Add(flowDarkMode, 1, 1);
            tableMain.Controls.Add(panelButtons, 1, 6);
            tableMain.Dock = DockStyle.Fill;
            tableMain.Location = new Point(14, 14);
            tableMain.Name = "tableMain";
            tableMain.RowCount = 7;
            tableMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 36F));
            tableMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 36F));
            tableMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 36F));
            tableMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 40F));
            tableMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 40F));
            tableMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 36F));
            tableMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 36F));
            tableMain.Size = new Size(432, 260);
            tableMain.TabIndex = 0;
            // 
            // flowShowActiveInTree
            // 
            flowShowActiveInTree.Controls.Add(rbShowActiveNo);
            flowShowActiveInTree.Controls.Add(rbShowActiveYes);
            flowShowActiveInTree.Dock = DockStyle.Fill;
            flowShowActiveInTree.Location = new Point(202, 75);
            flowShowActiveInTree.Name = "flowShowActiveInTree";
            flowShowActiveInTree.Size = new Size(227, 30);
            flowShowActiveInTree.TabIndex = 12;
            // 
            // rbShowActiveNo
            // 
            rbShowActiveNo.Appearance = Appearance.Button;
            rbShowActiveNo.FlatStyle = FlatStyle.Flat;
            rbShowActiveNo.Location = new Point(0, 0);
            rbShowActiveNo.Margin = new Padding(0);
            rbShowActiveNo.Name = "rbShowActiveNo";
            rbShowActiveNo.Size = new Size(40, 25);
            rbShowActiveNo.TabIndex = 2;
            rbShowActiveNo.TabStop = true;
            rbShowActiveNo.Text = "No";
            rbShowActiveNo.TextAlign = ContentAlignment.MiddleCenter;
            rbShowActiveNo.UseVisualStyleBackColor = false;
            rbShowActiveNo.CheckedChanged += rbShowActive_CheckedChanged;
            // 
            // rbShowActiveYes
            // 
            rbShowActiveYes.Appearance = Appearance.Button;
            rbShowActiveYes.FlatStyle = FlatStyle.Flat;
            rbShowActiveYes.Location = new Point(40, 0);
            rbShowActiveYes.Margin = new Padding(0);
            rbShowActiveYes.Name = "rbShowActiveYes";
            rbShowActiveYes.Size = new Size(40, 25);
            rbShowActiveYes.TabIndex = 3;
            rbShowActiveYes.TabStop = true;
            rbShowActiveYes.Text = "Si";
            rbShowActiveYes.TextAlign = ContentAlignment.MiddleCenter;
            rbShowActiveYes.UseVisualStyleBackColor = false;
            rbShowActiveYes.CheckedChanged += rbShowActive_CheckedChanged;
            // 
            // lblDarkMode
            // 
            lblDarkMode.Anchor = AnchorStyles.Left;
            lblDarkMode.AutoSize = true;
            lblDarkMode.Location = new Point(3, 46);
            lblDarkMode.Name = "lblDarkMode";
            lblDarkMode.Size = new Size(78, 15);
            lblDarkMode.TabIndex = 9;
            lblDarkMode.Text = "Modo oscuro";
            // 
            // lblToolbarSize
            // 
            lblToolbarSize.Anchor = AnchorStyles.Left;
            lblToolbarSize.AutoSize = true;
            lblToolbarSize.Location = new Point(3, 10);
            lblToolbarSize.Name = "lblToolbarSize";
            lblToolbarSize.Size = new Size(104, 15);
            lblToolbarSize.TabIndex = 0;
            lblToolbarSize.Text = "Tamaño de iconos";
            // 
            // cboToolbarSize
            // 
            cboToolbarSize.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            cboToolbarSize.DropDownStyle = ComboBoxStyle.DropDownList;
            cboToolbarSize.FormattingEnabled = true;
            cboToolbarSize.Location = new Point(202, 6);
            cboToolbarSize.Name = "cboToolbarSize";
            cboToolbarSize.Size = new Size(227, 23);
            cboToolbarSize.TabIndex = 1;
            cboToolbarSize.SelectedIndexChanged += cboToolbarSize_SelectedIndexChanged;
            // 
            // lblBackground2D
            // 
            lblBackground2D.Anchor = AnchorStyles.Left;
            lblBackground2D.AutoSize = true;
            lblBackground2D.Location = new Point(3, 120);
            lblBackground2D.Name = "lblBackground2D";
            lblBackground2D.Size = new Size(106, 15);
            lblBackground2D.TabIndex = 3;
            lblBackground2D.Text = "Fondo de vistas 2D";
            // 
            // flowBackground2D
            // 
            flowBackground2D.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            flowBackground2D.AutoSize = true;
            flowBackground2D.Controls.Add(pnlBackground2D);
            flowBackground2D.Controls.Add(btnBackground2D);
            flowBackground2D.Location = new Point(199, 110);
            flowBackground2D.Margin = new Padding(0);
            flowBackground2D.Name = "flowBackground2D";
            flowBackground2D.Size = new Size(233, 36);
            flowBackground2D.TabIndex = 4;
            flowBackground2D.WrapContents = false;
            // 
            // pnlBackground2D
            // 
            pnlBackground2D.BorderStyle = BorderStyle.FixedSingle;
            pnlBackground2D.Location = new Point(3, 5);
            pnlBackground2D.Margin = new Padding(3, 5, 8, 3);
            pnlBackground2D.Name = "pnlBackground2D";
            pnlBackground2D.Size = new Size(42, 28);
            pnlBackground2D.TabIndex = 0;
            // 
            // btnBackground2D
            // 
            btnBackground2D.AutoSize = true;
            btnBackground2D.Location = new Point(56, 3);
            btnBackground2D.Name = "btnBackground2D";
            btnBackground2D.Size = new Size(90, 29);
            btnBackground2D.TabIndex = 1;
            btnBackground2D.Text = "Cambiar...";
            btnBackground2D.UseVisualStyleBackColor = true;
            btnBackground2D.Click += btnBackground2D_Click;
            // 
            // lblBackground3D
            // 
            lblBackground3D.Anchor = AnchorStyles.Left;
            lblBackground3D.AutoSize = true;
            lblBackground3D.Location = new Point(3, 160);
            lblBackground3D.Name = "lblBackground3D";
            lblBackground3D.Size = new Size(101, 15);
            lblBackground3D.TabIndex = 5;
            lblBackground3D.Text = "Fondo de vista 3D";
            // 
            // flowBackground3D
            // 
            flowBackground3D.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            flowBackground3D.AutoSize = true;
            flowBackground3D.Controls.Add(pnlBackground3D);
            flowBackground3D.Controls.Add(btnBackground3D);
            flowBackground3D.Location = new Point(199, 150);
            flowBackground3D.Margin = new Padding(0);
            flowBackground3D.Name = "flowBackground3D";
            flowBackground3D.Size = new Size(233, 36);
            flowBackground3D.TabIndex = 6;
            flowBackground3D.WrapContents = false;
            // 
            // pnlBackground3D
            // 
            pnlBackground3D.BorderStyle = BorderStyle.FixedSingle;
            pnlBackground3D.Location = new Point(3, 5);
            pnlBackground3D.Margin = new Padding(3, 5, 8, 3);
            pnlBackground3D.Name = "pnlBackground3D";
            pnlBackground3D.Size = new Size(42, 28);
            pnlBackground3D.TabIndex = 0;
            // 
            // btnBackground3D
            // 
            btnBackground3D.AutoSize = true;
            btnBackground3D.Location = new Point(56, 3);
            btnBackground3D.Name = "btnBackground3D";
            btnBackground3D.Size = new Size(90, 29);
            btnBackground3D.TabIndex = 1;
            btnBackground3D.Text = "Cambiar...";
            btnBackground3D.UseVisualStyleBackColor = true;
            btnBackground3D.Click += btnBackground3D_Click;
            // 
            // lblLanguage
            // 
            lblLanguage.Anchor = AnchorStyles.Left;
            lblLanguage.AutoSize = true;
            lblLanguage.Location = new Point(3, 198);
            lblLanguage.Name = "lblLanguage";
            lblLanguage.Size = new Size(44, 15);
            lblLanguage.TabIndex = 7;
            lblLanguage.Text = "Idioma";
            // 
            // cboLanguage
            // 
            cboLanguage.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            cboLanguage.DropDownStyle = ComboBoxStyle.DropDownList;
            cboLanguage.FormattingEnabled = true;
            cboLanguage.Location = new Point(202, 194);
            cboLanguage.Name = "cboLanguage";
            cboLanguage.Size = new Size(227, 23);
            cboLanguage.TabIndex = 8;
            cboLanguage.SelectedIndexChanged += cboLanguage_SelectedIndexChanged;
            // 
            // lblShowActiveInTree
            // 
            lblShowActiveInTree.Anchor = AnchorStyles.Left;
            lblShowActiveInTree.AutoSize = true;
            lblShowActiveInTree.Location = new Point(3, 82);
            lblShowActiveInTree.Name = "lblShowActiveInTree";
            lblShowActiveInTree.Size = new Size(151, 15);
            lblShowActiveInTree.TabIndex = 10;
            lblShowActiveInTree.Text = "Ver activo/inactivo en arbol";
            // 
            // flowDarkMode
            // 
            flowDarkMode.Controls.Add(rbDarkModeNo);
            flowDarkMode.Controls.Add(rbDarkModeYes);
            flowDarkMode.Dock = DockStyle.Fill;
            flowDarkMode.Location = new Point(202, 39);
            flowDarkMode.Name = "flowDarkMode";
            flowDarkMode.Size = new Size(227, 30);
            flowDarkMode.TabIndex = 11;
            // 
            // rbDarkModeNo
            // 
            rbDarkModeNo.Appearance = Appearance.Button;
            rbDarkModeNo.FlatStyle = FlatStyle.Flat;
            rbDarkModeNo.Location = new Point(0, 0);
            rbDarkModeNo.Margin = new Padding(0);
            rbDarkModeNo.Name = "rbDarkModeNo";
            rbDarkModeNo.Size = new Size(40, 25);
            rbDarkModeNo.TabIndex = 0;
            rbDarkModeNo.TabStop = true;
            rbDarkModeNo.Text = "No";
            rbDarkModeNo.TextAlign = ContentAlignment.MiddleCenter;
            rbDarkModeNo.UseVisualStyleBackColor = false;
            rbDarkModeNo.CheckedChanged += rbDarkMode_CheckedChanged;
            // 
            // rbDarkModeYes
            // 
            rbDarkModeYes.Appearance = Appearance.Button;
            rbDarkModeYes.FlatStyle = FlatStyle.Flat;
            rbDarkModeYes.Location = new Point(40, 0);
            rbDarkModeYes.Margin = new Padding(0);
            rbDarkModeYes.Name = "rbDarkModeYes";
            rbDarkModeYes.Size = new Size(40, 25);
            rbDarkModeYes.TabIndex = 1;
            rbDarkModeYes.TabStop = true;
            rbDarkModeYes.Text = "Si";
            rbDarkModeYes.TextAlign = ContentAlignment.MiddleCenter;
            rbDarkModeYes.UseVisualStyleBackColor = false;
            rbDarkModeYes.CheckedChanged += rbDarkMode_CheckedChanged;
            // 
            // panelButtons
            // 
            panelButtons.Controls.Add(btnCancel);
            panelButtons.Controls.Add(btnAccept);
            panelButtons.Dock = DockStyle.Fill;
            panelButtons.Location = new Point(202, 227);
            panelButtons.Name = "panelButtons";
            panelButtons.Size = new Size(227, 30);
            panelButtons.TabIndex = 14;
            // 
            // btnCancel
            // 
            btnCancel.Location = new Point(3, 3);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 23);
            btnCancel.TabIndex = 13;
            btnCancel.Text = "Cancelar";
            btnCancel.UseVisualStyleBackColor = true;
            btnCancel.Click += btnCancel_Click;
            // 
            // btnAccept
            // 
            btnAccept.Location = new Point(84, 3);
            btnAccept.Name = "btnAccept";
            btnAccept.Size = new Size(75, 23);
            btnAccept.TabIndex = 14;
            btnAccept.Text = "Aceptar";
            btnAccept.UseVisualStyleBackColor = true;
            btnAccept.Click += btnAccept_Click;
            // 
            // FrmInterfaceSettings
            // 
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            ClientSize = new Size(460, 288);
            Controls.Add(tableMain);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FrmInterfaceSettings";
            Padding = new Padding(14);
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "Configuración de interfaz";
            tableMain.ResumeLayout(false);
            tableMain.PerformLayout();
            flowShowActiveInTree.ResumeLayout(false);
            flowBackground2D.ResumeLayout(false);
            flowBackground2D.PerformLayout();
            flowBackground3D.ResumeLayout(false);
            flowBackground3D.PerformLayout();
            flowDarkMode.ResumeLayout(false);
            panelButtons.ResumeLayout(false);
            ResumeLayout(false);

        }

        #endregion
        /// <summary>
        /// The designer controls are declared nullable. The code dereferences them with "!" because
        /// InitializeComponent assigns all of them during construction.
        /// </summary>
        private TableLayoutPanel? tableMain;
        private Label? lblToolbarSize;
        private ComboBox? cboToolbarSize;
        private Label? lblBackground2D;
        private FlowLayoutPanel? flowBackground2D;
        private Panel? pnlBackground2D;
        private Button? btnBackground2D;
        private Label? lblBackground3D;
        private FlowLayoutPanel? flowBackground3D;
        private Panel? pnlBackground3D;
        private Button? btnBackground3D;
        private Label? lblLanguage;
        private ComboBox? cboLanguage;
        private Label? lblDarkMode;
        private Label? lblShowActiveInTree;
        private FlowLayoutPanel? flowShowActiveInTree;
        private RadioButton? rbShowActiveNo;
        private RadioButton? rbShowActiveYes;
        private FlowLayoutPanel? flowDarkMode;
        private RadioButton? rbDarkModeNo;
        private RadioButton? rbDarkModeYes;
        private FlowLayoutPanel? panelButtons;
        private Button? btnCancel;
        private Button? btnAccept;
        /// <summary>
        /// Created in BuildSettingsLayout. AdjustSettingsPreviewHeight does nothing while it is
        /// null.
        /// </summary>
        private Panel? previewSurface;
        /// <summary>
        /// False until CompleteSettingsDpi runs. Earlier calls to AdjustSettingsPreviewHeight
        /// return without resizing.
        /// </summary>
        private bool settingsDpiReady;
        /// <summary>
        /// Maps a translation key to the label that shows it. Dictionary.Add throws on a repeated
        /// key, so each key may be passed to LayoutLabel only once.
        /// </summary>
        private readonly Dictionary<string, Label> layoutLabels = [];
        /// <summary>
        /// Every card made by Card is kept here so the theme can set its border colour.
        /// </summary>
        private readonly List<SettingsCard> settingsCards = [];

        /// <summary>
        /// Rebuilds the form as a single column of four fixed-height rows: a header, the General
        /// and Views cards side by side, the names card, and the recovery card. That column is
        /// docked to the top of a scrolling panel. A fixed 52-pixel footer row below it holds the
        /// hint and the buttons, so they stay visible while the content scrolls. Auto-scaling is
        /// turned off here, and the pixel values below are in 96-DPI units.
        /// </summary>
        private void BuildSettingsLayout()
        {
            SuspendLayout();
            AutoScaleMode = AutoScaleMode.None;
            Font = new Font("Segoe UI", 9.5F);
            ClientSize = new Size(760, 560);
            Padding = new Padding(20);

            tableMain!.SuspendLayout();
            tableMain.Controls.Clear();
            tableMain.RowStyles.Clear();
            tableMain.ColumnStyles.Clear();
            tableMain.ColumnCount = 1;
            tableMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            tableMain.RowCount = 5;
            // Row heights are 64, 220, 188 and 190. AdjustSettingsPreviewHeight later overwrites
            // the height of row 2, the names card, to fit the preview font.
            foreach (var height in new[] { 64, 220, 188, 190 })
                tableMain.RowStyles.Add(new RowStyle(SizeType.Absolute, height));
            tableMain.RowCount = 4;

            var header = Table(1);
            header.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            header.RowCount = 2;
            header.RowStyles.Add(new RowStyle(SizeType.Absolute, 36));
            header.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            header.Controls.Add(LayoutLabel("LayoutTitle", 20F, true), 0, 0);
            header.Controls.Add(LayoutLabel("LayoutSubtitle", 9.5F), 0, 1);
            tableMain.Controls.Add(header, 0, 0);

            var columns = Table(2);
            columns.RowCount = 1;
            columns.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            columns.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50));
            columns.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50));

            var generalCard = Card("SectionGeneral", out var generalBody);
            // The 6-pixel inner margins of the two cards together leave a 12-pixel gap between the
            // columns.
            generalCard.Margin = new Padding(0, 0, 6, 12);
            // Adding a designer control to a card body moves it out of the cleared tableMain. Row
            // also docks and anchors it.
            Row(generalBody, 0, lblLanguage!, cboLanguage!);
            Row(generalBody, 1, lblToolbarSize!, cboToolbarSize!);
            Row(generalBody, 2, lblDarkMode!, flowDarkMode!);
            Row(generalBody, 3, lblShowActiveInTree!, flowShowActiveInTree!);

            var viewsCard = Card("SectionViews", out var viewsBody);
            viewsCard.Margin = new Padding(6, 0, 0, 12);
            Row(viewsBody, 0, lblBackground2D!, flowBackground2D!);
            Row(viewsBody, 1, lblBackground3D!, flowBackground3D!);
            // A third row set to 100% takes the leftover height for a hint that spans both
            // columns.
            viewsBody.RowCount = 3;
            viewsBody.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            var hint = LayoutLabel("ViewsHint");
            hint.Padding = new Padding(0, 6, 0, 0);
            viewsBody.Controls.Add(hint, 0, 2);
            viewsBody.SetColumnSpan(hint, 2);

            columns.Controls.Add(generalCard, 0, 0);
            columns.Controls.Add(viewsCard, 1, 0);
            tableMain.Controls.Add(columns, 0, 1);

            // The toggle panels are fixed at 108 pixels wide, which fits two 52-pixel radio
            // buttons with 4 pixels to spare.
            foreach (var panel in new[] { flowDarkMode!, flowShowActiveInTree! })
            {
                panel.AutoSize = false;
                panel.Size = new Size(108, 30);
                panel.WrapContents = false;
                // The loop casts every child to RadioButton, since these panels hold only the two
                // radios.
                foreach (RadioButton r in panel.Controls)
                {
                    r.Size = new Size(52, 29);
                    r.Margin = Padding.Empty;
                    r.Font = Font;
                }
            }

            foreach (var panel in new[] { flowBackground2D!, flowBackground3D! })
            {
                panel.AutoSize = false;
                panel.Height = 32;
                panel.WrapContents = false;
                panel.Margin = Padding.Empty;
            }

            foreach (var panel in new[] { pnlBackground2D!, pnlBackground3D! })
            {
                panel.Size = new Size(28, 28);
                panel.Margin = new Padding(0, 1, 6, 0);
                panel.BorderStyle = BorderStyle.FixedSingle;
            }
            // The colour buttons get a fixed 112×30 size beside the 28-pixel swatches.
            foreach (var button in new[] { btnBackground2D!, btnBackground3D! })
            {
                button.Size = new Size(112, 30);
                button.Margin = Padding.Empty;
                button.Padding = Padding.Empty;
            }

            var nameCard = Card("SectionNames", out var nameBody);
            // The names card's standard two-column body is removed and disposed. The custom names
            // page below takes its cell.
            nameBody.Parent!.Controls.Remove(nameBody); nameBody.Dispose();
            var namesPage = Table(1);
            namesPage.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            namesPage.RowCount = 2;
            namesPage.RowStyles.Add(new RowStyle(SizeType.Absolute, 62));
            namesPage.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            // A three-column strip for the family, size and style fields: 53% for the family list,
            // 98 fixed pixels for the size box and 47% for the style checkboxes.
            var fields = Table(3);
            // Stacks a label over its input in a cell with a 23-pixel caption row. Every column
            // except the last gets a 14-pixel right gap.
            void Field(int column, Control label, Control input)
            {
                var cell = Table(1);
                cell.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
                cell.RowCount = 2; cell.RowStyles.Add(new RowStyle(SizeType.Absolute, 23)); cell.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
                cell.Margin = new Padding(0, 0, column == 2 ? 0 : 14, 0);
                label.Dock = DockStyle.Fill; label.Margin = Padding.Empty;
                if (label is Label text) { text.AutoSize = false; text.TextAlign = ContentAlignment.MiddleLeft; }
                input.Dock = DockStyle.None; input.Anchor = AnchorStyles.Left | AnchorStyles.Right; input.Margin = Padding.Empty;
                cell.Controls.Add(label, 0, 0); cell.Controls.Add(input, 0, 1);
                fields.Controls.Add(cell, column, 0);
            }
            fields.RowCount = 1; fields.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            fields.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 53));
            fields.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 98));
            fields.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 47));
            // The options panel is rebuilt to hold exactly the bold and italic checkboxes on one
            // line.
            nameOptions.Controls.Clear(); nameOptions.Controls.Add(nameBold); nameOptions.Controls.Add(nameItalic); nameOptions.WrapContents = false; nameOptions.Height = 30;
            nameBold.Margin = new Padding(0, 3, 12, 0); nameItalic.Margin = new Padding(0, 3, 0, 0);
            Field(0, nameHeading, nameFamily); Field(1, nameSizeLabel, nameSize); Field(2, LayoutLabel("FontStyle"), nameOptions);
            namesPage.Controls.Add(fields, 0, 0);
            // The panel that frames the sample text. ApplySettingsLayoutTheme gives it the input
            // colour instead of the card colour.
            previewSurface = new Panel { Dock = DockStyle.Fill, Padding = new Padding(12, 6, 12, 6), Margin = new Padding(0, 6, 0, 0) };
            var previewTable = Table(2);
            previewTable.RowCount = 1; previewTable.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            previewTable.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 100)); previewTable.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            var previewCaption = LayoutLabel("Preview"); previewCaption.TextAlign = ContentAlignment.MiddleLeft;
            previewTable.Controls.Add(previewCaption, 0, 0);
            // This sample text is replaced by the "PreviewSample" translation in
            // LocalizeSondeoNameControls.
            namePreview.Text = "Sondeo 01 / DH-102"; namePreview.TextAlign = ContentAlignment.MiddleLeft;
            previewTable.Controls.Add(namePreview, 1, 0); previewSurface.Controls.Add(previewTable);
            namesPage.Controls.Add(previewSurface, 0, 1);
            ((TableLayoutPanel)nameCard.Controls[0]).Controls.Add(namesPage, 0, 1);
            // The names card takes row 2 of the main table.
            tableMain.Controls.Add(nameCard, 0, 2);

            // A footer with the hint on the left and a fixed 232-pixel button column. Two
            // 106-pixel buttons with 8-pixel left margins use 228 of those pixels. The
            // right-to-left flow puts Cancel at the right edge and Accept to its left.
            var footer = Table(2);
            footer.RowCount = 1; footer.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            footer.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100)); footer.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 232));
            footer.Controls.Add(LayoutLabel("PreviewHint"), 0, 0);
            panelButtons!.Controls.Clear(); panelButtons.FlowDirection = FlowDirection.RightToLeft; panelButtons.WrapContents = false;
            panelButtons.Dock = DockStyle.Fill; panelButtons.Margin = Padding.Empty; panelButtons.Padding = new Padding(0, 8, 0, 0);
            foreach (var button in new[] { btnCancel!, btnAccept! }) { button.Size = new Size(106, 34); button.Margin = new Padding(8, 0, 0, 0); button.Font = Font; panelButtons.Controls.Add(button); }
            footer.Controls.Add(panelButtons, 1, 0);
            // The recovery card takes the last row, row 3.
            tableMain.Controls.Add(BuildRecoveryCard(), 0, 3);

            // Removes the original tableMain from the form before it is placed inside the
            // scroller.
            Controls.Clear();
            var host = Table(1);
            host.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            host.RowCount = 2; host.RowStyles.Add(new RowStyle(SizeType.Percent, 100)); host.RowStyles.Add(new RowStyle(SizeType.Absolute, 52));
            var scroller = new Panel { Dock = DockStyle.Fill, AutoScroll = true, Margin = Padding.Empty };
            tableMain.Dock = DockStyle.Top; scroller.Controls.Add(tableMain);
            host.Controls.Add(scroller, 0, 0); host.Controls.Add(footer, 0, 1);
            Controls.Add(host);
            AutoScroll = false;
            // Enter triggers Accept and Esc triggers Cancel, through their Click handlers.
            AcceptButton = btnAccept; CancelButton = btnCancel;
            tableMain.ResumeLayout(true); ResumeLayout(true);
            // Returns at once on this call, because settingsDpiReady is still false.
            AdjustSettingsPreviewHeight();
        }

        /// <summary>
        /// Computes heights in 96-DPI units and scales them by DPI/96. The preview needs the font's
        /// line height plus 24, with a minimum of 56. For example, at 144 DPI the scale is 1.5. A
        /// 30-pixel font height becomes 20 units, giving 44, which is raised to 56. Row 2 then
        /// becomes (132+56)×1.5 = 282. The client height becomes ceil(754×1.5) = 1131, capped at
        /// the working-area height minus 80. The table height becomes ceil(662×1.5) = 993.
        /// </summary>
        private void AdjustSettingsPreviewHeight()
        {
            if (previewSurface == null || !settingsDpiReady) return;
            var scale = this.Dpi() / 96F;
            var required = Math.Max(56,
                (int)Math.Ceiling(namePreview.Font.GetHeight(this.Dpi()) / scale) + 24);
            tableMain!.RowStyles[2].Height = (132 + required) * scale;
            // The window never grows taller than the screen's working area minus 80. Any excess
            // content scrolls inside the scroller.
            ClientSize = new Size(ClientSize.Width,
                (int)Math.Min(Screen.FromControl(this).WorkingArea.Height - 80, Math.Ceiling((698 + required) * scale)));
            tableMain.Height = (int)Math.Ceiling((606 + required) * scale);
        }

        /// <summary>
        /// Runs after RecMinDpiLayout.Complete and marks the DPI work as done. It then makes the
        /// dialog resizable. The minimum size is 760×540 converted by RecMinDpiLayout.Pixels,
        /// capped at the working area less 24. The client width is capped at the working-area width
        /// less 60. The height adjustment runs again now that settingsDpiReady is set.
        /// </summary>
        private void CompleteSettingsDpi()
        {
            RecMinDpiLayout.Complete(this);
            settingsDpiReady = true;
            var screen = Screen.FromControl(this).WorkingArea;
            FormBorderStyle = FormBorderStyle.Sizable;
            MinimumSize = new Size(
                Math.Min(RecMinDpiLayout.Pixels(this, 760), screen.Width - 24),
                Math.Min(RecMinDpiLayout.Pixels(this, 540), screen.Height - 24));
            ClientSize = new Size(Math.Min(RecMinDpiLayout.Pixels(this, 760), screen.Width - 60),
                ClientSize.Height);
            AdjustSettingsPreviewHeight();
        }

        private void LocalizeSettingsLayout()
        {
            LocalizeRecovery();
            // Every registered layout label is retranslated by its own key. Labels created after
            // this call get text only on the next localization pass.
            foreach (var pair in layoutLabels) pair.Value.Text = Translate(pair.Key);
        }

        /// <summary>
        /// Walks the whole control tree and sets background and ink colours. Cards get the card
        /// colour, the preview frame gets the input colour, and other children take their parent's
        /// colour. The two swatch panels and their children are skipped, so the swatches keep the
        /// stored colours. Inputs, buttons and toggles are then restyled one by one on top of that
        /// pass.
        /// </summary>
        private void ApplySettingsLayoutTheme(bool dark)
        {
            var formBackground = dark ? Color.FromArgb(31, 31, 31) : Color.FromArgb(245, 243, 239);
            var card = dark ? Color.FromArgb(41, 41, 41) : Color.White;
            var ink = dark ? Color.FromArgb(240, 240, 240) : Color.FromArgb(31, 31, 31);
            var muted = dark ? Color.FromArgb(174, 177, 166) : Color.FromArgb(104, 108, 96);
            var input = dark ? Color.FromArgb(52, 52, 52) : Color.FromArgb(250, 249, 247);

            void Paint(Control control, Color background)
            {
                control.BackColor = background; control.ForeColor = ink;
                foreach (Control child in control.Controls)
                    if (child != pnlBackground2D && child != pnlBackground3D)
                        Paint(child, child is SettingsCard ? card : child == previewSurface ? input : background);
            }

            var border = dark ? Color.FromArgb(87, 89, 81) : Color.FromArgb(212, 210, 204);
            var accent = RecMinFormStyle.Accent;
            Paint(this, formBackground);
            foreach (var item in settingsCards) { item.BorderColor = border; item.Invalidate(); }
            foreach (var control in new Control[] { cboToolbarSize!, cboLanguage!, nameFamily, nameSize, recoveryMinutes, recoveryVersions, recoveryGrace })
            { control.BackColor = input; control.ForeColor = ink; }
            // Only these three combo boxes are switched to a flat style. The recovery combo keeps
            // its own style.
            foreach (var combo in new[] { cboToolbarSize!, cboLanguage!, nameFamily }) combo.FlatStyle = FlatStyle.Flat;
            // Hint, subtitle and preview-caption labels are dimmed by their translation key.
            foreach (var pair in layoutLabels)
                if (pair.Key is "LayoutSubtitle" or "ViewsHint" or "PreviewHint" or "Preview") pair.Value.ForeColor = muted;

            // Accept gets the accent background with no border. The other buttons get the card
            // colour with a 1-pixel border and a mode-dependent hover colour.
            foreach (var button in new[] { btnAccept!, btnCancel!, btnBackground2D!, btnBackground3D!, recoveryFolder })
            {
                button.FlatStyle = FlatStyle.Flat; button.UseVisualStyleBackColor = false;
                button.BackColor = button == btnAccept ? accent : card;
                button.ForeColor = button == btnAccept ? Color.FromArgb(31, 31, 31) : ink;
                button.FlatAppearance.BorderSize = button == btnAccept ? 0 : 1;
                button.FlatAppearance.BorderColor = border;
                button.FlatAppearance.MouseOverBackColor = button == btnAccept
                    ? Color.FromArgb(235, 130, 0) : dark ? Color.FromArgb(73, 65, 51) : Color.FromArgb(255, 230, 194);
            }
            // Each toggle's selected flag comes straight from the working settings rather than
            // from the radio's Checked state. CheckedBackColor keeps the accent visible while the
            // flat button is checked.
            foreach (var (button, selected) in new[] {
                (rbDarkModeNo!, !_workingSettings.DarkMode), (rbDarkModeYes!, _workingSettings.DarkMode),
                (rbShowActiveNo!, !_workingSettings.ShowActiveInTree), (rbShowActiveYes!, _workingSettings.ShowActiveInTree) })
            {
                SetBooleanButtonStyle(button, selected, accent, input, ink, border);
                button.FlatAppearance.CheckedBackColor = accent;
            }
            UpdateColorPreviews();
        }

        /// <summary>
        /// Values are clamped into the controls' ranges before assignment, because
        /// NumericUpDown.Value throws outside Minimum and Maximum. For example, a stored 0 minutes
        /// shows as 1, and 500 shows as 120. The grace time is 30 when the stored value is at most
        /// 30 and 60 otherwise, so 45 shows as 60.
        /// </summary>
        private Control BuildRecoveryCard()
        {
            var card = Card("Recovery.Section", out var body);
            // Resets the card body's column widths from 51/49 to 40/60.
            body.ColumnStyles[0].Width = 40;
            body.ColumnStyles[1].Width = 60;
            recoveryEnabled.Checked = _workingSettings.AutoRecoveryEnabled;
            recoveryMinutes.Value = Math.Clamp(_workingSettings.AutoRecoveryMinutes, 1, 120);
            recoveryVersions.Value = Math.Clamp(_workingSettings.AutoRecoveryVersions, 1, 10);
            // The items are boxed ints. Assigning SelectedItem finds them by value equality, so a
            // boxed 30 selects the 30 item.
            recoveryGrace.Items.AddRange(new object[] { 30, 60 });
            recoveryGrace.SelectedItem = _workingSettings.AutoRecoveryTransientSeconds <= 30 ? 30 : 60;
            Row(body, 0, LayoutLabel("Recovery.Enabled"), recoveryEnabled);
            var interval = new FlowLayoutPanel { AutoSize = true, WrapContents = false };
            interval.Controls.Add(recoveryMinutes); interval.Controls.Add(LayoutLabelInline("Recovery.Minutes"));
            interval.Controls.Add(recoveryVersions); interval.Controls.Add(LayoutLabelInline("Recovery.Versions"));
            Row(body, 1, LayoutLabel("Recovery.Interval"), interval);
            var grace = new FlowLayoutPanel { AutoSize = true, WrapContents = false };
            grace.Controls.Add(recoveryGrace); grace.Controls.Add(LayoutLabelInline("Recovery.Seconds")); grace.Controls.Add(recoveryFolder);
            Row(body, 2, LayoutLabel("Recovery.Grace"), grace);
            // Any change rewrites all four recovery fields from the controls. No preview is sent,
            // so these values reach the caller only through Accept. The handlers are attached
            // after the initial values are set, so building the card writes nothing.
            void Changed(object? sender, EventArgs e)
            {
                _workingSettings.AutoRecoveryEnabled = recoveryEnabled.Checked;
                _workingSettings.AutoRecoveryMinutes = (int)recoveryMinutes.Value;
                _workingSettings.AutoRecoveryVersions = (int)recoveryVersions.Value;
                _workingSettings.AutoRecoveryTransientSeconds = recoveryGrace.SelectedItem is int seconds ? seconds : 60;
            }
            recoveryEnabled.CheckedChanged += Changed; recoveryMinutes.ValueChanged += Changed;
            recoveryVersions.ValueChanged += Changed; recoveryGrace.SelectedIndexChanged += Changed;
            // Creates the recovery folder under the user storage root if it is missing, then opens
            // it through the shell. Any failure is shown in a message box with the exception
            // message and the form title.
            recoveryFolder.Click += (_, _) =>
            {
                try
                {
                    var folder = Path.Combine(RecMinUserStorage.Default.Root, "Recuperacion");
                    Directory.CreateDirectory(folder);
                    Process.Start(new ProcessStartInfo(folder) { UseShellExecute = true });
                }
                catch (Exception exception) { MessageBox.Show(this, exception.Message, Text); }
            };
            return card;
        }

        /// <summary>
        /// A layout label made to size itself and sit inline in a flow panel, with a 6-pixel top
        /// margin that lines it up with the inputs beside it.
        /// </summary>
        private Label LayoutLabelInline(string key)
        {
            var label = LayoutLabel(key); label.AutoSize = true; label.Dock = DockStyle.None; label.Margin = new Padding(4, 6, 12, 0);
            return label;
        }

        private void LocalizeRecovery() => recoveryFolder.Text = Translate("Recovery.Folder");

        /// <summary>
        /// Lists each installed family that supports the regular style, by distinct, sorted name. A
        /// stored family missing from the list leaves SelectedIndex at -1, so "Arial" is tried
        /// instead. If that is missing too, the selection stays empty, and later reads fall back to
        /// the "Arial" string. A non-finite stored size becomes 8, and other sizes are clamped to
        /// 6–48.
        /// </summary>
        private void InitializeSondeoNameControls()
        {
            void Changed(object? sender, EventArgs e)
            {
                // Every change rewrites all four name-font fields, refreshes the sample and sends
                // a preview.
                _workingSettings.SondeoNameFontFamily = nameFamily.SelectedItem as string ?? "Arial";
                _workingSettings.SondeoNameFontSize = (double)nameSize.Value;
                _workingSettings.SondeoNameBold = nameBold.Checked;
                _workingSettings.SondeoNameItalic = nameItalic.Checked;
                UpdateNamePreview(); ApplyPreview();
            }

            // The font collection is disposed once the family names have been copied out of it.
            using var collection = new System.Drawing.Text.InstalledFontCollection();
            nameFamily.Items.AddRange(collection.Families.Where(f => f.IsStyleAvailable(FontStyle.Regular))
                .Select(f => f.Name).Distinct().OrderBy(n => n).Cast<object>().ToArray());
            nameFamily.SelectedItem = _workingSettings.SondeoNameFontFamily;
            if (nameFamily.SelectedIndex < 0) nameFamily.SelectedItem = "Arial";
            nameSize.Value = (decimal)(double.IsFinite(_workingSettings.SondeoNameFontSize) ? Math.Clamp(_workingSettings.SondeoNameFontSize, 6d, 48d) : 8d);
            nameBold.Checked = _workingSettings.SondeoNameBold;
            nameItalic.Checked = _workingSettings.SondeoNameItalic;
            nameFamily.SelectedIndexChanged += Changed; nameSize.ValueChanged += Changed; nameBold.CheckedChanged += Changed; nameItalic.CheckedChanged += Changed;
            UpdateNamePreview();
            // The last preview font is owned by the form and released when the form is disposed.
            Disposed += (_, _) => previewFont?.Dispose();
        }

        /// <summary>
        /// Combines bold and italic into one style; both checked gives Bold|Italic. If the family
        /// lacks that style, Regular is used. The label receives the new font before the old one is
        /// disposed, so it never holds a disposed font. The height adjustment then refits the names
        /// card to the new size.
        /// </summary>
        private void UpdateNamePreview()
        {
            var style = (nameBold.Checked ? FontStyle.Bold : FontStyle.Regular)
                | (nameItalic.Checked ? FontStyle.Italic : FontStyle.Regular);
            using var family = new FontFamily(nameFamily.SelectedItem as string ?? "Arial");
            var preview = new Font(family, (float)nameSize.Value,
                family.IsStyleAvailable(style) ? style : FontStyle.Regular);
            var old = previewFont; previewFont = preview; namePreview.Font = preview; old?.Dispose();
            AdjustSettingsPreviewHeight();
        }
        private void LocalizeSondeoNameControls()
        {
            nameHeading.Text = Translate("SondeoNameFont"); nameSizeLabel.Text = Translate("SondeoNameSize");
            nameBold.Text = Translate("Bold"); nameItalic.Text = Translate("Italic");
            namePreview.Text = Translate("PreviewSample");
            // Chains into the layout-label and recovery translations. ApplyLocalization reaches
            // every text through this one call.
            LocalizeSettingsLayout();
        }

        private void ThemeSondeoNameControls(Color back, Color field, Color fore)
        {
            // Gives the name controls the basic palette. ApplySettingsLayoutTheme, later in
            // ApplyFormTheme, overrides these colours.
            foreach (var control in new Control[] { nameHeading, nameSizeLabel, nameBold, nameItalic, nameOptions, namePreview })
            { control.BackColor = back; control.ForeColor = fore; }
            nameFamily.BackColor = field; nameFamily.ForeColor = fore;
            nameSize.BackColor = field; nameSize.ForeColor = fore;
        }

        /// <summary>
        /// The recovery and name controls are created as field initializers, so they exist before
        /// the constructor body and InitializeComponent run. The 1–120 and 1–10 ranges match the
        /// clamps in BuildRecoveryCard.
        /// </summary>
        private readonly CheckBox recoveryEnabled = new() { AutoSize = true, Name = "recoveryEnabled" };
        private readonly NumericUpDown recoveryMinutes = new() { Minimum = 1, Maximum = 120, Width = 62, Name = "recoveryMinutes" };
        private readonly NumericUpDown recoveryVersions = new() { Minimum = 1, Maximum = 10, Width = 62, Name = "recoveryVersions" };
        private readonly ComboBox recoveryGrace = new() { DropDownStyle = ComboBoxStyle.DropDownList, Width = 65, Name = "recoveryGrace" };
        private readonly Button recoveryFolder = new() { AutoSize = true, Name = "recoveryFolder" };
        private readonly ComboBox nameFamily = new() { DropDownStyle = ComboBoxStyle.DropDownList, Width = 245 };
        /// <summary>
        /// Font size from 6 to 48 in half-point steps, matching the clamp applied to the stored
        /// size.
        /// </summary>
        private readonly NumericUpDown nameSize = new() { Minimum = 6, Maximum = 48, DecimalPlaces = 1, Increment = .5M, Width = 70 };
        private readonly CheckBox nameBold = new() { AutoSize = true }, nameItalic = new() { AutoSize = true };
        private readonly FlowLayoutPanel nameOptions = new() { Dock = DockStyle.Fill };
        private readonly Label nameHeading = new() { AutoSize = true, Anchor = AnchorStyles.Left },
            nameSizeLabel = new() { AutoSize = true, Anchor = AnchorStyles.Left },
            namePreview = new() { AutoSize = false, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft,
                Text = "Sondeo 01 / DH-102" };
        /// <summary>
        /// The font currently shown by namePreview. It is replaced and disposed on each
        /// UpdateNamePreview.
        /// </summary>
        private Font? previewFont;

        /// <summary>
        /// Creates a fill-docked label with a fixed font and registers it under its key, so
        /// LocalizeSettingsLayout can fill its text later. A repeated key throws.
        /// </summary>
        private Label LayoutLabel(string key, float size = 9.5F, bool bold = false)
        {
            var label = new Label { AutoSize = false, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft, Margin = Padding.Empty };
            label.Font = new Font("Segoe UI", size, bold ? FontStyle.Bold : FontStyle.Regular);
            layoutLabels.Add(key, label); return label;
        }

        /// <summary>
        /// A fill-docked table with no margin or padding. Callers add their own row and column
        /// styles.
        /// </summary>
        private static TableLayoutPanel Table(int columns) => new()
        {
            Dock = DockStyle.Fill, Margin = Padding.Empty, ColumnCount = columns, Padding = Padding.Empty,
        };

        /// <summary>
        /// A card holds a one-column page with a 28-pixel title row and a fill row containing a
        /// two-column body split 51/49. The card is registered for border theming, and the body is
        /// returned through the out parameter.
        /// </summary>
        private SettingsCard Card(string titleKey, out TableLayoutPanel body)
        {
            var card = new SettingsCard { Dock = DockStyle.Fill, Padding = new Padding(14), Margin = new Padding(0, 0, 0, 12) };
            var page = Table(1); page.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100)); page.RowCount = 2;
            page.RowStyles.Add(new RowStyle(SizeType.Absolute, 28)); page.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            page.Controls.Add(LayoutLabel(titleKey, 11.5F, true), 0, 0);
            body = Table(2); body.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 51)); body.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 49));
            page.Controls.Add(body, 0, 1); card.Controls.Add(page); settingsCards.Add(card); return card;
        }

        /// <summary>
        /// Each call adds one 38-pixel row style, and RowCount grows to at least row+1. Called for
        /// rows 0, 1 and 2 on a fresh body, it leaves three rows and three styles. The label goes
        /// in column 0 and the input in column 1.
        /// </summary>
        private static void Row(TableLayoutPanel table, int row, Control label, Control input)
        {
            table.RowCount = Math.Max(table.RowCount, row + 1);
            table.RowStyles.Add(new RowStyle(SizeType.Absolute, 38));
            label.Dock = DockStyle.Fill; label.Margin = new Padding(0, 0, 8, 0);
            if (label is Label text) { text.AutoSize = false; text.TextAlign = ContentAlignment.MiddleLeft; }
            input.Dock = DockStyle.None; input.Anchor = AnchorStyles.Left | AnchorStyles.Right; input.Margin = Padding.Empty;
            table.Controls.Add(label, 0, row); table.Controls.Add(input, 1, row);
        }

        /// <summary>
        /// A double-buffered panel that draws a rounded 1-pixel border in BorderColor over its
        /// normal paint. The bounds are inset by half a pixel so the pen lands on whole pixels. The
        /// scaled value of 10 at 96 DPI is used as each corner arc's bounding width and height; at
        /// 120 DPI it becomes 12.5.
        /// </summary>
        private sealed class SettingsCard : Panel
        {
            public Color BorderColor { get; set; }
            public SettingsCard() => DoubleBuffered = true;
            protected override void OnPaint(PaintEventArgs e)
            {
                base.OnPaint(e);
                e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                var bounds = new RectangleF(.5F, .5F, Width - 1, Height - 1);
                var radius = 10 * this.Dpi() / 96F;
                using var path = new System.Drawing.Drawing2D.GraphicsPath();
                path.AddArc(bounds.Left, bounds.Top, radius, radius, 180, 90);
                path.AddArc(bounds.Right - radius, bounds.Top, radius, radius, 270, 90);
                path.AddArc(bounds.Right - radius, bounds.Bottom - radius, radius, radius, 0, 90);
                path.AddArc(bounds.Left, bounds.Bottom - radius, radius, radius, 90, 90);
                path.CloseFigure();
                using var pen = new Pen(BorderColor); e.Graphics.DrawPath(pen, path);
            }
        }
    }
}
