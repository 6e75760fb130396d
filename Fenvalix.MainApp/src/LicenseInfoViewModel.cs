/*
 * View model for the license panel: exposes the stored serial number, a field for entering a new
 * one, and a status message with visibility flags. The constructor reads the serial number from
 * config options and runs an initial status check. Applying a new serial number validates it
 * through a freshly created license service. The same service instance then feeds the status
 * update, so the message reflects that validation. Status text is chosen per license status value,
 * and the shop link is hidden only for version-specific licenses.
 */
using System.Windows;
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Mvvm;

namespace Fenvalix.MainApp
{
    public class LicenseInfoViewModel : FenvalixPanelViewModel
    {
        #region Data

        IDataService _DataService;
        IFenvalixDialogService _DialogService;
        IConfigService _ConfigService;

        private string _serialNumber;
        private string _updateStatus;
        private string _newSerialText;
        private bool _statusVis;
        private bool _showShopLink;

        #endregion // Data

        #region DelegateCommand

        public DelegateCommand CopyToClipboardCommand { get; set; }
        public DelegateCommand ApplyNewSerialNumberCommand { get; set; }
        
        #endregion // DelegateCommand

        #region Binding Properties

        public string SerialNumber
        {
            get { return _serialNumber; }
            set
            {
                _serialNumber = value;
                RaisePropertyChanged("SerialNumber");
            }
        }

        public string UpdateStatus
        {
            get { return _updateStatus; }
            set
            {
                _updateStatus = value;
                RaisePropertyChanged("UpdateStatus");
            }
        }
		/// <summary>
		/// Bound to the entry box; an empty value disables the apply command through its
		/// can-execute check.
		/// </summary>
		public string NewSerialText
		{
			get { return _newSerialText; }
			set
			{
				_newSerialText = value;
				RaisePropertyChanged("NewSerialText");
			}
		}

        public bool ShowShopLink
        {
            get { return _showShopLink; }
            set
            {
                _showShopLink = value;
                RaisePropertyChanged("ShowShopLink");
            }
        }

        /// <summary>
        /// Drives visibility of the status message; after each status update it is true only when a
        /// message was produced.
        /// </summary>
        public bool StatusVis
		{
			get { return _statusVis; }
			set
			{
				_statusVis = value;
				RaisePropertyChanged("StatusVis");
			}
		}

        #endregion // Binding Properties

        #region Constructor

        public LicenseInfoViewModel(IDataService dataService, IFenvalixDialogService dialogService, IConfigService configService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _ConfigService = configService;

            CopyToClipboardCommand = new DelegateCommand(ExecuteCopyToClipboard, CanCopyToClipboardCommand);
            ApplyNewSerialNumberCommand = new DelegateCommand(ExecuteApplyNewSerialNumber, CanApplyNewSerialNumberCommand);

            // Initialised to empty so the apply command starts disabled.
            NewSerialText = "";
			SerialNumber = _ConfigService.GetOptions().SerialNumber;
			// Passing null makes the status update create its own license service and test the
			// serial number held in config.
			UpdateLicenseStatus(null);
            StatusVis = true;
        }
        #endregion // Constructor

        #region Private Methods

        private bool CanApplyNewSerialNumberCommand()
        {
            return !string.IsNullOrEmpty(NewSerialText);
        }

		/// <summary>
		/// When validation succeeds the displayed serial number is reread from config options
		/// rather than copied from the input. The status is refreshed either way, so an invalid
		/// entry still reports its result.
		/// </summary>
		private void ExecuteApplyNewSerialNumber()
		{
			ILicenseService licService = new LicenseService(_ConfigService, _DialogService);
			if (licService.ValidateSerialNumStr(NewSerialText))
			{
				SerialNumber = _ConfigService.GetOptions().SerialNumber;               
			}
			UpdateLicenseStatus(licService);
		}

        private bool CanCopyToClipboardCommand()
        {
            return true;
        }

        private void ExecuteCopyToClipboard()
        {
            Clipboard.SetText(SerialNumber);
        }

        /// <summary>
        /// With a supplied service, the status comes from whatever that service last evaluated.
        /// With null, a new service tests the configured serial number first. The text is cleared
        /// up front, so any status not listed below leaves it empty and hides the status area.
        /// </summary>
        private void UpdateLicenseStatus(ILicenseService licSvc)
		{
			UpdateStatus = string.Empty;
			if (licSvc == null)
			{
				licSvc = new LicenseService(_ConfigService, _DialogService);
				licSvc.TestSerialNumber(_ConfigService.GetOptions().SerialNumber);
			}

            // Shown by default; only the version-specific case turns it off.
            ShowShopLink = true;

			switch (licSvc.GetLicenseStatus())
			{
				case LicenseStatus.AppError:
                    UpdateStatus = "Your license status could not be determined.";
                    break;

                case LicenseStatus.VersionSpecific:
                    UpdateStatus = "Your license supports all Fenvalix releases through version 5.x";
                    ShowShopLink = false;
                    break;

                case LicenseStatus.IncompatibleLink:
                    UpdateStatus = "Your license does not support this version of Fenvalix." ;
                    break;

                case LicenseStatus.Invalid:
                    UpdateStatus = "Your license is invalid.";
					break;

				case LicenseStatus.InTrialPeriod:
					// The trial message embeds the service's remaining-day count, e.g. 12 gives
					// "You have 12 days remaining on your Fenvalix trial license."
					UpdateStatus = string.Format("You have {0} days remaining on your Fenvalix trial license.", licSvc.DaysRemainingOnLicense().ToString());
					break;

                case LicenseStatus.ObsoleteLink:
                    UpdateStatus = "Your license does not support this version of Fenvalix." ;
                    break;

                default:
					break;
			}
			StatusVis = !string.IsNullOrEmpty(UpdateStatus);
		}
		#endregion

	}
}
