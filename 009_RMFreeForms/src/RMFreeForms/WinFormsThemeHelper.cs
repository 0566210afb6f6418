namespace RMFreeForms;

/// <summary>Dark or light look for the dialogs and their context menus; forms take 013's RecMinFormStyle colours.</summary>
public static class WinFormsThemeHelper
{
    public static void ApplyTheme(Form form, bool dark) => MelviLor.RecMinFormStyle.Apply(form, dark);

    public static void ApplyContextMenuTheme(ToolStrip? menu, bool dark)
    {
        if (menu == null) return;
        menu.RenderMode = ToolStripRenderMode.System;
        menu.BackColor = dark ? Color.FromArgb(41, 41, 41) : SystemColors.Menu;
        menu.ForeColor = dark ? Color.FromArgb(240, 240, 240) : SystemColors.MenuText;
        foreach (ToolStripItem item in menu.Items)
        {
            item.BackColor = menu.BackColor;
            item.ForeColor = menu.ForeColor;
        }
    }
}
