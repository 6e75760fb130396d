/*
 * Loads the document rows matching one template code and maps each into a list item.
 */
using Fenvalix.Models;

using System;

using System.Collections.Generic;

using System.Data;


using System.Dynamic;

using System.Linq;

using System.Windows;


using Fenvalix.Common;
using Dapper;


using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region LORVOVOFenvalix

        public List<Fenvalix.Common.DocListItemModel> GetDocumentIDListForTemplateCode(Int64 templateCode)
        {
            string sSQL = string.Empty;

            // The numeric code is written into the SQL text rather than passed as a parameter.
            sSQL = string.Format(@"SELECT DOCUMENT.*  FROM DOCUMENT WHERE DOCUMENT.TEMPLATECODE = {0}; ", templateCode.ToString());

            // ID and DOCUMENTID both take the row's DOCUMENTID; no match yields an empty list.
            return _ClzConnection.Query(sSQL).Select(t => new Fenvalix.Common.DocListItemModel() { ID = t.DOCUMENTID, DOCUMENTID = t.DOCUMENTID, UpdatedDateStr = DateTimeUtils.DateTimeString(t.UPDATEDDATE),CREATEDDATE= t.CREATEDDATE, UPDATEDDATE=t.UPDATEDDATE}).ToList();
        }

        #endregion  LORVOVOFenvalix



    }
}
