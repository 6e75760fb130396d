/*
 * Builds the flat list of subject rows for a list or grid view by running one SQL query on the
 * shared `_ClzConnection` and turning each returned row into a `SubjListItemModel`. A null or zero
 * subject type reads every subject, and any other value limits the read to that type. The query
 * left-joins researcher, name lookup, list value, document link and place part tables, so each row
 * carries display names, place names and a count of linked documents. Dapper's `Query` buffers
 * rows by default, so the SQL runs when the method is called, while the `Select` projection runs
 * only when the caller enumerates the result.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using Dapper;
using Devart.Data.SQLite;

using Fenvalix.Common;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns a deferred LINQ sequence, so each enumeration builds new model objects from the
        /// buffered rows. Callers that enumerate twice get two sets of distinct instances.
        /// </summary>
        public IEnumerable<SubjListItemModel> GetSubjectListModels(long? subjectType)
        {
            // Both branches below replace this initial value, so an empty command never reaches
            // the query.
            string strSelect = string.Empty;

            // Null and zero both mean "all subject types". For example, a value of 0 takes this
            // unfiltered branch, while 3 takes the other branch and adds `WHERE SUBJ.SUBJECTTYPE =
            // 3`.
            if (subjectType == null || subjectType == 0)
            {

                // Every join is a LEFT JOIN, so a subject is kept even when a creator, updater,
                // name, entity type or place id has no match; those columns come back null. The
                // name lookups match on both subject type and name id, so the same name id
                // resolves separately for each subject type. Joining `SUBJECTDOCUMENTLINK` gives
                // one row per linked document, and `GROUP BY SUBJ.SUBJECTID` folds them back into
                // one row per subject. `COUNT` skips nulls, so a subject with three links gets
                // `SDCount` 3, and one with no links gets 0 rather than 1.
                strSelect = $@"SELECT SUBJ.*, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4, 
                    LV.VALUE AS ENTTYPE,
                    pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5,
                    rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(sd.SUBJECTDOCUMENTID) as SDCount 
                    FROM SUBJECT SUBJ 
                    LEFT JOIN RESEARCHER rschr1 ON SUBJ.CREATEDBYID = rschr1.RESEARCHERID
                    LEFT JOIN RESEARCHER rschr2 ON SUBJ.UPDATEDBYID = rschr2.RESEARCHERID
                    LEFT JOIN NAME1LOOKUP N1 ON(SUBJ.SUBJECTTYPE = N1.SUBJECTTYPE AND SUBJ.NAMEID1 = N1.NAMEID)
                    LEFT JOIN NAME2LOOKUP N2 ON(SUBJ.SUBJECTTYPE = N2.SUBJECTTYPE AND SUBJ.NAMEID2 = N2.NAMEID)
                    LEFT JOIN NAME3LOOKUP N3 ON(SUBJ.SUBJECTTYPE = N3.SUBJECTTYPE AND SUBJ.NAMEID3 = N3.NAMEID)
                    LEFT JOIN NAME4LOOKUP N4 ON(SUBJ.SUBJECTTYPE = N4.SUBJECTTYPE AND SUBJ.NAMEID4 = N4.NAMEID)LEFT JOIN LISTVALUELOOKUP LV ON(SUBJ.ENTITYTYPEID = LV.LISTVALUEID)
                    LEFT JOIN SUBJECTDOCUMENTLINK sd ON SUBJ.SUBJECTID = sd.SUBJECTID
                    LEFT JOIN PLACEPART pp0 ON SUBJ.ADM0PLACEPARTID = pp0.PLACEPARTID
                    LEFT JOIN PLACEPART pp1 ON SUBJ.ADM1PLACEPARTID = pp1.PLACEPARTID
                    LEFT JOIN PLACEPART pp2 ON SUBJ.ADM2PLACEPARTID = pp2.PLACEPARTID
                    LEFT JOIN PLACEPART pp3 ON SUBJ.ADM3PLACEPARTID = pp3.PLACEPARTID
                    LEFT JOIN PLACEPART pp4 ON SUBJ.ADM4PLACEPARTID = pp4.PLACEPARTID
                    LEFT JOIN PLACEPART pp5 ON SUBJ.ADM5PLACEPARTID = pp5.PLACEPARTID
                    GROUP BY SUBJ.SUBJECTID;";
            }
            else
            {
                // This is the same query as the unfiltered one, plus a `WHERE` clause on subject
                // type. The filter value is written into the SQL text with `ToString`. Because
                // `WHERE` is applied before grouping, `SDCount` still counts all links of each
                // subject that is kept.
                strSelect = $@"SELECT SUBJ.*, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4, 
                    LV.VALUE AS ENTTYPE,
                    pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5,
                    rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(sd.SUBJECTDOCUMENTID) as SDCount 
                    FROM SUBJECT SUBJ 
                    LEFT JOIN RESEARCHER rschr1 ON SUBJ.CREATEDBYID = rschr1.RESEARCHERID
                    LEFT JOIN RESEARCHER rschr2 ON SUBJ.UPDATEDBYID = rschr2.RESEARCHERID
                    LEFT JOIN NAME1LOOKUP N1 ON(SUBJ.SUBJECTTYPE = N1.SUBJECTTYPE AND SUBJ.NAMEID1 = N1.NAMEID)
                    LEFT JOIN NAME2LOOKUP N2 ON(SUBJ.SUBJECTTYPE = N2.SUBJECTTYPE AND SUBJ.NAMEID2 = N2.NAMEID)
                    LEFT JOIN NAME3LOOKUP N3 ON(SUBJ.SUBJECTTYPE = N3.SUBJECTTYPE AND SUBJ.NAMEID3 = N3.NAMEID)
                    LEFT JOIN NAME4LOOKUP N4 ON(SUBJ.SUBJECTTYPE = N4.SUBJECTTYPE AND SUBJ.NAMEID4 = N4.NAMEID)LEFT JOIN LISTVALUELOOKUP LV ON(SUBJ.ENTITYTYPEID = LV.LISTVALUEID)
                    LEFT JOIN SUBJECTDOCUMENTLINK sd ON SUBJ.SUBJECTID = sd.SUBJECTID
                    LEFT JOIN PLACEPART pp0 ON SUBJ.ADM0PLACEPARTID = pp0.PLACEPARTID
                    LEFT JOIN PLACEPART pp1 ON SUBJ.ADM1PLACEPARTID = pp1.PLACEPARTID
                    LEFT JOIN PLACEPART pp2 ON SUBJ.ADM2PLACEPARTID = pp2.PLACEPARTID
                    LEFT JOIN PLACEPART pp3 ON SUBJ.ADM3PLACEPARTID = pp3.PLACEPARTID
                    LEFT JOIN PLACEPART pp4 ON SUBJ.ADM4PLACEPARTID = pp4.PLACEPARTID
                    LEFT JOIN PLACEPART pp5 ON SUBJ.ADM5PLACEPARTID = pp5.PLACEPARTID
                    WHERE SUBJ.SUBJECTTYPE = {subjectType.ToString()}
                    GROUP BY SUBJ.SUBJECTID;";
            }

            // Dapper's untyped `Query` returns dynamic rows whose member names match the column
            // names and aliases. Each row becomes a top-level item with no parent at level 1.
            // `ISLIVING` is true for any nonzero value. `ENTITYTYPE` takes the looked-up list
            // value when `ENTITYTYPEID` is set and otherwise the row's own `ENTITYTYPE` text.
            // `COLUMN0` formats the id with "F0" in the invariant culture, so 42 becomes "42". The
            // subject type is cast to `ESubjectType` for the vital-date text and its sort key.
            return _ClzConnection.Query(strSelect)
                .Select(subj => new SubjListItemModel
                {
                    ID = subj.SUBJECTID,                // ID property of [BaseListItemModel]
                    Parent = null,                      // Parent of [BaseListItemModel]
                    Level = 1,                          // Level of [BaseListItemModel]
                    SUBJECTID = subj.SUBJECTID ?? 0,    // SUBJECTID from the database
                    SUBJECTTYPE = subj.SUBJECTTYPE,
                    ModelType = (long)EListModelType.subject,
                    Name1 = subj.Name1 ?? "",   // NOTE - these MUST have a value (for subsequent sorting, at the very least)
                    Name2 = subj.Name2 ?? "",
                    Name3 = subj.Name3 ?? "",
                    Name4 = subj.Name4 ?? "",
                    ALIAS = subj.ALIAS,
                    NICKNAME = subj.NICKNAME ?? "",
                    ALTERNATEID = subj.ALTERNATEID,
                    ALTFIELD1 = subj.ALTFIELD1,
                    ALTFIELD2 = subj.ALTFIELD2,
                    EVENT1DATE = subj.EVENT1DATE,
                    EVENT1LOCATION = subj.EVENT1LOCATION,
                    EVENT1SORTDATE = subj.EVENT1SORTDATE,
                    EVENT2DATE = subj.EVENT2DATE,
                    EVENT2LOCATION = subj.EVENT2LOCATION,
                    EVENT2SORTDATE = subj.EVENT2SORTDATE,
                    EVENT3DATE = subj.EVENT3DATE,
                    EVENT3LOCATION = subj.EVENT3LOCATION,
                    EVENT3SORTDATE = subj.EVENT3SORTDATE,
                    ADM0PLACEPARTID = subj.ADM0PLACEPARTID,
                    ADM1PLACEPARTID = subj.ADM1PLACEPARTID,
                    ADM2PLACEPARTID = subj.ADM2PLACEPARTID,
                    ADM3PLACEPARTID = subj.ADM3PLACEPARTID,
                    ADM4PLACEPARTID = subj.ADM4PLACEPARTID,
                    ADM5PLACEPARTID = subj.ADM5PLACEPARTID,
                    PLACELATITUDE = subj.PLACELATITUDE,
                    PLACELONGITUDE = subj.PLACELONGITUDE,
                    ADM0PLACE = subj.PName0,
                    ADM1PLACE = subj.PName1,
                    ADM2PLACE = subj.PName2,
                    ADM3PLACE = subj.PName3,
                    ADM4PLACE = subj.PName4,
                    ADM5PLACE = subj.PName5,
                    OTHERSURNAMES = subj.OTHERSURNAMES,
                    MARRIEDNAMES = subj.MARRIEDNAMES,
                    SEX = subj.SEX,
                    ISLIVING = (short)subj.ISLIVING == 0 ? false : true,
                    EXTRA1 = subj.EXTRA1,
                    EXTRA2 = subj.EXTRA2,
                    EXTRA3 = subj.EXTRA3,
                    DESCRIPTION = subj.DESCRIPTION,
                    ENTITYTYPE = subj.ENTITYTYPEID != null ? subj.ENTTYPE : subj.ENTITYTYPE,
                    ENTITYTYPEID = subj.ENTITYTYPEID,
                    UIDLIST = subj.UIDLIST,
                    FSFTID = subj.FSFTID,
                    REMARKS = subj.REMARKS,
                    ExportDate = null,
                    ExportDateStr = string.Empty,
                    URL = subj.URL ?? "",
                    CreatedBy = subj.CrByName ?? "",
                    CreatedDateStr = DateTimeUtils.DateTimeString(subj.CREATEDDATE),
                    UpdatedBy = subj.UpdByName ?? "",
                    UpdatedDateStr = DateTimeUtils.DateTimeString(subj.UPDATEDDATE),
                    CREATEDDATE = subj.CREATEDDATE,
                    UPDATEDDATE = subj.UPDATEDDATE,
                    CHILDCOUNT = subj.SDCount ?? 0,     // NOTE - this is the number of documents linked to the [Subject]
                    // for the VIEWING grid 
                    COLUMN0 = subj.SUBJECTID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                    COLUMN1 = StringBuilderHelpers.BuildNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4, subj.SUBJECTTYPE),                                 // (repeat the [nameN] values again...)
                    COLUMN2 = StringBuilderHelpers.BuildOtherSubjectNames(subj.Name2, subj.OTHERSURNAMES, subj.SUBJECTTYPE),                    // [other subject names]
                    COLUMN3 = StringBuilderHelpers.BuildVitalDatesString(subj.EVENT1DATE, subj.EVENT2DATE, subj.EVENT3DATE, (ESubjectType)subj.SUBJECTTYPE),
                    VitalDatesSort = StringBuilderHelpers.BuildVitalsSortDate(subj.EVENT1SORTDATE, subj.EVENT2SORTDATE, subj.EVENT3SORTDATE, (ESubjectType)subj.SUBJECTTYPE)
                });
        }
    }
}
