/*
 * Fourteen event property names in declared order, from DTStart at zero to Recurrency at thirteen.
 */
namespace BRIRENEX.vFormats
{
    public enum vEventProperty
    {
        DTStart,
        DTEnd,
        Status,
        Priority,
        Summary,
        Transp,
        Description,
        URL,
        UID,
        Location,
        Class,
        Categories,
        Resources,
        Recurrency
    }
}
