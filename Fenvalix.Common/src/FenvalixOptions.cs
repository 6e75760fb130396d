/*
 * Holds every user-adjustable application option in one object that is saved as JSON and shown in
 * a settings editor. The attributes on each property decide how it appears in that editor:
 * Browsable hides it, Category groups it, DisplayName and Description label it, and Display Order
 * sorts it. The constructor calls ResetConfigDefaults, so every instance starts fully populated
 * before any saved values are applied through the public setters. Six folder properties share one
 * pattern: the getter falls back to Documents, and the setter makes the path absolute and leaves
 * either an existing folder or Documents; three of these setters also offer to create a missing
 * folder. Other setters have side effects as well (the zoom broadcast, theme application and the
 * header column messages), so constructing, loading or resetting options can show dialogs, create
 * folders and notify other windows.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Windows;
using DevExpress.Mvvm;
using Microsoft.Win32;
using Newtonsoft.Json;
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json.Converters;

namespace Fenvalix.Common
{
    /// <summary>
    /// Hold all options set by user
    /// </summary>
    [JsonObject(MemberSerialization.OptOut)]
    public class FenvalixOptions
    {
// ReSharper disable InconsistentNaming
        [Browsable(false)]
        public const int CURRENT_VERSION = 1;
// ReSharper restore InconsistentNaming

        private string _startingDataFolderPath;
        /// <summary>
        /// Backing field for BackupFolderPath. It starts null, the setter stores empty text for a
        /// null value, and the getter substitutes Documents for empty. Being private, it is not
        /// written by the OptOut JSON mode; only the public property reaches the file.
        /// </summary>
        private string _backupFolderPath;
        /// <summary>
        /// Field initialisers run before the constructor body, so 1.0 is already in place when
        /// ResetConfigDefaults runs. That method does not assign the zoom, so building a new
        /// instance sends no ZoomScaleChangeMessage.
        /// </summary>
        private double _zoomScalingFactor = 1.0;
        /// <summary>
        /// Theme name as last stored. ResetConfigDefaults writes here directly, while ThemeName's
        /// setter writes here and then applies the theme, so after a reset this field and the live
        /// theme can differ.
        /// </summary>
        private string _themeName;
        /// <summary>
        /// Header text for the first Subject user-field column. It starts null, and the setter
        /// compares against it with != to decide whether to broadcast the column-update message.
        /// </summary>
        private string _UserFieldHdr1;
        /// <summary>
        /// Second Subject header, with the same null start and the same change check as the first.
        /// </summary>
        private string _UserFieldHdr2;
        /// <summary>
        /// Information Record header fields. They follow the same change-then-broadcast rule as the
        /// Subject headers and send the same message text.
        /// </summary>
        private string _IRUserFieldHdr1;
        private string _IRUserFieldHdr2;
        /// <summary>
        /// Backing field for DefaultRootMediaFolder. Its setter stores "" for null, which is the
        /// same value as the string.Empty used by the other folder setters.
        /// </summary>
        private string _rootMediaPath;
        /// <summary>
        /// Backing field for the GEDCOM export starting folder. Its setter makes the path absolute
        /// and checks that the folder exists, but shows no creation prompt.
        /// </summary>
        private string _startingExportFolderPath;
        /// <summary>
        /// JPEG export starting folder. It is handled like the GEDCOM export field, with its own
        /// warning text.
        /// </summary>
        private string _startingJpgExportFolderPath;
        /// <summary>
        /// Excel export starting folder, handled like the other two export fields.
        /// </summary>
        private string _startingExcelExportFolderPath;
        /// <summary>
        /// Hidden from the editor but still saved. The DefaultRootMediaFolder setter sets this back
        /// to true whenever the folder value actually changes.
        /// </summary>
        [Browsable(false)]
        public bool UseDefaultRootMediaFolder { get; set; } = true;

        #region Configuration Information
        /// <summary>
        /// Hidden from the editor but persisted. ResetConfigDefaults does not touch it, so it stays
        /// 0 unless set elsewhere or loaded from the file.
        /// </summary>
        [Browsable(false)]
        public int ConfigurationVersion { get; set; }

        /// <summary>
        /// Hidden but persisted string. ResetConfigDefaults sets it to empty text, so a user reset
        /// clears any stored serial number along with the other settings.
        /// </summary>
        [Browsable(false)]
        public string SerialNumber { get; set; }

        /// <summary>
        /// Name of the last user, hidden from the editor. A reset sets it to empty text, and
        /// LastUserID to 0 in the same pass.
        /// </summary>
        [Browsable(false)]
        public string LastUser { get; set; }

        /// <summary>
        /// Numeric identifier paired with LastUser. A reset gives 0.
        /// </summary>
        [Browsable(false)]
        public long LastUserID { get; set; }

        /// <summary>
        /// Hidden flag that nothing in this class assigns, so it stays false unless the saved file
        /// supplies it. It is a separate key from the visible UsePrevDB option.
        /// </summary>
        [Browsable(false)]
        public bool UsePrevDBte { get; set; }

        /// <summary>
        /// Path of the last database, stored as plain text. Unlike the folder options it has no
        /// validating setter, so any text is kept as given. A reset sets it to empty text.
        /// </summary>
        [Browsable(false)]
        public string LastDBPath { get; set; }


        #region MRU

        /// <summary>
        /// Hidden long counter that ResetConfigDefaults sets back to 0.
        /// </summary>
        [Browsable(false)]
        public long MaxNewsID { get; set; }


        /// <summary>
        /// Hidden version text that a reset sets to empty. It is kept as a string, and this class
        /// does no version parsing on it.
        /// </summary>
        [Browsable(false)]
        public string LastClzVersion { get; set; }

        #endregion

        #endregion



        #region Frequently Used Main App Options

        /// <summary>
        /// Browsable(false) hides this from the settings editor even though it has Display,
        /// Category and Description attributes; the Display Order only matters if it is shown
        /// again. The visible theme choice is ThemeName.
        /// </summary>
        [Browsable(false)]
        [Display(Order = 0)]
        [Category("General")]
        [DisplayName("Display theme")]
        [Description("The theme to be used in the Fenvalix screen appearance.")]
        public string AppStyleName { get; set; }

        /// <summary>
        /// Display Order values sort the editor entries across all categories. Gaps in the
        /// numbering (for example 190 and 196) leave room to insert new options without
        /// renumbering.
        /// </summary>
        [Display(Order = 1)]
        [Category("General")]
        [DisplayName("Maximum number of Most Recent Used files")]
        [Description("Maximum number of files to be held in the Most Recently Used files list.")]
        public int UserMaxMRUFiles { get; set; }

        /// <summary>
        /// Display Order 2 places this right after the MRU count in the editor. Edits made there
        /// run the same setter as a JSON load, so a typed path is made absolute, checked for
        /// existence and may bring up the creation prompt.
        /// </summary>
        [Display(Order = 2)]
        [Category("General")]
        [DisplayName("Default data folder location")]
        [Description("Starting folder initially display when selecting a Fenvalix database to open or location to create a new one.")]

        public string StartingDataFolderPath
        {
            // The getter never returns an empty string. An unset or empty field reads back as the
            // user's Documents folder. The setter's equality check compares against the raw field,
            // not against this getter's fallback.
            get {
                // Example: a stored "D:\Genealogy" comes back unchanged, while an empty field
                // comes back as the Documents path without that path being written into the field.
                // JSON saving reads this getter, so an empty field is written to the file as the
                // Documents path.
                if (!String.IsNullOrEmpty(_startingDataFolderPath))
                    return _startingDataFolderPath;

                // Show My Documents folder as default
                return Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            }

            // The setter runs four steps, and each one reads the field as the step before left it:
            // store the value, make it absolute, offer to create a missing folder, then fall back
            // to Documents. Reordering them changes which value the later checks see.
            set {
                // Assigning the value the field already holds returns immediately, with no path
                // expansion and no folder prompt. Assigning Documents while the field is empty
                // still runs the full validation, because the field is empty, not Documents.
                if (_startingDataFolderPath == value)
                    return;

                // Null is stored as empty so the String checks below never see null.
                _startingDataFolderPath = value ?? string.Empty;

                // Expand any .. or . in the path.
                try {
                    // Path.GetFullPath resolves relative paths against the process's current
                    // directory. For example, with a current directory of C:\App, "..\Data"
                    // becomes C:\Data. Invalid characters or formats throw, which is handled by
                    // the catch below.
                    if (!String.IsNullOrEmpty(_startingDataFolderPath)) {
                        // Convert to full path (expand any . or .. parts).
                        _startingDataFolderPath = Path.GetFullPath(_startingDataFolderPath);
                    }
                }
                catch (Exception commonException) {
                    // A malformed path shows a warning and is replaced with Documents. Control
                    // then continues to the existence check.
                    ClzMessageBox.Show("Invalid starting data folder path.  " + commonException.Message,
                        "Invalid Directory Path",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning
                    );

                    // Fallback to My Documents
                    _startingDataFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }

                // If folder doesn't exist, prompt to create it
                if (!String.IsNullOrEmpty(_startingDataFolderPath) && !Directory.Exists(_startingDataFolderPath)) {
                    // This runs for any folder that does not exist, including during
                    // deserialization and during ResetConfigDefaults. Loading options can
                    // therefore show a Yes/No dialog.
                    MessageBoxResult result = ClzMessageBox.Show(
                        "Fenvalix data folder does not exist at " + _startingDataFolderPath +
                        Environment.NewLine + "Create a new folder? (If no, edit in program Options.)",
                        "Folder not found",
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Question,
                        MessageBoxButtonDefault.Yes
                    );

                    // Only Yes tries to create the folder. No leaves the value as is, so the final
                    // check below swaps it for Documents.
                    if (result == MessageBoxResult.Yes) {
                        // Errors from CreateDirectory, such as denied access or an unavailable
                        // drive, are caught here so the setter completes and the fallback below
                        // still runs.
                        try {
                            // CreateDirectory also creates any missing parent folders.
                            Directory.CreateDirectory(_startingDataFolderPath);
                        }
                        catch (Exception commonException) {
                            // The failure goes to the log only. The setter raises no further
                            // dialog for it, so the user just ends up with the Documents path in
                            // this option.
                            LogUtil.Log("Error attempting to create Data folder");
                            LogUtil.LogException(commonException);
                            // Clearing the field on failure sends it to the Documents fallback
                            // below.
                            _startingDataFolderPath = string.Empty;
                        }
                    }
                }

                // If still invalid, fallback to My Documents
                if (String.IsNullOrEmpty(_startingDataFolderPath) || !Directory.Exists(_startingDataFolderPath)) {
                    // After the setter finishes, the field always holds either an existing folder
                    // or the Documents path.
                    _startingDataFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }
            }
        }

        /// <summary>
        /// Visible int with a default of 200 from ResetConfigDefaults. No range check is applied
        /// here, so any int from the editor or the file is stored as given.
        /// </summary>
        [Display(Order = 3)]
        [Category("General")]
        [DisplayName("Maximum number of Activities to be tracked")]
        [Description("The database overview feature on the Home tab page displays an Activity History list of records you have created, edited, deleted.  This value sets the maximum number of items saved for that list.")]
        public int MaxNumberActivitiesTracked { get; set; }

        /// <summary>
        /// Defaults to true, so deletions from the main lists ask for confirmation until the user
        /// turns this off.
        /// </summary>
        [Display(Order = 4)]
        [Category("General")]
        [DisplayName("Ask to confirm deletions from main lists")]
        [Description("Always ask to confirm a deletion from the main lists (Subject, Information Records, Sources, Repositories, Research).")]
        public bool ConfirmMainListDeletions { get; set; }

        #endregion

        #region Convenience Options

        /// <summary>
        /// Hidden int that a reset sets to 25. Only a reset or the saved file changes it.
        /// </summary>
        [Browsable(false)]
        public int SplashDuration { get; set; }

        /// <summary>
        /// Hidden flag paired with SplashDuration. A reset gives true.
        /// </summary>
        [Browsable(false)]
        public bool ShowSplash { get; set; }

        /// <summary>
        /// StringEnumConverter saves the enum member name, not its number. Renaming a member breaks
        /// loading of older files for that option, while reordering members is harmless.
        /// </summary>
        [Display(Order= 11)]
        [Category("Application Startup")]
        [DisplayName("User designation at startup")]
        [Description("Determines the method used to designate the Fenvalix user's identity.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EUserStartup UserAtStartup { get; set; }

        /// <summary>
        /// Visible flag for reopening the last database, with a reset default of true. It is a
        /// different key from the hidden UsePrevDBte.
        /// </summary>
        [Display(Order = 12)]
        [Category("Application Startup")]
        [DisplayName("Use Previous Database")]
        [Description("Always open the last used database when starting Fenvalix.")]
        public bool UsePrevDB { get; set; }

        /// <summary>
        /// Saved by enum member name through StringEnumConverter. A reset selects
        /// Information_Records.
        /// </summary>
        [Display(Order = 13)]
        [Category("Application Startup")]
        [DisplayName("Main screen at startup")]
        [Description("Choose which of the main screens will be displayed at startup.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EScreenTabTypes MainScreenStartup { get; set; }

        /// <summary>
        /// Visible flag with a reset default of true.
        /// </summary>
        [Display(Order = 14)]
        [Category("Application Startup")]
        [DisplayName("Show Help at startup after updates")]
        [Description("Forces display of the Help (includes news about updates) on startup following a software update.")]
        public bool ShowHelpAfterUpdate { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects Grid.
        /// </summary>
        [Display(Order = 15)]
        [Category("Application Startup")]
        [DisplayName("Starting screen type")]
        [Description("Designates whether the grid-type display or composite view will be first displayed.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EStartupListTypes GridTreeStartup { get; set; }

        /// <summary>
        /// Defaults to true, so the Tool Bar shows at startup until the user turns it off.
        /// </summary>
        [Display(Order = 16)]
        [Category("Application Startup")]
        [DisplayName("Display the Tool Bar at Startup")]
        [Description("The Tool Bar will be displayed on the main tabs when Fenvalix is started if this option is chosen.  Otherwise, click the Show Toolbar in the grid context menu (right click) to display it.")]
        public bool ToolBarStartup { get; set; }

        /// <summary>
        /// Defaults to false, so the Group Panel starts hidden until the user turns it on.
        /// </summary>
        [Display(Order = 17)]
        [Category("Application Startup")]
        [DisplayName("Display the Group Panel at Startup")]
        [Description("The Group Panel will be displayed for the grids shown on the main tabs when Fenvalix is started if this option is chosen.  Otherwise, click the Group Panel button or select Show Group Panel in the grid's context menu (right click) to display the panel when needed.")]
        public bool GroupPanelStartup { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects Subject.
        /// </summary>
        [Display(Order = 18)]
        [Category("Application Startup")]
        [DisplayName("Startup data type focus (Database Overview)")]
        [Description("Designates which type of data will be the focus in the Database Overview panel (Home tab) when first displayed.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EFocusDataType OverviewTypeDefault { get; set; }

        /// <summary>
        /// Visible flag with a reset default of true.
        /// </summary>
        [Display(Order = 19)]
        [Category("Application Startup")]
        [DisplayName("Check for Fenvalix software update at startup")]
        [Description("Select this option to have Fenvalix check whether a new version is available.  (Downloads and prompts for installation).")]
        public bool RunAutoUpdateOnStartup { get; set; }

        /// <summary>
        /// Defaults to false, so after a reset the application closes without asking for
        /// confirmation.
        /// </summary>
        [Display(Order = 20)]
        [Category("Application Shutdown / Database Closing")]
        [DisplayName("Show confirmation message before closing the Fenvalix application.")]
        [Description("A message box is shown to confirm the user's request to close Fenvalix is the desired action.")]
        public bool ConfirmAppClose { get; set; }

        /// <summary>
        /// There is no StringEnumConverter here, so this enum is saved as its number. Reordering or
        /// inserting EBackupOnDBClose members changes the meaning of stored values. The same
        /// applies to BackupDBonAppExit.
        /// </summary>
        [Display(Order = 21)]
        [Category("Application Shutdown / Database Closing")]
        [DisplayName("Archive Database on Database Closing")]
        [Description("Choose how backups are handled when a database is closed.  Either skip backups all the time, ask each time if backup should be done, or always backup the database (if changes were made).")]
        public EBackupOnDBClose BackupDBonClose { get; set; }

        /// <summary>
        /// Saved as a number, like BackupDBonClose, but the defaults differ: a reset sets this one
        /// to Always and BackupDBonClose to None.
        /// </summary>
        [Display(Order = 22)]
        [Category("Application Shutdown / Database Closing")]
        [DisplayName("Archive Database on Program Exit")]
        [Description("Choose how backups are handled when the program is closed.  Either skip backups all the time, ask each time if backup should be done, or always backup the database (if changes were made).")]
        public EBackupOnDBClose BackupDBonAppExit { get; set; }

        /// <summary>
        /// Still serialized even though it is hidden, so existing files keep round-tripping this
        /// key. The visible exit-backup choice is BackupDBonAppExit.
        /// </summary>
        [Browsable(false)]  //DEPRECATED.  Replaced by BackupDBonAppExit
        [Category("Application Shutdown / Database Closing")]
        [DisplayName("Archive Database on Program Exit")]
        [Description("Generates a compressed backup copy of the database each time Fenvalix is exited (if changes were made).")]
        public bool BackupDBonExit { get; set; }

        /// <summary>
        /// Defaults to true. It works together with MaxBackups, whose description treats 0 as
        /// unlimited only when date tagging is on.
        /// </summary>
        [Display(Order = 23)]
        [Category("Application Shutdown / Database Closing")]
        [DisplayName("Append date to archive filename (needed to retain multiple backups)")]
        [Description("Adds the current date and time to the filename of backup copy.  This is required if multiple backup copies are to be retained, otherwise only the latest backup is retained.")]
        public bool AppendDateToBUFilename { get; set; }

        /// <summary>
        /// Per the description, 0 means unlimited retention when date tagging
        /// (AppendDateToBUFilename) is on. The default is 8.
        /// </summary>
        [Display(Order = 24)]
        [Category("Application Shutdown / Database Closing")]
        [DisplayName("Maximum number of backup copies (per Fenvalix database file)")]
        [Description("Automatic backups on exit will start overwriting the oldest backup after this number of backup copies exist. Set to 0 for retention of unlimited backups if date tagging is turned on. This limit is only applied when automatic backups are generated.")]
        public int MaxBackups { get; set; }

        /// <summary>
        /// Display Order 25 puts the backup folder last among the shutdown options. Writes go
        /// through the same validate-and-fallback setter as the data folder.
        /// </summary>
        [Display(Order = 25)]
        [Category("Application Shutdown / Database Closing")]
        [DisplayName("Backup folder location")]
        [Description("Folder to be used for automatic backups; Serves as default location for manual archiving.")]
        public string BackupFolderPath {
            // Same rules as StartingDataFolderPath: an empty field reads as Documents, and the
            // setter normalises the path, offers to create the folder, and falls back to
            // Documents.
            get {
                // An empty field reads as Documents but the field itself is left unchanged.
                // Because saving reads this getter, the file still receives the Documents path.
                if (!String.IsNullOrEmpty(_backupFolderPath))
                    return _backupFolderPath;

                // Show My Documents folder as default
                return Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            }

            // Runs the same four ordered steps as StartingDataFolderPath, with its own warning and
            // log texts.
            set {
                // Compares against the raw field. Example: with the field holding "D:\Backups",
                // assigning "D:\Backups" returns here, while assigning "D:\Backups\" does not
                // match and runs all the steps again.
                if (_backupFolderPath == value)
                    return;

                // Null is stored as empty so the String checks below never see null.
                _backupFolderPath = value ?? string.Empty;

                // Expand any .. or . in the path.
                try {
                    // The path is converted to an absolute path relative to the current directory.
                    // Malformed input throws into the catch below.
                    if (!String.IsNullOrEmpty(_backupFolderPath)) {
                        // Convert to full path (expand any . or .. parts).
                        _backupFolderPath = Path.GetFullPath(_backupFolderPath);
                    }
                }
                catch (Exception commonException) {
                    // The exception's own message is added to the warning so the user sees why the
                    // path was rejected. The field then becomes Documents, and the existence check
                    // below still runs.
                    ClzMessageBox.Show("Invalid backup folder path.  " + commonException.Message,
                        "Invalid Directory Path",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning
                    );

                    // Fallback to My Documents
                    _backupFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }

                // If folder doesn't exist, prompt to create it
                if (!String.IsNullOrEmpty(_backupFolderPath) && !Directory.Exists(_backupFolderPath)) {
                    // An existing folder is required. When the folder is missing the user is asked
                    // whether to create it, and this can happen while options are loading.
                    MessageBoxResult result = ClzMessageBox.Show(
                        "Fenvalix data folder does not exist at " + _backupFolderPath +
                        Environment.NewLine + "Create a new folder? (If no, edit in program Options.)",
                        "Folder not found",
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Question,
                        MessageBoxButtonDefault.Yes
                    );

                    // Any answer other than Yes skips creation, which leaves the final check to
                    // replace the missing path with Documents.
                    if (result == MessageBoxResult.Yes) {
                        try {
                            // CreateDirectory builds every missing level of the path in one call
                            // and does not fail when the folder already exists.
                            Directory.CreateDirectory(_backupFolderPath);
                        }
                        catch (Exception commonException) {
                            // Logged rather than shown. The field is cleared next so that the
                            // Documents fallback applies.
                            LogUtil.Log("Error attempting to create backup folder");
                            LogUtil.LogException(commonException);
                            // A failed creation clears the field so the final check replaces it
                            // with Documents.
                            _backupFolderPath = string.Empty;
                        }
                    }
                }

                // If still invalid, fallback to My Documents
                if (String.IsNullOrEmpty(_backupFolderPath) || !Directory.Exists(_backupFolderPath)) {
                    // After this, the field always holds either an existing folder or Documents.
                    _backupFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }
            }
        }

        /// <summary>
        /// Hidden and defaulted to false, but still persisted.
        /// </summary>
        [Browsable(false)]
        [Category("Application Shutdown / Database Closing")]
        [DisplayName("Compact Database on Exit")]
        [Description("Eliminate empty space in the database to conserve disk space and organizes data for optimal performance.  Not usually necessary (due to slower shutdown).  Can be performed manually when required.  ")]
        public bool CompactDBonExit { get; set; }

        /// <summary>
        /// Hidden flag that a reset sets to false, together with CompactDBonExit.
        /// </summary>
        [Browsable(false)]
        [Category("Application Shutdown / Database Closing")]
        [DisplayName("Alert for compaction failures")]
        [Description("Display an error alert if the compaction process fails.")]
        public bool AlertOnCompactionFailure { get; set; }

        /// <summary>
        /// Hidden from the editor while still being serialized with its enum name.
        /// </summary>
        [Display(Order = 30)]
        [Browsable(false)]
        [Category("System Environment")]
        [DisplayName("Native language")]
        [Description("Select prefered language of the user.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ELangType Language { get; set; }

        /// <summary>
        /// Plain string with no validation, reset to empty text.
        /// </summary>
        [Display(Order = 31)]
        [Category("System Environment")]
        [DisplayName("Proxy User ID")]
        [Description("If a proxy server is used (uncommon), provide User ID.")]
        public string ProxyUserID { get; set; }

        /// <summary>
        /// Saved in the options JSON along with every other public property.
        /// </summary>
        [Display(Order = 32)]
        [Category("System Environment")]
        [DisplayName("Proxy Password")]
        [Description("If a proxy server is used (uncommon), provide the user's Password.")]
        public string ProxyPassword { get; set; }

        /// <summary>
        /// Visible flag with a reset default of true.
        /// </summary>
        [Display(Order = 33)]
        [Category("System Environment")]
        [DisplayName("Use Video H/W Acceleration")]
        [Description("Recommended to use video hardware acceleration unless internal media view is producing errors.")]
        public bool UseVideoHardwareAccel { get; set; }

        #endregion

        #region Display Options

        /// <summary>
        /// The setter below accepts any double without a range check, so a value such as 1.25 is
        /// stored and broadcast as given.
        /// </summary>
        [Display(Order = 40)]
        [Category("Display")]
        [DisplayName("Scaling factor for application window components")]
        [Description("This setting can be used to change the size of all the components in the main Fenvalix window.  A value of 1 is the normal setting.  Changing this will increase or decrease the size of all window components including fonts and spacing.")]
        public double ZoomScalingFactor {
            // The field initialiser gives 1.0 (normal size). ResetConfigDefaults does not change
            // it, so a reset keeps the current zoom.
            get => _zoomScalingFactor;
            // Messenger.Default is the DevExpress MVVM messenger. The message goes to recipients
            // registered for ZoomScaleChangeMessage and carries the value just stored in the
            // field.
            set {
                // There is no equality check, so every assignment, including each load from JSON,
                // broadcasts a ZoomScaleChangeMessage to registered windows.
                _zoomScalingFactor = value;

                // Tell other windows about the change
                Messenger.Default.Send(new ZoomScaleChangeMessage {ZoomScale = _zoomScalingFactor});
            }
        }

        /// <summary>
        /// Defaults to 12, as its description states. No range check is applied.
        /// </summary>
        [Display(Order = 41)]
        [Category("Display")]
        [DisplayName("Font Size for context menus")]
        [Description("This setting controls the size of the fonts used in the popup context menus. For larger menu appearance, enter values such as 16 or 20.  Adjust to match your needs. Default value: 12")]
        public int ContextMenuFontSize { get; set; }

        /// <summary>
        /// Display Order 42 in the Display group. This is the visible theme choice; the hidden
        /// AppStyleName holds a separate value.
        /// </summary>
        [Display(Order = 42)]
        [Category("Display")]
        [DisplayName("Theme Style")]
        [Description("This setting can be used to set the theme style Fenvalix should use when displaying all of the program's windows.")]
        public string ThemeName {
            // ResetConfigDefaults writes the backing field directly, so a reset changes the stored
            // name without applying the theme.
            get => _themeName;
            set {
                // The field is set before SetCurrentTheme is called, so code that reads ThemeName
                // during the theme change sees the new name. Any value, null included, is passed
                // on as given.
                _themeName = value;
                // Every assignment applies the theme immediately through ThemeManagerService,
                // including the one made when options are loaded.
                ThemeManagerService.SetCurrentTheme(_themeName);
            }
        }

        /// <summary>
        /// Visible flag with a reset default of true.
        /// </summary>
        [Display(Order = 43)]
        [Category("Display")]
        [DisplayName("Show horizontal lines on main grids")]
        [Description("Controls whether the horizontal lines will appear on the main grids.")]
        public bool ShowMainGridHorzLines { get; set; }

        /// <summary>
        /// Visible flag with a reset default of true.
        /// </summary>
        [Display(Order = 44)]
        [Category("Display")]
        [DisplayName("Show vertical lines on main grids")]
        [Description("Controls whether the vertical lines will appear on the main grids.")]
        public bool ShowMainGridVertLines { get; set; }

        /// <summary>
        /// Defaults to false, so main grid rows share one background after a reset.
        /// </summary>
        [Display(Order = 45)]
        [Category("Display")]
        [DisplayName("Alternate row backgrounds on main grids")]
        [Description("If set true, the background colors of rows in the main grids will alternate.")]
        public bool ShowMainGridAltLines { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 46)]
        [Category("Display")]
        [DisplayName("Show horizontal lines on Composite Views")]
        [Description("Controls whether the horizontal lines will appear on the Composite Views.")]
        public bool ShowCompViewHorzLines { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 47)]
        [Category("Display")]
        [DisplayName("Show vertical lines on Composite Views")]
        [Description("Controls whether the vertical lines will appear on the Options list.")]
        public bool ShowCompViewVertLines { get; set; }

        /// <summary>
        /// Reset default false.
        /// </summary>
        [Display(Order = 48)]
        [Category("Display")]
        [DisplayName("Alternate row backgrounds on Composite Views")]
        [Description("If set true, the background colors of rows in the list will alternate.")]
        public bool ShowCompViewAltLines { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 49)]
        [Category("Display")]
        [DisplayName("Show grid lines on Options list")]
        [Description("Controls whether the lines will appear on the Options list.")]
        public bool ShowPropGridLines { get; set; }

        /// <summary>
        /// Display Order 50. The setter broadcasts only on a real change, so assigning the same
        /// text from the editor or from the file sends nothing.
        /// </summary>
        [Display(Order = 50)]
        [Category("Display")]
        [DisplayName("Header text for User Field 1 column (Subjects)")]
        [Description("There are two additional user-definable fields for Subjects (UserField1 and UserField2).  This is the text to appear in the column header for UserField1.")]
        public string UserField1Header {
            // All four header setters broadcast the same string key. Recipients register on that
            // exact text, so changing it on one side requires changing it on the other.
            get => _UserFieldHdr1;
            set {  // Message to SubjectVM to establish columns has been added to ViewModels.Lists.SubjectVM at runtime -- on this key message.
                // The message is sent only when the text changes, and it is sent after the field
                // is assigned. A recipient that reads this property while handling the message
                // sees the new header.
                bool changed = _UserFieldHdr1 != value;
                _UserFieldHdr1 = value;
                // Example: with the field null, assigning "" counts as a change because null !=
                // "", so the message is sent even though no visible header text changed.
                if (changed)
                    Messenger.Default.Send("UPDATE THE USER FIELD COLUMNS");
            }
        }

        /// <summary>
        /// Uses the same change test and message as UserField1Header, for the second Subject
        /// column.
        /// </summary>
        [Display(Order = 51)]
        [Category("Display")]
        [DisplayName("Header text for User Field 2 column (Subjects)")]
        [Description("There are two additional user-definable fields for Subjects (UserField1 and UserField2).  This is the text to appear in the column header for UserField2.")]
        public string UserField2Header {
            // Returns the stored text, which is null only until ResetConfigDefaults assigns "User
            // Field 2" during construction.
            get => _UserFieldHdr2;
            set {  // Message to SubjectVM to establish columns has been added to ViewModels.Lists.SubjectVM at runtime -- on this key message.
                // The string != comparison is ordinal and case-sensitive, so changing "User Field
                // 2" to "user field 2" counts as a change and sends the message.
                bool changed = _UserFieldHdr2 != value;
                _UserFieldHdr2 = value;
                // Sends the same text as the first Subject header, so a recipient cannot tell from
                // the message alone which header changed.
                if (changed)
                    Messenger.Default.Send("UPDATE THE USER FIELD COLUMNS");
            }
        }

        /// <summary>
        /// Information Record counterpart of UserField1Header. A reset sets it to "User Field 1".
        /// </summary>
        [Display(Order = 52)]
        [Category("Display")]
        [DisplayName("Header text for User Field 1 column (Information Records)")]
        [Description("There are two additional user-definable fields for Information Records (UserField1 and UserField2).  This is the text to appear in the column header for UserField1.")]
        public string IRUserField1Header {
            get => _IRUserFieldHdr1;
            set {  // Message to InfoRecVM to establish columns has been added to ViewModels.Lists.InfoRecVM at runtime -- on this key message.
                bool changed = _IRUserFieldHdr1 != value;
                _IRUserFieldHdr1 = value;
                // A reset that changes all four headers sends four identical messages, one for
                // each header.
                if (changed)
                    Messenger.Default.Send("UPDATE THE USER FIELD COLUMNS");
            }
        }

        /// <summary>
        /// Second Information Record header. A reset sets it to "User Field 2".
        /// </summary>
        [Display(Order = 53)]
        [Category("Display")]
        [DisplayName("Header text for User Field 2 column (Information Records)")]
        [Description("There are two additional user-definable fields for Information Records (UserField1 and UserField2).  This is the text to appear in the column header for UserField2.")]
        public string IRUserField2Header {
            get => _IRUserFieldHdr2;
            set {  // Message to InfoRecVM to establish columns has been added to ViewModels.Lists.InfoRecVM at runtime -- on this key message.
                bool changed = _IRUserFieldHdr2 != value;
                _IRUserFieldHdr2 = value;
                if (changed)
                    Messenger.Default.Send("UPDATE THE USER FIELD COLUMNS");
            }
        }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 54)]
        [Category("Display")]
        [DisplayName("Expand the Analysis grid row hierarchy at initial display")]
        [Description("Controls whether the row tree structure in the Analysis grid is expanded on initial display if there is more than one row field.")]
        public bool ExpandAnalysisRows { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 55)]
        [Category("Display")]
        [DisplayName("Expand the Analysis grid column hierarchy at initial display")]
        [Description("Controls whether the column tree structure in the Analysis grid is expanded on initial display if there is more than one column field.")]
        public bool ExpandAnalysisColumns { get; set; }

        #endregion

        #region Media Files and Viewing Options

        /// <summary>
        /// Saved by member name. A reset selects AsLast.
        /// </summary>
        [Display(Order = 60)]
        [Category("Media Files and Viewing")]
        [DisplayName("Media viewer display location")]
        [Description("When opening media items with Fenvalix's viewer the first time in a Fenvalix work session, display the viewer either internally (within Fenvalix Window), externally (separate Window), or however the viewer was last used (in previous session of Fenvalix).  If the location is changed by the user during a work session, the new location is maintained. Items displayed using the System Viewer are always in a separate Window.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EMediaViewerStartup MediaViewerStartup { get; set; }

        /// <summary>
        /// Reset default true. All four per-type viewer flags below also default to true.
        /// </summary>
        [Display(Order = 61)]
        [Category("Media Files and Viewing")]
        [DisplayName("Use Fenvalix image viewer")]
        [Description("Use Fenvalix media viewer for image files (otherwise system default application is used).  Each media file can be individually set to use the system viewer, overriding this general setting.")]
        public bool UseFenvalixImageViewer { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 62)]
        [Category("Media Files and Viewing")]
        [DisplayName("Use Fenvalix pdf viewer")]
        [Description("Use Fenvalix media viewer for pdf files (otherwise system default application is used).  Each media file can be individually set to use the system viewer, overriding this general setting.")]
        public bool UseFenvalixPdfViewer { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 63)]
        [Category("Media Files and Viewing")]
        [DisplayName("Use Fenvalix spreadsheet viewer")]
        [Description("Use Fenvalix media viewer for spreadsheet files (otherwise system default application is used).  Each media file can be individually set to use the system viewer, overriding this general setting.")]
        public bool UseFenvalixSpreadsheetViewer { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 64)]
        [Category("Media Files and Viewing")]
        [DisplayName("Use Fenvalix text viewer")]
        [Description("Use Fenvalix media viewer for text files (otherwise system default application is used).  Each media file can be individually set to use the system viewer, overriding this general setting.")]
        public bool UseFenvalixTextViewer { get; set; }

        /// <summary>
        /// Defaults to false, so thumbnails are not compressed until the user enables it.
        /// </summary>
        [Display(Order = 65)]
        [Category("Media Files and Viewing")]
        [DisplayName("Compress media thumbnails when space exceeded")]
        [Description("Smaller thumbnail images will be displayed when the accumulated height of all media item thumbnails in the media panel exceeds the available screen space.")]
        public bool CanCompressGlyphs { get; set; }

        /// <summary>
        /// Hidden flag that a reset sets to true. It is separate from the visible per-type viewer
        /// flags above.
        /// </summary>
        [Browsable(false)]
        public bool UseFenvalixMediaViewer { get; set; }

        /// <summary>
        /// Defaults to false, so by its description the standard open-file dialog is the default
        /// tool.
        /// </summary>
        [Display(Order = 66)]
        [Category("Media Files and Viewing")]
        [DisplayName("Use alternate file selection method in Media Panels")]
        [Description("When selecting files to be added to Fenvalix records in the Media Panel of applicable editors (Select New File button), an alternate tool will be used which identifies whether files are already linked to Fenvalix records. Use this method to help identify information files not yet entered into Fenvalix. Otherwise, the standard Windows Open File Dialog is used. Note: Regardless of which tool is the default, the other method can be selected by holding the Ctrl or Shift key down while clicking on the Select New File button.")]
        public bool UseMediaUseToolSelector { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 67)]
        [Category("Media Files and Viewing")]
        [DisplayName("Automatically refresh the Media Explorer after editing records")]
        [Description("When in automatic mode, the Media Explorer is updated and refreshed when the Information Record, Source or Repository editors are closed.  Otherwise, refreshes only occur when the Refresh button is clicked in the Media Explorer.")]
        public bool AutoRefreshMediaExplorer { get; set; }

        /// <summary>
        /// Same validation as the other folder options, with one addition: a real change also sets
        /// UseDefaultRootMediaFolder to true.
        /// </summary>
        [Display(Order = 68)]
        [Category("Media Files and Viewing")]
        [DisplayName("Default root media folder")]
        [Description("This directory location represents your preferred initial directory when selection a media file after starting a Fenvalix work session or database use.  The initial directory for media selections during a work session track the last used directory.")]
        public string DefaultRootMediaFolder
        {
            get {
                // Example: on an instance whose field was never assigned, this returns the
                // Documents path, while UseDefaultRootMediaFolder still holds its initial true.
                if (!String.IsNullOrEmpty(_rootMediaPath))
                    return _rootMediaPath;

                // Show My Documents folder as default
                return Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            }

            // Unlike the other folder setters, this one ends by setting UseDefaultRootMediaFolder,
            // and it does so even when the fallback has replaced the requested path with
            // Documents.
            set {
                // Re-assigning the same value returns early, which also skips setting
                // UseDefaultRootMediaFolder.
                if (_rootMediaPath == value)
                    return;

                // Null is stored as empty so the String checks below never see null.
                _rootMediaPath = value ?? "";

                // Expand any .. or . in the path.
                try {
                    // The path is converted to an absolute path relative to the current directory.
                    // Malformed input throws into the catch below.
                    if (!String.IsNullOrEmpty(_rootMediaPath)) {
                        // Convert to full path (expand any . or .. parts).
                        _rootMediaPath = Path.GetFullPath(_rootMediaPath);
                    }
                }
                catch (Exception commonException) {
                    // The warning names the media path. Afterwards the field holds Documents,
                    // which still goes through the existence check below.
                    ClzMessageBox.Show("Invalid default root media path.  " + commonException.Message,
                        "Invalid Directory Path",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning
                    );

                    // Fallback to My Documents
                    _rootMediaPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }

                // If folder doesn't exist, prompt to create it
                if (!String.IsNullOrEmpty(_rootMediaPath) && !Directory.Exists(_rootMediaPath)) {
                    // A missing folder triggers the creation prompt, which can also appear during
                    // load or reset.
                    MessageBoxResult result = ClzMessageBox.Show(
                        "Fenvalix data folder does not exist at " + _rootMediaPath +
                        Environment.NewLine + "Create a new folder? (If no, edit in program Options.)",
                        "Folder not found",
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Question,
                        MessageBoxButtonDefault.Yes
                    );

                    // Answers other than Yes leave the missing path in place for the final
                    // fallback.
                    if (result == MessageBoxResult.Yes) {
                        try {
                            // Every missing level of the media path is created in this single
                            // call.
                            Directory.CreateDirectory(_rootMediaPath);
                        }
                        catch (Exception commonException) {
                            // The failure is logged only. The field is cleared next.
                            LogUtil.Log("Error attempting to create Media folder");
                            LogUtil.LogException(commonException);
                            // A failed creation clears the field so the final check replaces it
                            // with Documents.
                            _rootMediaPath = string.Empty;
                        }
                    }
                }

                // If still invalid, fallback to My Documents
                if (String.IsNullOrEmpty(_rootMediaPath) || !Directory.Exists(_rootMediaPath)) {
                    // After this, the field always holds either an existing folder or Documents.
                    _rootMediaPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }

                // This runs on every changed assignment, including those from JSON loading and
                // ResetConfigDefaults.
                UseDefaultRootMediaFolder = true;
            }
        }

        #endregion

        #region Date Processing Options

        /// <summary>
        /// When true, an ambiguous date such as 5/10/1900 is read as month 5, day 10; when false,
        /// as day 5, month 10.
        /// </summary>
        [Display(Order = 80)]
        [Category("Date Processing")]
        [DisplayName("Treat ambiguous dates as U.S. order (mm/dd/yyyy)")]
        [Description("Determines whether ambiguous dates (e.g., 5/10/1900) are treated as mm/dd or dd/mm.")]
        public bool USDateOrder { get; set; }

        /// <summary>
        /// Reset default false.
        /// </summary>
        [Display(Order = 81)]
        [Category("Date Processing")]
        [DisplayName("Show month in all CAPS")]
        [Description("Month names (or abbreviations) are displayed in all upper case letters.")]
        public bool ShowMonthAllCaps { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects Abbreviated. DateModifierFormat uses the same
        /// EDateNameFormat enum.
        /// </summary>
        [Display(Order = 82)]
        [Category("Date Processing")]
        [DisplayName("Month name format")]
        [Description("Are months to be displayed with full or abbreviated names?")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EDateNameFormat MonthNameFormat { get; set; }

        /// <summary>
        /// Uses the same enum and the same Abbreviated default as MonthNameFormat, but is saved
        /// under a separate key.
        /// </summary>
        [Display(Order = 83)]
        [Category("Date Processing")]
        [DisplayName("Date modifier format")]
        [Description("Are date modifiers to be displayed with full or abbreviated names (e.g., About or Abt)?")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EDateNameFormat DateModifierFormat { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects Mixed.
        /// </summary>
        [Display(Order = 84)]
        [Category("Date Processing")]
        [DisplayName("Date modifier case useage")]
        [Description("Are date modifiers to be displayed in all lower case (abt), mixed case (Abt), or upper case (ABT)?")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ECapsUseage DateModifierCaps { get; set; }

        #endregion

        #region Subject Info Validation Options

        /// <summary>
        /// Reset default false, so no duplicate warning pops up until the user enables it.
        /// </summary>
        [Display(Order = 88)]
        [Category("Personal File Identifiers")]
        [DisplayName("Show duplicated Personal File ID warning")]
        [Description("Popup a warning if a Personal File ID is duplicated.")]
        public bool DuplicatePersFileNumWarning { get; set; }

        /// <summary>
        /// Reset default false.
        /// </summary>
        [Display(Order = 89)]
        [Category("Personal File Identifiers")]
        [DisplayName("Show missing Personal File ID warning")]
        [Description("Popup a warning if a Personal File ID is left blank.")]
        public bool MissingPersFileNumWarning { get; set; }

        #endregion

        #region Search/Filter Options

        /// <summary>
        /// Saved by member name. A reset selects Search.
        /// </summary>
        [Display(Order = 90)]
        [Category("Toolbar Options")]
        [DisplayName("Type of operation (search or filter) performed when Enter key is pressed")]
        [Description("This selection determines whether a Search or Filter operation is performed with the existing criteria when the Enter key is pressed within the Search/Filter text field.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ESearchFilterOnEnterType SearchFilterOnEnter { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects Surname_GivenName.
        /// </summary>
        [Display(Order = 91)]
        [Category("Toolbar Options")]
        [DisplayName("Default Subject Search Type")]
        [Description("Designates the default search field to be set in the toolbar of the Subject grid when Fenvalix is started.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ESubjectSearchDefault SubjectSearchDefault { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects InfoRecordID.
        /// </summary>
        [Display(Order = 92)]
        [Category("Toolbar Options")]
        [DisplayName("Default Info Record Search Type")]
        [Description("Designates the default search field to be set in the toolbar of the Information Record grid when Fenvalix is started.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EInfoRecSearchDefault InfoRecSearchDefault { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects SourceID.
        /// </summary>
        [Display(Order = 93)]
        [Category("Toolbar Options")]
        [DisplayName("Default Source Search Type")]
        [Description("Designates the default search field to be set in the toolbar of the Source grid when Fenvalix is started.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ESourceSearchDefault SourceSearchDefault { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects AlternateID.
        /// </summary>
        [Display(Order = 94)]
        [Category("Toolbar Options")]
        [DisplayName("Default Repository Search Type")]
        [Description("Designates the default search field to be set in the toolbar of the Repository grid when Fenvalix is started.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ERepositorySearchDefault RepositorySearchDefault { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects TaskID.
        /// </summary>
        [Display(Order = 95)]
        [Category("Toolbar Options")]
        [DisplayName("Default Research Task Search Type")]
        [Description("Designates the default search field to be set in the toolbar of the Research Task grid when Fenvalix is started.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ETaskSearchDefault TaskSearchDefault { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects ObjeciveID.
        /// </summary>
        [Display(Order = 96)]
        [Category("Toolbar Options")]
        [DisplayName("Default Research Objective Search Type")]
        [Description("Designates the default search field to be set in the toolbar of the Research Objective grid when Fenvalix is started.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EObjectiveSearchDefault ObjectiveSearchDefault { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects ProjectID.
        /// </summary>
        [Display(Order = 97)]
        [Category("Toolbar Options")]
        [DisplayName("Default Research Project Search Type")]
        [Description("Designates the default search field to be set in the toolbar of the Research Project grid when Fenvalix is started.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EProjectSearchDefault ProjectSearchDefault { get; set; }

        #endregion



        #region Subject Update Options

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 100)]
        [Category("Subject Data Updating")]
        [DisplayName("Auto-fill Vital events if blank")]
        [Description("When an information record suggests a vital event (birth, death, marriage), apply it to the Subject if the subject does not already have data for that event.")]
        public bool AutoFillVitalsIfBlank { get; set; }

        /// <summary>
        /// Reset default true, as are the marriage and death counterparts.
        /// </summary>
        [Display(Order = 101)]
        [Category("Subject Data Updating")]
        [DisplayName("Ask to overwrite Birth event data")]
        [Description("When an information record suggests a birth event and the Subject already has data for that event, ask if it should be overwritten. Otherwise the Subject fields are not updated.")]
        public bool AskToOverwriteBirth { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 102)]
        [Category("Subject Data Updating")]
        [DisplayName("Ask to overwrite Marriage event data")]
        [Description("When an information record suggests a marriage event and the Subject already has data for that event, ask if it should be overwritten. Otherwise the Subject fields are not updated.")]
        public bool AskToOverwriteMarriage { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 103)]
        [Category("Subject Data Updating")]
        [DisplayName("Ask to overwrite Death event data")]
        [Description("When an information record suggests a death event and the Subject already has data for that event, ask if it should be overwritten. Otherwise the Subject fields are not updated.")]
        public bool AskToOverwriteDeath { get; set; }

        /// <summary>
        /// Reset default false, so surnames keep the case they were entered in.
        /// </summary>
        [Display(Order = 104)]
        [Category("Subject Data Updating")]
        [DisplayName("Use all caps for SURNAME")]
        [Description("If selected, surnames will always be converted to upper case. A data cleanup tool (see Tools under Home Tab) is provided to reset all surnames according to this option setting.")]
        public bool AllCapsForSURNAME { get; set; }

        #endregion

        #region Information Record Options

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 110)]
        [Category("Information Records")]
        [DisplayName("Default setting for copying details")]
        [Description("Determines whether the option in Information Record editors to pre-fill details for Subjects being added (based on the selected Subject) is initially activated when the editor is opened.")]
        public bool DefaultCodeMode4DocDetails { get; set; }

        //*** Start of new section:  2.1.748 Feb 2020
        [Display(Order = 111)]
        [Category("Information Records")]
        [DisplayName("Number of recently saved records to use to build targeted Subjects list")]
        [Description("Sets the number of recently saved Information Records to track subjects for inclusion in the targeted list when selecting Subject links. Enter zero if no tracking of recently linked Subjects is desired.")]
        public int NumberRecentEditsToTrackSubjLinks { get; set;}

        /// <summary>
        /// Reset default false, so the full Subject list is shown first.
        /// </summary>
        [Display(Order = 112)]
        [Category("Information Records")]
        [DisplayName("Initially show targeted Subjects list when selecting linked Subjects")]
        [Description("Determines type of Subject list to be displayed when linking Subjects to an Information Record. When checked, list of recently linked Subjects will appear. Otherwise, all Subjects are listed. Information Records related to a Research Objective will always start with list of targeted Subjects (overriding this setting). When linking Subjects additional times during the same Information Record edit session, the list type will remain the same as when last displayed.")]
        public bool InitiallySelectTargets { get; set; }

        /// <summary>
        /// Reset default false.
        /// </summary>
        [Display(Order = 113)]
        [Category("Information Records")]
        [DisplayName("Limit auto-completion suggestions when editing actual name fields to those used in Subject records")]
        [Description("Fenvalix displays a suggested list of text for auto-completion when editing actual name fields for Subjects linked to Information Records . If this option is set, the list of names suggested in drop-down will be limited to those used in Subject records. Otherwise, the list of suggested text will include all of the spelling variations previously used as actual names in the Information Records as well as names used in Subject records. ")]
        public bool LimitActualNameSuggestions { get; set; }
        //*** End of new section 2.1.748

        #endregion

        #region Sources Options

        [Display(Order = 120)]
        [Category("Sources")]
        [DisplayName("Source list naming")]
        [Description("Fenvalix will use the selected Source field (Actual title or User assigned label) in dropdown and certain other lists for Source selection.  For each source in the list, if the chosen field (title or label) is blank, the other field is displayed when available.  [Default=Label]")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ESourceTitlingMode SourceTitlingMode { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 121)]
        [Category("Sources")]
        [DisplayName("Automatically use Quick Capture URL as Publisher URL")]
        [Description("Fenvalix will copy the URL entered into the Quick Capture area as the URL of the Publisher. ")]
        public bool URLTransferMode { get; set; }

        /// <summary>
        /// Reset default true. This is the option that the deprecated CiteSourceEachCensusPerson
        /// points to.
        /// </summary>
        [Display(Order = 122)]
        [Category("Sources")]
        [DisplayName("Include person's name in source detail fields for census-related events")]
        [Description("When generating events in census Information Records, this option controls whether the person's name will be included in source detail field for them in the census event (exported as citation details). This does not affect previously generated events.")]
        public bool IncludeCensusPersonName { get; set; }

        #endregion

        #region Editor Options

        /// <summary>
        /// Reset default false, so general auto-complete matching ignores case.
        /// </summary>
        [Display(Order = 130)]
        [Category("Editor Options")]
        [DisplayName("Auto-complete is case sensitive (other than given names and surnames)")]
        [Description("In editor fields (other than given names and surnames in Information Record details) providing auto completion (from drop down list) the text entered is used to search for a match in the list. This setting controls whether or not the match has to be an exact match of upper or lower case characters (case sensitive). Check the box if you want the ability to have both upper and lower case versions of the same text in the list to choose from, but you'll need to enter the correct case to match an item. Leave the box unchecked if you want to be able to get the list item regardless of the case of characters you typed.")]
        public bool IsCaseSensitiveAutoFill { get; set; }

        /// <summary>
        /// Reset default true, so name auto-complete matching is case-sensitive unlike the general
        /// fields.
        /// </summary>
        [Display(Order = 131)]
        [Category("Editor Options")]
        [DisplayName("Auto-complete is case sensitive for given names and surnames (Info Recs)")]
        [Description("In editor fields providing auto completion (from drop down list) the text entered is used to search for a match in the list. This setting controls whether the match has to be case sensitive (exact match of upper or lower case characters) or not. Tip: Turn this option off if you have Subject names in all UPPERCASE and desire the same UPPERCASE for names in the Info Rec details.")]
        public bool IsCaseSensitiveAutoFillForNames { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 132)]
        [Category("Editor Options")]
        [DisplayName("Capitalize first character of actual names (Info Recs)")]
        [Description("When selected, the first character of given names and surnames in Information Record details will be capitalized.  Tip: If you have names with particles that should lead with lower case, turn off this option.")]
        public bool AutoCapitalizeNames { get; set; }

        #endregion

        #region Merge Options

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 140)]
        [Category("Merge Options")]
        [DisplayName("Display record following mergers")]
        [Description("This option designates the default check box setting in the Merge Record wizard to display the resulting merged record when the merger is finished.")]
        public bool DisplayMergedRecord { get; set; }

        #endregion



        #region Import and Export Options

        /// <summary>
        /// Hidden but still persisted. The description points to IncludeCensusPersonName as the
        /// option now shown.
        /// </summary>
        [Browsable(false)]   // DEPRECATED. Replaced by IncludeCensusPersonName
        [Display(Order = 160)]
        [Category("Import/Export")]
        [DisplayName("Cite the source for Each Census Person's Name (Export)")]
        [Description("When exporting a Census Record, cite the information record's source for each person's name (even if it differs from the actual name appearing in the Census).  Otherwise, Fenvalix only cites the name if it exactly matches that in the Census record.")]
        public bool CiteSourceEachCensusPerson { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 161)]
        [Category("Import/Export")]
        [DisplayName("Save archive (backup) of database prior to imports")]
        [Description("Default setting for the checkbox in the Data Transfer Manager controlling whether or not to make an archive backup of the Fenvalix database currently open prior to importing data into Fenvalix from external sources.  Can be changed in the Data Transfer Manager prior to importing.")]
        public bool BackupPriorToImports { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 162)]
        [Category("Import/Export")]
        [DisplayName("Default setting: Include events and families for Subjects in Information Records")]
        [Description("When importing data from another Fenvalix file, if the import contains Information Records and Subjects, include events and families.This is the default setting.  Can be overridden when performing imports.")]
        public bool IncludeEventsFamsForInfoRecs { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 163)]
        [Category("Import/Export")]
        [DisplayName("Default setting: Import cited sources when importing Information Records")]
        [Description("When importing data from another Fenvalix file, if the import contains Information Records, include the cited source. This is the default setting and can be overridden when performing imports.")]
        public bool ImportSourcesForInfoRecs { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 164)]
        [Category("Import/Export")]
        [DisplayName("Default setting: Include repository for any sources being imported")]
        [Description("When importing sources from an external file, include the repository.This is the default setting and can be overridden when performing imports.")]
        public bool IncludeRepositoryForSources { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 165)]
        [Category("Import/Export")]
        [DisplayName("Default setting: Include digital files linked to imported records")]
        [Description("When information records, sources, or repositories are being imported from external files, include existing links to any digital files.This is the default setting and can be overridden when performing imports.")]
        public bool IncludeDigitalFileLinks { get; set; }

        /// <summary>
        /// Reset default false, so external people are not auto-linked unless the user enables it.
        /// </summary>
        [Display(Order = 166)]
        [Category("Import/Export")]
        [DisplayName("Perform auto-linking of subjects when loading Data Transfer Manager")]
        [Description("When loading data from an external file in the Data Transfer Manager, automatically link external people with Fenvalix people when matching Universal Identification values are found.")]
        public bool PerformAutoUIDMatching { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects ByReference, so by default media are referenced
        /// rather than copied, and per its description DefaultExportMediaFolder then does not
        /// apply.
        /// </summary>
        [Display(Order = 167)]
        [Category("Import/Export")]
        [DisplayName("Media handling when exported")]
        [Description("When exports to external programs include media files, they can be copied to a user determined location, or left in the original location with a reference back to them passed to the external program.  If to be copied, the folder specified as the default for media export will be used (or requested each time if left blank).")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EMediaExportOption MediaExportHandling { get; set; }

        /// <summary>
        /// Per the description, empty means the folder is requested at each export. This property
        /// has no validation setter, so any text, including relative paths, is stored as given.
        /// </summary>
        [Display(Order = 168)]
        [Category("Import/Export")]
        [DisplayName("Default folder for exported media")]
        [Description("Only applies when handling option for exported media is set to CopyFile.  Enter the path to the directory where Fenvalix should copy media files when exporting.  Leave this field blank if you want Fenvalix to request identification of the folder each time an export is run.  For Legacy, RootsMagic and Family Historian a partial path (not specifying a disk drive) will be used as relative paths from the external project folder.")]
        public string DefaultExportMediaFolder { get; set; }

        /// <summary>
        /// Saved by member name. A reset selects Generic.
        /// </summary>
        [Display(Order = 169)]
        [Category("Import/Export")]
        [DisplayName("Default target for creating new GEDCOMs (for export)")]
        [Description("The target external program can be specified so any special data formating or rules are applied when creating a new GEDCOM file for export (Generic or Family Tree Maker).  This setting serves as the default choice which can be then overridden.")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EGEDCOMTarget DefaultGEDCOMTarget { get; set; }

        /// <summary>
        /// A class-typed option. ResetConfigDefaults assigns a new instance with all three flags
        /// false, so a reset never shares the instance it replaces.
        /// </summary>
        [Display(Order = 170)]
        [Category("Import/Export")]
        [DisplayName("Include Unique ID with Exported Persons")]
        [Description("Some genealogy programs are setup to support unique identifiers for each person (UID records in GEDCOM files).  These permit matching of people previously exported to those in the database if later imported back in.  Fenvalix always exports these for programs known to be setup to handle them (Legacy, RootsMagic, Ancestral Quest).  It is optional for other exports.")]
        public GedcomUIDExport ExportUIDTargets { get; set; }


        /// <summary>
        /// Reset default false, which matches the "(default)" wording in its description.
        /// </summary>
        [Display(Order = 171)]
        [Category("Import/Export")]
        [DisplayName("Allow Advanced Import/Export Options to continue with a different external file")]
        [Description("There are several Advanced Options available when importing and exporting data (relating to handling of the Alternate ID for records in Fenvalix). In the situation where Advanced Options were selected for a particular external file, when this box is checked, the Advanced Options dialog window will appear if a different external file is selected (allowing settings to continue or be cleared).  If you do not check this box (default), the options will be reset every time you change to a different external file (dialog window will not appear).")]
        public bool ContinueAdvancedOptions { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 172)]
        [Category("Import/Export")]
        [DisplayName("Default setting: Create Research Planning items")]
        [Description("During the transfer, Fenvalix will setup a project with objectives and search tasks related to the people and sources being imported.This will assist you in later extracting Information Records from these sources.  It is the default setting and can be overridden when performing imports.")]
        public bool GenerateResearchTasks { get; set; }

        /// <summary>
        /// The template text keeps its {ExternalFileType} and {ExternalFileName} placeholders. They
        /// are replaced when an import runs, so renaming a placeholder here or in the defaults must
        /// match the code that substitutes them.
        /// </summary>
        [Display(Order = 173)]
        [Category("Import/Export")]
        [DisplayName("Default template for titles of new research project")]
        [Description("When importing records, new research projects can be established.  Enter the default template for new research project titles (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName}.")]
        public string DefaultProjectTitle { get; set; }

        /// <summary>
        /// The reset default uses both the {ExternalFileType} and {ExternalFileName} placeholders.
        /// </summary>
        [Display(Order = 174)]
        [Category("Import/Export")]
        [DisplayName("Default template for purpose field in new research projects")]
        [Description("When importing records, new research projects can be established.  Enter the default template for new research project purpose fields (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName}.")]
        public string DefaultProjectPurpose { get; set; }

        /// <summary>
        /// The reset default is empty text, so new project descriptions start blank unless the user
        /// sets a template.
        /// </summary>
        [Display(Order = 175)]
        [Category("Import/Export")]
        [DisplayName("Default template for description field in new research projects")]
        [Description("When importing records, new research projects can be established.  Enter the default template for new research project descriptions (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName}.")]
        public string DefaultProjectDescription { get; set; }

        /// <summary>
        /// The reset default text is identical to that of the objective and task comment templates.
        /// </summary>
        [Display(Order = 176)]
        [Category("Import/Export")]
        [DisplayName("Default template for comment field in new research projects")]
        [Description("When importing records, new research projects can be established.  Enter the default template for new research project comments (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName}.")]
        public string DefaultProjectComment { get; set; }

        /// <summary>
        /// Objective and task templates also accept {SourceName}, which the project templates do
        /// not list.
        /// </summary>
        [Display(Order = 177)]
        [Category("Import/Export")]
        [DisplayName("Default template for titles of new research objective")]
        [Description("When importing records, new research objectives can be established.  Enter the default template for new research objective titles (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName} {SourceName}.")]
        public string DefaultObjectiveTitle { get; set; }

        /// <summary>
        /// The reset default uses only the {SourceName} placeholder.
        /// </summary>
        [Display(Order = 178)]
        [Category("Import/Export")]
        [DisplayName("Default template for objective statements in new research objectives")]
        [Description("When importing records, new research objectives can be established.  Enter the default template for new research objective statements (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName} {SourceName}.")]
        public string DefaultObjectiveObjective { get; set; }

        /// <summary>
        /// Same reset default text as the project and task comment templates.
        /// </summary>
        [Display(Order = 179)]
        [Category("Import/Export")]
        [DisplayName("Default template for comment fields in new research objectives")]
        [Description("When importing records, new research objectives can be established.  Enter the default template for new research objective comments (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName} {SourceName}.")]
        public string DefaultObjectiveComment { get; set; }

        /// <summary>
        /// The reset default is the source name placeholder followed by " Search.".
        /// </summary>
        [Display(Order = 180)]
        [Category("Import/Export")]
        [DisplayName("Default template for titles of new research tasks")]
        [Description("When importing records, new research tasks can be established.  Enter the default template for new research task titles (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName} {SourceName}.")]
        public string DefaultTaskTitle { get; set; }

        /// <summary>
        /// The reset default uses both file placeholders but not {SourceName}.
        /// </summary>
        [Display(Order = 181)]
        [Category("Import/Export")]
        [DisplayName("Default template for description field in new research tasks")]
        [Description("When importing records, new research tasks can be established.  Enter the default template for new research task descriptions (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName} {SourceName}.")]
        public string DefaultTaskDescription { get; set; }

        /// <summary>
        /// Same reset default text as the other comment templates.
        /// </summary>
        [Display(Order = 182)]
        [Category("Import/Export")]
        [DisplayName("Default template for comment field in new research tasks")]
        [Description("When importing records, new research tasks can be established.  Enter the default template for new research task comments (Can be overridden at time of import. Placeholder fields (actual content replaced when executing) available here: {ExternalFileType}  {ExternalFileName} {SourceName}.")]
        public string DefaultTaskComment { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 183)]
        [Category("Import/Export")]
        [DisplayName("Default setting: Do not create objectives if source use is already documented")]
        [Description("When importing records, new research objectives and tasks can be established related to a given source.  When this box is checked, objectives will not be created when the source and all subjects associated with it have already been linked to Fenvalix information records. If you desire to recheck your previous research, leave this box unchecked and new research objectives will be created.  This setting can be overridden at the time of import.")]
        public bool CreateObjUndocumentedSource { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 184)]
        [Category("Import/Export")]
        [DisplayName("Default setting: Use existing research objectives associated with source")]
        [Description("When importing records, new research objectives and tasks can be established related to a given source.  When this box is checked, Fenvalix attempts to avoid possible duplication of research objectives. If you are using a research project already in use and there are research objectives associated with the source being imported, any additional subjects will be added to the existing list of research targets instead of creating a new objective.  Leave the box unchecked if you want new objectives to be created in this import action separate from any previous research planning items.")]
        public bool UseExistingObjectives { get; set; }

        /// <summary>
        /// Reset default true. The description is joined from three literals with +, which is
        /// allowed here because the result is still a compile-time constant, as attribute arguments
        /// require.
        /// </summary>
        [Display(Order = 185)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Include citation details for Events")]
        [Description("When exporting Information Records, this option controls whether the source-related details and media items in the Information Record will be attached to events in the external file as citation details.  " +
                     "These fields can be controlled individually under each event participant in the Event tab of the export window." +
                     "It is recommended you only uncheck this box if you are creating unique Source records for each Information Record which contain all of the detailed citation data (splitter type technique).")]
        public bool IncludeSourceDetails { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 186)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Include media in Source Details for Event participants (Events tab)")]
        [Description("When exporting Information Records, this option controls whether media items linked to the Information Record will be attached to the citation details for each participant in the external file.  " +
                     "These fields can be controlled individually under each event in the Event tab of the export window.")]
        public bool IncludeSourceDetailMedia { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 187)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Include media for Events (Events tab)")]
        [Description("When exporting Information Records, this option controls whether media items linked to the Information Record will be attached to the events in the external file.  " +
                     "These fields can be controlled individually under each event in the Event tab of the export window. (See alternative option to link these media to the people.)")]
        public bool IncludeEventMedia { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 188)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Include AKAs for alternate name spellings in Events (Event tab)")]
        [Description("When exporting people, this option controls whether an alternative name spelling for a person in the Information Record will be exported as an AKA for them in the external file.  " +
                     "These fields can be controlled individually under each event participant in the Event tab of the export window.")]
        public bool IncludeEventSubjectAKAs { get; set; }

        /// <summary>
        /// Reset default false, while its counterpart IncludeEventMedia defaults to true.
        /// </summary>
        [Display(Order = 189)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Include media for people (Subjects tab)")]
        [Description("When exporting Information Records, this option controls whether media items linked to the Information Record will be attached directly to the people in the external file.  " +
                    "These fields can be controlled individually under each person in the Subject tab of the export window.(See alternative option to link these media to events.")]
        public bool IncludeSubjectMedia { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 191)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Include vital event information for people only when supported by the Information Record events")]
        [Description("When exporting people, this option controls whether birth and death date/location will only be exported for people when supported by a matching event in the Information Record being exported. " +
                     "These fields can be controlled individually under each person in the Subject tab of the export window.")]
        public bool OnlyIncludeSupportedVitals { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 192)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Include census summary in event comments for all household members")]
        [Description("When exporting Information Records with census events, this option controls whether census summary information is to be included in the census event comments for all household members. " +
                     "Otherwise, only included for Head of Household.")]
        public bool IncludeCensusSummaryAll { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 193)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Include census events in Information Record exports")]
        [Description("When exporting Information Records, this option controls whether census events are set to be included. " +
                     "This can be changed in the export window on a per event basis.")]
        public bool IncludeCensusEvents { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 194)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Include residence events in Information Record exports")]
        [Description("When exporting Information Records, this option controls whether residence events are set to be included. " +
                     "This can be changed in the export window on a per event basis.")]
        public bool IncludeResidenceEvents { get; set; }

        /// <summary>
        /// Reset default false.
        /// </summary>
        [Display(Order = 195)]
        [Category("Import/Export")]
        [DisplayName("Default Export Setting: Use URL from Information Record in source detail fields")]
        [Description("When exporting Information Records, this option controls whether URL from the Information Record will be placed in source detail fields. " +
                     "This can be changed in the export window on a per event basis.")]
        public bool IncludeInfoRecURL { get; set; }

        /// <summary>
        /// Unlike the data, backup and media folders, this setter never offers to create a missing
        /// folder. A nonexistent path silently becomes Documents. The same holds for the JPEG and
        /// Excel export folders.
        /// </summary>
        [Display(Order = 197)]
        [Category("Import/Export")]
        [DisplayName("Starting folder location for GEDCOM exports")]
        [Description("Folder initially displayed when selecting a location to save a new GEDCOM export.")]
        public string StartingExportFolderPath {
            // Same Documents fallback on read as the other folder getters.
            get {
                // A non-empty field is returned as stored. Example: an empty field yields the
                // Documents path.
                if (!String.IsNullOrEmpty(_startingExportFolderPath))
                    return _startingExportFolderPath;

                // Show Documents folder as default
                return Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            }

            // This setter has three steps only: store, make absolute, and fall back to Documents.
            // There is no creation prompt between them.
            set {
                // Compares against the raw field, so reassigning the text already stored skips
                // everything below.
                if (_startingExportFolderPath == value)
                    return;

                // Null is stored as empty so the String checks below never see null.
                _startingExportFolderPath = value ?? string.Empty;

                // Expand any .. or . in the path.
                try {
                    // An empty value skips GetFullPath and reaches the final check, which turns it
                    // into the Documents path.
                    if (!String.IsNullOrEmpty(_startingExportFolderPath)) {
                        // Convert to full path (expand any . or .. parts).
                        _startingExportFolderPath = Path.GetFullPath(_startingExportFolderPath);
                    }
                }
                catch (Exception commonException) {
                    // This overload passes Application.Current.MainWindow as the owner of the
                    // warning, unlike the data, backup and media folder setters.
                    ClzMessageBox.Show("Invalid starting data folder path.  " + commonException.Message,
                        "Invalid Directory Path",
                        Application.Current.MainWindow,
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning
                    );

                    // Fallback to My Documents
                    _startingExportFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }

                // If still invalid, fallback to My Documents
                if (String.IsNullOrEmpty(_startingExportFolderPath) || !Directory.Exists(_startingExportFolderPath)) {
                    // After this, the field always holds either an existing folder or Documents.
                    _startingExportFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }
            }
        }

        /// <summary>
        /// Display Order 198, right after the GEDCOM export folder. It uses the same three-step
        /// setter.
        /// </summary>
        [Display(Order = 198)]
        [Category("Import/Export")]
        [DisplayName("Starting folder location for JPEG image exports")]
        [Description("Folder initially displayed when selecting a location to save an exported JPEG image.  An example of this is exports of the time-line display in the Subject Comparison Tool.")]
        public string StartingJpgExportFolderPath {
            get {
                // Same empty-to-Documents read rule as the other export folders.
                if (!String.IsNullOrEmpty(_startingJpgExportFolderPath))
                    return _startingJpgExportFolderPath;

                // Show Documents folder as default
                return Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            }

            // Stores the value, makes it absolute, then falls back to Documents if the folder is
            // missing. No prompt is shown.
            set {
                // Returns early when the raw field already holds the assigned text.
                if (_startingJpgExportFolderPath == value)
                    return;

                // Null is stored as empty so the String checks below never see null.
                _startingJpgExportFolderPath = value ?? string.Empty;

                // Expand any .. or . in the path.
                try {
                    // Empty text skips normalisation and is replaced by Documents at the final
                    // check.
                    if (!String.IsNullOrEmpty(_startingJpgExportFolderPath)) {
                        // Convert to full path (expand any . or .. parts).
                        _startingJpgExportFolderPath = Path.GetFullPath(_startingJpgExportFolderPath);
                    }
                }
                catch (Exception commonException) {
                    // The warning is owned by Application.Current.MainWindow, like the other
                    // export folder warnings.
                    ClzMessageBox.Show("Invalid starting Jpg Export data folder path.  " + commonException.Message,
                        "Invalid Directory Path",
                        Application.Current.MainWindow,
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning
                    );

                    // Fallback to My Documents
                    _startingJpgExportFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }

                // If still invalid, fallback to My Documents
                if (String.IsNullOrEmpty(_startingJpgExportFolderPath) || !Directory.Exists(_startingJpgExportFolderPath)) {
                    // After this, the field always holds either an existing folder or Documents.
                    _startingJpgExportFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }
            }
        }

        /// <summary>
        /// Display Order 199, the last of the Import/Export options. It uses the same three-step
        /// setter.
        /// </summary>
        [Display(Order = 199)]
        [Category("Import/Export")]
        [DisplayName("Starting folder location for Excel exports")]
        [Description("Folder initially displayed when selecting a location to save a new Excel export.")]
        public string StartingExcelExportFolderPath {
            get {
                // Same empty-to-Documents read rule.
                if (!String.IsNullOrEmpty(_startingExcelExportFolderPath))
                    return _startingExcelExportFolderPath;

                // Show Documents folder as default
                return Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            }

            // Store, make absolute and fall back, with no creation prompt.
            set {
                // Returns early when the raw field already holds the assigned text.
                if (_startingExcelExportFolderPath == value)
                    return;

                // Null is stored as empty so the String checks below never see null.
                _startingExcelExportFolderPath = value ?? string.Empty;

                // Expand any .. or . in the path.
                try {
                    // Empty text skips normalisation and becomes Documents at the final check.
                    if (!String.IsNullOrEmpty(_startingExcelExportFolderPath)) {
                        // Convert to full path (expand any . or .. parts).
                        _startingExcelExportFolderPath = Path.GetFullPath(_startingExcelExportFolderPath);
                    }
                }
                catch (Exception commonException) {
                    // Shows the exception text under the main window. The field then falls back to
                    // Documents.
                    ClzMessageBox.Show("Invalid starting Excel export folder path.  " + commonException.Message,
                        "Invalid Directory Path",
                        Application.Current.MainWindow,
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning
                    );

                    // Fallback to My Documents
                    _startingExcelExportFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }

                // If still invalid, fallback to My Documents
                if (String.IsNullOrEmpty(_startingExcelExportFolderPath) || !Directory.Exists(_startingExcelExportFolderPath)) {
                    // After this, the field always holds either an existing folder or Documents.
                    _startingExcelExportFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                }
            }
        }

        #endregion

        #region Report Options

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 200)]
        [Category("Reports")]
        [DisplayName("Use last Report Title as default for new reports")]
        [Description("When this option is selected, the report title for new reports generated will default to the last title used.  If this option is unchecked, titles of new reports will reset to blank.")]
        public bool UsePreviousReportTitle { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 201)]
        [Category("Reports")]
        [DisplayName("Use last Report Subtitle as default for new reports")]
        [Description("When this option is selected, the report subtitle for new reports generated will default to the last subtitle used.  If this option is unchecked, subtitles of new reports will reset to blank.")]
        public bool UsePreviousReportSubTitle { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 202)]
        [Category("Reports")]
        [DisplayName("Ask to update page settings when default paper size differs from report setting")]
        [Description("The reports in Fenvalix are initially set to display using Letter size paper.  If your printer uses a different size paper you would normally need to modify the page settings in the report viewer to resize the output for your size page. You can have Fenvalix notify you when this might be required and have Fenvalix change the setting for you. Changes in page settings in the report viewer will persist in future executions of the report, so you should only have to deal with this the first time each report is run.")]
        public bool AskToUpdatePageSettings { get; set; }

        #endregion

        #region Optional Template Groups

        /// <summary>
        /// Per the description, these census toggles take effect only at the next start, because
        /// the template list is built once.
        /// </summary>
        [Display(Order = 300)]
        [Category("Optional Template Groups")]
        [DisplayName("Canadian Censuses")]
        [Description("Select whether this country's censuses should be shown in the list of Information Record types. Changes made here will appear the next time Fenvalix is started.")]
        public bool Canadian_Censuses { get; set; }

        /// <summary>
        /// Reset default true, like every census group toggle.
        /// </summary>
        [Display(Order = 301)]
        [Category("Optional Template Groups")]
        [DisplayName("Denmark Censuses")]
        [Description("Select whether this country's censuses should be shown in the list of Information Record types. Changes made here will appear the next time Fenvalix is started.")]
        public bool Denmark_Censuses { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 302)]
        [Category("Optional Template Groups")]
        [DisplayName("French Censuses")]
        [Description("Select whether this country's censuses should be shown in the list of Information Record types. Changes made here will appear the next time Fenvalix is started.")]
        public bool French_Censuses { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 303)]
        [Category("Optional Template Groups")]
        [DisplayName("German Censuses")]
        [Description("Select whether this country's censuses should be shown in the list of Information Record types. Changes made here will appear the next time Fenvalix is started.")]
        public bool German_Censuses { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 304)]
        [Category("Optional Template Groups")]
        [DisplayName("Irish Censuses")]
        [Description("Select whether this country's censuses should be shown in the list of Information Record types. Changes made here will appear the next time Fenvalix is started.")]
        public bool Irish_Censuses { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 305)]
        [Category("Optional Template Groups")]
        [DisplayName("Netherlands Censuses")]
        [Description("Select whether this country's censuses should be shown in the list of Information Record types. Changes made here will appear the next time Fenvalix is started.")]
        public bool Netherlands_Censuses { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 306)]
        [Category("Optional Template Groups")]
        [DisplayName("Norwegian Censuses")]
        [Description("Select whether this country's censuses should be shown in the list of Information Record types. Changes made here will appear the next time Fenvalix is started.")]
        public bool Norwegian_Censuses { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 307)]
        [Category("Optional Template Groups")]
        [DisplayName("UK Censuses")]
        [Description("Select whether this country's censuses should be shown in the list of Information Record types. Changes made here will appear the next time Fenvalix is started.")]
        public bool UK_Censuses { get; set; }

        /// <summary>
        /// Reset default true.
        /// </summary>
        [Display(Order = 308)]
        [Category("Optional Template Groups")]
        [DisplayName("US Censuses")]
        [Description("Select whether this country's censuses should be shown in the list of Information Record types. Changes made here will appear the next time Fenvalix is started.")]
        public bool US_Censuses { get; set; }

        #endregion

        #region Default Country Names

        /// <summary>
        /// Plain string with no validation. A reset gives "Australia".
        /// </summary>
        [Display(Order = 350)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for Australia")]
        [Description("This is the form of the country name to be used in the country field in templates specific to Australia.")]
        public string DefaultCountryName_au { get; set; }

        /// <summary>
        /// A reset gives "Canada".
        /// </summary>
        [Display(Order = 351)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for Canada")]
        [Description("This is the form of the country name to be used in the country field in templates specific to Canada.")]
        public string DefaultCountryName_ca { get; set; }

        /// <summary>
        /// A reset gives "Denmark".
        /// </summary>
        [Display(Order = 352)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for Denmark")]
        [Description("This is the form of the country name to be used in the country field in templates specific to Denmark.")]
        public string DefaultCountryName_de { get; set; }

        /// <summary>
        /// A reset gives "France".
        /// </summary>
        [Display(Order = 353)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for France")]
        [Description("This is the form of the country name to be used in the country field in templates specific to France.")]
        public string DefaultCountryName_fr { get; set; }

        /// <summary>
        /// A reset gives "Germany".
        /// </summary>
        [Display(Order = 354)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for Germany")]
        [Description("This is the form of the country name to be used in the country field in templates specific to Germany.")]
        public string DefaultCountryName_ge { get; set; }

        /// <summary>
        /// A reset gives "Ireland".
        /// </summary>
        [Display(Order = 355)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for Ireland")]
        [Description("This is the form of the country name to be used in the country field in templates specific to Ireland.")]
        public string DefaultCountryName_ir { get; set; }

        /// <summary>
        /// A reset gives "Netherlands".
        /// </summary>
        [Display(Order = 356)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for Netherlands")]
        [Description("This is the form of the country name to be used in the country field in templates specific to the Netherlands.")]
        public string DefaultCountryName_ne { get; set; }

        /// <summary>
        /// A reset gives "Norway".
        /// </summary>
        [Display(Order = 357)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for Norway")]
        [Description("This is the form of the country name to be used in the country field in templates specific to Norway.")]
        public string DefaultCountryName_no { get; set; }

        /// <summary>
        /// A reset gives "UK".
        /// </summary>
        [Display(Order = 358)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for the United Kingdom")]
        [Description("This is the form of the country name to be used in the country field in templates specific to the United Kingdom.")]
        public string DefaultCountryName_uk { get; set; }

        /// <summary>
        /// A reset gives "USA".
        /// </summary>
        [Display(Order = 359)]
        [Category("Default Country Names")]
        [DisplayName("Default country name for the United States")]
        [Description("This is the form of the country name to be used in the country field in templates specific to the United States.")]
        public string DefaultCountryName_us { get; set; }

        #endregion

        #region Deprecated Options - don't display in the settings editor

        /// <summary>
        /// The deprecated options below are hidden but still serialized, so older files keep
        /// loading them and newer saves keep writing them.
        /// </summary>
        [Browsable(false)]
        public long? PrimaryExtFileID { get; set; }

        /// <summary>
        /// Saved as a number because it has no StringEnumConverter. ResetConfigDefaults does not
        /// assign it, so a new instance holds the enum's zero value until the file supplies one.
        /// </summary>
        [Browsable(false)]
        public EAltIDHandling AltIDExport { get; set; }

        /// <summary>
        /// Numeric enum like AltIDExport, and likewise left alone by a reset.
        /// </summary>
        [Browsable(false)]
        public EAltIDHandling AltIDImport { get; set; }

        /// <summary>
        /// Unlike the other deprecated options, this one is included in the reset, which sets it to
        /// false.
        /// </summary>
        [Browsable(false)]
        public bool ExpandAllMediaTool { get; set; }

        #endregion





        #region Construction and Defaults

        /// <summary>
        /// Constructor - used to initialize options.
        /// </summary>
        public FenvalixOptions()
        {
            // Defaults are applied here so that a freshly built object is complete. When
            // Newtonsoft.Json loads the saved file it calls this parameterless constructor first
            // and then assigns only the keys present in the JSON. Any option missing from an older
            // file therefore keeps the default set below.
            ResetConfigDefaults();
        }

        /// <summary>
        /// Reset options to default settings
        /// </summary>
        public void ResetConfigDefaults()
        {
            // This method is called from the constructor and for a user reset. Many assignments go
            // through setters with side effects: header messages, folder validation and dialogs.
            // ConfigurationVersion, UseDefaultRootMediaFolder, UsePrevDBte, ZoomScalingFactor,
            // PrimaryExtFileID and the AltID options are not reset here.
            SerialNumber = "";
            // Clears the hidden counters and version text along with the serial number.
            MaxNewsID = 0;
            // Empty text, so no previous version is recorded after a reset.
            LastClzVersion = "";
            // SplashDuration and ShowSplash are hidden from the editor, so only a reset or the
            // saved file changes them.
            SplashDuration = 25;
            // The splash is shown by default.
            ShowSplash = true;
            // Reopening the last database is on by default, even though LastDBPath is cleared a
            // few lines later.
            UsePrevDB = true;
            ConfirmMainListDeletions = true;
            // Saved by name; Previous is the default startup user choice.
            UserAtStartup = EUserStartup.Previous;
            ConfirmAppClose = false;
            LastUser = "";
            LastUserID = 0;
            LastDBPath = "";
            // The default MRU list length is 6.
            UserMaxMRUFiles = 6;
            MaxNumberActivitiesTracked = 200;
            GridTreeStartup = EStartupListTypes.Grid;
            MainScreenStartup = EScreenTabTypes.Information_Records;
            GroupPanelStartup = false;
            ToolBarStartup = true;
            OverviewTypeDefault = EFocusDataType.Subject;
            ShowHelpAfterUpdate = true;
            RunAutoUpdateOnStartup = true;
            CompactDBonExit = false;
            AlertOnCompactionFailure = false;
            // None for database close and Always for program exit, so after a reset the backup
            // runs at exit rather than at each close.
            BackupDBonClose = EBackupOnDBClose.None;
            // Numeric enum value, paired with the None above.
            BackupDBonAppExit = EBackupOnDBClose.Always;
            AppendDateToBUFilename = true;
            MaxBackups = 8;
            // Matches the "Default value: 12" in its description.
            ContextMenuFontSize = 12;
            // AppStyleName is hidden, and this value is separate from ThemeName.
            AppStyleName = "Metro";
            // Enter runs a search, not a filter, by default.
            SearchFilterOnEnter = ESearchFilterOnEnterType.Search;
            // Ambiguous dates are read month-first by default.
            USDateOrder = true;
            MonthNameFormat = EDateNameFormat.Abbreviated;
            DateModifierFormat = EDateNameFormat.Abbreviated;
            DateModifierCaps = ECapsUseage.Mixed;
            ShowMonthAllCaps = false;
            SourceTitlingMode = ESourceTitlingMode.SourceLabel;
            DuplicatePersFileNumWarning = false;
            MissingPersFileNumWarning = false;
            AutoFillVitalsIfBlank = true;
            AskToOverwriteBirth = true;
            AskToOverwriteDeath = true;
            AskToOverwriteMarriage = true;
            AllCapsForSURNAME = false;
            CiteSourceEachCensusPerson = false;
            // Hidden general viewer flag, set before the visible per-type flags.
            UseFenvalixMediaViewer = true;
            ShowCompViewAltLines = false;
            ShowCompViewHorzLines = true;
            ShowCompViewVertLines = true;
            ShowMainGridAltLines = false;
            ShowMainGridHorzLines = true;
            ShowMainGridVertLines = true;
            ShowPropGridLines = true;
            // Hidden language option; English is its reset value.
            Language = ELangType.English;
            ProxyUserID = "";
            // A reset clears any stored proxy credentials along with the user ID.
            ProxyPassword = "";
            UseVideoHardwareAccel = true;
            // The viewer location follows the last session by default.
            MediaViewerStartup = EMediaViewerStartup.AsLast;
            UseFenvalixImageViewer = true;
            UseFenvalixPdfViewer = true;
            UseFenvalixSpreadsheetViewer = true;
            UseFenvalixTextViewer = true;
            ContinueAdvancedOptions = false;
            CanCompressGlyphs = false;
            DefaultCodeMode4DocDetails = true;

            // 2.1.748
            NumberRecentEditsToTrackSubjLinks = 5;
            // Set together with NumberRecentEditsToTrackSubjLinks = 5, so recent-edit tracking is
            // on but the targeted list is not shown first.
            InitiallySelectTargets = false;
            LimitActualNameSuggestions = false;

            // The import defaults below are mostly true, except PerformAutoUIDMatching.
            BackupPriorToImports = true;
            ImportSourcesForInfoRecs = true;
            IncludeDigitalFileLinks = true;
            IncludeRepositoryForSources = true;
            IncludeEventsFamsForInfoRecs = true;
            GenerateResearchTasks = true;
            PerformAutoUIDMatching = false;
            IsCaseSensitiveAutoFill = false;
            IsCaseSensitiveAutoFillForNames = true;
            AutoCapitalizeNames = true;
            URLTransferMode = true;
            // By reference, which ties in with the empty DefaultExportMediaFolder set below.
            MediaExportHandling = EMediaExportOption.ByReference;
            DefaultGEDCOMTarget = EGEDCOMTarget.Generic;
            UseMediaUseToolSelector = false;
            // Empty text means, per its description, that the folder is asked for at each export.
            DefaultExportMediaFolder = "";
            AutoRefreshMediaExplorer = true;
            // The backing fields start as null, so the first call from the constructor sends the
            // column-update message for each header. A later reset sends it only for headers the
            // user had changed.
            UserField1Header = "User Field 1";
            // Each of these header assignments goes through a broadcasting setter, so other
            // windows are notified while the reset is still in progress.
            UserField2Header = "User Field 2";
            IRUserField1Header = "User Field 1";
            IRUserField2Header = "User Field 2";
            // Plain flags resume after the header messages.
            DisplayMergedRecord = true;
            ExpandAnalysisColumns = true;
            ExpandAnalysisRows = true;
            // A new instance is created on every reset.
            ExportUIDTargets = new GedcomUIDExport {
                FamilyHistorian = false,
                FamilyTreeMaker = false,
                UntargetedGedcoms = false
            };
            // Both report title options default to reusing the last value.
            UsePreviousReportTitle = true;
            UsePreviousReportSubTitle = true;
            AskToUpdatePageSettings = true;
            // Export defaults: most are true; IncludeSubjectMedia and IncludeInfoRecURL are the
            // exceptions.
            IncludeResidenceEvents = true;
            IncludeCensusEvents = true;
            IncludeCensusSummaryAll = true;
            IncludeSourceDetails = true;
            IncludeSourceDetailMedia = true;
            OnlyIncludeSupportedVitals = true;
            IncludeEventSubjectAKAs = true;
            IncludeSubjectMedia = false;
            IncludeEventMedia = true;
            IncludeInfoRecURL = false;
            // The replacement for the deprecated CiteSourceEachCensusPerson is on by default,
            // while the deprecated flag is set to false above.
            IncludeCensusPersonName = true;

            // Every census template group is enabled by default.
            Canadian_Censuses = true;
            Denmark_Censuses = true;
            French_Censuses = true;
            German_Censuses = true;
            Irish_Censuses = true;
            Netherlands_Censuses = true;
            Norwegian_Censuses = true;
            UK_Censuses = true;
            US_Censuses = true;

            // Each toolbar search default gets its own enum value, saved by name.
            SubjectSearchDefault = ESubjectSearchDefault.Surname_GivenName;
            InfoRecSearchDefault = EInfoRecSearchDefault.InfoRecordID;
            SourceSearchDefault = ESourceSearchDefault.SourceID;
            RepositorySearchDefault = ERepositorySearchDefault.AlternateID;
            TaskSearchDefault = ETaskSearchDefault.TaskID;
            ObjectiveSearchDefault = EObjectiveSearchDefault.ObjeciveID;
            ProjectSearchDefault = EProjectSearchDefault.ProjectID;

            // The backing field is set directly, skipping ThemeManagerService.SetCurrentTheme, so
            // a reset does not switch the live theme.
            _themeName = "Default theme";

            // Template defaults contain placeholders that are kept as literal text here.
            DefaultProjectTitle = "{ExternalFileName} Imports";
            DefaultProjectPurpose = "Information analysis related to imports from {ExternalFileType} file: {ExternalFileName}.";
            DefaultProjectDescription = "";
            DefaultProjectComment = "Auto-generated during import from {ExternalFileType} file: {ExternalFileName}.";

            // Objective templates use {SourceName}, which the project templates above do not.
            DefaultObjectiveTitle = "{SourceName} Review";
            DefaultObjectiveObjective = "Extract information from {SourceName} related to targeted subjects.";
            DefaultObjectiveComment = "Auto-generated during import from {ExternalFileType} file: {ExternalFileName}.";

            // Task templates combine {SourceName} with the file placeholders.
            DefaultTaskTitle = "{SourceName} Search.";
            DefaultTaskDescription = "Search and extract information imported from {ExternalFileType} file: {ExternalFileName}.";
            DefaultTaskComment = "Auto-generated during import from {ExternalFileType} file: {ExternalFileName}.";

            // Both objective-handling defaults are true.
            CreateObjUndocumentedSource = true;
            UseExistingObjectives = true;

            // Country name defaults are plain text with no validation.
            DefaultCountryName_au = "Australia";
            DefaultCountryName_ca = "Canada";
            DefaultCountryName_de = "Denmark";
            DefaultCountryName_fr = "France";
            DefaultCountryName_ge = "Germany";
            DefaultCountryName_ir = "Ireland";
            DefaultCountryName_ne = "Netherlands";
            DefaultCountryName_no = "Norway";
            DefaultCountryName_uk = "UK";
            DefaultCountryName_us = "USA";

            // The last plain default before the folder assignments.
            ExpandAllMediaTool = false;

            // Both branches currently make the same assignments.
            if (FenvalixGlobal.IsBeta) {
                // Each folder assignment runs the validating setter. A default folder that does
                // not exist yet prompts the user to create it during construction, and the setter
                // falls back to Documents if creation fails or is declined.
                StartingDataFolderPath = SystemInfo.DefaultFenvalixDocsPath(createpath: true);
                // On a fresh instance the field is null, so any returned path counts as a change:
                // it runs the full validation and sets UseDefaultRootMediaFolder to true.
                DefaultRootMediaFolder = SystemInfo.DefaultFenvalixMediaPath(createpath: true);
                // The backup folder goes through the prompting setter, so a missing default backup
                // folder can prompt during construction.
                BackupFolderPath = SystemInfo.DefaultFenvalixBackupPath(createpath: true);
                // The export starting folders all take the same Docs path as the data folder, and
                // each one falls back to Documents quietly if it is missing.
                StartingExportFolderPath = SystemInfo.DefaultFenvalixDocsPath(createpath: true);
                // Excel export starts from the same Docs path.
                StartingExcelExportFolderPath = SystemInfo.DefaultFenvalixDocsPath(createpath: true);
                // JPEG export starts from the same Docs path.
                StartingJpgExportFolderPath = SystemInfo.DefaultFenvalixDocsPath(createpath: true);
            }
            else {
                // The folder assignments are the last steps of the reset, so every other default
                // is in place before any folder prompt appears.
                StartingDataFolderPath = SystemInfo.DefaultFenvalixDocsPath(createpath: true);
                // Same media default as the other branch, with the same UseDefaultRootMediaFolder
                // side effect.
                DefaultRootMediaFolder = SystemInfo.DefaultFenvalixMediaPath(createpath: true);
                // The backup default here may also bring up the creation prompt.
                BackupFolderPath = SystemInfo.DefaultFenvalixBackupPath(createpath: true);
                // GEDCOM export starting folder, using the Docs path.
                StartingExportFolderPath = SystemInfo.DefaultFenvalixDocsPath(createpath: true);
                // Excel export starting folder, using the Docs path.
                StartingExcelExportFolderPath = SystemInfo.DefaultFenvalixDocsPath(createpath: true);
                // JPEG export starting folder, using the Docs path.
                StartingJpgExportFolderPath = SystemInfo.DefaultFenvalixDocsPath(createpath: true);
            }

        }

        #endregion
    }
}
