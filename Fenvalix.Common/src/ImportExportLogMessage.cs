
/*
 * Describes one import or export log entry: Priority defaults to Information, strings default to
 * empty and the exception to null, so a sender sets only what applies.
 */
namespace Fenvalix.Common
{
    public class ImportExportLogMessage
    {
        public ELogPriority Priority { get; set; } = ELogPriority.Information;
        public string Description { get; set; } = string.Empty;
        public string TechInfo { get; set; } = string.Empty;
        public bool NeedsRestoration { get; set; }
        public string fileStatusMsg { get; set; } = string.Empty;
        public System.Exception? exception { get; set; }
        public EDataTransferType TransferMode { get; set; }
    }
}
