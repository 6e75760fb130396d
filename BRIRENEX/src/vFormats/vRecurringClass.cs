/*
 * Public, Private or Confidential, with Public at zero as the default.
 */
namespace BRIRENEX.vFormats
{
    public enum vRecurringClass
    {
        Public,
        Private,
        Confidential
    }
}
