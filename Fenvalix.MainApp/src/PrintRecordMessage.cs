/*
 * Carries an editor context and an item name. It also holds three separate flags for printing,
 * Excel export and PDF export, and nothing stops several being true.
 */
using Fenvalix.Common;

namespace Fenvalix.MainApp
{
    public class PrintRecordMessage
    {
        public EEditorContext EditorContext { get; set; }
        public string ItemName { get; set; }
        public bool PrintRecord { get; set; }
        public bool ExportToExcel { get; set; }
        public bool ExportToPdf { get; set; }
    }
}
