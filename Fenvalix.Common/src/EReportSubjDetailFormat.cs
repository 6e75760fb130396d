/*
 * Layouts for subject detail reports; FormStyle at 0 is the default.
 */
namespace Fenvalix.Common
{
    public enum EReportSubjDetailFormat
    {
        FormStyle,
        TableStyle,
        PdfStyle,
        NarrowPage
    }
}
