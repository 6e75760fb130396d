using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Fenvalix.DataAccess;
using Fenvalix.Common;
using Fenvalix.Models;
using DevExpress.Mvvm;
using RESEARCHER = Fenvalix.Models.RESEARCHER;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        public Guid GetGuid()
        { return DataSvcGuid; }

        /// <summary>
        /// Returns the current data access object as it stands. CloseSQLiteDB and failed starts set
        /// it to null, so callers need an open database first.
        /// </summary>
        public SQLiteDataAccess GetDataAccess()
        { return _SQLiteDataAccess; }

        /// <summary>
        /// Never returns null. With no current researcher it returns a placeholder with an empty
        /// NAME and RESEARCHERID 0, so callers can read both fields without a check. When a
        /// researcher does exist, the library is asked twice.
        /// </summary>
        public RESEARCHER GetCurrentResearcher()
        {
            if (this.DataContentLib.GetCurrentResearcher() != null)
            {
                return this.DataContentLib.GetCurrentResearcher();
            }
            else
            {
                return new RESEARCHER { NAME = "", RESEARCHERID = 0 };
            }
        }

        /// <summary>
        /// When true, this file skips the path-change and main-tab messages and the MRU update, so
        /// an additional database can be opened without those broadcasts.
        /// </summary>
        public void SetAsExternalDatabase(bool isExternalDB)
        {
            this._IsExternalDatabase = isExternalDB;
        }

        /// <summary>
        /// Does nothing when the ID already matches the current researcher, and also does nothing
        /// while the master template database is being edited, so this method never changes the
        /// researcher of that file.
        /// </summary>
        public void SetCurrentResearcherID(long currentID)
        {
            if (this.DataContentLib.GetCurrentResearcher() != null)
            {
                if (this.DataContentLib.GetCurrentResearcher().RESEARCHERID == currentID)
                {
                    return;
                }
            }
            if (!this.EditingMasterDB)
            {
                this.DataContentLib.SetCurrentResearcher(currentID);
            }

        }

        public void SetLastInfoRecID(long lastID)
        {
            _SQLiteDataAccess.SetLastInfoRecID(lastID);
        }

        public long? GetLastInfoRecID()
        {
            return _SQLiteDataAccess.GetLastInfoRecID();
        }

        public IFenvalixDialogService DialogService() { return _dialogService; }
        public IConfigService ConfigService() { return _configService; }
        public IMediaService MediaService() { return _mediaService; }

        public void SetEditorMode(bool editorMode)
        {
            this.TemplateLib.SetEditorMode(editorMode);
            _InEditorMode = editorMode;
        }

        /// <summary>
        /// Reports the path held by the data access object, not _DbPath, so the two can differ
        /// while an open attempt is in progress. With no data access object the result is an empty
        /// string.
        /// </summary>
        public string GetDbPath()
        {
            if (_SQLiteDataAccess != null)
            {
                return _SQLiteDataAccess.GetDbPath();
            }

            return "";
        }

        public EDatabaseType GetDatabaseType()
        {
            return _dbType;
        }

        public void SetDatabaseType(EDatabaseType value)
        {
            _dbType = value;
        }

        /// <summary>
        /// Only stores the path. Nothing is opened until StartupFenvalixDb or one of the open
        /// methods runs.
        /// </summary>
        public void SetDBPath(string dbPath)
        {
            _DbPath = dbPath;
        }

        /// <summary>
        /// Creates a database by copying the blank master file from the application's base
        /// directory to the chosen path, then opening the copy with tracking on. With ShowDialog
        /// true, or with no suggested path, the user picks the location in a dialog seeded with the
        /// suggested name and folder. Otherwise the suggested folder is created if needed and the
        /// path is used as given. It returns false, with _DbPath restored, on an empty choice, a
        /// declined overwrite, a missing master file, a failed open or any exception.
        /// </summary>
        public bool CreateNewDatabase(string suggestedDbPath, bool ShowDialog = true)
        {
            // Turning null into an empty string gives prevDbPath a usable value to put back on
            // every failure branch below.
            if (_DbPath == null)
            {
                _DbPath = "";
            }

            string prevDbPath = _DbPath;

            try
            {
                // A remembered folder that no longer exists is cleared, so the dialog is not
                // started in a missing location.
                if (!Directory.Exists(_LastFolder))
                {
                    _LastFolder = "";
                }

                LoadMRUList();

                string newDBFilename = "";
                string LastFolder = _LastFolder;

                // A suggested path is split into a file name and a folder to seed the dialog or to
                // create the folder. Example: C:\Data\tree.db gives newDBFilename tree.db and
                // LastFolder C:\Data.
                if (!string.IsNullOrEmpty(suggestedDbPath))
                {
                    newDBFilename = Path.GetFileName(suggestedDbPath);
                    LastFolder = Path.GetDirectoryName(suggestedDbPath);
                }

                // ShowDialog defaults to true, so the dialog is skipped only when a caller passes
                // false together with a non-empty path. The parameterless OpenExistingDatabase
                // does this when it offers to create a missing file.
                if (string.IsNullOrEmpty(suggestedDbPath) || ShowDialog)
                {
                    _DbPath = _dialogService.GetNewDBPath(newDBFilename, LastFolder);
                }
                else
                {
                    //  no file dialog, use what is suggested
                    if (!Directory.Exists(LastFolder))
                    {
                        Directory.CreateDirectory(LastFolder);
                    }

                    _DbPath = suggestedDbPath;
                }


                // An empty path, such as a dialog that returned nothing, stops the creation before
                // anything is written.
                if (string.IsNullOrEmpty(_DbPath))
                {
                    _DbPath = prevDbPath;
                    return false;
                }

                // This check also runs when the dialog was skipped, so an existing file is never
                // replaced without a yes answer.
                if (File.Exists(_DbPath))
                {
                    string msg = string.Format("Are you sure you want to overwrite this file: {0}", _DbPath);
                    if (!_dialogService.ShowYesNoMessage(msg, "Warning: File Already Exists"))
                    {
                        _DbPath = prevDbPath;
                        return false;
                    }
                }

                LogUtil.Log("Creating new database: ", _DbPath);


                // The blank database is looked for in the running application's base directory. If
                // it is not found there, no file is written and the user is told.
                string startupFolder = System.AppDomain.CurrentDomain.BaseDirectory;
                TextUtils.FixDirectorySeparator(ref startupFolder, true);
                if (File.Exists(Path.Combine(startupFolder, MASTERCLOOZ5DBNAME)))
                {
                    try
                    {
                        // The third argument lets the copy replace a file that is already at the
                        // target; the overwrite question above has been answered yes by then.
                        File.Copy(Path.Combine(startupFolder, MASTERCLOOZ5DBNAME), _DbPath, true);
                        DbPathChangeMessage msg4;

                        // Both outcomes send a path message, carrying the new path on success or
                        // the restored previous path on failure, unless the database is external.
                        bool Result = StartupFenvalixDb(true);
                        if (Result)
                        {
                            msg4 = new DbPathChangeMessage { DbPath = _DbPath };
                            if (!_IsExternalDatabase)
                            { Messenger.Default.Send(msg4); }
                            return true;
                        }
                        else
                        {
                            _DbPath = prevDbPath;
                            msg4 = new DbPathChangeMessage { DbPath = _DbPath };
                            if (!_IsExternalDatabase)
                            { Messenger.Default.Send(msg4); }
                            return false;
                        }
                    }
                    catch (Exception ex)
                    {
                        // This inner catch covers the copy and the open. The outer catch covers
                        // earlier steps such as creating the folder.
                        _dialogService.ShowExceptionMessage("A new Fenvalix file could not be setup.", "", ex);
                        LogUtil.Log("DataService: Failure to setup new file", _DbPath);
                        LogUtil.LogException(ex);
                        _DbPath = prevDbPath;
                        return false;
                    }
                }
                else
                {
                    _dialogService.ShowExceptionMessage("The new database could not be setup.", "", "Copy of blank Fenvalix database could not be found.");
                    _DbPath = prevDbPath;
                    return false;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("Unable to create the new Fenvalix database.",
                        "Notify support@vendor.example of this error.", ex);
                _DbPath = prevDbPath;
                return false;
            }
        }


        /// <summary>
        /// Opens dbPath. If dbPath is empty and the UsePrevDB option is set, it opens the first
        /// most-recent file instead. It returns false with no message when there is no config
        /// service, and it leaves the previous path in place when nothing is chosen. This overload
        /// does not check the extension itself, so a wrong extension is reported by
        /// StartupFenvalixDb.
        /// </summary>
        public bool OpenExistingDatabase(bool trackChanges, string dbPath)
        {
            if (_DbPath == null)
            {
                _DbPath = "";
            }

            string prevDbPath = _DbPath;
            bool result = false;

            try
            {
                if (_configService == null)
                {
                    return false;
                }
                bool usePrevDB = _configService.GetOptions().UsePrevDB;

                LoadMRUList();

                // _DbPath is cleared first so that, when no dbPath is given, only the MRU rule
                // below can supply one.
                _DbPath = "";
                if (!string.IsNullOrEmpty(dbPath))
                {
                    _DbPath = dbPath;
                }

                // open last file on startup, unless user specified a file to open
                if (usePrevDB && string.IsNullOrEmpty(_DbPath) && _MostRecentFiles.Count > 0)
                {
                    _DbPath = _MostRecentFiles[0];
                }

                if (!string.IsNullOrEmpty(_DbPath))
                {
                    // The accessibility check shows its own messages, so this branch only logs.
                    if (!TestFileAccessibility(_DbPath))
                    {
                        LogUtil.Log("Dataservice: User did not have read/write access to file.  None opened.");
                        _DbPath = prevDbPath;
                        return false;
                    }

                    // A failed start puts back the previous path but still goes on to announce
                    // _DbPath, so listeners receive the restored path.
                    if (!StartupFenvalixDb(trackChanges))
                    {
                        _DbPath = prevDbPath;
                    }
                    else
                    {
                        result = true;
                    }

                    var msg7 = new DbPathChangeMessage { DbPath = _DbPath };
                    if (!_IsExternalDatabase)
                    { Messenger.Default.Send(msg7); }
                }
                else
                {
                    LogUtil.Log("Dataservice: No file was opened at startup.");
                    _DbPath = prevDbPath;
                }
            }
            catch (Exception ex)
            {
                // On any exception the previous path is put back and CloseFenvalixDatabase runs,
                // which also announces an empty path and disables the main tabs.
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("The Fenvalix database could not be opened.",
                        "Notify support@vendor.example of this error.", ex);
                _DbPath = prevDbPath;
                CloseFenvalixDatabase();
            }

            return result;
        }

        /// <summary>
        /// Tests that the folder is writable by creating a randomly named file with DeleteOnClose,
        /// so the file is removed when the stream is disposed. Any exception means the folder is
        /// not writable; the exception is rethrown only when throwIfFails is true.
        /// </summary>
        private bool TestDirectoryAccessibility(string dirPath, bool throwIfFails = false)
        {
            try
            {
                using (FileStream fs = File.Create(
                    Path.Combine(dirPath, Path.GetRandomFileName()),
                     1,
                     FileOptions.DeleteOnClose)
                     )
                { }
                return true;
            }
            catch
            {
                if (throwIfFails)
                    throw;
                else
                    return false;
            }
        }

        /// <summary>
        /// Checks that dbPath exists, opens for reading and writing, and lies in a writable folder,
        /// and shows a message for each failure. Access-denied and unexpected errors are retried
        /// after a one-second pause, since another process may hold the file for a moment. Too-long
        /// path, missing directory and missing file errors fail at once.
        /// </summary>
        private bool TestFileAccessibility(string dbPath)
        {
            bool CanRead = false;
            bool CanWrite = false;
            string dbName = Path.GetFileName(dbPath);

            if (string.IsNullOrEmpty(dbPath))
            {
                return false;
            }

            // does file exist?
            if (!File.Exists(dbPath))
            {
                _dialogService.ShowErrorMessage(string.Format
                             ("The databsae does not exist at this location: {0}", dbPath), "File Does Not Exist");
                return false;
            }

            string ErrorMessage = String.Empty;
            int TryNum = 0;

            while (TryNum <= 5)
            {
                try
                {       // let's see if the user has full read/write permission on the directory and that folder is ok to use

                    // FileMode.Open with no access argument asks for read and write access. A
                    // read-only file therefore throws UnauthorizedAccessException here and goes
                    // through the retry branch, rather than reaching the flag check.
                    using (FileStream fs = new FileStream(dbPath, FileMode.Open))
                    {
                        if (fs != null)
                        {
                            CanRead = fs.CanRead;
                            CanWrite = fs.CanWrite;
                            fs.Close();

                        } // end-if filestream exists
                    } // end-using filestream

                    // the file must be readable and writable
                    if (!(CanWrite & CanRead))
                    {
                        _dialogService
                            .ShowWarningMessage("You do not have sufficient rights to work with this database.\r\nSelect a database within your My Documents area.", "Read Only Access");
                        return false;
                    }
                    // if filestream exists and CanWrite
                    if (!TestDirectoryAccessibility(Path.GetDirectoryName(dbPath)))
                    {
                        _dialogService.ShowWarningMessage("The directory folder containing the database does not allow read/write access.\r\nCheck security settings.", "Read Only Access");
                        return false;
                    }

                    // passed read/write tests
                    return true;
                }
                catch (PathTooLongException ex)
                {
                    LogUtil.Log(ex.Message, TryNum, ELogPriority.Error);
                    ErrorMessage = "The file path is too long.  Relocate the file or rename directories/file.";
                    _dialogService.ShowErrorMessage(ErrorMessage, "File Error");
                    return false;
                }
                catch (DirectoryNotFoundException ex)
                {
                    LogUtil.Log(ex.Message, TryNum, ELogPriority.Error);
                    ErrorMessage = "The directory specified does not exist.  Verify the file path for the file.";
                    _dialogService.ShowErrorMessage(ErrorMessage, "File Error");
                    return false;
                }
                catch (FileNotFoundException ex)
                {
                    LogUtil.Log(ex.Message, TryNum, ELogPriority.Error);
                    ErrorMessage = "The file is missing.  Verify the existance and name of the file.";
                    _dialogService.ShowErrorMessage(ErrorMessage, "File Error");
                    return false;
                }
                catch (UnauthorizedAccessException ex)
                {
                    LogUtil.Log(ex.Message, TryNum, ELogPriority.Error);
                    ErrorMessage = "Fenvalix does not have authorized read/write access to this file location," + Environment.NewLine +
                                        "or is tempoarily blocked by another process on your computer " + Environment.NewLine +
                                        "(such as another instance of Fenvalix running or system backup software backing up the file).";
                    // Example: the first access-denied failure makes TryNum 1 and sleeps before
                    // the next try. The sixth makes TryNum 6, which is above 5, so the message is
                    // shown and false is returned after six attempts in all.
                    TryNum = TryNum + 1;
                    if (TryNum > 5)
                    {
                        _dialogService.ShowNonCriticalExceptionMessage(
                            ErrorMessage,
                            "Contact Fenvalix support (support@vendor.example) for guidance.",
                            ex.Message);
                        return false;
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(1000); //sleep and next try for 1000 ms before opening database - this would allow time for "unblocking"
                        continue;
                    }

                }
                catch (Exception ex)
                {
                    LogUtil.Log(ex.Message, TryNum, ELogPriority.Error);
                    ErrorMessage = ex.Message;
                    // Unexpected errors share the same budget of six attempts, but end with a
                    // plain error message that shows the exception text.
                    TryNum = TryNum + 1;
                    if (TryNum > 5)
                    {
                        _dialogService.ShowErrorMessage(ErrorMessage, "File Error");
                        return false;
                    }
                    else
                    {
                        System.Threading.Thread.Sleep(1000); // sleep and next try for 1000 ms before opening database
                        continue;
                    }
                }
            } // end while TryNum <= 5

            return false;
        }

        /// <summary>
        /// First step of a two-step open. It only saves the current path in _PrevDbPath and settles
        /// _DbPath: dbPath if given, else the first most-recent file when useMRU is set, else a
        /// file dialog starting in _LastFolder. Nothing is opened or checked here. True means only
        /// that no exception occurred, even if _DbPath ended up empty. GetFileToOpen reports the
        /// choice, and the parameterless OpenExistingDatabase acts on it.
        /// </summary>
        public bool SetupOpenExistingDatabase(string dbPath, bool useMRU)
        {
            if (_DbPath == null)
            {
                _DbPath = "";
            }

            _PrevDbPath = _DbPath;

            bool result = false;

            try
            {
                LoadMRUList();

                // _DbPath takes dbPath as given, even null; the block below replaces a null or
                // empty value.
                _DbPath = dbPath;

                if (string.IsNullOrEmpty(dbPath))
                {
                    if (useMRU && _MostRecentFiles.Count > 0)
                    {
                        _DbPath = _MostRecentFiles[0];
                    }


                    if (string.IsNullOrEmpty(_DbPath))
                    {
                        _DbPath = _dialogService.GetDBPath(_LastFolder);
                    }
                }

                result = true;
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("The Fenvalix database could not be opened.",
                        "Notify support@vendor.example of this error.", ex);
                // After an exception the previous path is put back and whatever database is open
                // is closed through CloseFenvalixDatabase.
                _DbPath = _PrevDbPath;
                CloseFenvalixDatabase();
            }

            return result;
        }


        public string GetFileToOpen()
        {
            return _DbPath;
        }



        /// <summary>
        /// Opens the path settled by SetupOpenExistingDatabase, and on most failures goes back to
        /// _PrevDbPath. A missing file can be created at that location instead, without a dialog.
        /// Files with the current extension open directly. .cdb and .mdb files send an
        /// UpgradeRequiredMessage and then open whatever path the handler left in Vers4DbPath. Any
        /// other extension is refused without a message to the user.
        /// </summary>
        public bool OpenExistingDatabase()
        {
            if (_DbPath == null)
            {
                _DbPath = "";
            }

            bool result = false;

            try
            {
                if (!string.IsNullOrEmpty(_DbPath))
                {

                    if (!File.Exists(_DbPath))
                    {
                        LogUtil.Log("Dataservice: File specified does not exist.");

                        // A yes answer hands over to CreateNewDatabase with ShowDialog false and
                        // returns its result directly, so the path message at the end of this
                        // method is skipped; CreateNewDatabase sends its own after its open
                        // attempt.
                        if (_dialogService.ShowYesNoMessage("The file specified does not exist.\r\nCreate a new database file at this location? ", "File Does Not Exist"))
                        {
                            return CreateNewDatabase(_DbPath, false);
                        }
                        else
                        {
                            _DbPath = _PrevDbPath;
                            return false;
                        }
                    }

                    if (!TestFileAccessibility(_DbPath))
                    {
                        LogUtil.Log("Dataservice: User did not have read/write access to file.  None opened.");
                        _DbPath = _PrevDbPath;
                        return false;
                    }

                    // The extension is lower-cased, so .CDB takes the same branch as .cdb. For the
                    // same reason FENVALIX5DBEXT must be in lower case to match.
                    string ext = Path.GetExtension(_DbPath).ToLower();

                    switch (ext)
                    {
                        case FENVALIX5DBEXT:

                            if (this.StartupFenvalixDb(true))
                            {
                                result = true;
                            }
                            else
                            {
                                // failed to open, so try to restore couple files properties
                                if (string.Compare(_DbPath, _PrevDbPath, true) == 0)
                                {
                                    // When the path that failed is the previous path itself
                                    // (compared ignoring case), putting it back would keep a path
                                    // that just failed. It is cleared instead, and the empty path
                                    // then skips the path message below.
                                    _DbPath = string.Empty;
                                }
                                else
                                {
                                    _DbPath = _PrevDbPath;
                                }
                            }

                            break;

                        case ".cdb":
                            // Vers4DbPath is cleared before the message is sent and read straight
                            // after Send returns. An empty value then means the handler produced
                            // no file to open, which relies on the handler setting the field
                            // during the call.
                            Vers4DbPath = "";
                            var msg5 = new UpgradeRequiredMessage
                            {
                                FromDBFilePath = _DbPath,
                                ToDBFilePath = "" // default this will be reset in the handling in upgradewizard
                            };
                            Messenger.Default.Send(msg5);
                            if (string.IsNullOrEmpty(Vers4DbPath))
                            {
                                _DbPath = _PrevDbPath;
                            }
                            else
                            {
                                // User may have duplicate paths in MRU, clean up 
                                if (_DbPath == Vers4DbPath)
                                {
                                    // When the handler leaves the same path, _PrevDbPath is
                                    // cleared, so if the start below fails _DbPath ends up empty
                                    // and no path message is sent.
                                    _PrevDbPath = "";
                                }
                                else
                                {
                                    _DbPath = Vers4DbPath;
                                }

                                // upgrade should have been done
                                if (!this.StartupFenvalixDb(true))
                                {
                                    _DbPath = _PrevDbPath;
                                }
                                else
                                {
                                    result = true;
                                }
                            }
                            break;

                        // .mdb files take the same steps as .cdb files: upgrade message, path
                        // taken from Vers4DbPath, then the start.
                        case ".mdb":
                            Vers4DbPath = "";
                            var msg6 = new UpgradeRequiredMessage
                            {
                                FromDBFilePath = _DbPath,
                                ToDBFilePath = "" // default this will be reset in the handling in upgradewizard
                            };
                            Messenger.Default.Send(msg6);
                            if (string.IsNullOrEmpty(Vers4DbPath))
                            {
                                _DbPath = _PrevDbPath;
                            }
                            else
                            {
                                // User may have duplicate paths in MRU, clean up 
                                if (_DbPath == Vers4DbPath)
                                {
                                    _PrevDbPath = "";
                                }
                                else
                                {
                                    _DbPath = Vers4DbPath;
                                }

                                // upgrade should have been done
                                if (!this.StartupFenvalixDb(true))
                                {
                                    _DbPath = _PrevDbPath;
                                }
                                else
                                {
                                    result = true;
                                }
                            }
                            break;

                        default:
                            // Unknown extensions put back the previous path with no message to the
                            // user, and the result stays false.
                            _DbPath = _PrevDbPath;
                            break;
                    }

                    // Only a non-empty path is announced. This runs alike after a success and
                    // after a path was restored.
                    if (!string.IsNullOrEmpty(_DbPath) && !_IsExternalDatabase)
                    {
                        var msg2 = new DbPathChangeMessage { DbPath = _DbPath };
                        Messenger.Default.Send(msg2);
                    }
                }
                else
                {
                    LogUtil.Log("Dataservice: No file was opened at startup.");
                    _DbPath = _PrevDbPath;
                }
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                _dialogService.ShowExceptionMessage("The Fenvalix database could not be opened.",
                        "Notify support@vendor.example of this error.", ex);
                _DbPath = _PrevDbPath;
                CloseFenvalixDatabase();
            }

            return result;

        }

        /// <summary>
        /// Ready means a data access object exists and reports its database open.
        /// SearchForContentList returns an empty list while this is false.
        /// </summary>
        public bool FenvalixDBReady()
        {
            return (_SQLiteDataAccess != null) && _SQLiteDataAccess.IsDbOpen();
        }


        /// <summary>
        /// Opens _DbPath, which must end in FENVALIX5DBEXT in any case, by calling StartupSQLiteDB,
        /// then requires readiness and DbVersionCheck. On success it fills in any media, GEDCOM,
        /// Excel or JPG folder the database lacks, updates the MRU list, enables the main tabs and
        /// starts activity tracking when asked. Only exceptions are retried, after one-second
        /// pauses; a plain false return gives up at once.
        /// </summary>
        public bool StartupFenvalixDb(bool trackChanges)
        {
            LogUtil.Log("DataService: Opening Fenvalix Database, Path: ", _DbPath);

            if (!string.IsNullOrEmpty(_DbPath))
            {
                if (Path.GetExtension(_DbPath).ToLower() == FENVALIX5DBEXT)
                {
                    // The flag is reset here and may be set again by StartupSQLiteDB for a path
                    // containing DocTemplatesDX. For that file the folder defaults and tracking
                    // below are skipped.
                    this.EditingMasterDB = false;

                    int tryCnt = 0;

                    while (tryCnt <= 5)
                    {
                        try
                        {
                            if (this.StartupSQLiteDB(trackChanges))
                            {
                                if (FenvalixDBReady() && DbVersionCheck())
                                {
                                    string MediaRootPath = _SQLiteDataAccess.GetMediaPath();

                                    LogUtil.Log(string.Format("Dataservice: StartupFenvalixDb, mediaRootPath: '{0}'", MediaRootPath ?? string.Empty));

                                    // Media folder order: the database's own setting, then the
                                    // DefaultRootMediaFolder option, then a Media subfolder beside
                                    // the database if it exists, else the database's own folder.
                                    // Example: for a database in D:\Trees with D:\Trees\Media
                                    // present, the root becomes D:\Trees\Media and is also saved
                                    // into the options.
                                    if (string.IsNullOrEmpty(MediaRootPath) && !this.EditingMasterDB)
                                    {
                                        if (!string.IsNullOrEmpty(_configService.GetOptions().DefaultRootMediaFolder))
                                        {
                                            MediaRootPath = _configService.GetOptions().DefaultRootMediaFolder;
                                        }
                                        else
                                        {
                                            string p = Path.GetDirectoryName(_DbPath).TrimEnd(new[] { Path.DirectorySeparatorChar });
                                            string TestPath = p + Path.DirectorySeparatorChar + "Media";
                                            if (Directory.Exists(TestPath))
                                            {
                                                MediaRootPath = TestPath;
                                            }
                                            else
                                            {
                                                MediaRootPath = p;
                                            }

                                            _configService.GetOptions().DefaultRootMediaFolder = MediaRootPath;
                                        }

                                        _SQLiteDataAccess.SetMediaPath(MediaRootPath);
                                    }

                                    // Set on every successful start, whichever source the media
                                    // path came from and even for the master template database.
                                    _configService.GetOptions().UseDefaultRootMediaFolder = true;

                                    string GedcomExportPath = _SQLiteDataAccess.GetGedcomExportPath();

                                    LogUtil.Log(string.Format("Dataservice: StartupFenvalixDb, GedcomExportPath: '{0}'", GedcomExportPath ?? string.Empty));

                                    // The three export folders follow one pattern: the database's
                                    // value, then the option, then the database's folder. If that
                                    // folder does not exist, the path stays empty but is still
                                    // written to both the options and the database.
                                    if (string.IsNullOrEmpty(GedcomExportPath) && !this.EditingMasterDB)
                                    {
                                        if (!string.IsNullOrEmpty(_configService.GetOptions().StartingExportFolderPath))
                                        {
                                            GedcomExportPath = _configService.GetOptions().StartingExportFolderPath;
                                        }
                                        else
                                        {
                                            string p = Path.GetDirectoryName(_DbPath).TrimEnd(new[] { Path.DirectorySeparatorChar });

                                            if (Directory.Exists(p))
                                            {
                                                GedcomExportPath = p;
                                            }

                                            _configService.GetOptions().StartingExportFolderPath = GedcomExportPath;
                                        }

                                        _SQLiteDataAccess.SetGedcomExportPath(GedcomExportPath);
                                    }

                                    string ExcelExportPath = _SQLiteDataAccess.GetExcelExportPath();

                                    LogUtil.Log(string.Format("Dataservice: StartupFenvalixDb, ExcelExportPath: '{0}'", ExcelExportPath ?? string.Empty));

                                    if (string.IsNullOrEmpty(ExcelExportPath) && !this.EditingMasterDB)
                                    {
                                        if (!string.IsNullOrEmpty(_configService.GetOptions().StartingExcelExportFolderPath))
                                        {
                                            ExcelExportPath = _configService.GetOptions().StartingExcelExportFolderPath;
                                        }
                                        else
                                        {
                                            string p = Path.GetDirectoryName(_DbPath).TrimEnd(new[] { Path.DirectorySeparatorChar });

                                            if (Directory.Exists(p))
                                            {
                                                ExcelExportPath = p;
                                            }

                                            _configService.GetOptions().StartingExcelExportFolderPath = ExcelExportPath;
                                        }

                                        _SQLiteDataAccess.SetExcelExportPath(ExcelExportPath);
                                    }

                                    string JpgExportPath = _SQLiteDataAccess.GetJpgExportPath();

                                    LogUtil.Log(string.Format("Dataservice: StartupFenvalixDb, JpgExportPath: '{0}'", JpgExportPath ?? string.Empty));

                                    if (string.IsNullOrEmpty(JpgExportPath) && !this.EditingMasterDB)
                                    {
                                        if (!string.IsNullOrEmpty(_configService.GetOptions().StartingJpgExportFolderPath))
                                        {
                                            JpgExportPath = _configService.GetOptions().StartingJpgExportFolderPath;
                                        }
                                        else
                                        {
                                            string p = Path.GetDirectoryName(_DbPath).TrimEnd(new[] { Path.DirectorySeparatorChar });

                                            if (Directory.Exists(p))
                                            {
                                                JpgExportPath = p;
                                            }

                                            _configService.GetOptions().StartingJpgExportFolderPath = JpgExportPath;
                                        }

                                        _SQLiteDataAccess.SetJpgExportPath(JpgExportPath);
                                    }

                                    if (!_IsExternalDatabase)
                                    {
                                        UpdateMRUList();
                                        var msg = new EnableMainTabsMessage() { EnableMainTabs = true };
                                        Messenger.Default.Send(msg);
                                    }

                                    // Tracking starts only after the open and folder setup have
                                    // succeeded, and an Opened activity is then recorded.
                                    if (trackChanges && !this.EditingMasterDB)
                                    {
                                        StartActivityTracker();
                                        AddActivity(EActivityAction.Opened);
                                    }

                                    return true;
                                }
                                else
                                {
                                    if (!_IsExternalDatabase)
                                    {
                                        var msg = new EnableMainTabsMessage() { EnableMainTabs = false };
                                        Messenger.Default.Send(msg);
                                    }

                                    // A failed version or readiness check closes and drops the
                                    // data access object, so FenvalixDBReady becomes false. The
                                    // same incompatible-version message is shown whichever check
                                    // failed.
                                    if (_SQLiteDataAccess != null)
                                    {
                                        _SQLiteDataAccess.CloseDatebaseAccess();
                                        _SQLiteDataAccess = null;
                                        _dialogService.ShowErrorMessage("The Fenvalix database could not be opened.  Incompatible version.", "Database Failed to Open");
                                    }

                                    return false;
                                }

                            }
                            else
                            {
                                if (!_IsExternalDatabase)
                                {
                                    var msg = new EnableMainTabsMessage() { EnableMainTabs = false };
                                    Messenger.Default.Send(msg);
                                }

                                return false;
                            }

                        }
                        catch (Exception ex)
                        {
                            // Example: the first exception makes tryCnt 1, logs attempt 0 and
                            // sleeps. The sixth makes tryCnt 6, so the data access object is
                            // dropped, the error is shown and the tabs are disabled.
                            tryCnt = tryCnt + 1;
                            if (tryCnt <= 5)
                            {
                                LogUtil.Log(string.Format("Exception Type: {0}", ex.GetType().ToString()));
                                LogUtil.Log(ex.Message, tryCnt - 1, ELogPriority.Error);
                                System.Threading.Thread.Sleep(1000); //sleep and next try for 1000 ms before opening database
                            }
                            else
                            {
                                _SQLiteDataAccess = null; // make sure this is null
                                LogUtil.LogException(ex);
                                _dialogService.ShowExceptionMessage("The Fenvalix database could not be opened.",
                                        "",
                                        ex);

                                if (!_IsExternalDatabase)
                                {
                                    var msg = new EnableMainTabsMessage() { EnableMainTabs = false };
                                    Messenger.Default.Send(msg);
                                }

                                return false;
                            }
                        }

                    }
                    _SQLiteDataAccess = null;
                    return false;
                }
                else
                {
                    _dialogService.ShowErrorMessage("Can not open Fenvalix database. Invalid filename extension.", "Database Failed to Open");
                    LogUtil.Log(string.Format("BuildFenvalixConnectionString:  Invalid filename extension: {0}", Path.GetExtension(_DbPath)), ELogPriority.Error);
                    if (!_IsExternalDatabase)
                    {
                        var msg2 = new EnableMainTabsMessage() { EnableMainTabs = false };
                        Messenger.Default.Send(msg2);
                    }
                    return false;
                }
            }
            else
            {
                _dialogService.ShowErrorMessage("Database file path was not specified.", "Database Failed to Open");
                if (!_IsExternalDatabase)
                {
                    var msg = new EnableMainTabsMessage() { EnableMainTabs = false };
                    Messenger.Default.Send(msg);
                }
                return false;
            }
        }

        /// <summary>
        /// Makes _SQLiteDataAccess refer to an open connection for _DbPath. An object for a
        /// different path is closed through CloseFenvalixDatabase, with _DbPath briefly set back to
        /// the old path so the close saves status and runs cleanup for the right file. An object
        /// for this path that is no longer open is discarded, and a new one is created when none
        /// remains. The busy indicator goes on first and off on both return paths.
        /// </summary>
        private bool StartupSQLiteDB(bool trackChanges)
        {
            var msg = new BusyIndicatorStatusMessage { IsBusy = true, Header = "Opening Database", ForMainWindow = true };
            Messenger.Default.Send(msg);

            if (!string.IsNullOrEmpty(_DbPath))
            {
                if (_SQLiteDataAccess != null && _DbPath != _SQLiteDataAccess.GetDbPath())
                {
                    string newDbPath = _DbPath;
                    _DbPath = _SQLiteDataAccess.GetDbPath();
                    this.CloseFenvalixDatabase();
                    _DbPath = newDbPath;
                    _SQLiteDataAccess = null;
                }
                else if (_SQLiteDataAccess != null && !_SQLiteDataAccess.IsDbOpen())
                {
                    _SQLiteDataAccess = null;
                }

                if (_SQLiteDataAccess == null)
                {
                    _SQLiteDataAccess = new SQLiteDataAccess(_DbPath, _dialogService);
                }
            }

            if (_SQLiteDataAccess != null && _SQLiteDataAccess.IsDbOpen())
            {
                // A path containing DocTemplatesDX marks the master template database. That skips
                // trigger setup here, and tracking and folder defaults in StartupFenvalixDb.
                if (this._DbPath.Contains("DocTemplatesDX"))
                {
                    this.EditingMasterDB = true;
                }

                this._configService.GetOptions().LastDBPath = this._DbPath;

                _SQLiteDataAccess.SetMasterDbPath(MASTERCLOOZ5DBNAME);

                // _DatabaseModificationStatus keeps one entry per path. Reopening a path
                // overwrites its DbModified value instead of calling Add again for a key already
                // present.
                if (!this._DatabaseModificationStatus.ContainsKey(_DbPath))
                {
                    this._DatabaseModificationStatus.Add(_DbPath, _SQLiteDataAccess.DbModified);
                }
                else
                {
                    // reset
                    this._DatabaseModificationStatus[_DbPath] = this._SQLiteDataAccess.DbModified;
                }

                // Triggers are added only for tracked, non-master databases, and CloseSQLiteDB
                // clears them on close.
                if (trackChanges && !this.EditingMasterDB)
                {
                    AddTriggers();
                }

                var msg2 = new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = true };
                Messenger.Default.Send(msg2);

                return true;
            }
            else
            {
                LogUtil.Log(string.Format("Dataservice: StartupSQLiteDB - SQLiteDataAccess not opened for {0}", _DbPath));
                _SQLiteDataAccess = null;
                var msg4 = new BusyIndicatorStatusMessage { IsBusy = false, Header = "", ForMainWindow = true };
                Messenger.Default.Send(msg4);
                return false;
            }
        }

        /// <summary>
        /// The modified status is saved and the Closed activity recorded before CloseSQLiteDB drops
        /// the data access object. Master template cleanup also comes before the close. Afterwards
        /// the external file ID is cleared and, unless the database is external, listeners receive
        /// an empty path and disabled tabs.
        /// </summary>
        public void CloseFenvalixDatabase()
        {
            if (this._SQLiteDataAccess != null && !this._DatabaseModificationStatus.ContainsKey(this._DbPath))
            {
                this._DatabaseModificationStatus.Add(this._DbPath, this._SQLiteDataAccess.DbModified);
            }
            else if (this._SQLiteDataAccess != null)
            {
                // reset
                this._DatabaseModificationStatus[this._DbPath] = this._SQLiteDataAccess.DbModified;
            }

            if (_activityTracker != null)
            { 
                AddActivity(EActivityAction.Closed);
                EndActivityTracker();
            }

            // if this is the doctemplates db just opened, we don't want to retain these entries in the CUSTOMCOLUMN table on close
            if (this._SQLiteDataAccess != null && _DbPath.Contains("DocTemplatesDX"))
            {
                // For the master template file the media path is also blanked before closing, so
                // the next open of that file starts with no media root.
                this._SQLiteDataAccess.DeleteAll<CUSTOMCOLUMNSET>();
                this._SQLiteDataAccess.SetMediaPath(string.Empty);
            }


            this.CloseSQLiteDB();
            this._CurrentExtFileID = null;

            var msg = new DbPathChangeMessage { DbPath = string.Empty }; // indicate no database path
            if (!_IsExternalDatabase)
            {
                Messenger.Default.Send(msg);
                var msg2 = new EnableMainTabsMessage() { EnableMainTabs = false };
                Messenger.Default.Send(msg2);
            }
        }

        /// <summary>
        /// Closes any open transaction with false, saves the path as LastDBPath, writes the
        /// configuration, clears triggers, then closes the connection. The master flag and the data
        /// access reference are reset even when nothing was open, so a second call has no further
        /// effect.
        /// </summary>
        private void CloseSQLiteDB()
        {
            if (_SQLiteDataAccess != null && _SQLiteDataAccess.IsDbOpen())
            {
                if (_SQLiteDataAccess.HasTransaction())
                {
                    _SQLiteDataAccess.CloseTransaction(false);
                }

                _configService.GetOptions().LastDBPath = _SQLiteDataAccess.GetDbPath();
                _configService.WriteConfiguration();
                ClearTriggers();
                _SQLiteDataAccess.CloseDatebaseAccess();
            }

            this.EditingMasterDB = false;
            _SQLiteDataAccess = null;
        }

        /// <summary>
        /// Uses a separate data access object for dbPath, apart from the one currently held, and
        /// asks it to shrink that file.
        /// </summary>
        public void CompactDB(string dbPath)
        {
            SQLiteDataAccess sqliteDataAccess = new SQLiteDataAccess(dbPath, _dialogService);
            if (sqliteDataAccess != null) sqliteDataAccess.ShrinkDB(dbPath);
            else _dialogService.ShowWarningMessage("The database compaction could not be done.  File connection failed.", "Compaction Warning");
        }

        public string GetSortDate(string aDate)
        {
            return DataContentLib.GetSortDate(aDate);
        }

        public List<string> GetSyncConflicts(ESyncType syncType, long fenvalixID1, long fenvalixID2)
        {
            return _SQLiteDataAccess.GetSyncConflicts(syncType, fenvalixID1, fenvalixID2);
        }

        public List<string> GetSubjDocConflicts(long fenvalixID1, long fenvalixID2)
        {
            return _SQLiteDataAccess.GetSubjDocConflicts(fenvalixID1, fenvalixID2);
        }

    }
}
