/*
 * Three kinds of imported research item, captioned personal, marriage related and family
 * relationship research.
 */
namespace Fenvalix.Common
{
    public enum EImportResearchItemType
    {
        [EnumLabel("Personal Event")]
        PersonalEvent,
        [EnumLabel("Marriage Related Event")]
        MaritalEvent,
        [EnumLabel("Family Relationship Research")]
        FamilyResearch
    }
}
