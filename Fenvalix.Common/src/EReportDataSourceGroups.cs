/*
 * Report data source groups: seven entity kinds, then four Other groups for media, events,
 * families and external files.
 */
namespace Fenvalix.Common
{
    public enum EReportDataSourceGroups
    {
        Subject,
        InformationRecord,
        Source,
        Repository,
        ResearchProject,
        ResearchObjective,
        ResearchTask,
        OtherMediaReports,
        OtherEventReports,
        OtherFamilyReports,
        OtherExternalFileReports
    }
}
