/*
 * Three photo sizes, with Small at zero as the default.
 */
namespace BRIRENEX.Cloud.OneDrive
{
    public enum UserPhotoSize
    {
        Small,
        Medium,
        Large
    }
}
