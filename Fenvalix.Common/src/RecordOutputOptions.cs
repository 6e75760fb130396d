/*
 * Holds the choices for outputting records: printer, Excel or PDF destinations with their file
 * paths, page layout, sorting, and which kinds of child records to include. The base record type
 * is fixed by the constructor, and RecTypeOrd exposes it as a number.
 */
using DevExpress.XtraPrinting;

using DevExpress.XtraPrintingLinks;

using DevExpress.Xpf.Grid;
using DevExpress.Spreadsheet;
using System.Windows.Controls;

namespace Fenvalix.Common
{
    public class RecordOutputOptions
    {
        public bool OutputToPrinter { get; set; }
        public bool ExportToExcel { get; set; }
        public bool ExportToPdf { get; set; }
        public bool FitToPage { get; set; }
        public string ReportTitle { get; set; } = string.Empty;
        /// <summary>
        /// Paths start empty rather than null, so callers can test them without a null check.
        /// </summary>
        public string ExcelFilePath { get; set; } = string.Empty;
        public string PdfFilePath { get; set; } = string.Empty;
        /// <summary>
        /// Output is landscape unless a caller turns it off.
        /// </summary>
        public bool IsLandscape { get; set; } = true;
        public bool UseSortedContent { get; set; }

        public EEditorContext BaseRecordType { get; set; }

        public long RecTypeOrd
        {
            // The enum is cast to int and then widened to long, so a member with underlying value
            // 3 yields 3.
            get { return (int)this.BaseRecordType; }
        }

        public bool IncludeChildObjectives { get; set; }
        public bool IncludeChildTasks { get; set; }
        public bool IncludeChildInfoRecs { get; set; }
        public bool IncludeChildSubjRecs { get; set; }
        public bool IncludeChildEvents { get; set; }
        public bool IncludeChildFamilies { get; set; }
        public bool IncludeSource { get; set; }
        public bool IncludeChildRepository { get; set; }
        public bool IncludeChildMedia { get; set; }
        public bool IncludeThumbnail { get; set; }

        public RecordOutputOptions(EEditorContext editorContext)
        {
            this.BaseRecordType = editorContext;
        }
    }

}
