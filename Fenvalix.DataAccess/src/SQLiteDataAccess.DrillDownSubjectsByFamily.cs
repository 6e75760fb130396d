/*
 * Lists the subjects asserted as members of one family group, as child nodes one level below that
 * family in the drill-down tree. A single query starts from the FAMILYASSERTION rows for @FamId,
 * in SEQUENCENO order. It left-joins the subject, its four name lookups, entity type, father and
 * mother relationship descriptions, document, subject-document link and external sync data, so an
 * assertion is kept even when those rows are missing. Document columns are filled only when the
 * assertion and its family group point at the same document. Each row is then mapped to a
 * BaseListItemModel, and ToList reads every row before the method returns.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections.Generic;
using System.Linq;
namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        #region Drill Down subjects

        /// <summary>
        /// Gets drill down subject records.  (DETAILS TAB)
        /// </summary>
        /// <param name="family">The item to process.</param>
        /// <param name="extFileID">The external sync file id.</param>
        /// <returns>A list of BaseListItemModel object representing the family subject records.</returns>
        public IEnumerable<BaseListItemModel> GetDrillDownSubjectsByFamily(BaseListItemModel family, long? extFileID)
        {
            // The folder and group alias fields (ALTFIELD1 and ALTFIELD2) are also retrieved. 

            string sql = @"SELECT fa.DOCUMENTID, 
                                            fa.SUBJECTTYPE as SubjTypeCode, 
                                            fa.SUBJECTID,  
                                            fa.PARENTCHILD, 
                                            fam.FAMILYGROUPID, 
                                            fa.RATIONALE, 
                                            fa.INFORMANT, 
                                            fa.INFORATING, 
                                            fa.EVIDENCEASSESSMENT, 
                                            doc.USERRATING, 
                                            doc.TEMPLATECODE, 
                                            (CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME1 ELSE IFNULL(NP1.NAMETEXT,'') END) as ACTUALNAME1,
                                            (CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME2 ELSE IFNULL(NP2.NAMETEXT,'') END) as ACTUALNAME2,
                                            SD.ACTUALNAME3 as ACTUALNAME3, 
                                            SD.ACTUALNAME4 as ACTUALNAME4, 
                                            doc.USERFILEID, 
                                            doc.USERFIELD1,
                                            SD.PAGE as PAGE,
                                            SD.LINE as LINE,
                                            SD.SUBJECTDOCUMENTID as SUBJECTDOCUMENTID,
                                            doc.USERFIELD2, 
                                            S.ALTERNATEID as ALTERNATEID, 
                                            S.ALTFIELD1 as ALTFIELD1, 
                                            S.ALTFIELD2 as ALTFIELD2, 
                                            S.SUBJECTTYPE as SUBJECTTYPE, 
                                            S.EVENT1DATE as EVENT1DATE, 
                                            S.EVENT1LOCATION as EVENT1LOCATION,
                                            S.EVENT1SORTDATE as EVENT1SORTDATE,
                                            S.SEX as SEX,
                                            S.ISLIVING as ISLIVING,
                                            S.EVENT2DATE as EVENT2DATE,
                                            S.EVENT2LOCATION as EVENT2LOCATION,
                                            S.EVENT2SORTDATE as EVENT2SORTDATE,
                                            S.NICKNAME as NICKNAME,
                                            S.EVENT3DATE as EVENT3DATE,
                                            S.EVENT3LOCATION as EVENT3LOCATION,
                                            S.EVENT3SORTDATE as EVENT3SORTDATE,
                                            SY.UPDATEDDATE as ExpDate,
                                            S.OTHERSURNAMES as OTHERSURNAMES,
                                            S.MARRIEDNAMES as MARRIEDNAMES,
                                            S.EXTRA1 as EXTRA1,
                                            S.ENTITYTYPEID as ENTITYTYPEID, 
                                            LV.VALUE as ENTITYTYPE, 
                                            frl1.DESCRIPTION as FatherRelationship,
                                            frl2.DESCRIPTION as MotherRelationship,
                                            N1.NAMETEXT AS Name1, 
                                            N2.NAMETEXT AS Name2, 
                                            N3.NAMETEXT AS Name3, 
                                            N4.NAMETEXT AS Name4, 
                                            SY.* 
                                      FROM FAMILYASSERTION fa 
                                      INNER JOIN FAMILYGROUP fam ON fam.FAMILYGROUPID = fa.FAMILYGROUPID
                                      LEFT JOIN SUBJECT S on fa.SUBJECTID = S.SUBJECTID 
                                      LEFT JOIN NAME1LOOKUP N1 ON
                                      (  
                                        S.SUBJECTTYPE = N1.SUBJECTTYPE
                                        AND
                                        S.NAMEID1 = N1.NAMEID
                                      )
                                      LEFT JOIN NAME2LOOKUP N2 ON
                                      (  
                                        S.SUBJECTTYPE = N2.SUBJECTTYPE
                                        AND
                                        S.NAMEID2 = N2.NAMEID
                                      )
                                      LEFT JOIN NAME3LOOKUP N3 ON
                                      (  
                                        S.SUBJECTTYPE = N3.SUBJECTTYPE
                                        AND
                                        S.NAMEID3 = N3.NAMEID
                                      )
                                      LEFT JOIN NAME4LOOKUP N4 ON
                                      (  
                                        S.SUBJECTTYPE = N4.SUBJECTTYPE
                                        AND
                                        S.NAMEID4 = N4.NAMEID
                                      )

                                      LEFT JOIN LISTVALUELOOKUP LV ON 
                                      (
                                        S.ENTITYTYPEID = LV.LISTVALUEID 
                                      )
                                      LEFT JOIN EXTERNALSYNC SY ON 
                                      (
                                        S.SUBJECTID = SY.CLOOZID AND SY.CLOOZRECTYPE = 1 AND SY.SYNCFILEID = @PRIMEID
                                      )
                                      LEFT JOIN FAMILYRELATIONSHIPLOOKUP frl1 ON fa.RELATION1CODE = frl1.RELATIIONSHIPCODE
                                      LEFT JOIN FAMILYRELATIONSHIPLOOKUP frl2 ON fa.RELATION2CODE = frl2.RELATIIONSHIPCODE
                                      LEFT JOIN DOCUMENT doc ON fa.DOCUMENTID = doc.DOCUMENTID AND fam.DOCUMENTID = doc.DOCUMENTID
                                      LEFT JOIN SUBJECTDOCUMENTLINK SD ON fa.DOCUMENTID = SD.DOCUMENTID AND fa.SUBJECTID = SD.SUBJECTID
                                      LEFT JOIN NAME1LOOKUP NP1 ON SD.ACTUALNAME1 = NP1.NAMEID
                                      LEFT JOIN NAME2LOOKUP NP2 ON SD.ACTUALNAME2 = NP2.NAMEID
                                      LEFT JOIN TEMPLATE ON doc.TEMPLATECODE = TEMPLATE.TEMPLATECODE
                                      WHERE fa.FAMILYGROUPID = @FamId
                                      ORDER BY fa.SEQUENCENO;";

            // A null extFileID binds @PRIMEID to NULL, which never equals SYNCFILEID in SQLite, so
            // the sync columns come back null and RIN, USERID, AFN and FSFT become empty strings.
            // Rows are dynamic, so each SQL alias must match the property name read here; a
            // renamed alias yields null, not a compile error. The role slot passed to
            // BuildActualNameStr is "Parent" when PARENTCHILD is 1 and "Child" for any other
            // value, null included. For example, with family.Level 1, each subject node gets Level
            // 2, Parent set to family, CHILDCOUNT 0 and an empty CHILDNODES list.
            return _ClzConnection.Query(sql, new { FamId = (long)family.ID, PRIMEID = extFileID }).Select(subj => new BaseListItemModel()
            {
                // Fenvalix fields
                ID = subj.SUBJECTID ?? 0,
                Parent = family,
                Level = family.Level + 1,
                ModelType = (long)EListModelType.subject,
                SUBJECTID = subj.SUBJECTID ?? 0,
                SOURCEID = -1,                // not the source record.
                USERRATING = subj.USERRATING ?? 0,
                ItemInfoRating = subj.INFORATING ?? 0,
                RATIONALE = subj.RATIONALE,
                INFORMANT = subj.INFORMANT,
                EVIDENCEASSESSMENT = subj.EVIDENCEASSESSMENT,

                // Alias fields
                ALTERNATEID = subj.ALTERNATEID ?? "",
                ALTFIELD1 = subj.ALTFIELD1 ?? string.Empty,
                ALTFIELD2 = subj.ALTFIELD2 ?? string.Empty,
                USERFILEID = subj.USERFILEID ?? string.Empty,
                USERFIELD1 = subj.USERFIELD1 ?? string.Empty,
                USERFIELD2 = subj.USERFIELD2 ?? string.Empty,
                RIN = subj.SYNCID1 ?? "",
                USERID = subj.SYNCID2 ?? "",
                AFN = subj.SYNCID3 ?? "",
                FSFT = subj.SYNCID4 ?? "",

                SUBJECTTYPE = subj.SUBJECTTYPE,

                // Document Info
                TEMPLATECODE = subj.TEMPLATECODE ?? 0,
                PAGE = subj.PAGE ?? "",
                LINE = subj.LINE ?? "",
                SUBJECTDOCUMENTID = subj.SUBJECTDOCUMENTID ?? 0,
                DocID = subj.DOCUMENTID ?? 0,
                CHILDCOUNT = 0,
                CHILDNODES = new System.Collections.ObjectModel.ObservableCollection<BaseListItemModel>(),

                COLUMN0 = StringBuilderHelpers.BuildExtdNameStr(subj.Name1,
                                                                subj.Name2,
                                                                subj.Name3,
                                                                subj.Name4,
                                                                "",
                                                                "",
                                                                "",
                                                                subj.SUBJECTID ?? 0,
                                                                subj.SUBJECTTYPE),
                COLUMN1 = StringBuilderHelpers.BuildVitalDatesString(subj.EVENT1DATE,
                                                                     subj.EVENT2DATE,
                                                                     subj.EVENT3DATE,
                                                                     (ESubjectType)subj.SUBJECTTYPE),
                COLUMN2 = StringBuilderHelpers.BuildActualNameStr(subj.ACTUALNAME1,
                                                                  subj.ACTUALNAME2,
                                                                  subj.ACTUALNAME3,
                                                                  subj.ACTUALNAME4,
                                                                   subj.PARENTCHILD == 1 ? "Parent" : "Child",
                                                                   ""),
                COLUMN3 = StringBuilderHelpers.BuildOtherSubjectNames(subj.Name2,
                                                                      subj.OTHERSURNAMES,
                                                                      subj.SUBJECTTYPE),
                VitalDatesSort = StringBuilderHelpers.BuildVitalsSortDate(subj.EVENT1SORTDATE,
                                                                          subj.EVENT2SORTDATE,
                                                                          subj.EVENT3SORTDATE,
                                                                          (ESubjectType)subj.SUBJECTTYPE)
            }).ToList();
        }

        #endregion Drill Down subjects
    }
}
