/*
 * Operations a backup service can run, valued 0 to 10, with None as zero.
 */
namespace Fenvalix.Common
{
    public enum EBackupSvcOperation : int
    {
        None = 0,
        DbClosingBackup,
        AppClosingBackup,
        BackupCurrent,
        Backup,
        Recovery,
        PartialImportBackup,
        FullImportBackup,
        ImportBackup,
        ZipWithDOWN,
        ZipWithUpDown
    }
}
