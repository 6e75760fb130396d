/*
 * Backs the repository editor: it loads a repository record, lets it be saved or cancelled, and
 * links a saved record to the current document's source or the current source.
 * LoadCurrentRepository fills RepositoryData and the place drop lists, and the save and cancel
 * commands end by clearing that state and, unless a close is already under way, sending "CLOSE
 * REPOSITORY WINDOW" to the window. SaveCheckonClosing is the path for a window closed without the
 * buttons, and IsClosing keeps that path from asking the window to close again.
 */
using Fenvalix.Common;
using Fenvalix.DataService;
using DevExpress.Mvvm;
using System.Windows;
using System.Windows.Media;

namespace Fenvalix.MainApp
{
    public class RepositoryViewModel : ViewModelBase , IURLLaunching
    {
        private readonly IDataService _DataService;
        private readonly IFenvalixDialogService _DialogService;
        private readonly IMediaService _MediaService;
        private DataService.Wrappers.DocumentDataModelVM _CurrentDocument;
        private DataService.Wrappers.SOURCEVM _CurrentSource;
        /// <summary>
        /// Set only while SaveCheckonClosing runs the save or cancel command, so those commands
        /// skip sending the close message to a window that is already closing.
        /// </summary>
        private bool IsClosing;

        public Typeface Typeface { get; set; }
        public double TypeFontSize { get; set; }
        public double DpiScale { get; set; }

        // Repository-related properties
        public DelegateCommand SaveReposCommand { get; set; }
        public DelegateCommand CancelReposCommand { get; set; }
        public DelegateCommand LaunchURLCommand { get; set; }

        public DataService.Wrappers.REPOSITORYVM RepositoryData { get; set; }
        public System.Collections.Generic.List<string> DropListCity { get; set; }
        public System.Collections.Generic.List<string> DropListState { get; set; }
        public System.Collections.Generic.List<string> DropListCountry { get; set; }

        public RepositoryViewModel(IDataService dataService, IFenvalixDialogService dialogService, IMediaService mediaService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _MediaService = mediaService;
            _CurrentDocument = null;
            _CurrentSource = null;

            SaveReposCommand = new DelegateCommand(ExecuteSaveReposCommand, CanExecSaveReposCmd);
            CancelReposCommand = new DelegateCommand(ExecuteCancelReposCommand, CanExecCancelReposCmd);
            LaunchURLCommand = new DelegateCommand(ExecuteLaunchURL, CanLaunchURL);
        }

        /// <summary>
        /// Needs Typeface, TypeFontSize and DpiScale set beforehand, as RepositoryEditor does;
        /// measures left-to-right in the current culture.
        /// </summary>
        public Size MeasureString(string candidate)
        {
            var formattedText = new FormattedText(
                candidate,
                System.Globalization.CultureInfo.CurrentCulture,
                FlowDirection.LeftToRight,
                Typeface,
                TypeFontSize,
                Brushes.Black,
                DpiScale);
            return new Size(formattedText.Width, formattedText.Height);
        }

        /// <summary>
        /// Called when the view's text is edited so the launch button re-evaluates CanLaunchURL
        /// against the new HOMEPAGEURL.
        /// </summary>
        public void UpdateCommands()
        {
            LaunchURLCommand.RaiseCanExecuteChanged();
        }

        private bool CanLaunchURL()
        {
            return RepositoryData != null && !string.IsNullOrEmpty(RepositoryData.HOMEPAGEURL);
        }
        private void ExecuteLaunchURL()
        {
            _MediaService.DisplayFile(RepositoryData.HOMEPAGEURL, EMediaType.URL);
        }

        #region Repository commands and methods

        private bool CanExecSaveReposCmd()
        {
            return RepositoryData != null && RepositoryData.IsChanged;
        }

        /// <summary>
        /// After the data service saves the record, the same object and its ID are attached to the
        /// current document's source if there is one, otherwise to the current source; if neither
        /// exists the record is saved but linked to nothing.
        /// </summary>
        private void ExecuteSaveReposCommand()
        {
            _DataService.SaveRepository(RepositoryData);
            _CurrentDocument = _DataService.GetCurrentDocument();
            _CurrentSource = _DataService.GetCurrentSource();
            if (_CurrentDocument != null && _CurrentDocument.SOURCE != null)
            {
                _CurrentDocument.SOURCE.Repository = RepositoryData;
                _CurrentDocument.SOURCE.REPOSITORYID = RepositoryData.REPOSITORYID;
            }
            else if (_CurrentSource != null)
            {
                _CurrentSource.Repository = RepositoryData;
                _CurrentSource.REPOSITORYID = RepositoryData.REPOSITORYID;
            }
            // Changes are accepted before CleanupData drops the reference, so a later
            // SaveCheckonClosing sees RepositoryData null and does not prompt again.
            RepositoryData.AcceptChanges();
            CleanupData();
            if (!IsClosing)
            { Messenger.Default.Send<string>("CLOSE REPOSITORY WINDOW"); }
        }

        private bool CanExecCancelReposCmd()
        {
            return true;
        }

        /// <summary>
        /// Unsaved edits are rolled back on the record itself, which matters because that record
        /// may be the same object held by a document's source.
        /// </summary>
        private void ExecuteCancelReposCommand()
        {
            if (RepositoryData != null && RepositoryData.IsChanged)
            {
                RepositoryData.RejectChanges();
            }
            CleanupData();
            if (!IsClosing)
            { Messenger.Default.Send<string>("CLOSE REPOSITORY WINDOW"); }
        }

        /// <summary>
        /// The record is looked up in order: the current document's source, then the current
        /// source, then the data service by ID. A missing REPOSITORYID counts as -1, so with
        /// reposID -1 a source without a repository matches and, if it caches no Repository object,
        /// LoadRepositoryID(-1) is called. A cached Repository is used as is, so edits apply to
        /// that shared object. The drop lists are reloaded on each call and announced by hand
        /// because they are plain properties.
        /// </summary>
        public void LoadCurrentRepository(long reposID)
        {
            RepositoryData = null;
            _CurrentDocument = _DataService.GetCurrentDocument();
            _CurrentSource = _DataService.GetCurrentSource();
            if (_CurrentDocument != null && _CurrentDocument.SOURCE != null
                && (_CurrentDocument.SOURCE.REPOSITORYID ?? -1) == reposID)
            { 
                if (_CurrentDocument.SOURCE.Repository != null)
                { RepositoryData = _CurrentDocument.SOURCE.Repository; }
                else
                { LoadRepositoryID(_CurrentDocument.SOURCE.REPOSITORYID ?? -1); }
            }
            else if (_CurrentSource != null && (_CurrentSource.REPOSITORYID ?? -1) == reposID)
            {
                if (_CurrentSource.Repository != null)
                { RepositoryData = _CurrentSource.Repository; }
                else
                { LoadRepositoryID(_CurrentSource.REPOSITORYID ?? -1); }
            }
            else
            { LoadRepositoryID(reposID); }

            // load corresponding dropdown/selection values
            DropListCity = _DataService.PlacePartLookupList(Constants.PLACE_INFOTYPE_CITY);
            RaisePropertiesChanged("DropListCity");
            DropListState = _DataService.PlacePartLookupList(Constants.PLACE_INFOTYPE_1STADMIN);
            RaisePropertiesChanged("DropListState");
            DropListCountry = _DataService.PlacePartLookupList(Constants.PLACE_INFOTYPE_COUNTRY);
            RaisePropertiesChanged("DropListCountry");
        }

        public void LoadRepositoryID(long reposID)
        {
            RepositoryData = _DataService.GetRepositoryVM(reposID);
        }

        /// <summary>
        /// Only a changed record triggers the Yes/No prompt; Yes saves, No rolls back, and in both
        /// cases IsClosing is set around the call so no close message is sent. Data is cleared
        /// either way.
        /// </summary>
        public void SaveCheckonClosing()
        {
            if (RepositoryData != null && RepositoryData.IsChanged)
            {
                IsClosing = true;
                if (_DialogService.ShowYesNoMessage("Save repository changes?", "Closing Repository Editor",
                    MessageBoxButtonDefault.Yes, null))
                {
                    ExecuteSaveReposCommand();
                }
                else
                {
                    ExecuteCancelReposCommand();
                }
                IsClosing = false;
            }
            CleanupData();
        }

        public void CleanupData()
        {
            RepositoryData = null;
            DropListCity = null;
            DropListState = null;
            DropListCountry = null;
            _CurrentSource = null;
            _CurrentDocument = null;
        }
        #endregion

        /// <summary>
        /// Removes this view model's messenger registrations; the window calls it on closing.
        /// </summary>
        public void CleanUp()
        {
            // need to deregister since not closed by command button
            Messenger.Default.Unregister(this);
        }
    }
}
