namespace Fenvalix.Common
{
    /// <summary>
    /// Self is 0, so an unset role reads as Self.
    /// </summary>
    public enum EFamilyRole
    {
        Self,
        Parent,
        Sibling,
        Partner,
        Child,
        Associate       // appears elsewhere in Analysis list
    }
}
