/*
 * Lets the user choose a project and hands back the path of its .ged data file through
 * Projdatapath. On load it reads the root folder from a registry preference, or falls back to a
 * folder under the user's documents, then lists each project whose expected folder, data folder
 * and .ged file all exist. OK and double-click rebuild the .ged path from the selected name, while
 * Browse takes a .fh_proj or .ged file directly. Handlers end by setting DialogResult, so the
 * window must be shown with ShowDialog, and the caller reads Projdatapath after a true result.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using DevExpress.Xpf.Core;

namespace Fenvalix.Common
{
    /// <summary>
    /// For FHist Project Selection and organization
    /// </summary>
    public partial class FHistProjectSelector : ThemedWindow
    {
        /// <summary>
        /// Root folder holding one subfolder per project; it is set only in Window_Loaded and
        /// reused by btnOK_Click to rebuild the path, and stays null when neither a registry value
        /// nor the default folder was found.
        /// </summary>
        private string _rootpath;

        private IFenvalixDialogService _dialogService;

		public string Projdatapath { get; set; }

        public FHistProjectSelector()
        {
            InitializeComponent();
			_dialogService = new FenvalixDialogService(null);
			// Content and window size are scaled by the same factor so the enlarged layout is not
			// clipped; with a zoom of 1.25 a 400-wide window becomes 500 wide.
			double zoomScale = FenvalixGlobal.ZoomScale;
			((FrameworkElement)Content).LayoutTransform = new ScaleTransform(zoomScale, zoomScale);
			Height *= zoomScale;
			Width *= zoomScale;
        }


        /// <summary>
        /// Window loads FH project data structure from FH root folder. Nothing is saved and the .ged data file
        /// path must be accessed by the caller via the Projdatapath variable
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Cleared first so an early return leaves it empty rather than holding an earlier
                // value.
                Projdatapath = "";
                var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\Calico Pie\\Family Historian\\2.0\\Preferences");
                if (key != null)
                {
                    // GetValue returns the supplied empty string when the value is missing, so
                    // _rootpath is then empty rather than null.
                    _rootpath = key.GetValue("FH Root Folder", "").ToString();
                    key.Close();
                }
				// IsNullOrEmpty covers both a missing key (null) and a missing value (empty); the
				// default folder is taken only if it exists on disk.
				if (string.IsNullOrEmpty(_rootpath))
				{
					string defaultProjdatapath = Path.Combine(SystemInfo.UserDocsPath(), "Family Historian Projects");
					if (Directory.Exists(defaultProjdatapath))
					{
						_rootpath = defaultProjdatapath;
					}
                }
				if (string.IsNullOrEmpty(_rootpath))
				{
					// With no root folder, OK is disabled and the list shows guidance text instead
					// of project names, pointing the user to Browse.
					btnOK.IsEnabled = false;
					projectListBox.Items.Add("<No Family Historian Projects Found>");
					projectListBox.Items.Add("       Use browse function.");
					return;
				}
				// Only a registry value can reach here naming a folder that does not exist,
				// because the default folder was already checked for existence.
				if (!Directory.Exists(_rootpath))
                {
                    btnOK.IsEnabled = false;
                    projectListBox.Items.Add("       <Family Historian Projects folder not found.>");
                    projectListBox.Items.Add("Check Family Historian project settings or use browse function.");
                    return;
                }

                DirectoryInfo dirInfo = new DirectoryInfo(_rootpath);
                DirectoryInfo[] allProjects = dirInfo.GetDirectories();
                foreach (DirectoryInfo projFolder in allProjects)
                {
                    if (projFolder.Exists)
                    {
                        FileInfo[] projFile = projFolder.GetFiles("*.fh_proj");     // project name is also project file name
                        for (int i = 0; i < projFile.Length; i++)
                        {
                            string projname = Path.GetFileNameWithoutExtension(projFile[i].FullName);
                            // The folder path is rebuilt from the project file's name, not from
                            // projFolder, so a project is listed only when its folder has the same
                            // name as its .fh_proj file. For root R and file Smith.fh_proj this
                            // checks R\Smith\, R\Smith\Smith.fh_data and
                            // R\Smith\Smith.fh_data\Smith.ged.
                            string projfolderpath = string.Format("{0}\\{1}\\", _rootpath, projname);
                            string projdatapath = projfolderpath + projname + ".fh_data\\" + projname + ".ged";
                            if (Directory.Exists(projfolderpath) && Directory.Exists(projfolderpath + projname + ".fh_data") && File.Exists(projdatapath))
                            {
                                projectListBox.Items.Add(projname);             // legitimate Fam Hist project found
                            }
                        }
                    }
                }
                // Reached when the root exists but holds no valid project, so the same guidance as
                // for a missing root is shown.
                if (projectListBox.Items.Count == 0)
                {
                    btnOK.IsEnabled = false;
                    projectListBox.Items.Add("<No Family Historian Projects Found>");
                    projectListBox.Items.Add("       Use browse function.");
                    return;
                }
                // Preselects the first project so OK works without a click; the placeholder
                // branches return before this and leave nothing selected.
                projectListBox.SelectedIndex = 0;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred setting up the list of Family Historian Projects", "Contact Fenvalix Support", ex.Message, true);
                Projdatapath = "";
                // Closes the dialog with a false result after the error has been logged and shown.
                DialogResult = false;
            }
        }
        /// <summary>
        /// Select the highlighted project to pass to the import routine.
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (projectListBox.SelectedIndex < 0)
                {
                    _dialogService.ShowInfoMessage("Please select the desired project file.", "No selection made");
                }
                else
                {
                    // Rebuilds the same path Window_Loaded validated, e.g. root R and selection
                    // Smith give R\Smith\Smith.fh_data\Smith.ged; the file is checked again
                    // because it may have been removed since the list was built.
                    Projdatapath = string.Format("{0}\\{1}\\{1}.fh_data\\{1}.ged", _rootpath, projectListBox.SelectedItem);
                    if (!File.Exists(Projdatapath))
                    {
                        _dialogService.ShowInfoMessage("Invalid Family Historian Project configuration", "File selection failure");
                        // A failed check closes the dialog with a false result, and Projdatapath
                        // keeps the path that was rejected.
                        DialogResult = false;
                    }
                    else
                    {
                        DialogResult = true;
                    }
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while selecting a Family Historian Project", "Contact Fenvalix Support", ex.Message, true);
                Projdatapath = "";
                DialogResult = false;
            }
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            Projdatapath = "";
            DialogResult = false;
        }

        private void btnBrowse_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog
                {
                    Title = "Select an existing database to open",
                    Filter = "Family Historian Project (*.fh_proj)|*.fh_proj|Family Historian Data file (*.ged)|*.ged",
                    DefaultExt = ".ged"
                };
                // ShowDialog returns a nullable bool; comparing with false makes cancelling the
                // file picker cancel this whole window too.
                if (dlg.ShowDialog() == false)
                {
                    Projdatapath = "";                  // selection cancelled
                    DialogResult = false;
                    return;
                }

                // The final true argument makes the extension test case-insensitive, so .FH_PROJ
                // also matches.
                if (string.Compare(Path.GetExtension(dlg.FileName), ".fh_proj", true) == 0)
                {
                    string projname = Path.GetFileNameWithoutExtension(dlg.FileName);
                    // A project file is mapped to the .ged inside its sibling data folder:
                    // D:\x\Smith.fh_proj gives D:\x\Smith.fh_data\Smith.ged.
                    Projdatapath = string.Format("{0}\\{1}.fh_data\\{1}.ged", Path.GetDirectoryName(dlg.FileName), projname);
                    if (!File.Exists(Projdatapath))
                    {
                        string filename = Path.GetFileName(Projdatapath);
                        // On failure the window stays open so the user can browse again, and the
                        // message names the .ged file to look for.
                        _dialogService.ShowErrorMessage(string.Format("Invalid Family Historian Project configuration. Try browsing for {0}", filename), "File selection failure");
                    }
                    else
                    {
                        DialogResult = true;
                    }
                }
                else if (string.Compare(Path.GetExtension(dlg.FileName), ".ged", true) != 0)
                {
                    _dialogService.ShowInfoMessage("Unexpected file type.   Select a .ged file.", "Unexpected File Type");
                    Projdatapath = dlg.FileName;         // unexpected file type
                }
                else
                {
                    // A .ged file is accepted as chosen, without checking for a project folder
                    // around it.
                    Projdatapath = dlg.FileName;         // selection complete and correct
                    DialogResult = true;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("An error occurred while selecting a Family Historian Project", "Contact Fenvalix Support", ex.Message, true);
                Projdatapath = "";
                DialogResult = false;
            }

        }
        /// <summary>
        /// Double-clicking a list entry runs the same path building, checks and closing logic as
        /// the OK button.
        /// </summary>
        private void projectListBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            btnOK_Click(sender, e);
        }
    }
}
