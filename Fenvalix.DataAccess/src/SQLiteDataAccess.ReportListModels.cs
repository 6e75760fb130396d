/*
 * Loads the visible reports (SHOW = 1) for a list view and turns each row into a
 * ReportsListItemModel. GetReportListModels builds one of three SQL queries: all reports, the
 * reports under one template group's subtree, or that subtree narrowed to a single report type. It
 * runs the chosen query through Dapper's dynamic Query on the shared _ClzConnection. Each row is
 * then projected into display fields: type label, orientation, paper size name, creator and
 * updater names, and date strings. The projection is a deferred Select, so GetReportDataType runs
 * for each row only when the caller enumerates the result.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using Dapper;
using System.Collections;
using Fenvalix.Models;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// reportType 0 means "any type", and any other value keeps only reports whose REPORTTYPE
        /// equals it. rptTemplateGroupCode equal to Constants.ALL_REPORTS_GROUP skips group
        /// filtering, and in that case reportType is ignored entirely.
        /// </summary>
        public IEnumerable<ReportsListItemModel> GetReportListModels(long reportType, long rptTemplateGroupCode)
        {
            string sqlQuery = string.Empty;
            IEnumerable<ReportsListItemModel> retValue = null;

            // A specific group selects every report attached to that group or to any of its
            // descendants in the TEMPLATEGROUP hierarchy.
            if (rptTemplateGroupCode != Constants.ALL_REPORTS_GROUP)
            {
                // With no type filter, standard reports are listed first (STANDARD DESC), then by
                // SORTORDER.
                if (reportType == 0)
                {
                    // child_of is a plain copy of the (parent, child) pairs from TEMPLATEGROUP;
                    // the recursion happens in groupsused. groupsused is seeded with the requested
                    // group, provided it has a TEMPLATEGROUP row, otherwise the result is empty.
                    // It then repeatedly adds groups whose parent is already in the set. For
                    // example, if 5 is the parent of 7 and 7 is the parent of 9, asking for 5
                    // yields {5, 7, 9}. UNION drops rows already present, so a cycle in the parent
                    // links ends instead of looping. The group codes are then joined to REPORT to
                    // collect report codes, which are joined back to REPORT for full rows and
                    // creator/updater names.
                    sqlQuery = "SELECT rpt.*, " +
                                                    "rschr1.NAME as CrByName, rschr2.NAME as UpdByName " +
                                                "FROM(REPORT rpt " +
                                                    "INNER JOIN " +
                                                    "(SELECT REPORTCODE FROM(" +
                                                                "WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) " +
                                                                "AS " +
                                                                "( " +
                                                                    "SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE " +
                                                                    "FROM TEMPLATEGROUP " +
                                                                "), " +
                                                                "groupsused(tgc) " +
                                                                "AS ( " +
                                                                    "SELECT TEMPLATEGROUPCODE " +
                                                                    "FROM child_of " +
                                                                    "WHERE TEMPLATEGROUPCODE = @TEMPLATEGROUPCODE " +
                                                                "UNION " +
                                                                    "SELECT TEMPLATEGROUPCODE " +
                                                                    "FROM child_of " +
                                                                    "INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc " +
                                                                ") " +
                                                                "SELECT TEMPLATEGROUPCODE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs " +
                                                                    "INNER JOIN REPORT rpt2 ON usedTCs.TEMPLATEGROUPCODE = rpt2.TEMPLATEGROUPCODE) codes " +
                                                                    "ON rpt.REPORTCODE = codes.REPORTCODE) " +
                                                "LEFT JOIN RESEARCHER rschr1 ON rpt.CREATEDBYID = rschr1.RESEARCHERID " +
                                                "LEFT JOIN RESEARCHER rschr2 ON rpt.UPDATEDBYID = rschr2.RESEARCHERID " +
                                                "WHERE (rpt.SHOW = 1) " +
                                                "ORDER BY rpt.STANDARD DESC, rpt.SORTORDER;";
                }
                else
                {
                    // Uses the same subtree query as the reportType 0 branch, but adds REPORTTYPE
                    // = @REPORTTYPE and orders by SORTORDER alone, without putting standard
                    // reports first.
                    sqlQuery = "SELECT rpt.*, " +
                                                    "rschr1.NAME as CrByName, rschr2.NAME as UpdByName " +
                                                "FROM(REPORT rpt " +
                                                    "INNER JOIN " +
                                                    "(SELECT REPORTCODE FROM(" +
                                                                "WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) " +
                                                                "AS " +
                                                                "( " +
                                                                    "SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE " +
                                                                    "FROM TEMPLATEGROUP " +
                                                                "), " +
                                                                "groupsused(tgc) " +
                                                                "AS ( " +
                                                                    "SELECT TEMPLATEGROUPCODE " +
                                                                    "FROM child_of " +
                                                                    "WHERE TEMPLATEGROUPCODE = @TEMPLATEGROUPCODE " +
                                                                "UNION " +
                                                                    "SELECT TEMPLATEGROUPCODE " +
                                                                    "FROM child_of " +
                                                                    "INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc " +
                                                                ") " +
                                                                "SELECT TEMPLATEGROUPCODE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs " +
                                                                    "INNER JOIN REPORT rpt2 ON usedTCs.TEMPLATEGROUPCODE = rpt2.TEMPLATEGROUPCODE) codes " +
                                                                    "ON rpt.REPORTCODE = codes.REPORTCODE) " +
                                                "LEFT JOIN RESEARCHER rschr1 ON rpt.CREATEDBYID = rschr1.RESEARCHERID " +
                                                "LEFT JOIN RESEARCHER rschr2 ON rpt.UPDATEDBYID = rschr2.RESEARCHERID " +
                                                "WHERE (rpt.SHOW = 1 AND rpt.REPORTTYPE = @REPORTTYPE) " +
                                                "ORDER BY rpt.SORTORDER;";
                }

                // Both parameters go in one anonymous object, so the same call serves either query
                // text. Dapper runs the query here and returns dynamic rows whose members are the
                // column names. The Select only runs when the result is enumerated. The LEFT JOINs
                // yield a null CrByName or UpdByName when no RESEARCHER matches, which becomes an
                // empty string. A null REPORTTYPE labels as the enum's default value. STANDARD and
                // DEFAULT become true for any non-zero value. Orientation is "Landscape" only when
                // LANDSCAPE is exactly 1; any other value gives "Portrait". PaperKind converts the
                // stored integer to the System.Drawing.Printing.PaperKind name, and a number with
                // no matching member prints as its digits.
                retValue = _ClzConnection.Query(sqlQuery, new { TEMPLATEGROUPCODE = rptTemplateGroupCode, REPORTTYPE = reportType }).Select(t => new ReportsListItemModel
                {
                    ID = t.ID,
                    ReportID = t.REPORTID,
                    ReportName = t.REPORTNAME,
                    ReportCode = t.REPORTCODE,
                    ReportType = (EReportTypes)t.REPORTTYPE,
                    ReportTypeStr = ((EReportTypes)(t.REPORTTYPE ?? default(EReportTypes))).GetLabel(),
                    ReportDataType = this.GetReportDataType(t.TEMPLATEGROUPCODE),
                    TEMPLATEGROUPCODE = t.TEMPLATEGROUPCODE,
                    SpecialTemplateGroup = t.NAVIGATIONCLASS,
                    DESCRIPTION = t.DESCRIPTION,
                    Standard = (t.STANDARD != 0),
                    Default = (t.DEFAULT != 0),
                    Orientation = t.LANDSCAPE == 1 ? "Landscape" : "Portrait",
                    PaperKind = ((System.Drawing.Printing.PaperKind)t.PAPERKIND).ToString(),
                    CreatedBy = t.CrByName ?? string.Empty,
                    CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                    UpdatedBy = t.UpdByName ?? string.Empty,
                    UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDDATE = t.UPDATEDDATE,
                });
            }
            else
            {
                // The all-groups query has no hierarchy join and no type filter, only SHOW = 1,
                // ordered by SORTORDER.
                sqlQuery = "SELECT rpt.*, " +
                                "rschr1.NAME as CrByName, rschr2.NAME as UpdByName FROM REPORT rpt " +
                                "LEFT JOIN RESEARCHER rschr1 ON rpt.CREATEDBYID = rschr1.RESEARCHERID " +
                                "LEFT JOIN RESEARCHER rschr2 ON rpt.UPDATEDBYID = rschr2.RESEARCHERID " +
                                "WHERE rpt.SHOW = 1 " +
                                "ORDER BY rpt.SORTORDER;";

                // No parameters are needed here. The row-to-model mapping repeats the one in the
                // group branch field for field, so a change to either mapping must be made in
                // both.
                retValue = _ClzConnection.Query(sqlQuery).Select(t => new ReportsListItemModel
                {
                    ID = t.ID,
                    ReportID = t.REPORTID,
                    ReportName = t.REPORTNAME,
                    ReportCode = t.REPORTCODE,
                    ReportType = (EReportTypes)t.REPORTTYPE,
                    ReportTypeStr = ((EReportTypes)(t.REPORTTYPE ?? default(EReportTypes))).GetLabel(),
                    ReportDataType = this.GetReportDataType(t.TEMPLATEGROUPCODE),
                    TEMPLATEGROUPCODE = t.TEMPLATEGROUPCODE,
                    SpecialTemplateGroup = t.NAVIGATIONCLASS,
                    DESCRIPTION = t.DESCRIPTION,
                    Standard = (t.STANDARD != 0),
                    Default = (t.DEFAULT != 0),
                    Orientation = t.LANDSCAPE == 1 ? "Landscape" : "Portrait",
                    PaperKind = ((System.Drawing.Printing.PaperKind)t.PAPERKIND).ToString(),
                    CreatedBy = t.CrByName ?? string.Empty,
                    CreatedDateStr = DateTimeUtils.DateTimeString(t.CREATEDDATE),
                    UpdatedBy = t.UpdByName ?? string.Empty,
                    UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),
                    CREATEDDATE = t.CREATEDDATE,
                    UPDATEDDATE = t.UPDATEDDATE,
                });
            }

            // Callers always receive a non-null sequence; a query with no rows yields an empty
            // one.
            if (retValue == null)
                retValue = new List<ReportsListItemModel>();

            // The sequence returned is the deferred projection over the rows Dapper loaded.
            // Enumerating it more than once rebuilds the models and calls GetReportDataType again
            // for each row.
            return retValue;
        }
    }
}
