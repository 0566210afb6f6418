/*
 * Decides from a LicenseInformation snapshot whether the preview may run. Unverified information
 * yields VerificationUnavailable. Verified information is allowed through either a registered,
 * unrevoked shared license or an active license assigned to this equipment.
 */
namespace RMFreeCore.Licensing;

public static class PreviewLicensePolicy
{
    public static PreviewLicenseDecision Evaluate(LicenseInformation info)
    {
        ArgumentNullException.ThrowIfNull(info);
        if (!info.IsVerified) return PreviewLicenseDecision.VerificationUnavailable;
        // A shared license also passes with status NotAssigned. Its Revoked flag must be exactly
        // false, while the equipment path below also accepts null.
        if (info.SharedLicenseRegistered == true &&
            info.Status is LicenseStatus.Active or LicenseStatus.NotAssigned &&
            info.Issue == LicenseIssue.None &&
            info.Revoked == false &&
            string.Equals(info.LicenseType, "Compartida", StringComparison.OrdinalIgnoreCase))
            return PreviewLicenseDecision.Allowed;
        return info.Status == LicenseStatus.Active &&
            info.Issue == LicenseIssue.None &&
            info.AssignedToEquipment == true &&
            info.Revoked != true
            ? PreviewLicenseDecision.Allowed
            : PreviewLicenseDecision.LicenseRequired;
    }
}
