/*
 * Three gender values, where NotSpecified is zero and so the default.
 */
namespace BRIRENEX.Cloud.LiveContacts
{
    public enum Gender
    {
        NotSpecified,
        Female,
        Male
    }
}
