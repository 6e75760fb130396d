/*
 * Reads and writes column-layout records keyed by a code, and counts or lists the places where a
 * given value is used across documents, sources and subjects, all through the shared
 * _ClzConnection. Lookup tables for data fields and table names become sorted ID/name pairs for
 * binding. UpdateCustomColumnSettings relies on GetColumnSetByCode to choose between insert and
 * update, and a failed read there clears every stored column set so the next update starts from a
 * missing record. The usage methods run parameterized queries and either count the returned rows
 * or pass each ID to BuildDocUsageModel, BuildSubjUsageModel or BuildSrcUsageModel.
 */
using Fenvalix.Common;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns data fields sorted by display text, and a record whose ID is null becomes ID 0
        /// through GetValueOrDefault.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetC3DataFields()
        {
            var query = _ClzConnection.GetList<C3DATAFIELD>().OrderBy(C3DATAFIELD => C3DATAFIELD.DISPLAYTEXT);
            return new ObservableCollection<IndexedNameListItem>( query.Select(t => new IndexedNameListItem { ID = t.ID.GetValueOrDefault(), Name = t.DISPLAYTEXT }).ToList());
        }
        /// <summary>
        /// Works the same way as GetC3DataFields, but sorts by table name and uses it as the item
        /// name.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetC3TableNames()
        {
            var query = _ClzConnection.GetList<C3TABLENAMELOOKUP>().OrderBy( C3TABLENAMELOOKUP => C3TABLENAMELOOKUP.TABLENAME  );
            return new ObservableCollection<IndexedNameListItem>( query.Select(t => new IndexedNameListItem { ID = t.ID.GetValueOrDefault(), Name = t.TABLENAME }).ToList());
        }
        /// <summary>
        /// Returns the first set with this code, or null when none exists or the read throws. On
        /// failure the user is alerted, the code and exception are logged, and all column set rows
        /// are deleted, so the caller sees no record.
        /// </summary>
        public CUSTOMCOLUMNSET? GetColumnSetByCode(long idCode)
        {
            try
            {
                return _ClzConnection.GetList<CUSTOMCOLUMNSET>("where COLUMNSETCODE = @TCode", new { TCode = idCode }).FirstOrDefault();
            }
            catch (Exception ex)
            {
                _DialogService.ShowAlertMessage("An issue was encountered while reading Column settings." + Environment.NewLine + "They will be reset to default values.", "Column Settings Issue");
                LogUtil.Log("Error reading column settings  ", idCode);
                LogUtil.LogException(ex);
                // If this errors for any reason, there's a good chance it's because the structure of the table changed. Delete all column
                // settings.
                DeleteAll<CUSTOMCOLUMNSET>();
                return null;
            }
        }
        /// <summary>
        /// Codes of zero or less are ignored, so no record is ever created for them.
        /// </summary>
        public void UpdateCustomColumnSettings (string? newSettings, string? newCompSettings, long idCode)
        {
            if (idCode <= 0)
                return;

            // In databases that have been converted from Windows Fenvalix, the settings may be null
            if (newSettings == null)
                newSettings = "";
            if (newCompSettings == null)
                newCompSettings = "";
            // A null here means either that no record exists or that the read failed and emptied
            // the table, and in both cases a new record is inserted.
            CUSTOMCOLUMNSET? columnSet = GetColumnSetByCode(idCode);
            if (columnSet == null)
            {
                columnSet = new() { COLUMNSETCODE = idCode, GRIDCOLUMNS = newSettings, COMPOSITECOLUMNS = newCompSettings };
                _ClzConnection.Insert(columnSet);
                return;
            }
            // Writes only when a setting has changed, so an unchanged layout causes no database
            // update. string.Compare ranks a stored null below the empty string, so a null column
            // is replaced by "" here.
            if (string.Compare(columnSet.GRIDCOLUMNS, newSettings) != 0 || string.Compare(columnSet.COMPOSITECOLUMNS, newCompSettings) != 0)
            {
                columnSet.GRIDCOLUMNS = newSettings;
                columnSet.COMPOSITECOLUMNS = newCompSettings;
                _ClzConnection.Update(columnSet);
            }
        }
        /// <summary>
        /// Counts distinct documents holding the value for this info type, either directly in
        /// common content or through a subject link in details content. UNION removes duplicates,
        /// so a document found in common content and through two subjects counts once.
        /// </summary>
        public long GetDocContentCount(string value, long infoTypeCode)
        {
            string sql1 = "SELECT dc.DOCUMENTID AS DOCUMENTID FROM DOCUMENTCOMMONCONTENT dc WHERE INFOTYPECODE = @ITCode AND VALUE = @LV UNION " +
                          "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM DOCUMENTDETAILSCONTENT dd INNER JOIN SUBJECTDOCUMENTLINK sdl ON dd.SUBJECTDOCUMENTID = sdl.SUBJECTDOCUMENTID " +
                          "WHERE INFOTYPECODE = @ITCode AND VALUE = @LV ;";
            var queryResults = _ClzConnection.Query(sql1, new { ITCode = infoTypeCode, LV = value }).ToList();
            if (queryResults != null)
            { 
                return queryResults.Count();
            }
            return 0;
        }
        /// <summary>
        /// Returns one document usage entry for each document whose SUBJECT equals the value.
        /// </summary>
        public List<ContentUsageModel> GetDocMediaSubjUsage(string value)
        {
            List<ContentUsageModel> ret = new List<ContentUsageModel>();
            string sql1 = "SELECT DOCUMENTID as DOCUMENTID FROM DOCUMENT WHERE SUBJECT = @LV;";
            var queryResults = _ClzConnection.Query(sql1, new { LV = value }).ToList();
            if (queryResults != null)
            {
                foreach (var qResult in queryResults)
                {
                    ret.Add(BuildDocUsageModel((long)qResult.DOCUMENTID));
                }
            }
            return ret;
        }
        /// <summary>
        /// Runs the same query as GetDocMediaSubjUsage but returns only the number of rows.
        /// </summary>
        public long GetDocMediaSubjCount(string value)
        {
            string sql1 = "SELECT DOCUMENTID as DOCUMENTID FROM DOCUMENT WHERE SUBJECT = @LV;";
            var queryResults = _ClzConnection.Query(sql1, new { LV = value }).ToList();
            if (queryResults != null)
            {
                return queryResults.Count();
            }
            return 0;
        }
        /// <summary>
        /// Uses the same UNION as GetDocContentCount, so each matching document yields one entry,
        /// and subject entries are appended afterwards for the sex info type.
        /// </summary>
        public List<ContentUsageModel> GetDocContentUsage(string value, long infoTypeCode)
        {
            List<ContentUsageModel> ret = new List<ContentUsageModel>();
            string sql1 = "SELECT dc.DOCUMENTID AS DOCUMENTID FROM DOCUMENTCOMMONCONTENT dc WHERE INFOTYPECODE = @ITCode AND VALUE = @LV UNION " +
                          "SELECT sdl.DOCUMENTID AS DOCUMENTID FROM DOCUMENTDETAILSCONTENT dd INNER JOIN SUBJECTDOCUMENTLINK sdl ON dd.SUBJECTDOCUMENTID = sdl.SUBJECTDOCUMENTID " +
                          "WHERE INFOTYPECODE = @ITCode AND VALUE = @LV ;";
            var queryResults = _ClzConnection.Query(sql1, new { ITCode = infoTypeCode, LV = value }).ToList();
            if (queryResults != null)
            {
                foreach (var qResult in queryResults)
                {
                    ret.Add(BuildDocUsageModel((long)qResult.DOCUMENTID));
                }
            }
            // This is a special case - the value is also used as the sex of subjects
            if (infoTypeCode == Constants.SUBJ_DOC_SEX_INFOTYPECODE )
            {
                // Subject rows come after all document rows in the returned list.
                string sql2 = "SELECT s.SUBJECTID as SUBJECTID FROM SUBJECT s WHERE s.SEX = @sex;";
                var queryResults2 = _ClzConnection.Query(sql2, new { sex = value }).ToList();
                if (queryResults2 != null)
                {
                    foreach (var qResult in queryResults2)
                    {
                        ret.Add(BuildSubjUsageModel((long)qResult.SUBJECTID));
                    }
                }
            }
            return ret;
        }
        /// <summary>
        /// The query has no DISTINCT or UNION, so the count is of matching field rows, and a source
        /// with two matching fields counts twice.
        /// </summary>
        public long GetSrcContentCount(string value, long infoTypeCode)
        {
            string sql1 = "SELECT s.SOURCEID AS SOURCEID FROM SOURCEFIELDCONTENT s WHERE INFOTYPECODE = @ITCode AND FIELDVALUE = @LV;";
            var queryResults = _ClzConnection.Query(sql1, new { ITCode = infoTypeCode, LV = value }).ToList();
            if (queryResults != null)
            {
                return queryResults.Count();
            }
            return 0;
        }
        /// <summary>
        /// Returns one source usage entry for each matching field row, in the same way as
        /// GetSrcContentCount counts them.
        /// </summary>
        public List<ContentUsageModel> GetSrcContentUsage(string value, long infoTypeCode)
        {
            List<ContentUsageModel> ret = new List<ContentUsageModel>();
            string sql1 = "SELECT s.SOURCEID AS SOURCEID FROM SOURCEFIELDCONTENT s WHERE INFOTYPECODE = @ITCode AND FIELDVALUE = @LV;";
            var queryResults = _ClzConnection.Query(sql1, new { ITCode = infoTypeCode, LV = value }).ToList();
            if (queryResults != null)
            {
                foreach (var qResult in queryResults)
                {
                    ret.Add(BuildSrcUsageModel((long)qResult.SOURCEID));
                }
            }
            return ret;
        }
        /// <summary>
        /// Counts subjects whose SEX equals the text, enumerating the query result directly rather
        /// than through a list.
        /// </summary>
        public long GetSubjectSexCount(string text)
        {
            string sql1 = string.Format("SELECT s.SUBJECTID FROM SUBJECT s WHERE s.SEX = @sx; ");
            var queryResults = _ClzConnection.Query(sql1, new { sx = text });
            if (queryResults != null)
            {
                return queryResults.Count();
            }
            return 0;
        }
        /// <summary>
        /// tableNum chooses which numbered NAMEID column is searched, so a tableNum of 2 queries
        /// NAMEID2. A nameID of zero or less returns 0 without querying.
        /// </summary>
        public long GetNameUsageCount(long nameID, Int32 tableNum)
        {
            if (nameID > 0)
            {
                string sql1 = string.Format("SELECT s.SUBJECTID FROM SUBJECT s WHERE s.NAMEID{0} = @nameid; ", tableNum.ToString());
                var queryResults = _ClzConnection.Query(sql1, new { nameid = nameID });
                if (queryResults != null)
                {
                    return queryResults.Count();
                }
            }
            return 0;
        }
    }
}
