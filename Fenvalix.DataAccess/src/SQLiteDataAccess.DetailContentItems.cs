/*
 * Loads every content row of one subject document from SQLite, joining each row to its information
 * descriptor and information type, and turns the combined rows into DataContentModel objects. It
 * runs Dapper's dynamic Query on the shared _ClzConnection connection of the partial data-access
 * class.
 */
using System.Collections.Generic;
using System.Linq;
using Devart.Data.SQLite;
using Dapper;
using Fenvalix.Models;
using Fenvalix.Common;
using System.Windows;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Doc Details Content data

        /// <summary>
        /// Returns records from the DOCUMENTDETAILSCONTENT table, using a Query
        /// </summary>
        public IEnumerable<DataContentModel> GetDetailContentItems(long subjdocID)
        {
            // Because both joins are inner joins, a content row is dropped when its descriptor or
            // that descriptor's type is missing. The document id is bound as the @SubjDocID
            // parameter by Dapper.
            string queryString = "SELECT dc.CONTENTID as CONTENTID, dc.SUBJECTDOCUMENTID as SUBJECTDOCUMENTID, dc.INFODESCCODE as INFODESCCODE, dc.INFOTYPECODE as INFOTYPECODE, dc.PRIMARYCLASSIFICATION as PRIMARYCLASSIFICATION, dc.SORTVALUE as SORTVALUE, dc.VALUE as VALUE, id.ISDETAIL as ISDETAIL, id.INPLACESUMMARY as INPLACESUMMARY, id.ROLECODE as ROLECODE, it.VALUETYPE as VALUETYPE, it.ISPLACETYPE as ISPLACETYPE, it.ISSOURCEDETAIL as ISSOURCEDETAIL, it.ISSOURCEFIELD as ISSOURCEFIELD, it.SORTABLE as SORTABLE, it.SORTTYPE as SORTTYPE, it.TABLENAMEID as TABLENAMEID, id.SUBJECTTYPE as SUBJECTTYPE " +
                                 " FROM DOCUMENTDETAILSCONTENT dc JOIN INFORMATIONDESCRIPTOR id on dc.INFODESCCODE = id.INFODESCCODE JOIN INFORMATIONTYPE it on id.INFOTYPECODE = it.INFOTYPECODE WHERE dc.SUBJECTDOCUMENTID = @SubjDocID;";

            // Integer flag columns map to bools, where 0 is false and any other value is true, so
            // a SORTABLE of 2 gives true. VALUETYPE and SORTTYPE are cast straight to their enums.
            // SUBJECTDOCUMENTID goes into RECDOCID.
            var output = _ClzConnection.Query(queryString, new { SubjDocID = subjdocID }).Select(t => new DataContentModel()
            {
            CONTENTID = t.CONTENTID,
            RECDOCID = t.SUBJECTDOCUMENTID,
            INFODESCCODE = t.INFODESCCODE,
            INFOTYPECODE = t.INFOTYPECODE,
            PRIMARYCLASSIFICATION = t.PRIMARYCLASSIFICATION,
            SORTVALUE = t.SORTVALUE,
            VALUE = t.VALUE,
            ISDETAIL = (t.ISDETAIL == 0 ? false : true),
            VALUETYPE = (EInfoValueType)t.VALUETYPE,
            ISPLACETYPE = (t.ISPLACETYPE == 0 ? false : true),
            INPLACESUMMARY = (t.INPLACESUMMARY == 0 ? false : true),
            ISSOURCEDETAIL = (t.ISSOURCEDETAIL == 0 ? false : true),
            ISSOURCEFIELD = (t.ISSOURCEFIELD == 0 ? false : true),
            SORTABLE = (t.SORTABLE == 0 ? false : true),
            SORTTYPE = (ESortType)t.SORTTYPE,
            TABLENAMEID = t.TABLENAMEID,
            ROLECODE = t.ROLECODE,
            SUBJECTTYPE = t.SUBJECTTYPE
           });
            // The Select projection is deferred, so new model objects are built each time the
            // caller enumerates the result.
            return output;
        }
        #endregion
    }
}
