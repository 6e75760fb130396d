/*
 * Three form view kinds: common, details and new.
 */
namespace Fenvalix.Common
{
    public enum EFormViewTypes
    {
        CommonForm,
        DetailsForm,
        New
    }
}
