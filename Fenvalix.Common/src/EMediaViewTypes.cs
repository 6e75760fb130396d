/*
 * Viewer kinds by content; None comes last at 4, not at 0.
 */
namespace Fenvalix.Common
{
    public enum EMediaViewTypes
    {
        ImageViewer,
        PdfViewer,
        TextViewer,
        SpreadsheetViewer,
        None
    }
}
