/*
 * Reads and deletes rows of the template descriptor, information type and information class tables
 * through _ClzConnection, and maps some results into list and tree models. Most methods pass
 * either a SQL condition or a full SELECT, plus an anonymous parameter object, to the connection's
 * GetList, DeleteList or Query methods. GetClassFieldTypes is the only caller of the private
 * ConvertTableNameID shown here. That method turns each information type's table-name ID,
 * source-field flag and type code into an EContentListTable value. These methods keep no state of
 * their own apart from that connection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

using System.Timers;

using Devart.Data.SQLite;
using Dapper;

using Microsoft.Win32;
using Fenvalix.Common;
using System.Collections.ObjectModel;
using System.Data.SqlClient;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        public void DeleteInfoDescByCode(long infodesccode)
        {
            _ClzConnection.DeleteList<INFORMATIONDESCRIPTOR>(@"where INFODESCCODE = @IDCode", new { IDCode = infodesccode });
        }

        /// <summary>
        /// Returns the descriptors of one template, one detail flag and one page. Visible rows come
        /// first, then rows are ordered top to bottom by YPOSITION and left to right by XPOSITION,
        /// so callers get them in layout order.
        /// </summary>
        public IEnumerable<INFORMATIONDESCRIPTOR> GetPageInfoDesc(long templateCode, short isdetail, int page)
        {
            return _ClzConnection.GetList<INFORMATIONDESCRIPTOR>(@"where TEMPLATECODE = @TC and ISDETAIL = @IsD and PAGE = @PG order by PAGE ASC, ISVISIBLE DESC, YPOSITION ASC, XPOSITION ASC ", new { TC = templateCode, IsD = isdetail, PG = page });
        }

        /// <summary>
        /// The detail flag, page and ALLPAGES values are fixed in the condition, so only detail
        /// descriptors stored on page 0 and marked for all pages are returned, in the same layout
        /// order as GetPageInfoDesc.
        /// </summary>
        public IEnumerable<INFORMATIONDESCRIPTOR> GetRepeatInfoDescs(long templateCode)
        {
            var infoDescs = _ClzConnection.GetList<INFORMATIONDESCRIPTOR>(@"where TEMPLATECODE = @TC and ISDETAIL = 1 and PAGE = 0 and ALLPAGES = 1 order by PAGE ASC, ISVISIBLE DESC, YPOSITION ASC, XPOSITION ASC ", new { TC = templateCode });

            return infoDescs;
        }

        /// <summary>
        /// Each flag selects one filter. itNone returns every information type, and each of the
        /// other three flags keeps only rows where its matching column equals 1. All branches are
        /// sorted by LABEL and project INFOTYPECODE and LABEL into ID and Name.
        /// </summary>
        public ObservableCollection<IndexedNameListItem> GetIndexedInfoTypes(EInfoTypeFlag itFlag)
        {
            if (itFlag == EInfoTypeFlag.itNone)
            {
                string sql = @"SELECT INFOTYPECODE, LABEL FROM INFORMATIONTYPE ORDER BY LABEL";

                // ToList runs the query before the rows are wrapped in the ObservableCollection,
                // so the collection holds a fixed snapshot.
                var result = _ClzConnection.Query<INFORMATIONTYPE>(sql).Select(
                    t => new IndexedNameListItem()
                    {
                        ID = t.INFOTYPECODE,
                        Name = t.LABEL
                    }).ToList();

                return new ObservableCollection<IndexedNameListItem>(result);
            }
            else if (itFlag == EInfoTypeFlag.itPlacePart)
            {
                string sql = @"SELECT INFOTYPECODE, LABEL FROM INFORMATIONTYPE WHERE ISPLACETYPE = @IsPT ORDER BY LABEL";

                var result = _ClzConnection.Query<INFORMATIONTYPE>(sql, new { IsPT = 1 }).Select(
                    t => new IndexedNameListItem()
                    {
                        ID = t.INFOTYPECODE,
                        Name = t.LABEL
                    }).ToList();

                return new ObservableCollection<IndexedNameListItem>(result);
            }
            else if (itFlag == EInfoTypeFlag.itSourceDetail)
            {
                string sql = @"SELECT INFOTYPECODE, LABEL FROM INFORMATIONTYPE WHERE ISSOURCEDETAIL = @IsSD ORDER BY LABEL";

                var result = _ClzConnection.Query<INFORMATIONTYPE>(sql, new { IsSD = 1 }).Select(
                    t => new IndexedNameListItem()
                    {
                        ID = t.INFOTYPECODE,
                        Name = t.LABEL
                    }).ToList();

                return new ObservableCollection<IndexedNameListItem>(result);
            }
            else if (itFlag == EInfoTypeFlag.itSourceField)
            {
                string sql = @"SELECT INFOTYPECODE, LABEL FROM INFORMATIONTYPE WHERE ISSOURCEFIELD = @IsSF ORDER BY LABEL";

                var result = _ClzConnection.Query<INFORMATIONTYPE>(sql, new { IsSF = 1 }).Select(
                    t => new IndexedNameListItem()
                    {
                        ID = t.INFOTYPECODE,
                        Name = t.LABEL
                    }).ToList();

                return new ObservableCollection<IndexedNameListItem>(result);
            }

            // Any flag value not handled above gives an empty collection rather than an exception.
            return new ObservableCollection<IndexedNameListItem>();
        }

        /// <summary>
        /// The LEFT JOINs keep a descriptor even when it has no matching information type or C3
        /// data field. In that case VALUETYPE or C3FIELDNAME comes back null. The column aliases
        /// must match CommonFieldModel property names for Query to fill them.
        /// </summary>
        public IEnumerable<CommonFieldModel> GetTemplateV3FieldsInfoDescriptors(long templateCode)
        {
            string sql = @"SELECT IDESC.INFODESCCODE as INFODESCCODE, IDESC.INFOTYPECODE as INFOTYPECODE, IDESC.C3FIELDID as C3FIELDID, IDESC.ISDETAIL as ISDETAIL, IDESC.PRESETVALUE as PRESETVALUE, ITYPE.VALUETYPE as VALUETYPE, C3DF.COLUMNNAME as C3FIELDNAME, IDESC.SUBJECTTYPE as SUBJECTTYPE FROM INFORMATIONDESCRIPTOR IDESC LEFT JOIN INFORMATIONTYPE ITYPE ON IDESC.INFOTYPECODE = ITYPE.INFOTYPECODE LEFT JOIN C3DATAFIELD C3DF ON IDESC.C3FIELDID = C3DF.ID " +
                "WHERE IDESC.TEMPLATECODE = @TCODE; ";

            var result = _ClzConnection.Query<CommonFieldModel>(sql, new { TCODE = templateCode });

            return result;
        }

        /// <summary>
        /// Works like GetTemplateV3FieldsInfoDescriptors, but reads source field descriptors,
        /// filters on SOURCETEMPLATECODE, and also brings SORTABLE and SORTTYPE from the
        /// information type. The aliases must match CiteFieldModel properties.
        /// </summary>
        public IEnumerable<CiteFieldModel> GetTemplateV3CiteFieldDescriptors(long templateCode)
        {
            string sql = @"SELECT SFDESC.FIELDDESCCODE as FIELDDESCCODE, SFDESC.INFOTYPECODE as INFOTYPECODE, SFDESC.C3FIELDID as C3FIELDID, ITYPE.VALUETYPE as VALUETYPE, C3DF.COLUMNNAME as SRCFLDNAME, ITYPE.SORTABLE as SORTABLE, ITYPE.SORTTYPE as SORTTYPE FROM SOURCEFIELDDESCRIPTOR SFDESC LEFT JOIN INFORMATIONTYPE ITYPE ON SFDESC.INFOTYPECODE = ITYPE.INFOTYPECODE LEFT JOIN C3DATAFIELD C3DF ON SFDESC.C3FIELDID = C3DF.ID " +
                "WHERE SFDESC.SOURCETEMPLATECODE = @TCODE; ";

            var result = _ClzConnection.Query<CiteFieldModel>(sql, new { TCODE = templateCode });

            return result;
        }

        /// <summary>
        /// When several rows share the code, only the first one returned is used.
        /// </summary>
        public INFORMATIONTYPE GetInformationTypeByCode(long infotypecode)
        {
            var itypes = _ClzConnection.GetList<INFORMATIONTYPE>(@"where INFOTYPECODE = @ITC", new { ITC = infotypecode });

            if (itypes != null && itypes.Count() > 0)
            {
                return itypes.First();
            }
            else
            {// return a dummy object
                return new INFORMATIONTYPE();
            }
        }

        public void DeleteInformationTypeByCode(long infotypecode)
        {
            _ClzConnection.DeleteList<INFORMATIONTYPE>(@"where INFOTYPECODE = @ITC", new { ITC = infotypecode });
        }

        /// <summary>
        /// Unlike GetInformationTypeByCode, there is no empty check here: a code with no row makes
        /// First throw InvalidOperationException.
        /// </summary>
        public INFOCLASSLOOKUP GetInformationClassByCode(long infoclasscode)
        {
            var iclasses = _ClzConnection.GetList<INFOCLASSLOOKUP>(@"where CLASSCODE = @CCode", new { CCode = infoclasscode });
            INFOCLASSLOOKUP iclass = iclasses.First();

            return iclass;
        }
        /// <summary>
        /// The string passed to GetList holds only an ORDER BY clause, so every class row is
        /// returned, sorted by SORTORDER.
        /// </summary>
        public IEnumerable<INFOCLASSLOOKUP> GetClassLookups()
        {
            var iclasses = _ClzConnection.GetList<INFOCLASSLOOKUP>("ORDER BY SORTORDER");

            return iclasses;
        }

        public void DeleteInformationClassByCode(long infoclasscode)
        {
            _ClzConnection.DeleteList<INFOCLASSLOOKUP>(@"where CLASSCODE = @CCode", new { CCode = infoclasscode });
        }

        public IEnumerable<INFORMATIONTYPE> GetInfoTypesSorted()
        {
            // Every information type is returned, grouped by CLASSCODE and ordered by SORTORDER
            // within each class.
            var itypes = _ClzConnection.GetList<INFORMATIONTYPE>("ORDER BY CLASSCODE, SORTORDER");

            return itypes;
        }

        /// <summary>
        /// Maps a table-name ID to the list table to use. For PRESETVALUES and SOURCETYPE the
        /// answer also depends on the type code, the source-field flag and the detail flag; every
        /// other handled ID maps one to one.
        /// </summary>
        private EContentListTable ConvertTableNameID(long infoTypeCode, long tablenameID, int isSourceField, int isDetail)
        {
            switch ((EValueLookupTable)tablenameID)
            {
                case EValueLookupTable.PRESETVALUES:
                    {
                        // Source fields are decided by type code alone. The six party types give
                        // PARTY, the superior organization type gives SUPERIORORGANIZATION, and
                        // any other code falls out of the inner switch to WORK.
                        if (isSourceField == 1)
                        {
                            switch (infoTypeCode)
                            {
                                case (long)EInfoType.DOC_AGREEDINGPARTY:
                                case (long)EInfoType.DOC_REQPARTY:
                                case (long)EInfoType.DOC_ACCPARTY:
                                case (long)EInfoType.LEG_MEMBEROFPANEL:
                                case (long)EInfoType.CASE_PARTY:
                                case (long)EInfoType.LEG_SUBCORPARTEAM:
                                    {
                                        return EContentListTable.PARTY;
                                    }
                                case (long)EInfoType.ORG_SUPERIORORGANIZATION:
                                    {
                                        return EContentListTable.SUPERIORORGANIZATION;
                                    }
                                default:
                                    {
                                        break;
                                    }
                            }
                            return EContentListTable.WORK;
                        }

                        // The three named-person types are checked before isDetail, so they give
                        // NAMEDPERSON whatever the detail value is.
                        if (infoTypeCode == (long)EInfoType.LEG_SUBMITTEDBY ||
                            infoTypeCode == (long)EInfoType.LEG_NAMEOFFILE ||
                            infoTypeCode == (long)EInfoType.LEG_NAMEOFPLAINTIFF)
                        {
                            return EContentListTable.NAMEDPERSON;
                        }
                        else if (isDetail >= 0)
                        {
                            // isDetail 0 gives PRESETVALUE_FOR_ALLPAGES and any positive value
                            // gives PRESETVALUE_BY_PAGE. A negative value skips this block and
                            // yields Unknown; for example GetClassFieldTypes passes -1, so a
                            // non-source preset type that is not a named-person type comes back
                            // Unknown.
                            if (isDetail == 0)
                            {
                                return EContentListTable.PRESETVALUE_FOR_ALLPAGES;
                            }
                            else
                            {
                                return EContentListTable.PRESETVALUE_BY_PAGE;
                            }
                        }
                        return EContentListTable.Unknown;
                    }
                case EValueLookupTable.SOURCETYPE:
                    {
                        // Only CASE_PARTY and LEG_MEMBEROFPANEL map to PARTY here; every other
                        // type code using this table gives ORGANIZATION.
                        if (infoTypeCode == (long)EInfoType.CASE_PARTY ||
                            infoTypeCode == (long)EInfoType.LEG_MEMBEROFPANEL)
                        {
                            return EContentListTable.PARTY;
                        }
                        return EContentListTable.ORGANIZATION;
                    }
                case EValueLookupTable.PERSON:
                    {
                        return EContentListTable.PERSON;
                    }
                case EValueLookupTable.BORROWER:
                    {
                        return EContentListTable.BORROWER;
                    }
                case EValueLookupTable.HOLDER:
                    {
                        return EContentListTable.HOLDER;
                    }
                case EValueLookupTable.INSTITUTION:
                    {
                        return EContentListTable.INSTITUTION;
                    }
                case EValueLookupTable.NOTES:
                    {
                        return EContentListTable.NOTES;
                    }
                case EValueLookupTable.Subject:
                    {
                        return EContentListTable.SUBJECT;
                    }
                case EValueLookupTable.FORM:
                    {
                        return EContentListTable.FORMS;
                    }
                case EValueLookupTable.FORMPART:
                    {
                        return EContentListTable.FORMPART;
                    }
                // The list values and place parts (TABLENAMELOOKUP ids 1 and 2, as the transfer
                // reads them) are listed from their own tables.
                case EValueLookupTable.LIST_VALUE_LOOKUP:
                    {
                        return EContentListTable.ListValue;
                    }
                case EValueLookupTable.PLACE_PART:
                    {
                        return EContentListTable.PLACEPART;
                    }
                default:
                    {
                        break;
                    }
            }
            // Table IDs with no case here, including out-of-range values cast to EValueLookupTable, give
            // UNKNOWN.
            return EContentListTable.Unknown;
        }

        /// <summary>
        /// Returns the autofill information types of one class as tree items. Rows whose
        /// TABLENAMEID lies between 3 and 8 inclusive are left out by the SQL filter.
        /// </summary>
        public IEnumerable<ListEditorTreeModel> GetClassFieldTypes(long classCode)
        {
            string sql = @"SELECT INFOTYPECODE, LABEL, VALUETYPE, AUTOFILL, TABLENAMEID, CLASSCODE, ISPLACETYPE, ISSOURCEFIELD, ISSOURCEDETAIL, ISPUBLIC " +
                            "FROM INFORMATIONTYPE " +
                            "WHERE (AUTOFILL = 1 AND (TABLENAMEID < 3 OR TABLENAMEID > 8) AND INFORMATIONTYPE.CLASSCODE = @CCode) " +
                            "ORDER BY SORTORDER;";

            // This untyped Query returns dynamic rows, so the casts below are needed to pick the
            // long and int overloads that ConvertTableNameID expects.
            var lookupData = _ClzConnection.Query(sql, new { CCode = classCode }).Select(
                   t =>
                   {
                       var tree = new ListEditorTreeModel();
                       tree.InfoTypeCode = t.INFOTYPECODE;
                       tree.Text = t.LABEL;
                       tree.ClassTypeCode = t.CLASSCODE;
                       // -1 is passed as the detail flag because no descriptor is involved here.
                       // As traced in ConvertTableNameID, this makes the by-page and all-pages
                       // preset results unreachable from this method.
                       tree.ListTableType = ConvertTableNameID((long)t.INFOTYPECODE, (long)t.TABLENAMEID, (int)t.ISSOURCEFIELD, -1);

                       return tree;
                   });

            // The SQL ORDER BY SORTORDER is replaced here by label order. OrderBy is stable, so
            // items with equal labels keep their SORTORDER sequence, and ToList makes
            // ConvertTableNameID run once per row before the list is returned.
            return lookupData.OrderBy(t => t.Text).ToList();
        }

    }
}
