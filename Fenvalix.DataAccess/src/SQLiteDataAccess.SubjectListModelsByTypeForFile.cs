/*
 * Builds the rows of the subject list for one subject type, read from the SQLite database through
 * Dapper. A single grouped query joins each subject to its four name lookups, the researchers who
 * created and updated it, its entity type value, its external sync record for the given file and
 * its document links. For type 4 it also joins the place names of six administrative levels. Each
 * returned row is then mapped into a SubjListItemModel, which carries both the raw field values
 * and ready-made display strings built by StringBuilderHelpers.
 */
using Fenvalix.Common;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess
{
    /// <summary>
    /// Main data access class for Fenvalix SQLite database.
    /// </summary>
    public partial class SQLiteDataAccess
    {
        #region Public Methods

        /// <summary>
        /// Retrieves a list of subjects (individuals or families) for display in the subject list view.
        /// </summary>
        /// <param name="subjectType">The type of subjects to retrieve (4 for individuals, other for families).</param>
        /// <param name="primaryFileID">The ID of the primary file for synchronization.</param>
        /// <returns>An IEnumerable of SubjListItemModel containing subject data.</returns>
        public IEnumerable<SubjListItemModel> GetSubjectListModels(int subjectType, long primaryFileID)
        {
            // Both query texts return the same set of column aliases, so the mapping below reads
            // PName0 to PName5, ExpDate and SDCount without caring which text was run.
            string selectString;
            // Type 4 joins PLACEPART once for each of the levels ADM0 to ADM5, six joins in all.
            // Any other type selects empty strings under the same aliases instead. In both texts,
            // GROUP BY SUBJECTID folds the rows that the document link join multiplies back to one
            // per subject. COUNT then counts the links: a subject with three links yields three
            // joined rows, one grouped row and SDCount 3, while one with no links yields SDCount
            // 0. The sync join keeps only records of type 1 that belong to @PRIMEID. ExpDate
            // aliases that record's UPDATEDDATE so it can be read under its own name.
            if (subjectType == 4) // Individuals > only get up to 5 admin levels
                selectString = $@"SELECT SUBJ.*, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4, LV.VALUE AS ENTTYPE, 
pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, 
rschr1.NAME as CrByName, rschr2.NAME as UpdByName , SY.*, SY.UPDATEDDATE as ExpDate, COUNT(sd.SUBJECTDOCUMENTID) as SDCount 
FROM SUBJECT SUBJ 
LEFT JOIN RESEARCHER rschr1 ON SUBJ.CREATEDBYID = rschr1.RESEARCHERID 
LEFT JOIN RESEARCHER rschr2 ON SUBJ.UPDATEDBYID = rschr2.RESEARCHERID 
LEFT JOIN NAME1LOOKUP N1 ON (SUBJ.SUBJECTTYPE = N1.SUBJECTTYPE AND SUBJ.NAMEID1 = N1.NAMEID) 
LEFT JOIN NAME2LOOKUP N2 ON (SUBJ.SUBJECTTYPE = N2.SUBJECTTYPE AND SUBJ.NAMEID2 = N2.NAMEID) 
LEFT JOIN NAME3LOOKUP N3 ON (SUBJ.SUBJECTTYPE = N3.SUBJECTTYPE AND SUBJ.NAMEID3 = N3.NAMEID) 
LEFT JOIN NAME4LOOKUP N4 ON (SUBJ.SUBJECTTYPE = N4.SUBJECTTYPE AND SUBJ.NAMEID4 = N4.NAMEID) 
LEFT JOIN LISTVALUELOOKUP LV ON (SUBJ.ENTITYTYPEID = LV.LISTVALUEID) 
LEFT JOIN EXTERNALSYNC SY ON (SUBJ.SUBJECTID = SY.CLOOZID AND 1 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) 
LEFT JOIN SUBJECTDOCUMENTLINK sd ON SUBJ.SUBJECTID = sd.SUBJECTID 
    LEFT JOIN PLACEPART pp0 ON SUBJ.ADM0PLACEPARTID = pp0.PLACEPARTID 
    LEFT JOIN PLACEPART pp1 ON SUBJ.ADM1PLACEPARTID = pp1.PLACEPARTID 
    LEFT JOIN PLACEPART pp2 ON SUBJ.ADM2PLACEPARTID = pp2.PLACEPARTID 
    LEFT JOIN PLACEPART pp3 ON SUBJ.ADM3PLACEPARTID = pp3.PLACEPARTID 
    LEFT JOIN PLACEPART pp4 ON SUBJ.ADM4PLACEPARTID = pp4.PLACEPARTID 
    LEFT JOIN PLACEPART pp5 ON SUBJ.ADM5PLACEPARTID = pp5.PLACEPARTID 
WHERE SUBJ.SUBJECTTYPE = @SUBJTYPE 
GROUP BY SUBJ.SUBJECTID; ";
            else // List of family units
                selectString = $@"SELECT SUBJ.*, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4, LV.VALUE AS ENTTYPE, 
 '' AS PName0, '' AS PName1, '' as PName2, '' AS PName3, '' AS PName4, '' as PName5, 
rschr1.NAME as CrByName, rschr2.NAME as UpdByName , SY.*, SY.UPDATEDDATE as ExpDate, COUNT(sd.SUBJECTDOCUMENTID) as SDCount 
FROM SUBJECT SUBJ 
LEFT JOIN RESEARCHER rschr1 ON SUBJ.CREATEDBYID = rschr1.RESEARCHERID 
LEFT JOIN RESEARCHER rschr2 ON SUBJ.UPDATEDBYID = rschr2.RESEARCHERID 
LEFT JOIN NAME1LOOKUP N1 ON (SUBJ.SUBJECTTYPE = N1.SUBJECTTYPE AND SUBJ.NAMEID1 = N1.NAMEID) 
LEFT JOIN NAME2LOOKUP N2 ON (SUBJ.SUBJECTTYPE = N2.SUBJECTTYPE AND SUBJ.NAMEID2 = N2.NAMEID) 
LEFT JOIN NAME3LOOKUP N3 ON (SUBJ.SUBJECTTYPE = N3.SUBJECTTYPE AND SUBJ.NAMEID3 = N3.NAMEID) 
LEFT JOIN NAME4LOOKUP N4 ON (SUBJ.SUBJECTTYPE = N4.SUBJECTTYPE AND SUBJ.NAMEID4 = N4.NAMEID) 
LEFT JOIN LISTVALUELOOKUP LV ON (SUBJ.ENTITYTYPEID = LV.LISTVALUEID) 
LEFT JOIN EXTERNALSYNC SY ON (SUBJ.SUBJECTID = SY.CLOOZID AND 1 = SY.CLOOZRECTYPE AND @PRIMEID = SY.SYNCFILEID) 
LEFT JOIN SUBJECTDOCUMENTLINK sd ON SUBJ.SUBJECTID = sd.SUBJECTID 
WHERE SUBJ.SUBJECTTYPE = @SUBJTYPE 
GROUP BY SUBJ.SUBJECTID; ";
            // The $@ strings contain no interpolation holes, so the subject type and file ID reach
            // the database only as the bound parameters @SUBJTYPE and @PRIMEID. Rows come back as
            // dynamic objects, so every column is resolved at run time and each cast below is
            // checked only then. With Dapper's default buffering the query itself runs here, but
            // the Select projection runs lazily and builds new model objects each time the result
            // is enumerated.
            var result = _ClzConnection.Query<dynamic>(selectString, new { SUBJTYPE = subjectType, PRIMEID = primaryFileID }).Select(subj =>
            {
                // Each subject becomes a top-level list item: Level is 1, Parent is null, and ID
                // and SUBJECTID both hold the subject's key. ENTITYTYPE takes the lookup value
                // when ENTITYTYPEID is set and falls back to the subject's own ENTITYTYPE text
                // otherwise. RIN, USERID, AFN and FSFT come from SYNCID1 to SYNCID4 of the sync
                // record and are null when the subject has no record for this file. CHILDCOUNT
                // holds the document link count. COLUMN0 formats the ID with "F0" in the invariant
                // culture, so 1234 becomes "1234" with no separators. The subject type is passed
                // to the date builders as ESubjectType.
                var m = new SubjListItemModel
                {
                    ID = (long)subj.SUBJECTID,
                    Parent = null,
                    Level = 1,
                    SUBJECTID = (long)(subj.SUBJECTID ?? 0),
                    SUBJECTTYPE = (long)subj.SUBJECTTYPE,
                    ModelType = (long)EListModelType.subject,
                    Name1 = subj.Name1 ?? "",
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
                    ISLIVING = (short)subj.ISLIVING != 0,
                    EXTRA1 = subj.EXTRA1,
                    EXTRA2 = subj.EXTRA2,
                    EXTRA3 = subj.EXTRA3,
                    DESCRIPTION = subj.DESCRIPTION,
                    ENTITYTYPE = ((subj.ENTITYTYPEID != null) ? subj.ENTTYPE : subj.ENTITYTYPE),
                    ENTITYTYPEID = subj.ENTITYTYPEID,
                    REMARKS = subj.REMARKS,
                    UIDLIST = subj.UIDLIST,
                    FSFTID = subj.FSFTID,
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
                    // now same stuff but with strings only for display
                    COLUMN0 = (subj.SUBJECTID).ToString("F0", System.Globalization.CultureInfo.InvariantCulture),
                    COLUMN1 = StringBuilderHelpers.BuildNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4,
                                                                subj.SUBJECTTYPE),
                    COLUMN2 = StringBuilderHelpers.BuildOtherSubjectNames(subj.OTHERSURNAMES, subj.MARRIEDNAMES,
                                                                subj.SUBJECTTYPE),
                    COLUMN3 = StringBuilderHelpers.BuildVitalDatesString(subj.EVENT1DATE, subj.EVENT2DATE,
                                                                subj.EVENT3DATE, (ESubjectType)subj.SUBJECTTYPE),
                    VitalDatesSort = StringBuilderHelpers.BuildVitalsSortDate(subj.EVENT1SORTDATE,
                                                                subj.EVENT2SORTDATE, subj.EVENT3SORTDATE,
                                                                (ESubjectType)subj.SUBJECTTYPE)
                };

                // The name fields and several text fields are coalesced to empty strings above, so
                // the display columns get no null names. Fields such as ALIAS, SEX and the event
                // values are copied unchanged and may still be null.
                return m;
            });

            // The value returned is the deferred projection rather than a list. Callers that
            // enumerate it more than once get fresh model instances each time.
            return result;
        }
        #endregion
    }
}
