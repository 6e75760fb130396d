/*
 * Source tables, numbered from dsDocument at 0 through dsSource at 7.
 */
namespace Fenvalix.Common
{
    public enum ESourceTbl
    {
        dsDocument,
        dsDocContent,
        dsPlace,
        dsPlacePart,
        dsSubjDocLink,
        dsMedia,
        dsSubject,
        dsSource
    }
}
