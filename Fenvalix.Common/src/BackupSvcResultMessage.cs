/*
 * Reports a backup service operation's outcome: a success flag, the operation kind, the resulting
 * file path and any exception.
 */
namespace Fenvalix.Common
{
    public class BackupSvcResultMessage
    {
        public bool IsSuccessful { get; set; }
        public EBackupSvcOperation OperationType { get; set; }
        public string? ResultingFilePath { get; set; }
        public System.Exception? Exception { get; set; }
    }
}
