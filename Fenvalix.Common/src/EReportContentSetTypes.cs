/*
 * Report content sets, numbered from HeaderBand at 0 through ResearchTask at 7.
 */
namespace Fenvalix.Common
{
    public enum EReportContentSetTypes
    {
        HeaderBand,
        InformationRecordGeneral,
        InformationRecordDetails,
        InformationRecordDetailHeaders,
        Source,
        ResearchProject,
        ResearchObjective,
        ResearchTask
    }
}
