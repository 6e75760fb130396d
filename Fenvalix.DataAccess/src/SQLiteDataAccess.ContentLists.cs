/*
 * Reads distinct content values from the SQLite database through Dapper on the shared
 * _ClzConnection and turns them into ListItemContentModel list items with usage counts. Each list
 * method runs one query grouped by value, so every distinct value yields one item, then projects
 * the dynamic rows into models. The common and details lists first look up the information type by
 * code and copy its labels and reporting priority onto every item. A separate method counts
 * documents by user file ID, ignoring case.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Devart.Data.SQLite;
using Dapper;
using System;
using System.Collections.Generic;
using System.Linq;

#nullable disable
namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        #region Common Procedure Calls
        #region GetPersFileIDCount
        public long GetPersFileIDCount(string pfID)
        {
            // Both sides are upper-cased, so "ab12" and "AB12" count as the same ID; pfID must not
            // be null because ToUpper is called on it.
            string query = "SELECT COUNT(*) AS PFCount FROM DOCUMENT WHERE UPPER(USERFILEID) = @PFID;";

            var result = _ClzConnection.Query<dynamic>(query, new { PFID = pfID.ToUpper() }).FirstOrDefault();

            if (result == null)
            {
                return 0;
            }
            else
            {
                // PFCount comes back as a dynamic value and is converted to long on return.
                return result.PFCount;
            }
        }
        #endregion

        #region GetCommonContentList
        public IEnumerable<ListItemContentModel> GetCommonContentList(long infoTypeCode)
        {
            // Codes of zero or below give null rather than an empty sequence, so callers must
            // check for null.
            if (infoTypeCode > 0) {
                INFORMATIONTYPE InfoType;

                // InfoType is captured by the projection below and dereferenced for each row only
                // when the result is enumerated.
                InfoType = GetInformationTypeByCode(infoTypeCode);

                // GROUP BY VALUE folds rows with equal text into one item; CONTENTID and
                // DOCUMENTID are bare columns, so SQLite takes them from one row of the group.
                // UseCount is the number of rows sharing the value, for example three rows reading
                // "Red" give one item with UseCount 3.
                string query = "SELECT dc.CONTENTID as VALUEID, dc.VALUE as VALUE, dc.DOCUMENTID, IFNULL(Count(dc.DOCUMENTID), 0) AS UseCount " +
                                "FROM DOCUMENTCOMMONCONTENT dc WHERE dc.INFOTYPECODE = @IType GROUP BY VALUE ORDER By VALUE;";

                return _ClzConnection.Query<dynamic>(query, new { IType = infoTypeCode })
                    .Select(t => new ListItemContentModel
                    {
                        LookupID = -99,
                        Text = t.VALUE,
                        ParentID = t.DOCUMENTID,
                        ParentType = EUsageTableType.INFO_REC, // This is so we can count usage, since this is not a content table
                        InfoTypeCode = infoTypeCode,
                        InfoTypeLabel = InfoType.LABEL,
                        ReportingLabel = InfoType.REPORTINGLABEL,
                        ReportingPriority = InfoType.REPORTINGPRIORITY,
                        IsLookupTableType = false,
                        TableType = EContentListTable.DOCUMENTCOMMONCONTENT,
                        UseCount = t.UseCount
                    });
            }

            return null;
        }
        #endregion

        #region Media Subject
        public IEnumerable<ListItemContentModel> GetMediaSubjectContentList()
        {
            // SQLite lets the WHERE clause use the VALUE alias, so null and empty subjects are
            // dropped before grouping; UseCount is how many documents share each subject.
            string query = "SELECT d.DOCUMENTID as VALUEID, d.SUBJECT as VALUE, IFNULL(Count(d.DOCUMENTID), 0) AS UseCount  " +
                            "FROM DOCUMENT d WHERE NOT (VALUE IS NULL OR VALUE = '') GROUP BY VALUE ORDER BY VALUE;";

            return _ClzConnection.Query<dynamic>(query)
                .Select(t => new ListItemContentModel
                {
                    LookupID = -99,
                    Text = t.VALUE,
                    InfoTypeCode = Constants.MEDIA_SUBJECT_INFOTYPECODE,
                    InfoTypeLabel = "Media Subject",
                    IsLookupTableType = false,
                    TableType = EContentListTable.DOCUMENT,
                    UseCount = t.UseCount
                });
        }

        public IEnumerable<ListItemContentModel> SearchMediaSubjectContent(string searchText)
        {
            // searchText goes straight into LIKE, so the caller supplies any wildcards: "%storm%"
            // matches subjects containing storm, while "storm" matches only that exact subject,
            // ignoring ASCII case.
            string query = "SELECT DOCUMENTID as VALUEID, SUBJECT as VALUE FROM DOCUMENT WHERE SUBJECT LIKE @stxt GROUP BY VALUE ORDER BY VALUE;";
                        
            return _ClzConnection.Query<dynamic>(query, new { stxt = searchText })
                .Select(t => new ListItemContentModel
                {
                    LookupID = -99,
                    Text = t.VALUE,
                    InfoTypeCode = Constants.MEDIA_SUBJECT_INFOTYPECODE,
                    InfoTypeLabel = "Media Subject",
                    IsLookupTableType = false,
                    TableType = EContentListTable.DOCUMENT,
                    UseCount = null
                });           
        }
        #endregion  // Media Subject

        #region Details
        public IEnumerable<ListItemContentModel> GetDetailsContentList(long infoTypeCode)
        {
            if (infoTypeCode > 0)
            {
                INFORMATIONTYPE InfoType;

                InfoType = GetInformationTypeByCode(infoTypeCode);

                // The LEFT JOIN keeps details values that have no link row; COUNT on the link
                // column skips the nulls, so such a value gets UseCount 0 and a null DOCUMENTID.
                string query = "SELECT dd.CONTENTID as VALUEID, dd.VALUE as VALUE, sdl.DOCUMENTID AS DOCUMENTID, " +
                    "IFNULL(COUNT(sdl.SUBJECTDOCUMENTID),0) as UseCount " +
                    "FROM DOCUMENTDETAILSCONTENT dd " +
                    "LEFT JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = dd.SUBJECTDOCUMENTID " +
                    "WHERE dd.INFOTYPECODE = @IType GROUP BY VALUE ORDER By VALUE;";

                return _ClzConnection.Query<dynamic>(query, new { IType = infoTypeCode })
                    .Select(t => new ListItemContentModel
                    {
                        LookupID = -99,
                        Text = t.VALUE,
                        ParentID = t.DOCUMENTID,
                        ParentType = EUsageTableType.INFO_REC, // This is so we can count usage, since this is not a content table
                        InfoTypeCode = infoTypeCode,
                        InfoTypeLabel = InfoType.LABEL,
                        ReportingLabel = InfoType.REPORTINGLABEL,
                        ReportingPriority = InfoType.REPORTINGPRIORITY,
                        IsLookupTableType = false,
                        TableType = EContentListTable.DOCUMENTDETAILSCONTENT,
                        UseCount = t.UseCount
                    });
            }

            return null;
        }
        #endregion
        #endregion
    }
}
