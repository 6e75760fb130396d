/*
 * Reads every subject row for a list view and turns each into a flat list-item model. One SQL
 * statement joins each subject to its creator and updater names, four name-part lookups, an
 * entity-type lookup value, the sync record for one file, its linked documents and six place-part
 * names. The rows come back from Dapper as dynamic objects and a LINQ projection copies them into
 * SubjListItemModel, filling the display columns through StringBuilderHelpers and DateTimeUtils.
 * The only input is the file ID, which limits which sync record supplies the export date.
 */
using Fenvalix.Common;
using Dapper;
using System.Collections.Generic;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {


        public IEnumerable<SubjListItemModel> GetSubjectListModels(long primaryFileID)
        {

            // Every join is a LEFT JOIN, so a subject whose lookups or places are missing still
            // yields a row, with NULL in those aliased columns. The name lookups match on both
            // subject type and name ID, so the same NAMEID can mean different text for different
            // subject types. The SUBJECTDOCUMENTLINK join repeats a subject once per linked
            // document, and GROUP BY SUBJ.SUBJECTID folds those copies back into one row. COUNT
            // then gives the number of links, for example 3 for three links and 0 for none,
            // because COUNT skips the NULL that the outer join produces. The sync row's
            // UPDATEDDATE is selected under its own alias, ExpDate, so it can be read apart from
            // the subject's own date columns.
            string commandText = "SELECT SUBJ.*, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4, LV.VALUE AS ENTTYPE, SY.UPDATEDDATE as ExpDate, "
            + "pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, "
            + "rschr1.NAME as CrByName, rschr2.NAME as UpdByName, "
            + "SY.*, "
            + "COUNT(sd.SUBJECTDOCUMENTID) as SDCount "
            + "FROM SUBJECT SUBJ "
            + "LEFT JOIN RESEARCHER rschr1 ON SUBJ.CREATEDBYID = rschr1.RESEARCHERID "
            + "LEFT JOIN RESEARCHER rschr2 ON SUBJ.UPDATEDBYID = rschr2.RESEARCHERID "
            + "LEFT JOIN NAME1LOOKUP N1 "
            + "ON(SUBJ.SUBJECTTYPE = N1.SUBJECTTYPE AND SUBJ.NAMEID1 = N1.NAMEID) LEFT JOIN NAME2LOOKUP N2 "
            + "ON(SUBJ.SUBJECTTYPE = N2.SUBJECTTYPE AND SUBJ.NAMEID2 = N2.NAMEID) LEFT JOIN NAME3LOOKUP N3 "
            + "ON(SUBJ.SUBJECTTYPE = N3.SUBJECTTYPE AND SUBJ.NAMEID3 = N3.NAMEID) LEFT JOIN NAME4LOOKUP N4 "
            + "ON(SUBJ.SUBJECTTYPE = N4.SUBJECTTYPE AND SUBJ.NAMEID4 = N4.NAMEID) LEFT JOIN LISTVALUELOOKUP LV "
            + "ON(SUBJ.ENTITYTYPEID = LV.LISTVALUEID) LEFT JOIN EXTERNALSYNC SY "
            + "ON(SUBJ.SUBJECTID = SY.CLOOZID AND SY.CLOOZRECTYPE = 1 AND SY.SYNCFILEID = @PRIMEID)"
            + "LEFT JOIN SUBJECTDOCUMENTLINK sd ON SUBJ.SUBJECTID = sd.SUBJECTID "

            + "LEFT JOIN PLACEPART pp0 ON SUBJ.ADM0PLACEPARTID = pp0.PLACEPARTID "
            + "LEFT JOIN PLACEPART pp1 ON SUBJ.ADM1PLACEPARTID = pp1.PLACEPARTID "
            + "LEFT JOIN PLACEPART pp2 ON SUBJ.ADM2PLACEPARTID = pp2.PLACEPARTID "
            + "LEFT JOIN PLACEPART pp3 ON SUBJ.ADM3PLACEPARTID = pp3.PLACEPARTID "
            + "LEFT JOIN PLACEPART pp4 ON SUBJ.ADM4PLACEPARTID = pp4.PLACEPARTID "
            + "LEFT JOIN PLACEPART pp5 ON SUBJ.ADM5PLACEPARTID = pp5.PLACEPARTID "

            + "GROUP BY SUBJ.SUBJECTID;";

            // Dapper's non-generic Query returns dynamic rows whose members are named after the
            // result columns. The anonymous object supplies the @PRIMEID parameter. The select
            // clause is deferred, so each model is built only when the caller enumerates the
            // result.
            return (from subj in _ClzConnection.Query(commandText,
                                    new { PRIMEID = primaryFileID })

                    select new SubjListItemModel()
                    {
                        // Parent is null and Level is 1, which marks each item as a root of the
                        // list. A name part is left empty when its NAMEID is null, so the joined
                        // text is used only when an ID is set. ENTITYTYPE uses the lookup value
                        // when ENTITYTYPEID is set and otherwise falls back to the subject's own
                        // ENTITYTYPE text. Any non-zero ISLIVING becomes true. SYNCID1 to SYNCID4
                        // are copied to RIN, USERID, AFN and FSFT in that order. COLUMN0 formats
                        // the ID with "F0" and the invariant culture, so subject 42 becomes "42".
                        ID = subj.SUBJECTID,
                        Parent = null,
                        Level = 1,
                        SUBJECTID = subj.SUBJECTID ?? 0,
                        SUBJECTTYPE = subj.SUBJECTTYPE,
                        ModelType = (long)EListModelType.subject,
                        Name1 = subj.NAMEID1 != null ? subj.Name1 : "",
                        Name2 = subj.NAMEID2 != null ? subj.Name2 : "",
                        Name3 = subj.NAMEID3 != null ? subj.Name3 : "",
                        Name4 = subj.NAMEID4 != null ? subj.Name4 : "",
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
                        ISLIVING = (short)subj.ISLIVING != 0,
                        EXTRA1 = subj.EXTRA1,
                        EXTRA2 = subj.EXTRA2,
                        EXTRA3 = subj.EXTRA3,
                        DESCRIPTION = subj.DESCRIPTION,
                        ENTITYTYPE = subj.ENTITYTYPEID != null ? subj.ENTTYPE : subj.ENTITYTYPE,
                        ENTITYTYPEID =  subj.ENTITYTYPEID == null ? null : (long?)subj.ENTITYTYPEID,
                        UIDLIST = subj.UIDLIST,
                        FSFTID = subj.FSFTID,
                        REMARKS = subj.REMARKS,
                        RIN = subj.SYNCID1,
                        USERID = subj.SYNCID2,
                        AFN = subj.SYNCID3,
                        FSFT = subj.SYNCID4,
                        URL = subj.URL ?? "",
                        ExportDate = subj.ExpDate,
                        ExportDateStr = DateTimeUtils.DateTimeString(subj.ExpDate),
                        CreatedBy = subj.CrByName ?? "",
                        CreatedDateStr = DateTimeUtils.DateTimeString(subj.CREATEDDATE),
                        UpdatedBy = subj.UpdByName ?? "",
                        UpdatedDateStr = DateTimeUtils.DateTimeString(subj.UPDATEDDATE),
                        CREATEDDATE = subj.CREATEDDATE,
                        UPDATEDDATE = subj.UPDATEDDATE,
                        CHILDCOUNT = subj.SDCount ?? 0,



                        //Row Columns
                        COLUMN0 = subj.SUBJECTID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                        COLUMN1 = StringBuilderHelpers.BuildNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4, subj.SUBJECTTYPE),
                        COLUMN2 = StringBuilderHelpers.BuildOtherSubjectNames(subj.Name2, subj.OTHERSURNAMES, subj.SUBJECTTYPE),
                        COLUMN3 = StringBuilderHelpers.BuildVitalDatesString(subj.EVENT1DATE, subj.EVENT2DATE, subj.EVENT3DATE, (ESubjectType)subj.SUBJECTTYPE),
                        VitalDatesSort = StringBuilderHelpers.BuildVitalsSortDate(subj.EVENT1SORTDATE, subj.EVENT2SORTDATE, subj.EVENT3SORTDATE, (ESubjectType)subj.SUBJECTTYPE)

                    });
        }
    }
}
