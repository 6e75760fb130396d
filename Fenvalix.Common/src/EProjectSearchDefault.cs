/*
 * Default search field for projects: ID, alternate ID or title.
 */
namespace Fenvalix.Common
{
    public enum EProjectSearchDefault
    {
        ProjectID,
        AlternateID,
        ProjectTitle
    }
}
