/*
 * Report inclusion levels from None, not included, to High, always a column, numbered 0 to 3.
 */
namespace Fenvalix.Common
{
    public enum EReportPriority
    {
        [EnumLabel("Not included")]
        None,
        [EnumLabel("Consolidated text only")]
        Low,
        [EnumLabel("Column or Consolidated")]
        Medium,
        [EnumLabel("Always Include Column")]
        High
    }
}
