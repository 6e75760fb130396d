/*
 * Seven calendar permission levels, from FreeBusy at zero to Unknown at six.
 */
namespace BRIRENEX.Cloud.OneDrive
{
    public enum CalendarPermissions
    {
        FreeBusy,
        LimitedDetails,
        Read,
        ReadWrite,
        CoOwoner,
        Owner,
        Unknown
    }
}
