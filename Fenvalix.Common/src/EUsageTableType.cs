/*
 * Usage table kinds; the first three carry captions and the others have none.
 */
namespace Fenvalix.Common
{
    public enum EUsageTableType
    {
        [EnumLabel("Subject")]
        SUBJECT,
        [EnumLabel("Info Rec")]
        INFO_REC,
        [EnumLabel("Source")]
        SOURCE,
        AttributeDetail,
        COMMON,
        Usage
    }
}
