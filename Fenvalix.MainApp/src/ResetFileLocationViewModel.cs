namespace Fenvalix.MainApp
{
    using Fenvalix.Common;
    using Fenvalix.DataService;
    using DevExpress.Mvvm;
    using System;
    using System.IO;
    using System.Windows.Forms;

    /// <summary>
    /// Handles all of the ResetFileLocationView page
    /// </summary>
    /// <remarks>
    /// A simple dialog for users to reset file locations in combination with external files display on FBO page
    /// </remarks>
    public class ResetFileLocationViewModel : FenvalixPanelViewModel
    {
        #region Fields
        IDataService _DataService;
        IFenvalixDialogService _DialogService;

        private string _filePath;

        #endregion Fields
        #region Properties

        public DelegateCommand OpenFileSelectCommand { get; set; }
        public string FilePath
        {
            get { return _filePath; }
            set { _filePath = value; RaisePropertyChanged("FilePath"); }
        }

        #endregion Properties

        #region Constructors & Initialization
        /// <summary>
        /// Only object constructor
        /// </summary>
        public ResetFileLocationViewModel(IDataService datasvc, IFenvalixDialogService dialogsvc)
        {
            this._DataService = datasvc;
            this._DialogService = dialogsvc;

            OpenFileSelectCommand = new DelegateCommand(ExecuteOpenFileSelectCommand, CanExecOpenFileCmd);
        }
        #endregion Constructors

        /// <summary>
        /// Returns true only for a file that exists now; a null or empty path fails and shows the
        /// warning.
        /// </summary>
        public bool CheckSavePath()
        {
            if(File.Exists(_filePath))
            {
                return true;
            }
            else
            {
                _DialogService.ShowWarningMessage("This file does not exist.", "File Selection Warning");

                return false;
            }
        }

        #region Can Execute

        private bool CanExecOpenFileCmd()
        {
            return true;
        }

        #endregion Can Execute
        #region Execute
        private void ExecuteOpenFileSelectCommand()
        {
            try
            {
                LogUtil.Log("OpenFileSelectCommand:  Start", ELogPriority.Information);

                // Ask the user for the new location of the external file.
                OpenFileDialog openFile = new OpenFileDialog()
                {
                    Title = "Select external file",
                    CheckFileExists = true
                };
                // The dialog result is ignored; a cancelled dialog leaves FileName empty, so
                // FilePath is kept.
                openFile.ShowDialog();

                // If user selects no file, the file name stays empty.
                if (openFile.FileName != string.Empty)
                {
                    FilePath = openFile.FileName;
                }
            }

            catch (Exception ex)
            {
                // The error is logged and shown, but FilePath keeps its previous value.
                LogUtil.LogException(ex);

                _DialogService.ShowExceptionMessage("Error while selecting an external file location.", "Report this to Fenvalix support, but safe to proceed.", ex.Message);
            }
        }
        #endregion // Command Implementation
    }
}
