/*
 * A modal color picker that offers three fixed palettes of swatch buttons, a recent-colors row, a
 * hex text box, the system color dialog and a preview that draws a shaded terrain mesh on a light
 * and a dark background. The swatch click, the valid hex edit, the custom dialog, the Original
 * button and the Color setter all route through SetSelectedColor, which stores the choice,
 * refreshes the preview and repaints every swatch so only the matching one shows its check mark.
 * Picks made in the UI keep the alpha of the initial color. Accepting re-parses the hex text,
 * records the color in a list shared by all instances, and closes the dialog with OK.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using RMFreeCore.Localization;
using QuavaRex.Display;
using MelviLor;

namespace RMFreeForms;

/// <summary>
/// Key is both the palette's identifier and the localization key for its row label; each entry in
/// Colors is a "#RRGGBB" string parsed with ColorTranslator.FromHtml.
/// </summary>
public sealed record GeometryPalette(string Key, string[] Colors);

public sealed class GeometryColorDialog : Form
{
    /// <summary>
    /// Order matters: ChooseCustom seeds the system dialog's custom colors from the first palette.
    /// </summary>
    public static IReadOnlyList<GeometryPalette> Palettes { get; } = Array.AsReadOnly(new[]
    {
        new GeometryPalette("Terrain", new[]{"#D4B483","#C59A52","#B98C64","#C47958","#B8665E","#A77D67","#B8B19C","#9DA58A","#8C9E68","#6F9B83","#82999D","#9C94A8"}),
        new GeometryPalette("Contrast", new[]{"#4D8DBF","#E49450","#68A17B","#A080BD","#4CA9B3","#C77BA0","#BDAD53","#CD7166","#768FD0","#8EB755","#B58A50","#8E969E"}),
        new GeometryPalette("Soft", new[]{"#E4D4B5","#F0CAA5","#E8B8AF","#DABFD7","#C9C2E2","#BACDE6","#ADD8DE","#BDDECC","#D2DDB4","#E5DFAC","#D0D4D4","#B9C4CC"})
    });
    /// <summary>
    /// Static, so accepted colors carry over to later dialogs; it holds ARGB ints, newest first,
    /// trimmed to 12 by AcceptSelection.
    /// </summary>
    static readonly List<int> RecentColors = new();

    readonly List<Button> _swatches = new();
    readonly ToolTip _tips = new();
    readonly TextBox _hex = new() { Width = 106, MaxLength = 7, CharacterCasing = CharacterCasing.Upper };
    readonly Label _validation = new() { AutoSize = true, MaximumSize = new Size(350, 0) };
    readonly FlowLayoutPanel _recent = new() { AutoSize = true, WrapContents = false, Margin = Padding.Empty };
    readonly GeometryColorPreview _preview = new() { Dock = DockStyle.Fill };
    readonly Button _accept;
    readonly bool _dark;
    /// <summary>
    /// _initial is the baseline that the Original button restores, that the preview labels Before,
    /// and that supplies the alpha for UI picks.
    /// </summary>
    Color _color = Color.FromArgb(197, 154, 82), _initial = Color.FromArgb(197, 154, 82);
    /// <summary>
    /// Set while SetSelectedColor writes the hex box, so the TextChanged handler does not re-parse
    /// that text and swap in a color with _initial's alpha.
    /// </summary>
    bool _updating;

    /// <summary>
    /// Setting Color also resets the baseline, so the value assigned before showing the dialog
    /// becomes the Original color.
    /// </summary>
    public Color Color { get => _color; set { _initial = value; SetSelectedColor(value); } }
    public static string T(string key) => LocalizationService.T("GeometryColors", key);

    public GeometryColorDialog(bool dark = false)
    {
        QuavaRex.Display.DialogLayout.Begin(this);
        _dark = dark;
        Text = T("Title");
        Font = new Font("Segoe UI", 10f);
        AutoScaleMode = AutoScaleMode.None;
        ClientSize = new Size(700, 668);
        MinimumSize = new Size(700, 650);
        StartPosition = FormStartPosition.CenterParent;
        ShowInTaskbar = false;
        MaximizeBox = false;
        MinimizeBox = false;
        var root = new TableLayoutPanel { Dock = DockStyle.Fill, AutoScroll = true, Padding = new Padding(20, 16, 20, 16), ColumnCount = 1, RowCount = 6 };
        // Row 3 holds the preview and takes all leftover height; every other row sizes to its
        // content.
        for (var i = 0; i < 6; i++)
            root.RowStyles.Add(new RowStyle(i == 3 ? SizeType.Percent : SizeType.AutoSize, i == 3 ? 100 : 0f));
        Controls.Add(root);
        root.Controls.Add(new Label { Text = T("Heading"), AutoSize = true, Font = new Font(Font.FontFamily,14f,FontStyle.Bold), Margin=new Padding(0,0,0,3) },0,0);
        var paletteSection = new TableLayoutPanel { AutoSize = true, Dock = DockStyle.Fill, ColumnCount = 1, Margin = Padding.Empty };
        paletteSection.Controls.Add(new Label { Text = T("Hint"), AutoSize = true, Margin = new Padding(0, 0, 0, 6) });
        foreach (var palette in Palettes)
        {
            paletteSection.Controls.Add(new Label { Text = T(palette.Key), AutoSize = true, Margin = new Padding(0, 5, 0, 3) });
            var row = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = Padding.Empty };
            foreach (var hex in palette.Colors) row.Controls.Add(Swatch(ColorTranslator.FromHtml(hex)));
            paletteSection.Controls.Add(row);
        }
        root.Controls.Add(paletteSection, 0, 1);
        var recentSection = new TableLayoutPanel { AutoSize = true, Dock = DockStyle.Fill, ColumnCount = 1, Margin = new Padding(0,7,0,4) };
        recentSection.Controls.Add(new Label { Text = T("Recent"), AutoSize = true, Margin = new Padding(0, 0, 0, 3) });
        // The recent row is built once here, so a color accepted in this dialog only appears in
        // the next one.
        foreach (var value in RecentColors.Take(12)) _recent.Controls.Add(Swatch(Color.FromArgb(value)));
        if (_recent.Controls.Count == 0) _recent.Controls.Add(new Label { Text = T("NoRecent"), AutoSize = true, Margin = new Padding(0,5,0,5) });
        recentSection.Controls.Add(_recent);
        root.Controls.Add(recentSection, 0, 2);
        _preview.MinimumSize = new Size(0, 170);
        _preview.Margin = new Padding(0,4,0,8);
        root.Controls.Add(_preview, 0, 3);
        var custom = new FlowLayoutPanel { AutoSize = true, Dock = DockStyle.Fill, WrapContents = true, Margin = new Padding(0,0,0,8) };
        custom.Controls.Add(new Label { Text = T("Hex"), AutoSize = true, Margin = new Padding(0, 7, 10, 0) });
        _hex.AccessibleName = T("Hex");
        custom.Controls.Add(_hex);
        var more = Action(T("More"), ChooseCustom);
        var original = Action(T("Original"), () => SetSelectedColor(_initial));
        custom.Controls.Add(more); custom.Controls.Add(original); custom.Controls.Add(_validation);
        root.Controls.Add(custom, 0, 4);
        var buttons = new FlowLayoutPanel { AutoSize = true, Dock = DockStyle.Fill, FlowDirection = FlowDirection.RightToLeft, WrapContents = false, Margin = Padding.Empty };
        var cancel = new Button { Text = T("Cancel"), DialogResult = DialogResult.Cancel, AutoSize = true, Padding = new Padding(10,3,10,3), Margin=new Padding(5,0,0,0) };
        _accept = Action(T("Accept"), AcceptSelection);
        buttons.Controls.Add(cancel); buttons.Controls.Add(_accept);
        root.Controls.Add(buttons, 0, 5);
        AcceptButton = _accept; CancelButton = cancel;
        // Invalid text disables Accept and shows a message but leaves the last valid _color
        // selected; valid text selects without rewriting the box, so the user's typing (with or
        // without '#') stays as typed.
        _hex.TextChanged += (_, _) => { if (_updating) return; var ok = TryParseHex(_hex.Text, out var parsed); _accept.Enabled = ok; _validation.Text = ok ? "" : T("InvalidHex"); if (ok) SetSelectedColor(Color.FromArgb(_initial.A, parsed), false); };
        // Theming runs after every control is added so the recursion reaches them all; the
        // validation color is set afterwards so the theme's ForeColor does not overwrite it.
        ApplyTheme(this);
        RecMinFormStyle.Apply(this, dark, _preview);
        _validation.ForeColor = dark ? Color.FromArgb(255, 174, 152) : Color.Firebrick;
        // Syncs the hex box, the preview and the swatch marks with the default color.
        SetSelectedColor(_color);
    }
    static Button Action(string text, Action action) { var b = new Button { Text=text, AutoSize=true, Padding=new Padding(10,3,10,3), Margin=new Padding(5,0,0,0) }; b.Click += (_,_)=>action(); return b; }
    Button Swatch(Color color)
    {
        // The button is flat and unthemed, because its Paint handler draws the whole face itself.
        var b = new Button { Size = new Size(43, 29), Margin = new Padding(0, 0, 7, 0), Tag = color, FlatStyle = FlatStyle.Flat, AccessibleName = T("Color") + " " + Hex(color), UseVisualStyleBackColor = false };
        b.FlatAppearance.BorderSize = 1;
        b.Paint += (_, e) => {
            // Fills with the opaque RGB; selection is judged by hex text, which ignores alpha, so
            // the same color in a palette and in the recent row is marked in both places.
            e.Graphics.Clear(Color.FromArgb(color.R, color.G, color.B));
            var selected = Hex(color) == Hex(_color);
            using var pen = new Pen(selected ? (_dark ? Color.White : Color.FromArgb(25, 35, 48)) : Color.FromArgb(120, 120, 120), selected ? 3f : 1f);
            e.Graphics.DrawRectangle(pen, 1, 1, b.ClientSize.Width - 3, b.ClientSize.Height - 3);
            if (selected)
            {
                // The check mark contrasts with the swatch: it is dark when brightness is above
                // 0.62 (such as the pale Soft colors) and white otherwise.
                using var mark = new Pen(color.GetBrightness() > .62 ? Color.FromArgb(25, 35, 48) : Color.White, 2.5f) { StartCap = System.Drawing.Drawing2D.LineCap.Round, EndCap = System.Drawing.Drawing2D.LineCap.Round };
                int cx = b.ClientSize.Width/2, cy=b.ClientSize.Height/2;
                e.Graphics.DrawLines(mark, new[] { new Point(cx-5,cy), new Point(cx-1,cy+4), new Point(cx+6,cy-5) });
            }
            if (b.Focused) ControlPaint.DrawFocusRectangle(e.Graphics, Rectangle.Inflate(b.ClientRectangle, -5, -5));
        };
        _tips.SetToolTip(b, Hex(color));
        // The alpha comes from _initial, so picking a swatch never changes the transparency of the
        // color being edited.
        b.Click += (_, _) => SetSelectedColor(Color.FromArgb(_initial.A, color));
        _swatches.Add(b);
        return b;
    }
    public void SetSelectedColor(Color color) => SetSelectedColor(color, true);
    /// <summary>
    /// With updateText it writes the hex under the _updating guard, re-enables Accept and clears
    /// the error, because the box now holds valid text; the null check covers a call made before
    /// the Accept button exists.
    /// </summary>
    void SetSelectedColor(Color color, bool updateText) { _color = color; if (updateText) { _updating = true; _hex.Text = Hex(color); _updating = false; if (_accept != null) _accept.Enabled = true; _validation.Text = ""; } _preview.SelectedColor = color; _preview.OriginalColor = _initial; _preview.Invalidate(); foreach (var s in _swatches) s.Invalidate(); }
    void ChooseCustom()
    {
        // The dialog is given the opaque RGB; the first palette is converted by
        // ColorTranslator.ToOle into the integer color format that CustomColors takes.
        using var dialog = new ColorDialog { Color = Color.FromArgb(_color.R, _color.G, _color.B), FullOpen = true, AnyColor = true, CustomColors = Palettes[0].Colors.Select(h => ColorTranslator.ToOle(ColorTranslator.FromHtml(h))).ToArray() };
        if (dialog.ShowDialog(this) == DialogResult.OK) SetSelectedColor(Color.FromArgb(_initial.A, dialog.Color));
    }
    void AcceptSelection()
    {
        // Accept trusts the hex text rather than _color, so an invalid box leaves the dialog open.
        if (!TryParseHex(_hex.Text, out var color)) return;
        _color = Color.FromArgb(_initial.A, color);
        // The color is deduplicated by RGB and moved to the front; if the list then has 13
        // entries, the oldest one is dropped.
        RecentColors.RemoveAll(c => Hex(Color.FromArgb(c)) == Hex(_color));
        RecentColors.Insert(0, _color.ToArgb());
        if (RecentColors.Count > 12) RecentColors.RemoveRange(12, RecentColors.Count - 12);
        // Setting DialogResult on a modal form closes it.
        DialogResult = DialogResult.OK;
    }
    /// <summary>
    /// Trims whitespace and accepts one optional '#'; exactly six hex digits are required, so the
    /// shorthand "#FFF" fails. Example: "#C59A52" gives 0xC59A52, so R=197, G=154, B=82, with alpha
    /// 255.
    /// </summary>
    public static bool TryParseHex(string text, out Color color)
    {
        color = Color.Empty;
        var value = text.Trim();
        if (value.StartsWith('#')) value = value[1..];
        if (value.Length != 6 || !int.TryParse(value, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, out var rgb)) return false;
        color = Color.FromArgb(255, (rgb >> 16) & 255, (rgb >> 8) & 255, rgb & 255);
        return true;
    }
    /// <summary>
    /// Drops alpha; this form serves for display, for tooltips and as the equality key for
    /// selection and recent colors.
    /// </summary>
    static string Hex(Color color) => $"#{color.R:X2}{color.G:X2}{color.B:X2}";
    /// <summary>
    /// Recursive: buttons are forced flat with a themed border, and text boxes get their own field
    /// background.
    /// </summary>
    void ApplyTheme(Control control)
    {
        control.BackColor = _dark ? Color.FromArgb(37, 42, 49) : Color.FromArgb(247, 248, 250);
        control.ForeColor = _dark ? Color.FromArgb(232, 236, 240) : Color.FromArgb(38, 47, 57);
        if (control is Button b) { b.FlatStyle = FlatStyle.Flat; b.FlatAppearance.BorderColor = _dark ? Color.FromArgb(100, 114, 128) : Color.FromArgb(165, 176, 187); }
        if (control is TextBox) control.BackColor = _dark ? Color.FromArgb(53, 60, 70) : Color.White;
        foreach (Control child in control.Controls) ApplyTheme(child);
    }
    /// <summary>
    /// The ToolTip is a component, not a child control, so it has to be disposed here.
    /// </summary>
    protected override void Dispose(bool disposing) { if (disposing) _tips.Dispose(); base.Dispose(disposing); }
}

/// <summary>
/// Paints the selected color as terrain on a light half and a dark half, each with Before and After
/// chips.
/// </summary>
sealed class GeometryColorPreview : Control
{
    public Color SelectedColor { get; set; }
    public Color OriginalColor { get; set; }
    public GeometryColorPreview() => DoubleBuffered = true;
    protected override void OnPaint(PaintEventArgs e)
    {
        base.OnPaint(e);
        var g = e.Graphics;
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
        const int gap = 12;
        // Example: a width of 660 gives halves of 324, and the right half starts at 336.
        var halfWidth = (Width - gap) / 2;
        DrawPreview(g, new Rectangle(0, 0, halfWidth, Height), false);
        DrawPreview(g, new Rectangle(halfWidth + gap, 0, halfWidth, Height), true);
    }
    void DrawPreview(Graphics g, Rectangle bounds, bool dark)
    {
        // Skips a half that has collapsed to nothing when the control is very small.
        if (bounds.Width <= 0 || bounds.Height <= 0) return;
        using var bg = new SolidBrush(dark ? Color.FromArgb(32, 38, 46) : Color.FromArgb(237, 241, 245));
        using var text = new SolidBrush(dark ? Color.FromArgb(228, 233, 239) : Color.FromArgb(44, 55, 68));
        g.FillRectangle(bg, bounds);
        g.DrawString(GeometryColorDialog.T(dark ? "DarkBackground" : "LightBackground") + "  ·  #" + SelectedColor.R.ToString("X2")+SelectedColor.G.ToString("X2")+SelectedColor.B.ToString("X2"), Font, text, bounds.X + 10, bounds.Y + 8);
        // The origin is placed at 40% of the width and 53% of the height; the scale fits a drawing
        // about 260 by 115 units into the space left after 60 px for the caption and chips.
        // Example: a 324 by 170 half gives min(1.246, 0.957), so the scale is 0.957.
        var state = g.Save(); g.TranslateTransform(bounds.X + bounds.Width * 0.40f, bounds.Y + bounds.Height * 0.53f);
        float scale = Math.Min(bounds.Width / 260f, (bounds.Height - 60) / 115f); g.ScaleTransform(scale, scale);
        // A 5×5 grid of heights indexed [y,x], which yields 4×4 cells, each split into two
        // triangles.
        var heights = new float[,] { { 0, 3, 6, 4, 1 }, { 2, 10, 20, 12, 2 }, { 3, 16, 28, 15, 1 }, { 1, 6, 14, 8, 0 }, { 0, 1, 3, 1, 0 } };
        // Isometric projection: each grid step moves 21 units horizontally and 8 units vertically,
        // height lifts the point by 1.25 per unit, and -20 shifts everything up. Example: (2,2)
        // with height 28 maps to (0, -23).
        PointF P(int x,int y) => new((x-y)*21f, (x+y)*8f - heights[y,x]*1.25f-20f);
        void Face((int,int) a,(int,int)b,(int,int)c)
        {
            // The normal is the cross product of two triangle edges, with a grid spacing of 20 and
            // height differences as z.
            var ha=heights[a.Item2,a.Item1]; var hb=heights[b.Item2,b.Item1]-ha; var hc=heights[c.Item2,c.Item1]-ha;
            double ux=(b.Item1-a.Item1)*20, uy=(b.Item2-a.Item2)*20, wx=(c.Item1-a.Item1)*20, wy=(c.Item2-a.Item2)*20;
            double nx=uy*hc-hb*wy, ny=hb*wx-ux*hc, nz=ux*wy-uy*wx; double len=Math.Sqrt(nx*nx+ny*ny+nz*nz);
            // Lambert lighting from a fixed direction, clamped at zero, so faces range from 0.50
            // to 0.97 of the base color; a flat face has normal (0,0,400) and gets 0.50 + 0.47 ×
            // 0.82 = 0.885.
            double shade=.50+.47*Math.Max(0,(-.45*nx-.35*ny+.82*nz)/len);
            using var brush=new SolidBrush(Shade(SelectedColor,shade)); var pts=new[]{P(a.Item1,a.Item2),P(b.Item1,b.Item2),P(c.Item1,c.Item2)};
            g.FillPolygon(brush,pts); using var pen=new Pen(Color.FromArgb(70, dark?Color.White:Color.Black),.7f); g.DrawPolygon(pen,pts);
        }
        for (int y=0;y<4;y++) for (int x=0;x<4;x++) { Face((x,y),(x+1,y),(x+1,y+1)); Face((x,y),(x+1,y+1),(x,y+1)); }
        // A small box drawn beside the terrain: the top is lightened by 1.08 (Shade clamps any
        // overflow), the left side is 0.80 and the right side is 0.59.
        using (var top = new SolidBrush(Shade(SelectedColor,1.08))) g.FillPolygon(top,new[]{new PointF(85,-25),new PointF(107,-36),new PointF(130,-25),new PointF(108,-13)});
        using (var edge = new SolidBrush(Shade(SelectedColor,.80))) g.FillPolygon(edge,new[]{new PointF(85,-25),new PointF(108,-13),new PointF(108,15),new PointF(85,3)});
        using (var edge = new SolidBrush(Shade(SelectedColor,.59))) g.FillPolygon(edge,new[]{new PointF(108,-13),new PointF(130,-25),new PointF(130,3),new PointF(108,15)});
        g.Restore(state);
        // The Before and After chips sit 28 px above the bottom of each half.
        int y2 = bounds.Bottom - 28;
        using (var before = new SolidBrush(OriginalColor)) using (var after = new SolidBrush(SelectedColor))
        {
            g.FillRectangle(before, bounds.X+10, y2, 28,16); g.DrawString(GeometryColorDialog.T("Before"),Font,text,bounds.X+43,y2);
            g.FillRectangle(after, bounds.X+bounds.Width/2, y2, 28,16); g.DrawString(GeometryColorDialog.T("After"),Font,text,bounds.X+bounds.Width/2+33,y2);
        }
    }
    /// <summary>
    /// Scales RGB and keeps alpha; each channel is clamped to 0–255 and then truncated, so 200 ×
    /// 1.08 = 216 and 250 × 1.08 gives 255.
    /// </summary>
    static Color Shade(Color c, double s) => Color.FromArgb(c.A, (int)Math.Clamp(c.R*s,0,255),(int)Math.Clamp(c.G*s,0,255),(int)Math.Clamp(c.B*s,0,255));
}
