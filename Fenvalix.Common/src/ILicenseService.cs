/*
 * Declares the contract for license checks and status, serial-number testing, remaining-day
 * counts, and building, sending or cancelling a QC report.
 */
namespace Fenvalix.Common
{
    /// <summary>
    /// Undetermined is member 0, so a default or unset LicenseStatus reads as Undetermined.
    /// </summary>
    public enum LicenseStatus
    {
        Undetermined,
        Valid,
        Valid_Expired_Updates,
        Invalid,
        Demonstration,
        Expired,
        AppError,
        VersionSpecific,
        IncompatibleLink,
        InTrialPeriod,
        ObsoleteLink
    }
    public interface ILicenseService
    {
        bool LicenseCheck();
        LicenseStatus GetLicenseStatus();
        string GetSerialNumber();
        bool IsDemoLicense();
        int DaysRemainingOnLicense();
        bool ValidateSerialNumStr(string serialStr);
        bool TestSerialNumber(string serialNo);
        void SendQCReport();
        string GetQCReport();
        void CancelQCReport();
        void Close();
    }
}
