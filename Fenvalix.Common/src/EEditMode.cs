/*
 * Lists editing modes; Normal is 0, the value an unset field holds.
 */
namespace Fenvalix.Common
{
    public enum EEditMode
    {
        Normal,
        Merge,
        Clone,
        Add,
        Update
    }
}
