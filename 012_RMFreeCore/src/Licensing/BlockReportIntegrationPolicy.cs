using System;

namespace RMFreeCore.Licensing;

/// <summary>
/// Decides whether block report integration is available for the licensed customer.
/// </summary>
public static class BlockReportIntegrationPolicy
{
    /// <summary>Returns whether the integration is allowed for a valid licence of a listed customer.</summary>
    public static bool IsAllowed(LicenseInformation information)
    {
        // A valid licence is needed first, and a blank customer name is always refused.
        if (information is null || string.IsNullOrWhiteSpace(information.CustomerName) ||
            PreviewLicensePolicy.Evaluate(information) != PreviewLicenseDecision.Allowed)
            return false;
        System.Text.StringBuilder normalized = new();
        // FormD decomposition followed by dropping nonspacing marks removes accents, so "Jané Doe"
        // reduces to "JANEDOE".
        string source = information.CustomerName.Normalize(
            System.Text.NormalizationForm.FormD);
        foreach (char character in source)
        {
            // Only letters and digits are kept, so spaces and punctuation never affect the match.
            if (System.Globalization.CharUnicodeInfo.GetUnicodeCategory(character) !=
                    System.Globalization.UnicodeCategory.NonSpacingMark &&
                char.IsLetterOrDigit(character))
                normalized.Append(char.ToUpperInvariant(character));
        }
        source = normalized.ToString();
        return source is "NORTHWINDEXPLORATION" or
            "FABRIKAMGROUP" or "JANEDOE";
    }
}
