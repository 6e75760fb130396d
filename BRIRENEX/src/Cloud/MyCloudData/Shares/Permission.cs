/*
 * Four share permissions, Create through Delete; not flags, so one value at a time.
 */
namespace BRIRENEX.Cloud.MyCloudData.Shares {
    public enum Permission {
        Create,
        Read,
        Update,
        Delete
    }
}
