/*
 * Runs file backups and restores as ZIP archives on a BackgroundWorker, and reports busy state,
 * progress and outcome to view models through Messenger messages rather than return values. A
 * backup goes StartZipAction, DoZip on the worker thread, Archive_Progress feeding
 * ZipProgressChanged, then ZipCompleted, which sends the result, unhooks the handlers and resets
 * CurrentOperation. A restore follows the same shape through StartUnZipAction, DoUnZip and
 * UnZipCompleted. Both share the single _worker field and the path and operation properties, so
 * only the most recent operation is tracked. The remaining methods build and parse time-stamped
 * backup names and prune old backups in a folder.
 */
using DevExpress.Compression;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace Fenvalix.Common
{
    public class BackupService : IBackupService
    {
        IFenvalixDialogService _dialogService;
        /// <summary>
        /// Holds the worker from the latest Start call; each call replaces it, and the progress
        /// handlers, IsBackupServiceBusy and CancelCurrentOperation all read this one field, so
        /// they act on the most recently started operation.
        /// </summary>
        BackgroundWorker _worker;

        public string SourceFilePath { get; set; }
        public string BackupFilePath { get; set; }
        public string ExtractionFolderPath { get; set; }
        /// <summary>
        /// Set by each Start call and reset to None at the end of the completion handlers, after
        /// the result message has carried it as OperationType.
        /// </summary>
        public EBackupSvcOperation CurrentOperation { get; set; }

        /// <summary>
        /// Passed as ForMainWindow on every backup indicator message and on the ZipCompleted result
        /// path, choosing which window shows the busy overlay.
        /// </summary>
        public bool BackupFromTools { get; set; } = true;

        public void SetBackupFromTools(bool backupFromTools) { BackupFromTools = backupFromTools; }


        /// <summary>
        /// Format string whose {0} receives the percent; StartZipAction fills it with 0 and
        /// ZipProgressChanged with the reported value, so 45 gives "Performing Backup...  45%".
        /// </summary>
        string _BackupIndicatorText = "Performing Backup...  {0}%";
        string _RecoveryIndicatorText = "Performing File Recovery...";

        public BackupService(IFenvalixDialogService dSvc)
        {
            _dialogService = dSvc;
        }

        //////////////////////////////////////////////////////////////////////////


        /////////////////////////////////////////////////////////////////////////
        public bool IsBackupServiceBusy()
        {
            // No worker exists until the first Start call, so a fresh service reports not busy.
            if (_worker == null) return false;
            return _worker.IsBusy;
        }

        public EBackupSvcOperation GetCurrentBackupOperation()
        {
            return CurrentOperation;
        }

        public void CancelCurrentOperation()
        {
            // Cancelling only sets a flag: CancelAsync marks CancellationPending, and the zip work
            // stops when Archive_Progress next sees it. Restore workers are created with
            // WorkerSupportsCancellation false, and CancelAsync throws InvalidOperationException
            // on such a worker.
            switch (this.CurrentOperation)
            {
                case EBackupSvcOperation.None:
                case EBackupSvcOperation.Recovery:
                    // can't cancel null or recovery
                    break;
                default:
                    if (_worker != null)
                    {
                        _worker.CancelAsync();
                    }
                    break;
            }
        }


        //Init Backuo ZIP process
        public void StartZipAction(string srcFilePath, string buFilePath, EBackupSvcOperation op = EBackupSvcOperation.Backup)
        {
            SourceFilePath = srcFilePath;
            BackupFilePath = buFilePath;
            CurrentOperation = op;

            // Conditional logic for targetting main or sub window for indicator should already be satisfied before this method call
            Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = true, Header = string.Format(_BackupIndicatorText, 0), ForMainWindow = BackupFromTools });

            // A new worker per call that reports progress and accepts cancellation; the 0%
            // indicator is sent just before it, so the overlay shows before any work starts.
            _worker = new BackgroundWorker();
            _worker.WorkerReportsProgress = true;
            _worker.WorkerSupportsCancellation = true;

            // These three handlers are removed again in ZipCompleted before the worker is
            // disposed.
            _worker.DoWork += DoZip;
            _worker.RunWorkerCompleted += ZipCompleted;
            _worker.ProgressChanged += ZipProgressChanged;

            // Paths reach DoWork as an object array in this order, source then backup target, and
            // DoZip reads them by index.
            object[] pArgs = new object[] { SourceFilePath, BackupFilePath };
            _worker.RunWorkerAsync(pArgs);
        }

        // BackupService do Work Event
        private void DoZip(object sender, DoWorkEventArgs e)
        {
            object[] args = e.Argument as object[];
            string src = args[0].ToString();
            string bu = args[1].ToString();

            // allowZip64 false keeps the archive in classic ZIP format without Zip64 extensions.
            using (ZipArchive zip = new ZipArchive(allowZip64:false))
            {
                zip.Progress += Archive_Progress;
                zip.Error += archive_Error;

                // Adds the one source file at the archive root.
                zip.AddFile(src, "/");
                // While Save runs, the Progress and Error handlers can stop it by clearing
                // CanContinue.
                zip.Save(bu);

                zip.Progress -= Archive_Progress;
                // Cancellation becomes e.Cancel only after Save returns; that makes ZipCompleted
                // take its cancelled branch and delete the partial backup file.
                if (_worker.CancellationPending) { e.Cancel = true; }
            }
        }

        /// <summary>
        /// Lets the user decide for each failure: OK leaves CanContinue unchanged, and Cancel
        /// clears it so the archive operation stops.
        /// </summary>
        private void archive_Error(object sender, DevExpress.Compression.ErrorEventArgs args)
        {
            string message;
            // Without an item name only the exception text is shown; otherwise the item name heads
            // the message.
            Exception exception = args.GetException();
            //show fault message
            if (string.IsNullOrEmpty(args.ItemName)) message = exception.Message;

            else message = string.Format("Item: {0}\n\nDescription:\n{1}", args.ItemName, exception.Message);

            string advice = "Click Cancel to abort operation. Click OK to skip the item and continue.";

            string moreAdvice = "Contact Fenvalix support (support@helpdesk.example) for assistance in resolving issues related to cloud-based Document folders, such as with OneDrive.";

            // ExecuteOperation the action specified it the args (defaults to Continue)
            DialogResult dr = MessageBox.Show(string.Format("{0}\n{1}\n{2}", message, advice, moreAdvice), "Error", MessageBoxButtons.OKCancel);

            if (dr == DialogResult.Cancel)
                args.CanContinue = false;
        }

        /// <summary>
        /// Handles progress raised during Save; it is where a pending cancellation reaches the
        /// archive, and it thins out progress reports.
        /// </summary>
        private void Archive_Progress(object sender, ProgressEventArgs args)
        {
            double percent = args.Progress;

            if (_worker.CancellationPending) { args.CanContinue = false; }

            // Progress is treated as a fraction and scaled to a whole percent, so 0.374 gives 37
            // and 0.4 gives 40.
            int convertedPercent = Convert.ToInt32(percent * 100);

            // The progress gets fired multiple times with the same progress percent
            if (convertedPercent % 5 == 0)
            {
                // Only multiples of 5 are passed on, so 37 is dropped and 40 goes through; the
                // same multiple can still be reported more than once.
                _worker.ReportProgress(convertedPercent);//reports progress to BackgroundWorker's ProgressChanged event handler  
            }
        }

        /// <summary>
        /// Runs after DoZip ends; e.Error holds any exception thrown in DoZip, including from Save,
        /// and is checked before cancellation.
        /// </summary>
        void ZipCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // The indicator is cleared before any result message, in every outcome.
            Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = BackupFromTools });
            // Report results back to calling Viewmodel
            if (e.Error != null)
            {
                Messenger.Default.Send(new BackupSvcResultMessage()
                {
                    IsSuccessful = false,
                    OperationType = CurrentOperation,
                    Exception = e.Error,
                    ResultingFilePath = ""
                });
            }
            else if (e.Cancelled)
            {
                // Backup was cancelled, update the result string
                switch (this.CurrentOperation)
                {
                    // Only backup-type operations delete the partial target; None and
                    // DbClosingBackup keep it, and any other value falls through without action.
                    case EBackupSvcOperation.AppClosingBackup:
                    case EBackupSvcOperation.BackupCurrent:
                    case EBackupSvcOperation.Backup:
                    case EBackupSvcOperation.PartialImportBackup:
                    case EBackupSvcOperation.FullImportBackup:
                    case EBackupSvcOperation.ImportBackup:
                        // Delete the Incomplete/cancelled backup file
                        if (File.Exists(this.BackupFilePath)) { File.Delete(this.BackupFilePath); }
                        break;
                    case EBackupSvcOperation.None:
                        // Do nothing, the cancel report(s) are sent by user selection in Main/Settings viewmodels
                        break;
                    case EBackupSvcOperation.DbClosingBackup:
                        // Do nothing, this is handled by the Desktop framework
                        break;
                }

                // send cancellation message
                Messenger.Default.Send(new BackupSvcResultMessage()
                {
                    IsSuccessful = false,
                    OperationType = CurrentOperation,
                    Exception = null,
                    ResultingFilePath = ""
                });
            }
            else
            {
                // Report back the success
                Messenger.Default.Send(new BackupSvcResultMessage()
                {
                    IsSuccessful = true,
                    OperationType = CurrentOperation,
                    Exception = null,
                    ResultingFilePath = BackupFilePath
                });
            }
            // Teardown follows the result message, and CurrentOperation is reset last because each
            // message copies it into OperationType.
            _worker.DoWork -= DoZip;
            _worker.RunWorkerCompleted -= ZipCompleted;
            _worker.ProgressChanged -= ZipProgressChanged;
            _worker.Dispose();
            CurrentOperation = EBackupSvcOperation.None;
        }

        /// <summary>
        /// Receives the multiples of 5 passed from Archive_Progress and resends the indicator with
        /// IsBusy still true.
        /// </summary>
        void ZipProgressChanged(object sender, ProgressChangedEventArgs args)
        {
            Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = true, Header = string.Format(_BackupIndicatorText, args.ProgressPercentage.ToString()), ForMainWindow = BackupFromTools });
        }



        /////////////////////////////////////////////////////////////////////////
        public void StartUnZipAction(string buFilePath, string extractionFolderPath, bool overwrite, EBackupSvcOperation op = EBackupSvcOperation.Recovery)
        {
            // The overwrite flag becomes the archive's per-item overwrite mode and reaches DoUnZip
            // as the third argument.
            AllowFileOverwriteMode fileOverwiteMode = overwrite ? AllowFileOverwriteMode.Allow : AllowFileOverwriteMode.Forbidden;
            ExtractionFolderPath = extractionFolderPath;
            BackupFilePath = buFilePath;
            CurrentOperation = op;

            // Unlike the backup path, this message leaves ForMainWindow unset, while
            // UnZipCompleted clears the indicator with ForMainWindow true.
            Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = true, Header = _RecoveryIndicatorText });
            _worker = new BackgroundWorker();
            // A restore can neither be cancelled nor report progress; CancelCurrentOperation skips
            // Recovery for this reason.
            _worker.WorkerSupportsCancellation = false;
            _worker.WorkerReportsProgress = false;

            _worker.DoWork += DoUnZip;
            _worker.RunWorkerCompleted += UnZipCompleted;

            // Argument order is archive path, extraction folder, overwrite mode; DoUnZip unboxes
            // the mode by index.
            object[] pArgs = new object[] { BackupFilePath, ExtractionFolderPath, fileOverwiteMode };
            _worker.RunWorkerAsync(pArgs);
        }


        private void DoUnZip(object sender, DoWorkEventArgs e)
        {
            object[] args = e.Argument as object[];
            string zip = args[0].ToString();
            string folder = args[1].ToString();
            string extractedPath = "";
            AllowFileOverwriteMode overwriteMode = (AllowFileOverwriteMode)args[2];

            //Check for trailing slash
            if (!folder.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
            {
                // The separator is ensured so that folder + item.Name forms a path, e.g.
                // "C:\Restore" becomes "C:\Restore\".
                folder = folder + System.IO.Path.DirectorySeparatorChar.ToString();
            }

            // Entry names are decoded with the system's default code page.
            using (ZipArchive archive = ZipArchive.Read(zip, System.Text.Encoding.Default, false))
            {
                foreach (ZipItem item in archive)
                {
                    // Only the last entry's path survives the loop and becomes the result; an
                    // empty archive leaves it as "".
                    extractedPath = folder + item.Name;
                    //Do not use raw/full extraction path since could fail with zip entries with foreign-origin or CRLF (0x0D0A_newline values)
                    item.Extract(folder, overwriteMode);
                }
            }
            e.Result = extractedPath;
        }



        private void Extraction_Progress(object sender, ProgressEventArgs args)
        {
            int progress = Convert.ToInt32(args.Progress * 100);
            if (progress % 5 == 0)
            {
                _worker.ReportProgress(progress);//reports progress to BackgroundWorker's ProgressChanged event handler 
            }
        }

        /// <summary>
        /// Mirrors ZipCompleted without file cleanup; on success ResultingFilePath is the last
        /// extracted entry's path from DoUnZip.
        /// </summary>
        private void UnZipCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // ForMainWindow is fixed to true here, whatever BackupFromTools holds.
            Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = false, Header = "", ForMainWindow = true });
            // Report results back to calling Viewmodel
            if (e.Error != null)
            {
                Messenger.Default.Send(new BackupSvcResultMessage()
                {
                    IsSuccessful = false,
                    OperationType = CurrentOperation,
                    Exception = e.Error,
                    ResultingFilePath = ""
                });
            }
            else if (e.Cancelled)
            {
                Messenger.Default.Send(new BackupSvcResultMessage()
                {
                    IsSuccessful = false,
                    OperationType = CurrentOperation,
                    Exception = null,
                    ResultingFilePath = ""
                });
            }
            else
            {
                Messenger.Default.Send(new BackupSvcResultMessage()
                {
                    IsSuccessful = true,
                    OperationType = CurrentOperation,
                    Exception = null,
                    ResultingFilePath = e.Result.ToString()
                });
            }
            // Same teardown order as ZipCompleted: unhook, dispose, then reset CurrentOperation
            // after the message has used it.
            _worker.DoWork -= DoUnZip;
            _worker.RunWorkerCompleted -= UnZipCompleted;
            _worker.Dispose();
            CurrentOperation = EBackupSvcOperation.None;
        }

        private void UnZipProgressChanged(object sender, ProgressChangedEventArgs args)
        {
            Messenger.Default.Send(new BusyIndicatorStatusMessage() { IsBusy = true, Header = _RecoveryIndicatorText });
        }




        /////////////////////////////////////////////////////////////////////////
        /// <summary>
        ///  return list of files inside the zip
        /// </summary>
        /// <param name="archiveFilePath"></param>
        /// <returns>list of files inside the zip</returns>
        public List<string> GetArchiveFileName(string archiveFilePath)
        {
            // Returns bare file names with the folder parts of entry names dropped, so an entry
            // "sub/data.db" yields "data.db".
            List<string> filenames = new List<string>();
            try
            {
                using (ZipArchive archive = ZipArchive.Read(archiveFilePath))
                {
                    foreach (ZipItem item in archive)
                    {
                        filenames.Add(Path.GetFileName(item.Name));
                    }
                }
                return filenames;
            }
            catch(Exception ex)
            {
                // A read failure is logged, not thrown, and the names gathered before it are
                // returned, possibly none.
                LogUtil.LogException(ex);
                return filenames;
            }
        }

        public string StampFilename(string filename)
        {
            //---------------.---------^---------^---------^---------^---------^---------
            //ZZZZZZZZzzzzzz 2008-10-14 2334ss
            string ret;

            // Uses local time; the stamp is a space, year, month and day joined by hyphens, a
            // space, then hour, minute and second with no separators: 18 characters for a
            // four-digit year.
            DateTime prsTime = DateTime.Now;
            ret =
            filename +
            " " +
            prsTime.Year + "-" +
            prsTime.Month.ToString("00") + "-" +
            prsTime.Day.ToString("00") + " " +
            prsTime.Hour.ToString("00") +
            prsTime.Minute.ToString("00") +
            prsTime.Second.ToString("00");

            return ret;
        }

        public bool BackupExists(string filename, string buFolderPath)
        {
            // The stamp length is measured by stamping the name once and subtracting, giving 18
            // for a four-digit year.
            int tsLen = StampFilename(filename).Length - filename.Length;
            // The given name and each folder file lose their extension and any trailing stamp,
            // then are compared ignoring case, so a stamped file with the same base name matches
            // whatever its extension.
            string baseName = RemoveStamp(Path.GetFileNameWithoutExtension(filename), tsLen);
            // A missing folder means no backup exists.
            if (Directory.Exists(buFolderPath))
            {
                foreach (var file in Directory.EnumerateFiles(buFolderPath))
                {
                    string name = RemoveStamp(Path.GetFileNameWithoutExtension(file), tsLen);
                    if (string.Compare(baseName, name, true) == 0) { return true; }
                }
            }
            return false;
        }

        // A name that already ends in a stamp has the stamp removed before comparing.
        private static string RemoveStamp(string name, int tsLen)
        {
            DateTime stampTime;
            // The last tsLen - 1 characters (17) must parse exactly as yyyy-MM-dd HHmmss; if they
            // do, tsLen characters are cut, which also drops the space before the stamp. A
            // 23-character name with a 5-character base keeps those 5. Names no longer than tsLen,
            // or without a valid stamp, come back unchanged.
            if (name.Length > tsLen && DateTime.TryParseExact(name.Substring(name.Length - tsLen + 1), "yyyy-MM-dd HHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, out stampTime)) { return name.Substring(0, name.Length - tsLen); }
            return name;
        }

        // Limit the number of backups of the same file based on a setting
        public void CheckBackupCount(int MaxBackups, string buFolderPath, string filename, int tsLen, string buExt)
        {
            if (MaxBackups > 0)
            {
                int nBackups = 0; // count of compatible zip files found
                List<FileInfo> fileInfoList = (new DirectoryInfo(buFolderPath)).GetFiles().OrderByDescending(f => f.LastWriteTime).ToList();
                foreach (FileInfo fi in fileInfoList)
                {
                    // A file counts when it ends with buExt, starts with filename and has exactly
                    // tsLen more characters, so tsLen here must cover the stamp plus the
                    // extension.
                    if (fi.Name.EndsWith(buExt) && fi.Name.StartsWith(filename) && ((fi.Name.Length - filename.Length) == tsLen)) { nBackups++; }
                }

                string msg = string.Format("Backup:   {0}  of   {1}  backup files in folder found.", nBackups, MaxBackups);
                LogUtil.Log(msg, ELogPriority.Information);

                // If we EXCEED/exactly MEET the limit, upon completing the backup operation, the max number of
                // file count WILL HAVE BEEN exceeded, so we DELETE one (or several) of the OLDEST (extensive, if multiple) backups
                // (do = + 1 for new back file (that will have just been created)
                int nFilesToDel = nBackups - (MaxBackups - 1);
                // One slot is kept free for the new backup: with MaxBackups 5 and 5 matches, 5 - 4
                // = 1 file is deleted, leaving 4 plus the one about to be written. With 3 matches
                // the result is -1 and nothing is deleted.
                if (nFilesToDel > 0)
                {
                    int delCnt = 0;
                    // Walks from the end of the newest-first list, so the oldest matching files go
                    // first, and stops once delCnt reaches nFilesToDel.
                    for (int i = fileInfoList.Count - 1; i >= 0; i--)
                    {
                        FileInfo fi = fileInfoList[i];
                        if (fi.Name.EndsWith(buExt) && fi.Name.StartsWith(filename) && ((fi.Name.Length - filename.Length) == tsLen))
                        {
                            File.Delete(fileInfoList[i].FullName);
                            delCnt++;
                            LogUtil.Log(string.Format("Excess backup file deleted {0}", fileInfoList[i].FullName), ELogPriority.Information);
                            if (delCnt >= nFilesToDel) { break; } //IMPORTANT : 'tidy-up' just the right # of older backups
                        }
                    }
                }
            }
        }

    }
}
