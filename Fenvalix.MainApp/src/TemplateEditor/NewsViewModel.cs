/*
 * Holds the editing state for a list of news items kept in a director file that the user picks.
 * The load command chooses a path through an open dialog and then asks the news service to read
 * it, reporting failures in message dialogs. The save command chooses a path and asks the service
 * to write the collection there. NewsItems is not stored here; every read asks the news service
 * for the collection of the current path. NewNewsItem supplies blank items for rows added in the
 * grid.
 */
using System;
using System.IO;
using System.Linq; // for .Where()
using System.Windows.Input; // for ICommand

using DevExpress.Mvvm;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System.Windows;

namespace Fenvalix.MainApp.TemplateEditor
{
    public class NewsViewModel : FenvalixPanelViewModel
    {
        #region Fields

        private IDataService _DataService;
        private IFenvalixDialogService _DialogService;
        private INewsService _NewsService;

        /// <summary>
        /// Current director file path; reset to an empty string when a dialog step throws.
        /// </summary>
        private string _DirectorPath;

        private NewsItemModelVM _newsItem;

        #endregion // Fields
        #region Commands
        public DelegateCommand LoadDirectorCommand { get; set; }
        public DelegateCommand SaveDirectorCommand { get; set; }
        public DelegateCommand DeleteNewsItemCommand { get; set; }

        #endregion // Commands

        #region Constructor

        public NewsViewModel(IDataService dataService, IFenvalixDialogService dialogService, INewsService newsService)
        {
            _DataService = dataService;
            _DialogService = dialogService;
            _NewsService = newsService;

            LoadDirectorCommand = new DelegateCommand(ExecuteLoadDirector, CanLoadDirector);
            SaveDirectorCommand = new DelegateCommand(ExecuteSaveDirector, CanSaveDirector);
            DeleteNewsItemCommand = new DelegateCommand(ExecuteDeleteNewsItem, CanDeleteNewsItem);

        }

        #endregion // Constructor
        #region Properties

        public string DirectorPath
        {
            get { return _DirectorPath; }
            set
            {
                _DirectorPath = value;
                RaisePropertiesChanged();
            }
        }

        public NewsItemModelVM NewsItem
        {
            get { return _newsItem; }
            set
            {
                _newsItem = value;
                RaisePropertiesChanged();
            }
        }

        /// <summary>
        /// Computed on every read from _DirectorPath, so views see the new collection only after a
        /// change notification.
        /// </summary>
        public ChangeTrackingCollection<NewsItemModelVM> NewsItems => _NewsService.GetNewsItemCollection(_DirectorPath);


        #endregion // Properties

        #region Private Methods

        /// <summary>
        /// Delete is enabled only while an item is selected.
        /// </summary>
        private bool CanDeleteNewsItem()
        {
            return NewsItem != null;
        }

        private void ExecuteDeleteNewsItem()
        {
            _NewsService.DeleteNewsItem(NewsItem);
            // The service changed the collection, so NewsItems is announced again for bound views
            // to re-read it.
            RaisePropertiesChanged(nameof(NewsItems));
        }


        private bool CanSaveDirector()
        {
            return true;
        }

        /// <summary>
        /// Prefills the save dialog with the current path; on confirm it stores the chosen path and
        /// has the service write the collection to it.
        /// </summary>
        private void ExecuteSaveDirector()
        {
            try
            {
                Microsoft.Win32.SaveFileDialog saveFileDlg = new Microsoft.Win32.SaveFileDialog();

                saveFileDlg.FileName = _DirectorPath;
                // Skipped for a null or empty path, which has no folder to start the dialog in.
                if (!string.IsNullOrEmpty(_DirectorPath))
                    saveFileDlg.InitialDirectory = Path.GetDirectoryName(_DirectorPath);
                saveFileDlg.Title = "Select News Director file to Save";

                if (saveFileDlg.ShowDialog() == true)
                {
                    // Assigns the field directly, so no change notification is raised for
                    // DirectorPath here.
                    _DirectorPath = saveFileDlg.FileName;
                    _NewsService.SaveNewsItemCollection(_DirectorPath);
                }
            }
            catch (Exception e)
            {
                _DialogService.ShowExceptionMessage(
                    "The News Director file could not be saved.",
                    "Contact support@helpdesk.example",
                    e.Message,
                    true, null);
                // On any failure the path is cleared, so the next dialog opens without a prefilled
                // name.
                _DirectorPath = string.Empty;
            }


        }
        private bool CanLoadDirector()
        {
            return true;
        }

        /// <summary>
        /// Picks a director path, then reads it through the service; a dialog failure clears the
        /// path and stops before the read.
        /// </summary>
        private void ExecuteLoadDirector()
        {
            try
            {
                Microsoft.Win32.OpenFileDialog openFileDlg = new Microsoft.Win32.OpenFileDialog();
                openFileDlg.DefaultExt = ".jsn";
                openFileDlg.Filter = "Director (json) (.jsn)|*.jsn";

                openFileDlg.FileName = _DirectorPath;
                // With both checks off, the dialog accepts a name that does not exist yet, so a
                // new director file can be named here.
                openFileDlg.CheckPathExists = false;
                openFileDlg.CheckFileExists = false;

                if (!string.IsNullOrEmpty(_DirectorPath))
                    openFileDlg.InitialDirectory = Path.GetDirectoryName(_DirectorPath);
                openFileDlg.Title = "Select Director file for News";

                if (openFileDlg.ShowDialog() == true)
                {
                    // Goes through the property so change notification is raised; a cancelled
                    // dialog leaves the old path unchanged.
                    DirectorPath = openFileDlg.FileName;
                }
            }
            catch (Exception e)
            {
                _DialogService.ShowExceptionMessage(
                    "The News Director file could not be opened or created.",
                    "Contact support@helpdesk.example",
                    e.Message,
                    true, null);
                _DirectorPath = string.Empty;
                return;
            }

            try
            {
                // The returned collection is not kept; a read failure is reported here with its
                // own message.
                _NewsService.GetNewsItemCollection(_DirectorPath);
            }
            catch (Exception e)
            {
                _DialogService.ShowExceptionMessage(
                    "The News Director file could not be read.",
                    "Contact support@helpdesk.example",
                    e.Message,
                    true, null);
            }


            // For example, a first load that is cancelled leaves the field null, and it becomes an
            // empty string here.
            if (_DirectorPath == null) _DirectorPath = string.Empty;

        }



        /// <summary>
        /// Builds a blank item with ID 0, empty text fields and version fields 4, 0, 0, 0; NewsView
        /// uses it as the object for a row added in its grid.
        /// </summary>
        public NewsItemModelVM NewNewsItem()
        {
            NewsItemModelVM newsItemVM = new NewsItemModelVM(new NewsItemModel
            {
                ID = 0,
                TabCaption = string.Empty,
                PublishDate = string.Empty,
                MajorVersionNo = 4,
                MinorVersionNo = 0,
                ReleaseVersionNo = 0,
                BuildVersionNo = 0,
                FileURL = string.Empty
            }
                );
            return newsItemVM;
        }
        #endregion // Private Methods

    }
}
