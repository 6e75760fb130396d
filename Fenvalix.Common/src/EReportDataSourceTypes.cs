/*
 * Report data source kinds, mostly paired as a single item and its plural list, such as Subject
 * and Subjects; Unspecified is 0, the default.
 */
namespace Fenvalix.Common
{
    public enum EReportDataSourceTypes
    {
        Unspecified,
        Subject,
        Subjects,
        InfoRecord,
        InfoRecords,
        Source,
        Sources,
        Repository,
        Repositories,
        Project,
        Projects,
        Objective,
        Objectives,
        Task,
        Tasks,
        MediaItem,
        MediaList,
        Events,
        Families,
        ExternalFile,
        ExternalFiles,
        MediaItemBasic,
        ExternalFileBasic
    }
}
