/*
 * Default search field for objectives: ID, alternate ID or title.
 */
namespace Fenvalix.Common
{
    public enum EObjectiveSearchDefault
    {
        ObjeciveID,
        AlternateID,
        ResearchObjectiveTitle
    }
}
