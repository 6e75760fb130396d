/*
 * Reads the field content stored for one source and turns each row into a DataContentModel, using
 * the connection this partial class shares with its other parts. The query joins each content row
 * to its information type and field descriptor, and the mapping renames columns and converts
 * integer flags and codes into booleans and enums.
 */
using Fenvalix.Common;
using Dapper;
using Microsoft.CSharp.RuntimeBinder;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
		#region GET
	
		public IEnumerable<DataContentModel> GetSourceContentItems(long sourceID)
		{
			// Both joins are inner joins, so a content row whose type or descriptor code has no
			// match is left out of the result.
			string sql = "SELECT sc.FIELDID as FIELDID, sc.SOURCEID as SOURCEID, sc.FIELDDESCCODE as FIELDDESCCODE, sc.INFOTYPECODE as INFOTYPECODE, sc.SORTVALUE as SORTVALUE, sc.FIELDVALUE as FIELDVALUE, " +
				"it.VALUETYPE as VALUETYPE, id.CONTROLWIDTH as CONTROLWIDTH, id.LABELWIDTH as LABELWIDTH, id.ISVISIBLE as ISVISIBLE, id.ISREQUIRED as ISREQUIRED, it.ISPLACETYPE as ISPLACETYPE, " +
				"it.ISSOURCEDETAIL as ISSOURCEDETAIL, it.ISSOURCEFIELD as ISSOURCEFIELD, it.SORTTYPE as SORTTYPE, it.TABLENAMEID as TABLENAMEID, it.SORTABLE as SORTABLE " +
				"FROM SOURCEFIELDCONTENT sc " +
				"JOIN INFORMATIONTYPE it on sc.INFOTYPECODE = it.INFOTYPECODE " +
				"JOIN SOURCEFIELDDESCRIPTOR id on sc.FIELDDESCCODE = id.FIELDDESCCODE " +
				"WHERE sc.SOURCEID = @SrcID;";

			// The untyped Query yields dynamic rows, so a wrong column name fails only when the
			// mapping reads that member at run time.
			var data = _ClzConnection.Query(sql, new { SrcID = sourceID });
			// The mapping sets PRIMARYCLASSIFICATION to 0 on every row, and any nonzero flag
			// becomes true, so 2 maps to true just as 1 does.
			return data.Select(t => new DataContentModel
            {
                CONTENTID = t.FIELDID,
                RECDOCID = t.SOURCEID,
                INFODESCCODE = t.FIELDDESCCODE,
                INFOTYPECODE = t.INFOTYPECODE,
                PRIMARYCLASSIFICATION = 0,
                SORTVALUE = t.SORTVALUE,
                VALUE = t.FIELDVALUE,
				VALUETYPE = (EInfoValueType)t.VALUETYPE,
				ISPLACETYPE = t.ISPLACETYPE == 0 ? false : true,
				ISSOURCEDETAIL = t.ISSOURCEDETAIL == 0 ? false : true,
				ISSOURCEFIELD = t.ISSOURCEFIELD == 0 ? false : true,
				SORTABLE = t.SORTABLE == 0 ? false : true,
				SORTTYPE = (ESortType)t.SORTTYPE,
				TABLENAMEID = t.TABLENAMEID,
			});
		}

        #endregion
    }
}
