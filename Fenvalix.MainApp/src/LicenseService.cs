// STAND-IN for the licence server, which cannot be had here. This service ALWAYS REFUSES:
// LicenseCheck is false, the status is Invalid, no serial number is accepted and no days remain.
// It makes no key and lets nothing pass the licence check (so the program stops at the check in
// MainViewModel, as it would with no valid licence).
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// The licence service registered in ViewModelLocator and created by LicenseInfoViewModel.
    /// Stand-in: refuses every licence and every serial number.
    /// </summary>
    public class LicenseService : ILicenseService
    {
        private readonly IConfigService _ConfigService;
        private readonly IFenvalixDialogService _DialogService;

        public LicenseService(IConfigService configService, IFenvalixDialogService dialogService)
        {
            _ConfigService = configService;
            _DialogService = dialogService;
        }

        public bool LicenseCheck()
        {
            return false;
        }

        public LicenseStatus GetLicenseStatus()
        {
            return LicenseStatus.Invalid;
        }

        /// <summary>
        /// The serial number stored in the options (shown, never accepted).
        /// </summary>
        public string GetSerialNumber()
        {
            return _ConfigService?.GetOptions()?.SerialNumber ?? string.Empty;
        }

        public bool IsDemoLicense()
        {
            return false;
        }

        public int DaysRemainingOnLicense()
        {
            return 0;
        }

        public bool ValidateSerialNumStr(string serialStr)
        {
            return false;
        }

        public bool TestSerialNumber(string serialNo)
        {
            return false;
        }

        public void SendQCReport()
        {
        }

        public string GetQCReport()
        {
            return string.Empty;
        }

        public void CancelQCReport()
        {
        }

        public void Close()
        {
        }
    }
}
