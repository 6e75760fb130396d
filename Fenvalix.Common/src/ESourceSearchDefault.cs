/*
 * Default search field for sources: ID, alternate ID, name or title.
 */
namespace Fenvalix.Common
{
    public enum ESourceSearchDefault
    {
        SourceID,
        AlternateID,
        SourceName,
        SourceTitle
    }
}
