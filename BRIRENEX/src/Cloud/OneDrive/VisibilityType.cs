/*
 * Visibility with Unknown at zero, so an unset value reads Unknown.
 */
namespace BRIRENEX.Cloud.OneDrive
{
    public enum VisibilityType
    {
        Unknown,
        Public,
        Private
    }
}
