/*
 * Reads report settings and repository names through the shared _ClzConnection. The settings
 * lookup returns one row per report code, or a placeholder when none is stored. The two repository
 * queries turn REPOSITORY rows into list items: one returns every row ordered by name, the other
 * filters by a LIKE pattern.
 */
using Fenvalix.Models;
using Devart.Data.SQLite;
using Dapper;
using System.Collections.Generic;
using System.Data;
using System;
using System.Linq;
using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region REPORTSETTINGS
        public REPORTSETTINGS GetReportSettingsByCode(long reportCode)
        {
            IEnumerable<REPORTSETTINGS> SettingsList;

            SettingsList = _ClzConnection.GetList<REPORTSETTINGS>($"where REPORTCODE = @RCode", new { RCode = reportCode });
            // Zero matches give a placeholder instead of null, e.g. unsaved code 7 yields ID -1,
            // REPORTCODE 7, PARAMETERVALUES empty.
            if(SettingsList == null || SettingsList.Count() == 0)
            {
                return new REPORTSETTINGS() { ID = -1, REPORTCODE = reportCode, PARAMETERVALUES=string.Empty };
            }
            // Several rows with the same code resolve to whichever the query returns first, since
            // no ordering is given.
            return SettingsList.First();
        }

        #endregion

        #region REPOSITORY

        public IEnumerable<IndexedNameListItem> GetIndexedRepositoryNames()
        {
            string sQuery;

            sQuery = "SELECT REPOSITORYID as REPOSID, REPOSITORYNAME FROM REPOSITORY ORDER By REPOSITORYNAME;";
            // The REPOSID alias must match the name the projection reads.
            return _ClzConnection.Query(sQuery).Select(t => new IndexedNameListItem
            {
                ID = (long)t.REPOSID,
                Name = (string)t.REPOSITORYNAME
            });
        }

        public IEnumerable<ListItemContentModel> SearchRepositoryContent(string searchText)
        {
            string sQuery;

            // searchText is bound as the pattern unchanged, so callers add any % wildcards
            // themselves.
            sQuery = "SELECT REPOSITORYID as REPOSID, REPOSITORYNAME FROM REPOSITORY WHERE REPOSITORYNAME LIKE @stxt;";
            return _ClzConnection.Query(sQuery, new { stxt = searchText }).Select(t => new ListItemContentModel
            {
                LookupID = (long)t.REPOSID,
                Text = (string)t.REPOSITORYNAME,
                InfoTypeCode = Constants.SOURCE_REPOSITORYID_INFOTYPECODE,
                IsLookupTableType = false,
                TableType = EContentListTable.REPOSITORY,
                UseCount = null
            });
        }

        #endregion
    }
}
