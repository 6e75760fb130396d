/*
 * UnKnown is minus one, so default(MyCloudDataUserType) is Free, not UnKnown.
 */
namespace BRIRENEX.Cloud.MyCloudData.Users {
    public enum MyCloudDataUserType {
        UnKnown = -1,
        Free = 0,
        Subscription = 1,
        Admin = 2
    }
}
