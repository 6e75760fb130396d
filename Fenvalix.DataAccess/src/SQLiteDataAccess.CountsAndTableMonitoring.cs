/*
 * Reports summary counts over a SQLite document database through a shared Dapper connection, and
 * adds or removes per-table triggers that signal changes. InfoRecCountData unions one recursive
 * group-tree query per fixed category and returns per-template document counts for a tree map. The
 * media and source methods each run one aggregate query and hand back a single dynamic row.
 * SetupTableMonitoringTrigger and ClearTableMonitoringTrigger build the same three trigger names
 * from a table name, so a table set up with one is fully undone by the other.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Devart.Data.SQLite;
using System.Data.Common;
using Dapper;
using Fenvalix.Common;
using Fenvalix.DataAccess;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns up to maxItems rows of document counts per template, each tagged with one of
        /// eleven fixed category labels; maxItems of zero or less yields an empty list.
        /// </summary>
        public List<TreeMapInfoModel> InfoRecCountData(int maxItems)
        {
            // Each UNION branch is the same query with a different root group code and RGROUP
            // label. child_of copies every parent/child pair from TEMPLATEGROUP, and groupsused
            // starts at the root and keeps adding groups whose parent is already in the set, so a
            // root R with child A and grandchild B gives {R, A, B}. Its UNION drops rows already
            // seen, which ends the recursion. Templates in those groups are inner-joined to
            // DOCUMENT and grouped per template, so a template with no documents gives no row, and
            // one with 3 documents gives RCOUNT 3.
            string sql =
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Census' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 82928144543919057 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Generic' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 50919782746649404 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Civil' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 82926535877273819 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Cultural/Religious' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 50919782746476683 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Directories' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 50919782746299556 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Land & Property' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 50919782746372850 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Newspapers/Publications' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 50919782746392794 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Personal Communications' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 50919782746225440 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Business' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 50919782746301421 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Historical' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 84516745283697346 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE UNION " +
                "SELECT COUNT(DOCUMENT.DOCUMENTID) AS RCOUNT, codes.TEMPLATECODE, codes.TITLE AS RTEXT, 'Images & Recordings' as RGROUP FROM(DOCUMENT INNER JOIN(SELECT TEMPLATECODE, TITLE FROM(WITH RECURSIVE child_of(PARENTGROUPCODE, TEMPLATEGROUPCODE) AS (SELECT PARENTGROUPCODE, TEMPLATEGROUPCODE FROM TEMPLATEGROUP), groupsused(tgc) AS(SELECT TEMPLATEGROUPCODE FROM child_of WHERE TEMPLATEGROUPCODE = 50919782746216930 UNION  SELECT TEMPLATEGROUPCODE FROM child_of  INNER JOIN groupsused ON PARENTGROUPCODE = groupsused.tgc)SELECT TEMPLATEGROUPCODE, GROUPTITLE FROM groupsused, TEMPLATEGROUP WHERE groupsused.tgc = TEMPLATEGROUP.TEMPLATEGROUPCODE) usedTCs INNER JOIN TEMPLATE ON usedTCs.TEMPLATEGROUPCODE = TEMPLATE.TEMPLATEGROUPCODE) codes ON DOCUMENT.TEMPLATECODE = codes.TEMPLATECODE)LEFT JOIN TEMPLATE tpl ON tpl.TEMPLATECODE = DOCUMENT.TEMPLATECODE GROUP BY codes.TEMPLATECODE;";
            // The rows are dynamic, so RGROUP, RTEXT and RCOUNT must match the SQL aliases
            // exactly. Take keeps the first maxItems rows in whatever order SQLite returns them,
            // since the query has no ORDER BY.
            return _ClzConnection.Query(sql)?
                .Select(x => new TreeMapInfoModel { TClass =  x.RGROUP, Text = x.RTEXT, Count = x.RCOUNT })
                .Take(maxItems).ToList() ?? new List<TreeMapInfoModel>();
        }


        /// <summary>
        /// Returns one dynamic row with TotalMedia and TotalDocs for media linked with ATTACHTYPE 1
        /// to documents of four fixed template codes.
        /// </summary>
        public dynamic GetMediaPhotoCount()
        {
            // COUNT(*) counts link rows, not distinct media, so one media item attached to two
            // such documents adds 2 to TotalMedia but each document adds only 1 to TotalDocs. An
            // aggregate without GROUP BY always yields exactly one row, so an empty match gives
            // counts of 0 rather than no row.
            string sql = @"SELECT COUNT(*) AS TotalMedia, COUNT (DISTINCT d.DOCUMENTID) AS TotalDocs FROM MEDIA INNER JOIN OWNERMEDIALINK ON MEDIA.MEDIAID = OWNERMEDIALINK.MEDIAID INNER JOIN DOCUMENT d ON OWNERMEDIALINK.ATTACHID = d.DOCUMENTID WHERE OWNERMEDIALINK.ATTACHTYPE = 1 AND (d.TEMPLATECODE = 50922030589897915 OR d.TEMPLATECODE = 50922030588982680 OR d.TEMPLATECODE = 50922030588526043 OR d.TEMPLATECODE = 50922030589909349); ";
            // FirstOrDefault picks that single row; callers read its members by alias name.
            return _ClzConnection.Query(sql)?.FirstOrDefault();
        }

        /// <summary>
        /// Counts distinct media and distinct documents for links of the given ATTACHTYPE; only
        /// links whose ATTACHID matches a DOCUMENT row are counted, whatever ownerType is.
        /// </summary>
        public dynamic GetMediaUseageByType(int ownerType)
        {
            // Unlike GetMediaPhotoCount, media are counted with DISTINCT, so one item linked to
            // three documents gives TotalMediaLinks 1 and TotalDocs 3.
            string sql = @"SELECT COUNT(DISTINCT MEDIA.MEDIAID) AS TotalMediaLinks, COUNT (DISTINCT d.DOCUMENTID) AS TotalDocs FROM OWNERMEDIALINK INNER JOIN MEDIA ON OWNERMEDIALINK.MEDIAID = MEDIA.MEDIAID INNER JOIN DOCUMENT d ON OWNERMEDIALINK.ATTACHID = d.DOCUMENTID WHERE OWNERMEDIALINK.ATTACHTYPE = @ot; ; ";
            // Dapper binds the anonymous object's ot member to the @ot parameter, so the type
            // value never enters the SQL text.
            return _ClzConnection.Query(sql, new { ot =  ownerType })?.FirstOrDefault();
        }


        /// <summary>
        /// Counts distinct sources referenced by documents and the distinct documents that
        /// reference one; documents whose SOURCEID matches no SOURCE row drop out of the inner
        /// join.
        /// </summary>
        public dynamic GetSourcesCitedByDocs()
        {
            // As with the other aggregates, this always yields one row, with zeros when no
            // document cites a source.
            string sql = @"SELECT COUNT(DISTINCT SOURCE.SOURCEID) AS SourcesCited, COUNT (DISTINCT DOCUMENT.DOCUMENTID) AS CitingDocs FROM SOURCE INNER JOIN DOCUMENT ON SOURCE.SOURCEID = DOCUMENT.SOURCEID;";
            return _ClzConnection.Query(sql)?.FirstOrDefault();
        }

        /// <summary>
        /// Creates delete, update and insert triggers on the table that each call the SQL function
        /// ChangeNotification; SQLite runs trigger bodies once per affected row, so an UPDATE
        /// touching 100 rows calls it 100 times.
        /// </summary>
        public void SetupTableMonitoringTrigger(string tableName)
        {
            // Doubling embedded double quotes keeps the name inside the quoted identifier, so a
            // table named a"b is written as "a""b" in both the ON clause and the trigger name.
            string table = tableName?.Replace("\"", "\"\"");
            // IF NOT EXISTS makes repeat calls do nothing, but it also means an existing trigger
            // with this name is kept as it is rather than replaced.
            string createDeleteTriggerSql = $"CREATE TRIGGER IF NOT EXISTS \"monitor_table_delete_{table}\" DELETE ON \"{table}\" BEGIN SELECT ChangeNotification();  END";
            // Trigger names are built as monitor_table_<operation>_<table>;
            // ClearTableMonitoringTrigger relies on exactly this pattern to find them.
            string createUpdateTriggerSql = $"CREATE TRIGGER IF NOT EXISTS \"monitor_table_update_{table}\" UPDATE ON \"{table}\" BEGIN SELECT ChangeNotification();  END";
            // The body selects the function only for its side effect; any result is discarded.
            string createInsertTriggerSql = $"CREATE TRIGGER IF NOT EXISTS \"monitor_table_insert_{table}\" INSERT ON \"{table}\" BEGIN SELECT ChangeNotification();  END";

            // Each trigger is created by its own Execute call, so if a later statement throws, the
            // triggers already created stay in place.
            _ClzConnection.Execute(createDeleteTriggerSql);
            _ClzConnection.Execute(createUpdateTriggerSql);
            _ClzConnection.Execute(createInsertTriggerSql);
        }

        /// <summary>
        /// Drops the three triggers that SetupTableMonitoringTrigger creates for the same table
        /// name.
        /// </summary>
        public void ClearTableMonitoringTrigger(string tableName)
        {
            // The quote escaping must match SetupTableMonitoringTrigger, or the built names would
            // not match the created triggers.
            string table = tableName?.Replace("\"", "\"\"");
            // IF EXISTS lets this run for tables that were never set up, or were already cleared,
            // without raising an error.
            string dropDeleteTriggerSql = $"DROP TRIGGER IF EXISTS \"monitor_table_delete_{table}\";";
            string dropUpdateTriggerSql = $"DROP TRIGGER IF EXISTS \"monitor_table_update_{table}\";";
            string dropInsertTriggerSql = $"DROP TRIGGER IF EXISTS \"monitor_table_insert_{table}\";";

            // The drops run one by one, so a failure part way leaves the remaining triggers
            // active.
            _ClzConnection.Execute(dropDeleteTriggerSql);
            _ClzConnection.Execute(dropUpdateTriggerSql);
            _ClzConnection.Execute(dropInsertTriggerSql);
        }
    }
}
