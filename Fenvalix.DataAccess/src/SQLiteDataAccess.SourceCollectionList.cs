/*
 * Reads distinct, non-empty collection names from the SOURCE table, each paired with a source ID
 * and sorted by name, and builds display titles that put a page or collection prefix before short
 * site titles.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public IEnumerable<IndexedNameListItem> GetSourceCollectionList()
        {
            // SQLite allows the non-aggregated SOURCEID with GROUP BY, so each collection's ID
            // comes from one arbitrary row in its group.
            var sql = "SELECT SOURCEID as SrcId, COLLECTIONNAME as COLLECTIONNAME FROM SOURCE WHERE COLLECTIONNAME IS NOT NULL AND COLLECTIONNAME <> '' GROUP BY COLLECTIONNAME ORDER BY COLLECTIONNAME;";
            return _ClzConnection.Query(sql).Select(t => new IndexedNameListItem() { ID = (long)t.SrcId, Name = (string)t.COLLECTIONNAME });
        }

        private string GetWebTitle(string siteTitle, string pageTitle, string collection)
        {
            var str = new StringBuilder();
            // Site titles of 50 or more characters are returned alone.
            if (siteTitle.Length < 50)
            {
                str.Append(pageTitle);
                if (str.Length == 0)
                {
                    str.Append(collection);
                }
                // The separator is added only when a prefix exists, so empty page and collection
                // values give just the site title.
                if (str.Length > 0)
                {
                    str.Append(",  ");
                }
            }
            str.Append(siteTitle);

            return str.ToString();
        }
    }
}
