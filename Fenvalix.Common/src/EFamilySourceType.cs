/*
 * Lists kinds of family source, numbered from FamilyGroup at 0 upward.
 */
namespace Fenvalix.Common
{
    public enum EFamilySourceType
    {
        FamilyGroup,
        External,
        InfoRecLinks,
        ASSOCIATE,
        FAMILYACT,
        RELSYNC
    }
}
