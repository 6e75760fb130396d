using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Security.Cryptography;

using Dapper;
using Devart.Data.SQLite;

using Fenvalix.Common;
using System.Windows.Documents;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        private IFenvalixDialogService _DialogService;
        
        private string _DbPath;
        
        private string _ConnString;
        private SQLiteConnection _ClzConnection;
        private SQLiteConnection _ClzConnectionAsync;
        private SQLiteTransaction _ClzTransaction;

        private string _MasterConnString;
        private SQLiteConnection _MasterConnection;

        /// <summary>
        /// Even ver 2.8.7
        /// This variable use to keep the current db unique id function.
        /// Couldn't put the code SQliteFunc.... at every open of db connection
        /// because it would overwrite the function name, and when the old connection
        /// and its query were evaluated, all hell broke lose, like trying to update
        /// the UndoHistory with an incorrectly assigned unique id function. 
        /// Uncertain as to what the effect of that would be for uncommitted data.
        /// 
        /// 2016-10-22 Starts using this when trying to make an AES encrypted database.
        /// It will have to know when to change from the unique id function to the AES
        /// version, or at what function number depending on the database state.
        /// </summary>
        private UniqueIDFunction _UniqueIdFunction;

        /// <summary>
        /// Ver 3.0.7    2018-05-11
        /// Used by new sub-object CRUD funcs and by sqlite unique id function adapter
        /// </summary>
        private DBModificationMonitor _dbMonitorFunction;


        /// <summary>
        /// Don't know why I have this! ver 3.0.7    2018-05-11
        /// </summary>
        private bool _dbModified;

        /// <summary>
        /// Load all activities from activity log
        /// </summary>
        public IEnumerable<ActivityItemModel> LoadAllActivities()
        {
            string sql = @"SELECT DATETIME, RECORDTYPE, ACTION, DESCRIPTION FROM ACTIVITY ORDER BY DATETIME";

            // Select is deferred, so the query is buffered here but mapping to ActivityItemModel
            // runs each time the result is enumerated.
            var logItems = _ClzConnection.Query<dynamic>(sql).Select(a => new ActivityItemModel {
                    DateTime = a.DATETIME,
                    RecordType = a.RECORDTYPE,
                    Action = a.ACTION,
                    Description = a.DESCRIPTION
                });

            // The result of Select is never null, so this branch never runs; an empty table yields
            // an empty sequence.
            if (logItems == null)
                return new List<ActivityItemModel>();
            return logItems;
        }

        /// <summary>
        /// Record activity to db activity log.
        /// </summary>
        public void PostActivity(ActivityItemModel activityItem)
        {
            ACTIVITY l = new ACTIVITY();
            l.DATETIME = activityItem.DateTime;
            l.RECORDTYPE = activityItem.RecordType;
            l.ACTION = activityItem.Action;
            l.DESCRIPTION = activityItem.Description;

            string sql = @"INSERT INTO ACTIVITY (DATETIME, RECORDTYPE, ACTION, DESCRIPTION) VALUES (@dt, @rt, @act, @desc);";
            // Only the parameters go to the insert; the ACTIVITY object built above is not used by
            // it. Query is used for a statement that returns no rows.
            _ClzConnection.Query(sql, new { dt = activityItem.DateTime, rt = activityItem.RecordType, act = activityItem.Action, desc = activityItem.Description });
        }

        /// <summary>
        /// Delete activity items from log (trim) earlier than the supplied date.
        /// </summary>
        /// <param name="dateTime"></param>
        public void TrimActivitiesByDate(DateTime dateTime)
        {
            // Strict less-than keeps entries stamped exactly at dateTime. The comparison uses the
            // column's stored form, so a trim only matches if DATETIME is stored in a form that
            // sorts in time order.
            string sql = @"DELETE FROM ACTIVITY WHERE DATETIME < @dt;";

            _ClzConnection.Query(sql, new { dt = dateTime });
        }
    
        /// <summary>
        /// Clear this user's activity log.
        /// </summary>
        public void ClearActivities()
        {
            // Removes every row in ACTIVITY with no filter.
            _ClzConnection.DeleteAll<ACTIVITY>();
        }
        
        /// <summary>
        /// Delete activities from this user's log that match the exact DateTime value
        /// and RecordType
        /// </summary>
        /// <param name="dateTime"></param>
        /// <param name="RecType"></param>
        public void DeleteActivities(DateTime dateTime, string RecType)
        {
            // Needs an exact DATETIME match, so a value that differs in stored precision deletes
            // nothing.
            string sql = @"DELETE FROM ACTIVITY WHERE DATETIME=@dt AND RECORDTYPE=@rt;";

            _ClzConnection.Query(sql, new { dt = dateTime, rt = RecType});
        }

        /// <summary>
        /// Specific for statistical analysis of db of subject counts by surname.
        /// Returns subject count data per surname.
        /// </summary>
        /// <param name="maxItems">the maximum number of surname: counts to return</param>
        public List<TreeMapInfoModel> SubjectCountData(int maxItems)
        {
            // The WHERE on S.SUBJECTTYPE drops rows where the LEFT JOIN found no subject, so
            // surnames with zero subjects never appear. Empty and NULL name text both show as '[no
            // surname]', but each NAMEID still gets its own row.
            var sql = @"SELECT NLU.NAMEID, iif(NLU.NAMETEXT = '' OR NLU.NAMETEXT IS NULL, '[no surname]', NLU.NAMETEXT) AS RTEXT, 'Surnames' AS RGROUP, COUNT(S.SUBJECTID) AS RCOUNT FROM NAME1LOOKUP NLU LEFT JOIN SUBJECT S ON NLU.NAMEID = S.NAMEID1 WHERE S.SUBJECTTYPE = 1 GROUP BY NLU.NAMEID ORDER BY RCOUNT DESC; ";

            var tmList = _ClzConnection.Query<dynamic>(sql).Select(c => new TreeMapInfoModel
            {
                TClass = c.RGROUP,
                Text = c.RTEXT,
                Count = c.RCOUNT
            }).Take(maxItems).ToList();

            // ToList never returns null, so the fallback list is never used.
            return tmList ?? new List<TreeMapInfoModel>();
        }

        /// <summary>
        /// Specific for statistical analysis of db of source index template types counts.
        /// </summary>
        /// <param name="maxItems">the maximum number of source type: counts to return</param>
        public List<TreeMapInfoModel> SourceCountData(int maxItems)
        {
            // The WHERE on SRC.SOURCEID > 0 drops templates with no matching source, so every row
            // has a count of at least one. Grouping is by SOURCETEMPLATECODE while ST.ID is
            // selected, so ID comes from one of the grouped rows.
            var sql = @"SELECT ST.ID, ST.SOURCETEMPLATENAME AS RTEXT, 'Source Types' AS RGROUP, COUNT(SRC.SOURCEID) AS RCOUNT FROM SOURCETEMPLATE ST LEFT JOIN SOURCE SRC ON ST.SOURCETEMPLATECODE = SRC.SOURCETEMPLATECODE WHERE SRC.SOURCEID > 0 GROUP BY ST.SOURCETEMPLATECODE ORDER BY RCOUNT DESC; ";

            var tmList = _ClzConnection.Query<dynamic>(sql).Select(c => new TreeMapInfoModel
            {
                TClass = c.RGROUP,
                Text = c.RTEXT,
                Count = c.RCOUNT
            }).Take(maxItems).ToList();

            return tmList ?? new List<TreeMapInfoModel>();
        }

    } // SQLiteDataAccess 

}
