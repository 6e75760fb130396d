/*
 * Value kinds a tool panel condition can test.
 */
namespace Fenvalix.Common
{
    public enum EToolPanelConditionTypes
    {
        String,
        Year,
        Numeric,
        Boolean
    }
}
