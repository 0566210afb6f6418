using RMFreeCore.Localization;

namespace RMFreeForms;

/// <summary>The block selection form's message texts (section FrmBlockSelect), plain or formatted.</summary>
public static class TxtIO
{
    public static string Text(string key) => LocalizationService.T("FrmBlockSelect", key);

    public static string Format(string key, params object[] args) => LocalizationService.T("FrmBlockSelect", key, args);
}
