/*
 * Reads place-name rows from PLACEPART for one information type, with how often each place is
 * referenced by subjects, document content and source field content, and searches place names by
 * pattern. It also fetches and deletes REPORT rows by code and maps a report group code to a
 * display label for the kind of data reported on. Every query runs through the shared
 * _ClzConnection with Dapper parameters. GetPlaceContentList depends on GetInformationTypeByCode
 * for the labels and priority it copies onto each row.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Data.Common;
using System.Dynamic;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Queries and retrievals from content tables
        /// <summary>
        /// Obtains a list of all distinct Places from the subject table.
        /// </summary>
        /// <param name="infoTypeCode"></param>
        /// <returns>ID and text</returns>
        public IEnumerable<ListItemContentModel> GetPlaceContentList(long infoTypeCode)
        {
            INFORMATIONTYPE InfoType;
            // A code of zero or below returns null, not an empty sequence, so callers must check
            // for null before enumerating.
            if (infoTypeCode > 0)
            {
                // The information type is read once, and its label, reporting label and priority
                // are copied onto every returned row.
                InfoType = GetInformationTypeByCode(infoTypeCode);
                // Each LEFT JOIN subquery groups one referencing table by place ID and counts its
                // rows. IFNull turns a place with no group into 0, so UseCount is the sum of all
                // nine counts. For example, a place used as ADM1 by 2 subjects and once in
                // SOURCEFIELDCONTENT gets UseCount 3. The document and source counts are limited
                // to @IType, but the subject counts are not.
                string selectSql = "SELECT pp.PLACEPARTID as VALUEID, pp.PLACENAME as VALUE, ( IFNull(s0c.s0Count, 0) + IFNull(s1c.s1Count, 0) + IFNull(s2c.s2Count, 0) + IFNull(s3c.s3Count, 0) + IFNull(s4c.s4Count, 0) " +
                                        "+ IFNull(s5c.s5Count, 0) + IFNull(dcc.dcCount, 0) + IFNull(ddc.ddCount, 0) + IFNull(scc.scCount, 0)) AS UseCount, IFNull(s0c.s0Count, 0) AS SUBJCTRY, IFNull(dcc.dcCount, 0) AS DCCount, " +
                                        "IFNull(ddc.ddCount, 0) AS DDCount, IFNull(scc.scCount, 0) AS SCCount FROM PLACEPART pp LEFT JOIN(SELECT COUNT(*) AS s0Count, s0.ADM0PLACEPARTID AS PPID0 FROM SUBJECT s0 " +
                                        "GROUP BY s0.ADM0PLACEPARTID) s0c ON pp.PLACEPARTID = s0c.PPID0 LEFT JOIN(SELECT COUNT(*) AS s1Count, s1.ADM1PLACEPARTID AS PPID1 FROM SUBJECT s1 GROUP BY s1.ADM1PLACEPARTID) s1c ON pp.PLACEPARTID " +
                                        "= s1c.PPID1 LEFT JOIN(SELECT COUNT(*) AS s2Count, s2.ADM2PLACEPARTID AS PPID2 FROM SUBJECT s2 GROUP BY s2.ADM2PLACEPARTID) s2c ON pp.PLACEPARTID = s2c.PPID2 " +
                                        "LEFT JOIN(SELECT COUNT(*) AS s3Count, s3.ADM3PLACEPARTID AS PPID3 FROM SUBJECT s3 GROUP BY s3.ADM3PLACEPARTID) s3c ON pp.PLACEPARTID = s3c.PPID3 LEFT JOIN(SELECT COUNT(*) AS s4Count, " +
                                        "s4.ADM4PLACEPARTID AS PPID4 FROM SUBJECT s4 GROUP BY s4.ADM4PLACEPARTID) s4c ON pp.PLACEPARTID = s4c.PPID4 LEFT JOIN(SELECT COUNT(*) AS s5Count, s5.ADM5PLACEPARTID AS PPID5 " +
                                        "FROM SUBJECT s5 GROUP BY s5.ADM5PLACEPARTID) s5c ON pp.PLACEPARTID = s5c.PPID5 LEFT JOIN(SELECT COUNT(*) AS dcCount, dc.VALUE AS PPIDdc FROM DOCUMENTCOMMONCONTENT dc WHERE dc.INFOTYPECODE = @IType " +
                                        "GROUP BY dc.VALUE) dcc ON pp.PLACEPARTID = dcc.PPIDdc LEFT JOIN(SELECT COUNT(*) AS ddCount, dd.VALUE AS PPIDdd FROM DOCUMENTDETAILSCONTENT dd WHERE dd.INFOTYPECODE = @IType " +
                                        "GROUP BY dd.VALUE) ddc ON pp.PLACEPARTID = ddc.PPIDdd LEFT JOIN(SELECT COUNT(*) AS scCount, sc.FIELDVALUE AS PPIDsc FROM SOURCEFIELDCONTENT sc WHERE sc.INFOTYPECODE = @IType " +
                                        "GROUP BY sc.FIELDVALUE) scc ON pp.PLACEPARTID = scc.PPIDsc WHERE INFOTYPECODE = @IType ORDER BY VALUE; ";
                // Dapper returns dynamic rows, so the SQL aliases VALUEID, VALUE and UseCount must
                // match the member names read here. The Select projection runs lazily, each time
                // the sequence is enumerated.
                var result = _ClzConnection.Query(selectSql, new { IType = infoTypeCode }).Select(t => new ListItemContentModel
                {
                    LookupID = t.VALUEID,
                    Text = t.VALUE,
                    InfoTypeCode = infoTypeCode,
                    InfoTypeLabel = InfoType.LABEL ?? "",
                    IsLookupTableType = true,
                    ReportingLabel = InfoType.REPORTINGLABEL ?? "",
                    ReportingPriority = InfoType.REPORTINGPRIORITY,
                    TableType = EContentListTable.PLACEPART,
                    UseCount = t.UseCount
                });
                return result;
            }
            return null;
        }

        /// <summary>
        /// searchText is used directly as the LIKE pattern, so the caller must add any % or _
        /// wildcards. No information type filter applies, so matches come from every place type.
        /// UseCount is left null because no reference counts are computed here.
        /// </summary>
        public List<ListItemContentModel> SearchPlaceContent(string searchText)
        {
            // The inner join drops any place whose INFOTYPECODE has no matching INFORMATIONTYPE
            // row.
            string sql = "SELECT pp.PLACEPARTID as VALUEID, pp.PLACENAME as VALUE, pp.INFOTYPECODE, it.LABEL FROM PLACEPART pp INNER JOIN INFORMATIONTYPE it ON pp.INFOTYPECODE = it.INFOTYPECODE " +
                            "WHERE pp.PLACENAME LIKE @stxt;";
            var result = _ClzConnection.Query(sql, new { stxt = searchText })
                .Select(t => new ListItemContentModel
                {
                    LookupID = t.VALUEID,
                    Text = t.VALUE,
                    InfoTypeCode = t.INFOTYPECODE,
                    InfoTypeLabel = t.LABEL,
                    IsLookupTableType = true,
                    TableType = EContentListTable.PLACEPART,
                    UseCount = null
                }).ToList();
            return result;
        }
        #endregion Queries and retrievals from content tables


        #region report
        /// <summary>
        /// Callers can read this but not assign it; only this class can set it.
        /// </summary>
        public string PaperKind { get; private set; }
        /// <summary>
        /// First throws InvalidOperationException when no report has the code, and returns an
        /// arbitrary one if several share it.
        /// </summary>
        public REPORT GetReportByCode(long reportCode)
        {
            return _ClzConnection.GetList<REPORT>("where REPORTCODE = @RCode", new { RCode = reportCode }).First();
        }
        /// <summary>
        /// Removes every REPORT row with this code; a code that matches nothing changes nothing.
        /// </summary>
        public void DeleteReportByCode(long reportCode)
        {
            _ClzConnection.DeleteList<REPORT>("where REPORTCODE = @RCode", new { RCode = reportCode });
        }
        /// <summary>
        /// Turns a report group code into the label for the kind of data reported on. The general,
        /// record and list variants of a group share one label, and any unlisted code falls through
        /// to "Other reports".
        /// </summary>
        private string GetReportDataType(long code)
        {
            string datatype;
            // Case labels must be distinct compile-time constants, so two Constants values that
            // are equal would stop this switch from compiling.
            switch (code)
            {
                case Constants.SUBJECT_REPORTS_GROUP:
                case Constants.SUBJECT_REC_REPORTS_GROUP:
                case Constants.SUBJECT_LIST_REPORTS_GROUP:
                    datatype = "Subjects";
                    break;
                case Constants.INFOREC_REPORTS_GROUP:
                case Constants.INFOREC_REC_REPORTS_GROUP:
                case Constants.INFOREC_LIST_REPORTS_GROUP:
                    datatype = "Information Records";
                    break;
                case Constants.SOURCE_REPORTS_GROUP:
                case Constants.SOURCE_REC_REPORTS_GROUP:
                case Constants.SOURCE_LIST_REPORTS_GROUP:
                    datatype = "Sources";
                    break;
                case Constants.REPOS_REC_REPORTS_GROUP:
                case Constants.REPOS_LIST_REPORTS_GROUP:
                case Constants.REPOS_REPORTS_GROUP:
                    datatype = "Repositories";
                    break;
                case Constants.PROJECT_REPORTS_GROUP:
                case Constants.PROJECT_REC_REPORTS_GROUP:
                case Constants.PROJECT_LIST_REPORTS_GROUP:
                    datatype = "Research Projects";
                    break;
                case Constants.OBJECTIVE_REPORTS_GROUP:
                case Constants.OBJECTIVE_REC_REPORTS_GROUP:
                case Constants.OBJECTIVE_LIST_REPORTS_GROUP:
                    datatype = "Research Objectives";
                    break;
                case Constants.TASK_REPORTS_GROUP:
                case Constants.TASK_REC_REPORTS_GROUP:
                case Constants.TASK_LIST_REPORTS_GROUP:
                    datatype = "Research Tasks";
                    break;
                case Constants.MEDIA_REPORTS_GROUP:
                case Constants.MEDIA_REC_REPORTS_GROUP:
                case Constants.MEDIA_LIST_REPORTS_GROUP:
                    datatype = "Other: Media";
                    break;
                case Constants.EXTFILES_REPORTS_GROUP:
                case Constants.EXTFILES_REC_REPORTS_GROUP:
                case Constants.EXTFILES_LIST_REPORTS_GROUP:
                    datatype = "Other: External Links";
                    break;
                default:
                    datatype = "Other reports";
                    break;
            }
            return datatype;
        }
        #endregion
    }
}
