/*
 * Declares a backup service contract: zip and unzip calls tagged with an EBackupSvcOperation,
 * queries for busy state and cancellation, checks that a backup exists, and a limit on the number
 * of backups per folder.
 */
using System.Collections.Generic;

namespace Fenvalix.Common
{
    public interface IBackupService
    {
        /// <summary>
        /// Backup is the default operation here, and Recovery is the default in StartUnZipAction.
        /// </summary>
        void StartZipAction(string srcFilePath, string buFilePath, EBackupSvcOperation op = EBackupSvcOperation.Backup);
        void StartUnZipAction(string buFilePath, string extractionFolderPath, bool overwrite, EBackupSvcOperation op = EBackupSvcOperation.Recovery);
        List<string> GetArchiveFileName(string archiveFilePath);
        string StampFilename(string filename);
        void SetBackupFromTools(bool backupFromTools);
        bool IsBackupServiceBusy();
        void CancelCurrentOperation();
        EBackupSvcOperation GetCurrentBackupOperation();
        bool BackupExists(string filename, string buFolderPath);
        void CheckBackupCount(int MaxBackups, string buFolderPath, string filename, int tsLen, string buExt);
    }
}
