/*
 * Sync export kinds: five entity types, then the narrower export-only and combined subject
 * exports.
 */
namespace Fenvalix.Common
{
    public enum ESyncExportType
    {
        Document,
        Image,
        Person,
        Source,
        Repository,
        EventsExportOnly,
        SourcesExportOnly,
        SubjectsExport,
        SubjectsExportOnly,
        SubjectsWithSourceReposExport
    }
}
