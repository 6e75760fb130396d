/*
 * Options for applying a source change, valued 0 to 4, with Cancel as zero.
 */
namespace Fenvalix.Common
{
    public enum EApplySourceChange : int
    {
        Cancel = 0,
        All,
        Current_Doc,
        Continue,
        DefaultSource
    }
}
