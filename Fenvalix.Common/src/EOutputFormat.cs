/*
 * Output formats: Default at 0, then Excel and Pdf.
 */
namespace Fenvalix.Common
{
    public enum EOutputFormat
    {
        Default,
        Excel,
        Pdf
    }
}
