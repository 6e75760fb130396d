/*
 * Stores application settings as string rows in the SYSTEM table, reads templates and template
 * groups, reports where an info type is used, and runs schema changes. Each typed settings writer
 * turns its value into a string and passes it to SetSystemValue, which inserts or updates the row
 * keyed by FIELD. The navigation queries left-join CUSTOMCOLUMNSET so that rows without a column
 * set are still returned. The custom-column updaters read a row by code, change it in memory and
 * write the whole row back. Every schema method builds its SQL by string interpolation, runs it,
 * and logs only after the statement succeeds.
 */
using Fenvalix;
using Fenvalix.Common;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Stores the enum as its integer text, so an enum value of 2 is saved as "2".
        /// </summary>
        public void SetExportAltID(EAltIDHandling exportAltID)
        {
            SetSystemValue("EXPORT_ALTID", ((int)exportAltID).ToString());
        }

        /// <summary>
        /// Keeps three states: null is saved as an empty string, and true or false are saved as
        /// "true" or "false".
        /// </summary>
        public void SetExportUIDs(bool? exportUIDs)
        {
            if (exportUIDs is null)
            {
                SetSystemValue("EXPORT_UID", "");
            }
            else
            {
                SetSystemValue("EXPORT_UID", (bool)exportUIDs ? "true" : "false");
            }
        }

        public void SetLastInfoRecID(long lastID)
        {
            SetSystemValue("LAST_INFO_REC_ID", lastID.ToString());
        }

        /// <summary>
        /// A null model clears the setting to an empty string; otherwise the serialized model is
        /// stored.
        /// </summary>
        public void SetFavorites(Favorites favModel)
        {
            if(favModel == null)
            {
                SetSystemValue("FAVORITES", "");
            }
            else
            {
                SetSystemValue("FAVORITES", Serializer.Serialize(favModel));
            }
        }

        /// <summary>
        /// Upserts one SYSTEM row by FIELD name. If the connection is not open, nothing is written.
        /// The result is false on every path, so callers cannot use it to tell whether a write
        /// happened.
        /// </summary>
        public bool SetSystemValue(string fieldstr, string valuestr)
        {
            if (_ClzConnection.State == ConnectionState.Open)
            {
                // Only the first row that matches the field name is considered, so any later
                // duplicate rows are never updated.
                var record = _ClzConnection.GetList<SYSTEM>(new { FIELD = fieldstr }).FirstOrDefault();
                if (record == null)
                {
                    // insert a new record with the field value
                    _ClzConnection.Insert(new SYSTEM() { FIELD = fieldstr, VALUE = valuestr });
                }
                else
                {
                    // update the value
                    if(string.Compare(record.VALUE, valuestr) != 0)
                    {
                        record.VALUE = valuestr;
                        _ClzConnection.Update<SYSTEM>(record);
                    }
                }
            }
            return false;
        }
        public IEnumerable<TABLENAMELOOKUP> GetTableNames()
        {
            // Returns every lookup row, sorted by TABLENAME after the rows are retrieved.
            return _ClzConnection.GetList<TABLENAMELOOKUP>().OrderBy(TABLENAMELOOKUP => TABLENAMELOOKUP.TABLENAME);
        }

        public IEnumerable<TEMPLATE> GetTemplateByC3Code(long v3DocTypeID)
        {
            // Returns all templates whose C3DOCTYPE equals the argument; the result is empty when
            // none match.
            return _ClzConnection.GetList<TEMPLATE>("where C3DOCTYPE = @C3DT", new { C3DT = v3DocTypeID });
        }

        public TEMPLATE GetTemplateByCode(long templateCode)
        {
            // Returns null when no template has this code.
            return _ClzConnection.GetList<TEMPLATE>("where TEMPLATECODE = @TCode", new { TCode = templateCode}).FirstOrDefault();
        }

        public void DeleteTemplateByCode(long templateCode)
        {
            // Deletes every row with this code and does nothing when none exist.
            _ClzConnection.DeleteList<TEMPLATE>("where TEMPLATECODE = @TCode", new { TCode = templateCode });
        }

        public IEnumerable<TEMPLATE> GetTemplates()
        {
            // Ordering by group first keeps all templates of one group together, with each group
            // in SORTORDER.
            return _ClzConnection.GetList<TEMPLATE>("Order by TEMPLATEGROUPCODE, SORTORDER");
        }


        public IEnumerable<IndexedNameListItem> GetIndexedTemplateList()
        {
            string sqlStr = "SELECT TEMPLATECODE, TITLE FROM TEMPLATE ORDER By TITLE;";
            
            // Each dynamic row becomes a list item, with TEMPLATECODE as ID and TITLE as Name,
            // sorted alphabetically by title.
            return _ClzConnection.Query(sqlStr).Select(t => new IndexedNameListItem() { ID = t.TEMPLATECODE, Name = t.TITLE });

        }

        public IEnumerable<TEMPLATEGROUP> GetTemplateGroups()
        {
            // Lower LEVEL values come first, and rows within a level follow SORTORDER.
            return _ClzConnection.GetList<TEMPLATEGROUP>("Order by LEVEL, SORTORDER");
        }

        public TEMPLATEGROUP GetTemplateGroupByCode(long templateGroupCode)
        {
            // Returns null when no group has this code.
            return _ClzConnection.GetList<TEMPLATEGROUP>("where TEMPLATEGROUPCODE = @TCode", new { TCode = templateGroupCode }).FirstOrDefault();
        }

        public void DeleteTemplateGroupByCode(long templateGroupCode)
        {
            _ClzConnection.DeleteList<TEMPLATEGROUP>("where TEMPLATEGROUPCODE = @TCode", new { TCode = templateGroupCode });
        }

        public void UpdateTemplateCustomColumns(string newSettings, long templateCode)
        {
            // The template code must exist, because a null lookup result would make the next line
            // throw.
            var tmp = GetTemplateByCode(templateCode);
            tmp.DEFAULTCOLUMNS = newSettings;
            // The change time is stored in UTC.
            tmp.UPDATEDDATE = DateTime.Now.ToUniversalTime();
            _ClzConnection.Update<TEMPLATE>(tmp);
        }

        public void UpdateTemplateGroupCustomColumns(string newSettings, long templateGroupCode)
        {
            // The group code must exist, for the same reason as in the template version above.
            var tmpg = GetTemplateGroupByCode(templateGroupCode);
            tmpg.DEFAULTCOLUMNS = newSettings;
            tmpg.UPDATEDDATE = DateTime.Now.ToUniversalTime();
            _ClzConnection.Update<TEMPLATEGROUP>(tmpg);
        }

        public IEnumerable<TemplateNavItem> GetNavTreeItems()
        {
            // The LEFT JOIN keeps templates that have no custom column set; for those templates,
            // GRIDCOLUMNS and COMPOSITECOLUMNS come back null. A column set belongs to a template
            // when its COLUMNSETCODE equals the TEMPLATECODE.
            string sql = "SELECT tmp.TEMPLATECODE, tmp.TITLE, tmp.SHOW, tmp.SORTORDER, tmp.TEMPLATEGROUPCODE, tmp.DEFAULTCOLUMNS, " +
                "tmp.HELPTEXT, ccs.GRIDCOLUMNS, ccs.COMPOSITECOLUMNS " +
                "FROM TEMPLATE tmp LEFT JOIN CUSTOMCOLUMNSET ccs on tmp.TEMPLATECODE = ccs.COLUMNSETCODE " +
                "Order by tmp.TEMPLATEGROUPCODE, tmp.SORTORDER";

            return _ClzConnection.Query<TemplateNavItem>(sql);
        }

        public IEnumerable<TemplateNavItem> GetSourceNavTreeItems()
        {
            // The aliases let source templates map onto the same TemplateNavItem type. Fields that
            // are not selected keep their defaults, and the rows are returned in no specified
            // order.
            string sql = "SELECT tmp.SOURCETEMPLATECODE as TEMPLATECODE, tmp.SOURCETEMPLATENAME as TITLE, " +
                " ccs.GRIDCOLUMNS, ccs.COMPOSITECOLUMNS " +
                "FROM SOURCETEMPLATE tmp LEFT JOIN CUSTOMCOLUMNSET ccs on tmp.SOURCETEMPLATECODE = ccs.COLUMNSETCODE; ";

            return _ClzConnection.Query<TemplateNavItem>(sql);
        }

        public IEnumerable<TemplateGroupNavItem> GetNavTreeItemGroups()
        {
            // Joins column sets on TEMPLATEGROUPCODE in the same way that templates join on
            // TEMPLATECODE, with the same level and sort order as GetTemplateGroups.
            string sql = "SELECT tg.ID, tg.TEMPLATEGROUPCODE, tg.GROUPTITLE, tg.SHOW, tg.SORTORDER, " +
                "tg.PARENTGROUPCODE, tg.DEFAULTCOLUMNS,  tg.NAVIGATIONCLASS, tg.GROUPCLASS, tg.IMAGENAME, " +
                "tg.LEVEL, tg.UPDATEDDATE, tg.HELPTEXT, ccs.GRIDCOLUMNS, ccs.COMPOSITECOLUMNS " +
                "FROM TEMPLATEGROUP tg LEFT JOIN CUSTOMCOLUMNSET ccs on tg.TEMPLATEGROUPCODE = ccs.COLUMNSETCODE " +
                "Order by tg.LEVEL, tg.SORTORDER";
            return _ClzConnection.Query<TemplateGroupNavItem>(sql);
        }

        /// <summary>
        /// Combines three kinds of usage for one info type: a fixed subject entry, source templates
        /// and information templates. The result is sorted by title.
        /// </summary>
        public List<InfoTypeUsageModel> GetTemplateList(long infoTypeCode)
        {
            List<InfoTypeUsageModel> rec_static_items = new List<InfoTypeUsageModel>();
            List<InfoTypeUsageModel> source_items = new List<InfoTypeUsageModel>();
            List<InfoTypeUsageModel> template_items = new List<InfoTypeUsageModel>();

            // Picks at most one fixed subject entry from the code. For example, a surname or
            // given-name code adds the entry Subject/Person, and a code that matches no case adds
            // nothing.
            switch (infoTypeCode)
            {
                case Constants.SUBJ_SURNAME_INFOTYPECODE:
                case Constants.SUBJ_GIVENNAME_INFOTYPECODE:
                case Constants.SUBJ_PREFIXNAME_INFOTYPECODE:
                case Constants.SUBJ_SUFFIXNAME_INFOTYPECODE:
                    rec_static_items.Add(new InfoTypeUsageModel() { RecType = "Subject", Title = "Person" });
                    break;
                case Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE:
                case Constants.SUBJ_OWNERNAME_INFOTYPECODE:
                    rec_static_items.Add(new InfoTypeUsageModel() { RecType = "Subject", Title = "Business" });
                    break;
                case Constants.LOC_COUNTRY_INFOTYPECODE:
                case Constants.LOC_PARISH_INFOTYPECODE:
                case Constants.LOC_LOCALITY_INFOTYPECODE:
                case Constants.LOC_TOWNSHIP_INFOTYPECODE:
                case Constants.LOC_2ND_ORDER_INFOTYPECODE:
                case Constants.LOC_1ST_ORDER_INFOTYPECODE:
                case Constants.SUBJ_BUILDINGTYPE_INFOTYPECODE:
                case Constants.SUBJ_CURRENTSTREET_INFOTYPECODE:
                case Constants.SUBJ_FORMERSTREET_INFOTYPECODE:
                    rec_static_items.Add(new InfoTypeUsageModel() { RecType = "Subject", Title = "Real Estate/Building" });
                    break;
                case Constants.SUBJ_SHIPTYPE_INFOTYPECODE:
                case Constants.SUBJ_SHIPREGISTRATION_INFOTYPECODE:
                case Constants.SUBJ_SHIPOWNER_INFOTYPECODE:
                    rec_static_items.Add(new InfoTypeUsageModel() { RecType = "Subject", Title = "Ship/Vessel" });
                    break;
                case Constants.SUBJ_ARTIFACTTYPE_INFOTYPECODE:
                case Constants.SUBJ_ARTIFACTMAKER_INFOTYPECODE:
                case Constants.SUBJ_ARTIFACT_ORIG_OWNER_INFOTYPECODE:
                case Constants.SUBJ_ARTIFACT_CURRENT_OWNER_INFOTYPECODE:
                    rec_static_items.Add(new InfoTypeUsageModel() { RecType = "Subject", Title = "Artifact" });
                    break;
            }
            // get source field usage items
            string sql = "SELECT s.SOURCETEMPLATECODE, s.SOURCETEMPLATENAME AS TITLE " +
                "FROM SOURCETEMPLATE s INNER JOIN SOURCEFIELDDESCRIPTOR d ON s.SOURCETEMPLATECODE = d.SOURCETEMPLATECODE WHERE d.INFOTYPECODE = @IType;";
            // The inner join has no DISTINCT, so a source template that uses the info type in two
            // field descriptors appears twice.
            source_items = _ClzConnection.Query(sql, new { IType = infoTypeCode }).Select(t => new InfoTypeUsageModel()
            { RecType = "Source", Title = t.TITLE }).ToList();
            
            // get template field usage items
            sql = "SELECT t.TEMPLATECODE, t.TITLE FROM TEMPLATE t INNER JOIN INFORMATIONDESCRIPTOR d ON t.TEMPLATECODE = d.TEMPLATECODE WHERE d.INFOTYPECODE = @IType;";
            // Information templates are found through INFORMATIONDESCRIPTOR, and the same
            // duplicate rule applies to them.
            template_items = _ClzConnection.Query(sql, new { IType = infoTypeCode }).Select(t => new InfoTypeUsageModel()
            { RecType = "Information", Title = t.TITLE }).ToList();


            // Prepare and return the Info Type Usage List
            List<InfoTypeUsageModel> t_items = new List<InfoTypeUsageModel>();
            // All three lists are non-null at this point, so each one is added; an empty list
            // simply adds nothing.
            if (rec_static_items != null || rec_static_items.Count > 0)
            {
                t_items.AddRange(rec_static_items);
            }
            if (source_items != null || source_items.Count > 0)
            {
                t_items.AddRange(source_items);
            }
            if (template_items != null || template_items.Count > 0)
            {
                t_items.AddRange(template_items);
            }
            // Sorts across all three kinds by Title, so sources and templates appear mixed
            // together alphabetically.
            return t_items.OrderBy(t => t.Title).ToList();
        }

        /// <summary>
        /// The table name and column definition go straight into the SQL text, so they must already
        /// be valid SQLite syntax.
        /// </summary>
        public void AddColumn(string tableName, string columnDef)
        {
            // example  ALTER TABLE CONTACT ADD COLUMN TEST TEXT
            string sql = $"ALTER TABLE {tableName} ADD COLUMN {columnDef}";
            _ClzConnection.Execute(sql);
            // The logged column name is the first space-separated token, so "TEST TEXT" is logged
            // as TEST.
            string[] parms = columnDef.Split(new char[] { ' ' });
            Fenvalix.Common.LogUtil.Log($"Column {parms[0]} added to table {tableName}", ELogPriority.Information);
        }

        public bool TableExists(string tablename)
        {
            // Reads the table list from the connection's schema collection and filters it with a
            // DataTable filter expression. Doubling the single quotes keeps a name that contains
            // an apostrophe from breaking the filter.
            var t = _ClzConnection.GetSchema("Tables");
            var exists = t.Select($"Name='{tablename?.Replace("'", "''")}' ");
            return exists.Length > 0;
        }

        public bool ColumnExists(string tablename, string columnname)
        {
            var t = _ClzConnection.GetSchema("Columns");
            // Both the column name and the table name must match in the same schema row.
            var exists = t.Select($"Name='{columnname?.Replace("'", "''")}' AND Table='{tablename?.Replace("'", "''")}'");
            return exists.Length > 0;
        }

        public void RenameColumn(string tableName, string oldColumn, string newColumn)
        {
            // sample  ALTER TABLE CONTACT RENAME COLUMN NEWCOLUMN TO TEST
            string sql = $"ALTER TABLE {tableName} RENAME COLUMN {oldColumn} TO {newColumn}";
            // The log entry is written only if Execute returns without throwing.
            _ClzConnection.Execute(sql);
            Fenvalix.Common.LogUtil.Log($"Column {oldColumn} in table {tableName} renamed to {newColumn}", ELogPriority.Information);
        }

        public void DropColumn(string tableName, string column)
        {
            //  Example =>>>(ALTER TABLE table_name DROP COLUMN column_name;)
            string sql = $"ALTER TABLE {tableName} DROP COLUMN {column}";
            _ClzConnection.Execute(sql);
            Fenvalix.Common.LogUtil.Log($"Column {column} dropped from table {tableName}", ELogPriority.Information);

        }

        public void CreateTable(string createTableStr)
        {
            // The script runs before the table name is pulled out of it, so the name parsing
            // cannot affect the statement itself.
            _ClzConnection.Execute(createTableStr);

            //extract table name from datGenScript
            string wip = createTableStr.Replace("CREATE TABLE ", "");
            // For example, "CREATE TABLE IF NOT EXISTS CONTACT (ID INTEGER)" becomes "CONTACT (ID
            // INTEGER)" after both replacements.
            wip = wip.Replace("IF NOT EXISTS ", "");
            // Cuts the text at the first " (", which leaves "CONTACT". If " (" is not found, the
            // whole remaining text is logged.
            if (wip.IndexOf(" (") > 0)
            {
                wip = wip.Substring(0, wip.IndexOf(" ("));
            }
            Fenvalix.Common.LogUtil.Log($"Added table {wip}", ELogPriority.Information);
        }

        public void RenameTable(string oldName, string newName)
        {
            // SQLite or Postgresql - ALTER TABLE table_name RENAME TO new_table_name; ----- sample --> (ALTER TABLE CONTACTS1 RENAME TO CONTACTS2;)
            string sql = $"ALTER TABLE {oldName} RENAME TO {newName};";
            _ClzConnection.Execute(sql);
            Fenvalix.Common.LogUtil.Log($"Named table {oldName} to {newName}", ELogPriority.Information);
        }

        public void DropTable(string tableName)
        {
            // SQLite or Postgresql           Example->> DROP TABLE cities;
            string sql = $"DROP TABLE {tableName};";
            _ClzConnection.Execute(sql);
            Fenvalix.Common.LogUtil.Log($"Dropped table {tableName}.", ELogPriority.Information);
        }

        public void AddIndex(string indexName, string tableName, string columnDefs, bool isUnique)
        {
            // SQLite - CREATE INDEX index_name ON table_name (column_name...);
            // SQLite - CREATE UNIQUE INDEX index_name ON table_name (column1, column2,...);
            string sql;
            // IF NOT EXISTS makes a repeat call with an existing index name do nothing. columnDefs
            // is placed inside the parentheses as given, for example "SURNAME, GIVENNAME".
            if (isUnique)
            {
                sql = $"CREATE UNIQUE INDEX IF NOT EXISTS {indexName} ON {tableName} ({columnDefs});";
            }
            else
            {
                sql = $"CREATE INDEX IF NOT EXISTS {indexName} ON {tableName} ({columnDefs});";
            }
            _ClzConnection.Execute(sql);
            Fenvalix.Common.LogUtil.Log($"Added index ({indexName}) to table {tableName}", ELogPriority.Information);
        }

        public void DropIndex(string indexName)
        {
            // SQLite - DROP INDEX index_name;
            string sql = $"DROP INDEX {indexName};";
            _ClzConnection.Execute(sql);
            Fenvalix.Common.LogUtil.Log($"Dropped index {indexName}", ELogPriority.Information);
        }

    }
}
