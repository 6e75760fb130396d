/*
 * Report kinds; the first four carry display labels, and RANGE, dashboardList and detailrec follow
 * unlabelled as 4, 5 and 6.
 */
namespace Fenvalix.Common
{
    public enum EReportTypes
    {
        /// <summary>
        /// Unspecified is the zero default.
        /// </summary>
        [EnumLabel("Unspecified Report")]
        Unspecified,
        [EnumLabel("Record Report")]
        Record,
        [EnumLabel("List/Table Report")]
        Table,
        [EnumLabel("Special Report")]
        Special,
        RANGE,
        dashboardList,
        detailrec
    }
}
