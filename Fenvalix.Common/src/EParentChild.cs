/*
 * Relation to a parent or child; Other is 0 and Unknow is 4.
 */
namespace Fenvalix.Common
{
    public enum EParentChild
    {
        Other,
        Parent,
        Child,
        Neither,
        Unknow
    }
}
