/*
 * Pivot data kinds: source, subject, event and family, numbered 0 to 3.
 */
namespace Fenvalix.Common
{
    public enum EPivotDataType
    {
        Source,
        Subject,
        Event,
        Family
    }
}
