/*
 * Default search field for repositories: ID, alternate ID or name.
 */
namespace Fenvalix.Common
{
    public enum ERepositorySearchDefault
    {
        RepositoryID,
        AlternateID,
        RepositoryName
    }
}
