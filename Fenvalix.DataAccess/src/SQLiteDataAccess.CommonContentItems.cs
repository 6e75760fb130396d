using System.Collections.Generic;
using System.Linq;
using System.Data;
using Fenvalix.Models;
using Dapper;
using System.ComponentModel.DataAnnotations;
using Fenvalix.Common;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    /// <summary>
    /// Data access class for SQLite
    /// </summary>
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns the shared content of one document. The inner joins drop any entry whose info
        /// type or descriptor code has no matching row. A null documentID compares as SQL NULL,
        /// which matches nothing, so the result is empty.
        /// </summary>
        public IEnumerable<DataContentModel> GetCommonContentItems(long? documentID)
        {
            // Select the data from the db for the specific document table
            string query = @"SELECT dc.CONTENTID as CONTENTID, dc.DOCUMENTID as DOCUMENTID, dc.INFODESCCODE as INFODESCCODE, 
                        dc.INFOTYPECODE as INFOTYPECODE, dc.PRIMARYCLASSIFICATION as PRIMARYCLASSIFICATION, dc.SORTVALUE as SORTVALUE, 
                        dc.VALUE as VALUE, id.ISDETAIL as ISDETAIL, id.INPLACESUMMARY as INPLACESUMMARY, 
                        it.VALUETYPE as VALUETYPE, it.ISPLACETYPE as ISPLACETYPE, it.ISSOURCEDETAIL as ISSOURCEDETAIL, it.ISSOURCEFIELD as ISSOURCEFIELD, 
                        it.SORTABLE as SORTABLE, it.SORTTYPE as SORTTYPE, it.TABLENAMEID as TABLENAMEID
                        FROM DOCUMENTCOMMONCONTENT dc JOIN INFORMATIONTYPE it on dc.INFOTYPECODE = it.INFOTYPECODE
                        JOIN INFORMATIONDESCRIPTOR id on dc.INFODESCCODE = id.INFODESCCODE
                        WHERE dc.DOCUMENTID = @DocID;";

            // Dapper reads the rows into dynamic objects. The projection runs lazily each time the
            // result is enumerated. Integer flag columns map to true when nonzero, so 2 gives true
            // just as 1 does. VALUETYPE and SORTTYPE are cast to their enums without checking that
            // the value is defined.
            return
            _ClzConnection.Query(query, new { DocID = documentID }).Select(t => new DataContentModel()
            {
                CONTENTID = t.CONTENTID,
                RECDOCID = t.DOCUMENTID,
                INFODESCCODE = t.INFODESCCODE,
                INFOTYPECODE = t.INFOTYPECODE,
                PRIMARYCLASSIFICATION = t.PRIMARYCLASSIFICATION,
                SORTVALUE = t.SORTVALUE,
                VALUE = t.VALUE,
                ISDETAIL = !(t.ISDETAIL == 0), // has to be cast as a bool
                VALUETYPE = (EInfoValueType)t.VALUETYPE,
                ISPLACETYPE = !(t.ISPLACETYPE == 0), // has to be cast as a bool
                INPLACESUMMARY = !(t.INPLACESUMMARY == 0), // has to be cast as a bool
                ISSOURCEDETAIL = !(t.ISSOURCEDETAIL == 0), // has to be cast as a bool
                ISSOURCEFIELD = !(t.ISSOURCEFIELD == 0), // has to be cast as a bool
                SORTABLE = !(t.SORTABLE == 0), // has to be cast as a bool
                SORTTYPE = (ESortType)t.SORTTYPE,
                TABLENAMEID = t.TABLENAMEID
            });
        }
    }
}
