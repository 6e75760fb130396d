/*
 * Searches stored document content for autofill suggestions and rewrites values in bulk, all
 * through the shared _ClzConnection. Both search methods use the caller's text directly as a LIKE
 * pattern. They keep only information types with AUTOFILL 1 and TABLENAMEID 0, and turn each row
 * into a list item tagged with the table it came from. The update methods change every row that
 * holds an old value, and each returns the affected-row count from Dapper's Execute. Column names
 * are put into the SQL text, while values are passed as parameters.
 */
using Fenvalix.Common;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Fenvalix.Models;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {


        public List<ListItemContentModel> SearchCommonContent(string searchText)
        {
            // The caller must supply any wildcards in searchText; GROUP BY collapses repeats, so
            // each distinct value appears once per information type.
            string sql = "SELECT dc.CONTENTID as VALUEID, dc.VALUE, DOCUMENTID, dc.INFOTYPECODE, it.LABEL FROM DOCUMENTCOMMONCONTENT dc INNER JOIN INFORMATIONTYPE it ON dc.INFOTYPECODE = it.INFOTYPECODE WHERE it.AUTOFILL = 1 AND it.TABLENAMEID = 0 AND dc.VALUE LIKE @stxt GROUP BY dc.INFOTYPECODE, dc.VALUE;";

            // VALUEID and DOCUMENTID are selected but not copied; every item gets LookupID -99 and
            // a null UseCount.
            var rowCommon = _ClzConnection.Query(sql, new { stxt = searchText }).Select(t => new ListItemContentModel
            {
                LookupID = -99,
                Text = t.VALUE,
                InfoTypeCode = t.INFOTYPECODE,
                InfoTypeLabel = t.LABEL,
                IsLookupTableType = false,
                TableType = EContentListTable.DOCUMENTCOMMONCONTENT,
                UseCount = null

            });

            return rowCommon.ToList();
        }

        public List<ListItemContentModel> SearchDetailsContent(string searchText)
        {
            // Details rows reach their document through SUBJECTDOCUMENTLINK; the filters and
            // grouping match the common-content search.
            string sql = "SELECT dd.CONTENTID as VALUEID, dd.VALUE as VALUE, sdl.DOCUMENTID as DOCUMENTID, dd.INFOTYPECODE, it.LABEL FROM DOCUMENTDETAILSCONTENT dd INNER JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = dd.SUBJECTDOCUMENTID INNER JOIN INFORMATIONTYPE it ON dd.INFOTYPECODE = it.INFOTYPECODE WHERE it.AUTOFILL = 1 AND it.TABLENAMEID = 0 AND dd.VALUE LIKE @stxt GROUP BY dd.INFOTYPECODE, VALUE;";

            var rowDetails = _ClzConnection.Query(sql, new { stxt = searchText }).Select(t => new ListItemContentModel
            {
                LookupID = -99,
                Text = t.VALUE,
                InfoTypeCode = t.INFOTYPECODE,
                InfoTypeLabel = t.LABEL,
                IsLookupTableType = false,
                TableType = EContentListTable.DOCUMENTDETAILSCONTENT,
                UseCount = null

            });

            return rowDetails.ToList();
        }


        public int UpdateDocumentFlexField(string oldValue, string newValue, int num)
        {
            string str;
            // Maps num to a DOCUMENT column: 2 INFORMANT, 3 RECIPIENT, 4 FILEPATH, and any other
            // value, such as 0 or 7, SUBJECT.
            switch (num)
            {
                case 2:
                    str = "INFORMANT";
                    break;
                case 3:
                    str = "RECIPIENT";
                    break;
                case 4:
                    str = "FILEPATH";
                    break;
                default:
                    str = "SUBJECT";
                    break;
            }
            // A column name cannot be a parameter, so it is formatted into the text, and only the
            // four fixed names can reach here.
            string sql = String.Format("UPDATE DOCUMENT SET {0} = @NewValue WHERE {0} = @OldValue", str);
            return _ClzConnection.Execute(sql, new { NewValue = newValue, OldValue = oldValue });
        }

        public int UpdateDocumentPlPartID(long oldValue, long newValue, int admPos)
        {
            // admPos builds the column name, so 2 gives ADM2PLACEPARTID; a position with no such
            // column makes the statement fail.
            string sql = string.Format("UPDATE DOCUMENT SET ADM{0}PLACEPARTID = @NewValue  WHERE ADM{0}PLACEPARTID = @OldValue", admPos.ToString());
            return _ClzConnection.Execute(sql, new { NewValue = newValue, OldValue = oldValue });
        }

        public int UpdateFieldValueInTable(long oldValue, long newValue, string fieldname, string tablename)
        {
            // Both names are quoted, so whatever the caller passes is read as a single identifier
            // and not as SQL.
            string sql = string.Format("UPDATE {0} SET {1} = @NewValue  WHERE {1} = @OldValue", QuoteIdentifier(tablename), QuoteIdentifier(fieldname));
            return _ClzConnection.Execute(sql, new { NewValue = newValue, OldValue = oldValue });
        }

        private static string QuoteIdentifier(string name)
        {
            // Embedded double quotes are doubled, so my"col becomes "my""col".
            return "\"" + (name ?? string.Empty).Replace("\"", "\"\"") + "\"";
        }

        public int UpdateDocCommonContentText(string oldValue, string newValue, long infotypecode, string sortValue)
        {
            // Matching on the information type as well leaves the same text under other types
            // untouched; SORTVALUE is rewritten together with VALUE.
            string sql = "UPDATE DOCUMENTCOMMONCONTENT SET VALUE = @NewValue, SORTVALUE = @sortval WHERE INFOTYPECODE = @IType AND VALUE = @OldValue";
            return _ClzConnection.Execute(sql, new { NewValue = newValue, IType = infotypecode, OldValue = oldValue, sortval = sortValue });
        }

        public int UpdateDocDetailsContentText(string oldValue, string newValue, long infotypecode, string sortValue)
        {
            // Same rule as the common-content update, applied to the details table.
            string sql = "UPDATE DOCUMENTDETAILSCONTENT SET VALUE = @NewValue, SORTVALUE = @sortval  WHERE INFOTYPECODE = @IType AND VALUE = @OldValue";
            return _ClzConnection.Execute(sql, new { NewValue = newValue, IType = infotypecode, OldValue = oldValue, sortval = sortValue });
        }

        public int ClearDocumentCustomColumns()
        {
            // With no WHERE clause, this empties CUSTOMCOLUMNS on every document.
            string sql = "UPDATE DOCUMENT SET CUSTOMCOLUMNS = '';";
            return _ClzConnection.Execute(sql, null);
        }

        public int ClearDocumentCustomColumns(Int64 templateCode)
        {
            // templateCode is a number formatted into the text, so it adds only digits and
            // possibly a minus sign.
            string sql = String.Format("UPDATE DOCUMENT SET CUSTOMCOLUMNS = '' WHERE TEMPLATECODE = {0};", templateCode.ToString());
            return _ClzConnection.Execute(sql, null);
        }

        public int ClearDocumentCustomColumnsByFormatType(int formatType)
        {

            // The correlated EXISTS clears only documents whose template row has this FORMATTYPE;
            // a document with no matching template keeps its columns.
            string sql = "UPDATE DOCUMENT SET CUSTOMCOLUMNS = ''" + " WHERE " +
                "EXISTS (SELECT * FROM TEMPLATE tpl WHERE (DOCUMENT.TEMPLATECODE = tpl.TEMPLATECODE) AND (tpl.FORMATTYPE = " + formatType.ToString() + "));";


            return _ClzConnection.Execute(sql, null);
        }


    }
}
