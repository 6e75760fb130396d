/*
 * Conditional format kinds; DataBar is the only member, with value 0.
 */
namespace Fenvalix.Common
{
    public enum FormatConditionType
    {
        DataBar
    }
}
