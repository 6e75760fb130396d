using System.Collections.Generic;
using System.Data;
using System.Linq;
using Devart.Data.SQLite;
using DapperSimple = Dapper.SimpleCRUD;
using Dapper;
using Fenvalix.Common;
using Fenvalix.Models;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Editor Tree Model fxns
        /// <summary>
        /// Get the InformationType, InformationDescriptor and Template for the classfieldtype.
        /// Yields the classfieldtype as a treemodel
        /// Used to populate a classfield class's partial editor
        /// </summary>
        /// <param name="classCode">class of the field, which must be either a subject, reference or meta</param>
        /// <param name="templateCode">current template to associate with the class information type. 
        ///                             If null then there are no  classfields of the incoming classCode</param>
        /// <param name="tablenameID">type of gatherer: Location, Agroup or Reference</param>
        /// <returns></returns>
        public IEnumerable<ListEditorTreeModel> GetClassFieldTypes(long classCode, long? templateCode, int tablenameID)
        {
            // A null template means the class has no class fields, so an empty list is returned
            // rather than null.
            if (templateCode == null)
            {
                return new List<ListEditorTreeModel>();
            }

            // Only descriptors with ISVISIBLE = 1 and info types with AUTOFILL = 1 are returned.
            // The ordering puts non-detail fields before detail fields, then sorts by row
            // (YPOSITION) and then by column (XPOSITION), so the editor lists fields in their
            // layout order.
            var sql = "SELECT it.LABEL, it.TABLENAMEID, it.INFOTYPECODE, t.TEMPLATECODE, d.ISDETAIL, it.ISPLACETYPE, it.ISSOURCEFIELD, it.ISSOURCEDETAIL, d.SUBJECTTYPE, it.ISPUBLIC, it.CLASSCODE, d.ISVISIBLE " +
            "FROM INFORMATIONTYPE AS it " +
            "INNER JOIN INFORMATIONDESCRIPTOR AS d ON it.INFOTYPECODE = d.INFOTYPECODE " +
            "INNER JOIN TEMPLATE AS t ON t.TEMPLATECODE = d.TEMPLATECODE " +
            "WHERE it.AUTOFILL = 1 AND it.TABLENAMEID = @tableID AND t.TEMPLATECODE = @TmplCode AND it.CLASSCODE = @CCode " +
            "AND d.ISVISIBLE = 1 " +
            "ORDER BY d.ISDETAIL, d.YPOSITION, d.XPOSITION; "; 

            // The result is deferred: the query runs only when the caller enumerates it, and it
            // runs again on each enumeration.
            return _ClzConnection.Query(sql, new { tableID = tablenameID, TmplCode = templateCode, CCode = classCode }).Select(t => new ListEditorTreeModel
            {
                InfoTypeCode = t.INFOTYPECODE,                                  // load for ESpecial processing (for subjects)
                Text = t.LABEL,
                ListTableType = ConvertTableNameID((long)t.INFOTYPECODE, (long)t.TABLENAMEID, (int)t.ISSOURCEFIELD, (int)t.ISDETAIL),
                                                                                // pre-load before grabbing InfoType in service
                ClassTypeCode = t.CLASSCODE                                     // stored on the ListEditorTreeModel which represents a class field
            });
        }
        #endregion


        #region List Values Lookup

        /// <summary>
        /// Return a LISTVALUELOOKUP object through a query of a ListValueId
        /// Note, Dapper.SimpleCRUD needs the column names parameter columnnames in Snake case with an Underscore "_"
        /// </summary>
        /// <param name="listvalueID">the guid id of the constant value</param>
        /// <returns></returns>
        public LISTVALUELOOKUP GetListValueByID(long listvalueID)
        {
            var qresult = _ClzConnection.GetList<LISTVALUELOOKUP>("where LISTVALUEID = @LVID", new { LVID = listvalueID });
            // First throws when no row has this id, so callers must pass an id that exists.
            return qresult.First();
        }


        public LISTVALUELOOKUP GetListValueByValueandTypeCode(string listvalue, long infoTypeCode)
        {
            var qresult = _ClzConnection.GetList<LISTVALUELOOKUP>
                        ("where VALUE = @Val and INFOTYPECODE = @ITCode", new { Val = listvalue, ITCode = infoTypeCode });
            // FirstOrDefault returns null when the value is not defined for this information type.
            return qresult.FirstOrDefault();                                                    // value is unique (to the SQLite uniquens constraint)
        }

        public IEnumerable<IndexedNameListItem> GetIndexedListValues(long infoTypeCode)
        {
            // Codes of zero or below get null instead of an empty list, so callers must check for
            // null.
            if (infoTypeCode > 0)
            {
                // GROUP BY VALUE folds duplicate texts into one entry and keeps the lowest
                // LISTVALUEID. For example, if "Farmer" is stored under ids 7 and 12, it appears
                // once, with id 7.
                var sql = "SELECT MIN(LISTVALUEID) as VALUEID, VALUE FROM LISTVALUELOOKUP WHERE INFOTYPECODE = @IType GROUP By VALUE ORDER By VALUE;";

                return _ClzConnection.Query(sql, new { IType = infoTypeCode }).Select(t => new IndexedNameListItem
                {
                    ID = t.VALUEID,
                    Name = t.VALUE
                });
            }
            return null;
        }

        /// <summary>
        /// Get the value from a text value and infotype code for a listvalue lookup 
        /// </summary>
        /// <param name="value"></param>
        /// <param name="infoTypeCode"></param>
        /// <returns></returns>
        public IList<ListItemContentModel> GetListValuesFromText(string value, long infoTypeCode)
        {
            INFORMATIONTYPE InfoType;
            // Codes of zero or below return null before the information type is looked up.
            if (infoTypeCode > 0)
            {
                // The information type is read once, before the query, and its labels and priority
                // are copied onto every item.
                InfoType = GetInformationTypeByCode(infoTypeCode);

                // Unlike GetIndexedListValues, this query does not group, so every row whose text
                // matches exactly is returned, including duplicates.
                var sql = "SELECT l.LISTVALUEID as VALUEID, l.VALUE, l.INFOTYPECODE FROM LISTVALUELOOKUP l WHERE l.INFOTYPECODE = @IType AND VALUE = @vtext;";

                // ToList runs the query here, while InfoType is in scope, instead of deferring it
                // to the caller.
                return _ClzConnection.Query(sql, new { IType = infoTypeCode, vtext = value })
                    .Select(t => new ListItemContentModel
                    {
                        LookupID = t.VALUEID,
                        Text = t.VALUE,
                        InfoTypeCode = infoTypeCode,
                        InfoTypeLabel = InfoType.LABEL ?? "",
                        ReportingLabel = InfoType.REPORTINGLABEL ?? "",
                        ReportingPriority = InfoType.REPORTINGPRIORITY,
                        IsLookupTableType = true,
                        TableType = EContentListTable.LISTVALUELOOKUP,
                        UseCount = null // this is intended!
                    }).ToList();


            }
            return null;
        }

        #endregion

    }
}
