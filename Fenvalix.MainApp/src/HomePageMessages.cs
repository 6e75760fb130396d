using System.Collections.Generic;
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    /// <summary>
    /// Message to attach a file to a record.
    /// </summary>
    public class AttachMediaMessage
    {
        /// <summary>
        /// Null until the sender supplies the files to attach.
        /// </summary>
        public List<FileSystemItemModelBase> MediaFilePaths { get; set; } = null;
        /// <summary>
        /// False unless a receiver sets it to report the outcome back to the sender.
        /// </summary>
        public bool Result { get; set; } = false;
    }

    /// <summary>
    /// Message to display the media in a view which user or the systen is accessed.
    /// </summary>
    public class DisplayMediaUseViewMessage
    {
        public EClzScreenTypes RequestingDataType { get; set; }
        /// <summary>
        /// Defaults leave all three flags off, so a plain message asks for a normal display.
        /// </summary>
        public bool ForceRefreshOnly { get; set; } = false;
        public bool IsClosing { get; set; } = false;
        public bool ForceExplorerClose { get; set; } = false;
    }

    /// <summary>
    /// Message to export grid data to Excel.
    /// </summary>
    public class ExcelExportMessage
    {
        public EClzScreenTypes ScreenType { get; set; }
        public EListControlTypes ControlType { get; set; }
        /// <summary>
        /// False by default, so all grid rows are exported unless this is set.
        /// </summary>
        public bool ExportSelectedRecordsOnly { get; set; } = false;
    }
}
