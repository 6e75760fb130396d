/*
 * Loads a single subject by its id as a top-level list item. The LEFT JOINs resolve its name
 * texts, entity-type text, place names, creator and updater names, and linked-document count. The
 * document-link join can give several rows per subject; GROUP BY SUBJ.SUBJECTID folds them into
 * one row, and COUNT(sd.SUBJECTDOCUMENTID) counts only matched links, so a subject with no
 * documents gets 0. An id that matches no subject gives an empty sequence, not null. The SQL
 * matches the unfiltered query in GetSubjectListModels except for the WHERE clause, so a column
 * change may be needed in both.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Devart.Data.SQLite;
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Linq.Expressions;

namespace Fenvalix.DataAccess
{   
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Returns a subject list item model based on the passed subject id
        /// </summary>
        /// <param name="subjectID">long - the integer id of the desired subject</param>
        /// <returns>A subject list item model</returns>
        public IEnumerable<SubjListItemModel> GetSubjectListModelsByID(long subjectID)
        {
            // Compose the SQL query
            string sql = @"SELECT 
SUBJ.*, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4,
LV.VALUE AS ENTTYPE, 
pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5,
rschr1.NAME as CrByName, rschr2.NAME as UpdByName, COUNT(sd.SUBJECTDOCUMENTID) as SDCount

FROM SUBJECT SUBJ 

LEFT JOIN RESEARCHER rschr1
ON SUBJ.CREATEDBYID = rschr1.RESEARCHERID

LEFT JOIN RESEARCHER rschr2
ON SUBJ.UPDATEDBYID = rschr2.RESEARCHERID

LEFT JOIN NAME1LOOKUP N1
ON (SUBJ.SUBJECTTYPE = N1.SUBJECTTYPE AND SUBJ.NAMEID1 = N1.NAMEID)

LEFT JOIN NAME2LOOKUP N2
ON (SUBJ.SUBJECTTYPE = N2.SUBJECTTYPE AND SUBJ.NAMEID2 = N2.NAMEID)

LEFT JOIN NAME3LOOKUP N3
ON (SUBJ.SUBJECTTYPE = N3.SUBJECTTYPE AND SUBJ.NAMEID3 = N3.NAMEID)

LEFT JOIN NAME4LOOKUP N4
ON (SUBJ.SUBJECTTYPE = N4.SUBJECTTYPE AND SUBJ.NAMEID4 = N4.NAMEID)

LEFT JOIN LISTVALUELOOKUP LV
ON (SUBJ.ENTITYTYPEID = LV.LISTVALUEID)

LEFT JOIN SUBJECTDOCUMENTLINK sd
ON SUBJ.SUBJECTID = sd.SUBJECTID

LEFT JOIN PLACEPART pp0
ON SUBJ.ADM0PLACEPARTID = pp0.PLACEPARTID

LEFT JOIN PLACEPART pp1
ON SUBJ.ADM1PLACEPARTID = pp1.PLACEPARTID

LEFT JOIN PLACEPART pp2
ON SUBJ.ADM2PLACEPARTID = pp2.PLACEPARTID

LEFT JOIN PLACEPART pp3
ON SUBJ.ADM3PLACEPARTID = pp3.PLACEPARTID

LEFT JOIN PLACEPART pp4
ON SUBJ.ADM4PLACEPARTID = pp4.PLACEPARTID

LEFT JOIN PLACEPART pp5
ON SUBJ.ADM5PLACEPARTID = pp5.PLACEPARTID

WHERE SUBJ.SUBJECTID = @SUBJID

GROUP BY SUBJ.SUBJECTID
; ";
            // There is no ToList, so the Select is deferred: the mapping runs while the caller
            // enumerates, and each enumeration builds new model objects. Rows are dynamic, so a
            // missing or renamed column only surfaces here. The (short) cast on ISLIVING and the
            // (ESubjectType) casts on SUBJECTTYPE throw if the value is NULL. Name1 to Name4 are
            // "" only when the NAMEID is null; a NAMEID with no lookup row still gives null.
            // ENTITYTYPE takes the lookup text when ENTITYTYPEID is set and the subject's own
            // ENTITYTYPE text otherwise. Export fields stay empty because no EXTERNALSYNC table is
            // joined.
            return _ClzConnection.Query(sql, new { SUBJID = subjectID }).Select(subj =>
            {
                // Assign fields from the results onto the SubjListItemModel
                var retVal = new SubjListItemModel()
                {
                    ID = subj.SUBJECTID,
                    SUBJECTID = subj.SUBJECTID ?? 0,
                    SUBJECTTYPE = subj.SUBJECTTYPE,
                    ModelType = (long)EListModelType.subject,

                    Name1 = (subj.NAMEID1 != null) ? subj.Name1 : "",
                    Name2 = (subj.NAMEID2 != null) ? subj.Name2 : "",
                    Name3 = (subj.NAMEID3 != null) ? subj.Name3 : "",
                    Name4 = (subj.NAMEID4 != null) ? subj.Name4 : "",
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
                    ISLIVING = ((short)subj.ISLIVING != 0),
                    EXTRA1 = subj.EXTRA1,
                    EXTRA2 = subj.EXTRA2,
                    EXTRA3 = subj.EXTRA3,
                    DESCRIPTION = subj.DESCRIPTION,
                    ENTITYTYPE = (subj.ENTITYTYPEID != null) ? subj.ENTTYPE : subj.ENTITYTYPE,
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
                    CHILDCOUNT = subj.SDCount ?? 0,

                    COLUMN0 = subj.SUBJECTID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                    COLUMN1 = Fenvalix.Common.StringBuilderHelpers.BuildNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4, subj.SUBJECTTYPE),
                    COLUMN2 = Fenvalix.Common.StringBuilderHelpers.BuildOtherSubjectNames(subj.Name2, subj.OTHERSURNAMES, subj.SUBJECTTYPE),
                    COLUMN3 = Fenvalix.Common.StringBuilderHelpers.BuildVitalDatesString(subj.EVENT1DATE, subj.EVENT2DATE, subj.EVENT3DATE, (ESubjectType)subj.SUBJECTTYPE),
                    VitalDatesSort = Fenvalix.Common.StringBuilderHelpers.BuildVitalsSortDate(subj.EVENT1SORTDATE, subj.EVENT2SORTDATE, subj.EVENT3SORTDATE, (ESubjectType)subj.SUBJECTTYPE),

                    Parent = null,
                    Level = 1
                };

                // Parent null and Level 1 make this a root item. Rows from
                // GetSubjectListByDocument differ: they hang under their document one level deeper
                // and carry a SUBJECTDOCUMENTID. Here SUBJECTDOCUMENTID, the ACTUALNAME fields,
                // ROLEDESC, PAGE and LINE are never set, so callers needing link data must use the
                // document query. COLUMN0 formats SUBJECTID with "F0" and the invariant culture,
                // so 1234 shows as "1234".
                return retVal;
            });
        }
    }
}
