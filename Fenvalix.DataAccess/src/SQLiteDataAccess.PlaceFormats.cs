using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Place Info Type Linking

        /// <summary>
        ///  this function is used to help determine which Information Type Labels are available to a placeFormatCode
        ///  returns the PLACEFORMATINFOTYPELINK records linking the InfoType Label Code to the PlaceFormatCode given
        /// </summary>
        /// <param name="placeFormatCode"></param>
        /// <returns></returns>
        public IEnumerable<object> GetPlaceTypeLinks(long placeFormatCode)
        {
            string sql = $"SELECT ptl.LINKID as lkID, ptl.PLACEFORMATCODE as fCode, ptl.INFOTYPECODE as itID, ptl.LEVEL as level, ptl.PRIORITY as priority, "
                         + "ptl.SORTORDER as sortorder, ptl.UPDATEDDATE as uDate, itype.LABEL as label "
                         + "FROM PLACEFORMATINFOTYPELINK ptl JOIN INFORMATIONTYPE itype on ptl.INFOTYPECODE = itype.INFOTYPECODE "
                         + "WHERE ptl.PLACEFORMATCODE = @PFC ORDER BY ptl.LEVEL, ptl.PRIORITY;";
            // Rows come back as dynamic objects carrying the aliased column names (lkID, fCode,
            // itID, label, ...), so callers must read those aliases, ordered by LEVEL then
            // PRIORITY.
            return _ClzConnection.Query(sql, new
            {
                PFC = placeFormatCode
            });
        }

        public PLACEFORMATINFOTYPELINK GetPlaceTypeLinkByCodes(long placeFormatCode, long infoTypeCode)
        {
            // FirstOrDefault returns null when no link exists for this pair, and picks an
            // arbitrary one if duplicates exist.
            return _ClzConnection.GetList<PLACEFORMATINFOTYPELINK>("where PLACEFORMATCODE = @PFCode and INFOTYPECODE = @ITCode ",
                                new { PFCode = placeFormatCode, ITCode = infoTypeCode }).FirstOrDefault();
        }

        public PLACEFORMATLOOKUP GetPlaceFormatByCode(long placeFormatCode)
        {
            // First throws when the format code has no row, unlike the link lookup above, which
            // returns null.
            return _ClzConnection.GetList<PLACEFORMATLOOKUP>("where PLACEFORMATCODE = @PFCode ",
                                new { PFCode = placeFormatCode }).First();
        }

        public void DeletePlaceTypeLinkByCodes(long placeFormatCode, long infoTypeCode)
        {
            // Deletes every link row for the pair, so duplicates are all removed; no match is not
            // an error.
            _ClzConnection.DeleteList<PLACEFORMATINFOTYPELINK>("where PLACEFORMATCODE = @PFCode and INFOTYPECODE = @ITCode ",
                        new { PFCode = placeFormatCode, ITCode = infoTypeCode });
        }

        public void DeletePlaceFormatByCode(long placeFormatCode)
        {
            // Only the format row is removed here; its PLACEFORMATINFOTYPELINK rows are handled
            // separately.
            _ClzConnection.DeleteList<PLACEFORMATLOOKUP>("where PLACEFORMATCODE = @PFC ", new { PFC = placeFormatCode });
        }

        #endregion Place Info Type Linking

        #region PPID aware Place Name functions

        /// <summary>
        /// this function is used to find Place Names that are of a certain infoType code and organize it so that the
        /// lowest PPID PlaceName is used - to obtain the lookup Code Value
        /// </summary>
        /// <param name="infoTypeCode"></param>
        /// <returns>a list of IndexedNameListItem which has the ID as the PPID Code and Name as the PlaceName</returns>
        public IEnumerable<IndexedNameListItem> GetIndexedPlaceNames(long infoTypeCode)
        {
            if (infoTypeCode > 0)
            {
                // Grouping by PLACENAME collapses duplicate names of one type to a single row,
                // keeping the lowest PLACEPARTID as the lookup code for that name.
                string sql = $"SELECT MIN(PLACEPARTID) as PPID, PLACENAME FROM PLACEPART WHERE INFOTYPECODE = @IType GROUP By PLACENAME ORDER By PLACENAME;";
                // The result is lazy, so the query runs each time the sequence is enumerated, not
                // when this method returns.
                return _ClzConnection.Query(sql, new { IType = infoTypeCode })
                                .Select(t => new IndexedNameListItem
                                {
                                    ID = t.PPID,
                                    Name = t.PLACENAME
                                });
            }

            // A zero or negative infoTypeCode returns null rather than an empty list, so callers
            // must check for null before enumerating.
            return null;
        }

        /// <summary>
        /// this function is used to find Place Name with the infoType Code, and could return any one of those items with that name- 
        /// if there are more than one with the 'value' text
        /// it returns a 'ListItemContentModel' item - because that is the desired format for the screen drop down lists
        /// - so we just get those records from PLACEPART based upon the class required.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="infoTypeCode"></param>
        /// <returns></returns>
        public IList<ListItemContentModel> GetPlacePartsFromText(string value, long infoTypeCode)
        {
            INFORMATIONTYPE InfoType;
            if (infoTypeCode > 0)
            {
                // The type is read once so every returned item shares its labels; the lambda
                // dereferences it, so a code with no INFORMATIONTYPE row will fail when any
                // PLACEPART row matches.
                InfoType = GetInformationTypeByCode(infoTypeCode);
                string sql = $"SELECT PLACEPARTID as VALUEID, PLACENAME as VALUE, INFOTYPECODE FROM PLACEPART WHERE INFOTYPECODE = @IType "
                                + " AND PLACENAME = @pName;";
                // Several PLACEPART rows can share a name and type, so this can return more than
                // one item; ToList runs the query before the method returns.
                return _ClzConnection.Query(sql, new { IType = infoTypeCode, pName = value })
                                .Select(t => new ListItemContentModel
                                {
                                    LookupID = t.VALUEID,
                                    Text = t.VALUE,
                                    InfoTypeCode = infoTypeCode,
                                    InfoTypeLabel = InfoType.LABEL ?? "",
                                    ReportingLabel = InfoType.REPORTINGLABEL ?? "",
                                    ReportingPriority = InfoType.REPORTINGPRIORITY,
                                    IsLookupTableType = true,
                                    TableType = EContentListTable.PLACEPART,
                                    UseCount = null
                                }).ToList();
            }

            // As with GetIndexedPlaceNames, an infoTypeCode of zero or below gives null, not an
            // empty list.
            return null;
        }

        public PLACEPART GetPlacePartWithCode(string placename, long infoTypeCode)
        {
            // Returns null when no part has this name and type; with duplicates, any one of them
            // may come back.
            return _ClzConnection.GetList<PLACEPART>("where PLACENAME = @PName and INFOTYPECODE = @ITCode",
                                new { PName = placename, ITCode = infoTypeCode }).FirstOrDefault();
        }

        #endregion PPID Name functions

        #region UI ComboBox Parts

        public IEnumerable<ListEditorTreeModel> GetPlaceInfoTypes()
        {
            string sql = $"SELECT INFOTYPECODE, LABEL, TABLENAMEID FROM INFORMATIONTYPE WHERE (ISPLACETYPE = 1 AND (TABLENAMEID = 1 OR TABLENAMEID = 2)) ORDER BY LABEL;";
            // Rows with TABLENAMEID 1 map to OrganizationType and every other returned row maps to
            // PlacePart; the WHERE clause limits rows to 1 or 2, so a new table id here would need
            // its own branch.
            return _ClzConnection.Query(sql)
                            .Select(t => new ListEditorTreeModel
                            {
                                InfoTypeCode = t.INFOTYPECODE,
                                Text = t.LABEL,
                                ListTableType = (t.TABLENAMEID == 1 ? EContentListTable.LISTVALUELOOKUP : EContentListTable.PLACEPART)
                            });
        }

        #endregion UI ComboBox Parts
    }
}
