/*
 * Builds a flat list of subject rows for the family analysis view, one per family assertion a
 * subject takes part in. A single SQL query joins subjects to their assertions, name and place
 * lookups, the linking document and per-file sync identifiers. Dapper returns dynamic rows, which
 * a lazy projection turns into SubjListItemModel items with display columns built by
 * StringBuilderHelpers.
 */
using Fenvalix.Common;
using Fenvalix.Common.Models;
using Dapper;
using Devart.Data.SQLite;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        /// <summary>
        /// primaryFileID only narrows the EXTERNALSYNC join, so it picks which sync identifiers
        /// appear; it does not filter which subjects are returned.
        /// </summary>
        public IEnumerable<SubjListItemModel> GetAnalysisSubjectFamiliesList(long primaryFileID)
        {
            // The INNER JOIN drops subjects with no FAMILYASSERTION row. Grouping by subject and
            // assertion gives one row per assertion, so a subject in two family groups appears
            // twice. SDCount counts the SUBJECTDOCUMENTLINK rows within that group. Rows come out
            // ordered by subject, then family group, then PARENTCHILD.
            string q = @"SELECT SUBJ.SUBJECTID, 
                    SUBJ.ALTERNATEID, 
                    SUBJ.SUBJECTTYPE, 
                    SUBJ.EVENT1DATE, 
                    SUBJ.EVENT2DATE, 
                    SUBJ.EVENT3DATE,
                    SUBJ.EVENT1LOCATION, 
                    SUBJ.EVENT2LOCATION, 
                    SUBJ.EVENT3LOCATION, 
                    SUBJ.ALTFIELD1, 
                    SUBJ.ALTFIELD2,  
                    SUBJ.EVENT1SORTDATE, 
                    SUBJ.EVENT2SORTDATE, 
                    SUBJ.EVENT3SORTDATE,  
                    SUBJ.OTHERSURNAMES,
                    SUBJ.NAMEID1, 
                    SUBJ.NAMEID2, 
                    SUBJ.NAMEID3, 
                    SUBJ.NAMEID4, 
                    SUBJ.ALIAS, 
                    SUBJ.NICKNAME, 
                    SUBJ.REMARKS,
                    doc.USERRATING as IRUserRating,
                    N1.NAMETEXT AS Name1, 
                    N2.NAMETEXT AS Name2,
                    N3.NAMETEXT AS Name3,
                    N4.NAMETEXT AS Name4,  
                    LV.VALUE AS ENTTYPE,
                    doc.TEMPLATECODE,
                    pp0.PLACENAME AS PName0, 
                    pp1.PLACENAME AS PName1, 
                    pp2.PLACENAME as PName2, 
                    pp3.PLACENAME AS PName3, 
                    pp4.PLACENAME AS PName4, 
                    pp5.PLACENAME as PName5,  
                    SY.*,
                    fam.PARENTCHILD, 
                    fam.FAMILYGROUPID, 
                    fam.DOCUMENTID, 
                    COUNT(sd.SUBJECTDOCUMENTID) as SDCount 
                    FROM SUBJECT SUBJ
                    INNER JOIN FAMILYASSERTION fam ON SUBJ.SUBJECTID = fam.SUBJECTID 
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
                    LEFT JOIN DOCUMENT doc on fam.DOCUMENTID = doc.DOCUMENTID
                    GROUP BY SUBJ.SUBJECTID, fam.ASSERTIONID 
                    ORDER BY SUBJ.SUBJECTID, fam.FAMILYGROUPID, fam.PARENTCHILD; ";

            // The anonymous object binds @PRIMEID in the sync join to primaryFileID.
            var r = _ClzConnection.Query(q, new { PRIMEID = primaryFileID });
            // Select is deferred, so the mapping runs each time the caller enumerates the result,
            // creating new model instances on every pass.
            var o = r.Select(subj => 
            {
                var item = new SubjListItemModel();
                // ID holds the family group id, not the subject id, so rows for different subjects
                // in the same group share an ID; Parent null with Level 1 keeps every item at the
                // top level.
                item.ID = subj.FAMILYGROUPID;
                item.Parent = null;
                item.Level = 1;
                item.DocID = subj.DOCUMENTID;
                // Columns that may be NULL come back as null on the dynamic row, and ?? 0 turns
                // them into zero.
                item.SUBJECTID = subj.SUBJECTID ?? 0;
                item.SUBJECTTYPE = subj.SUBJECTTYPE;
                item.TEMPLATECODE = subj.TEMPLATECODE ?? 0;
                item.ModelType = (long)EListModelType.subject;
                // A name is blanked only when its NAMEID is null; a set id with no matching lookup
                // row still yields the null lookup text.
                item.Name1 = subj.NAMEID1 != null ? subj.Name1 : "";
                item.Name2 = subj.NAMEID2 != null ? subj.Name2 : "";
                item.Name3 = subj.NAMEID3 != null ? subj.Name3 : "";
                item.Name4 = subj.NAMEID4 != null ? subj.Name4 : "";
                item.ALIAS = subj.ALIAS;
                item.NICKNAME = subj.NICKNAME ?? "";
                item.ALTERNATEID = subj.ALTERNATEID ?? "";
                item.ALTFIELD1 = subj.ALTFIELD1 ?? "";
                item.ALTFIELD2 = subj.ALTFIELD2 ?? "";
                // These come from SY.*, so all four stay null when no sync row matches this
                // subject and file.
                item.RIN = subj.SYNCID1;
                item.USERID = subj.SYNCID2;
                item.AFN = subj.SYNCID3;
                item.FSFT = subj.SYNCID4;
                item.REMARKS = subj.REMARKS;
                item.USERRATING = subj.IRUserRating ?? 0;
                // Zero when no documents are linked, since COUNT over the unmatched LEFT JOIN
                // gives 0.
                item.CHILDCOUNT = subj.SDCount ?? 0;
                // For example, a subject with id 42 and PARENTCHILD 1 yields "<name> [42],
                // Parent"; any other PARENTCHILD value, including null, is shown as "Child".
                item.COLUMN0 = string.Format("{0} [{1}], {2}", 
                    Fenvalix.Common.StringBuilderHelpers.BuildNameStr(
                        subj.Name1,
                        subj.Name2,
                        subj.Name3,
                        subj.Name4,
                        subj.SUBJECTTYPE
                        ),
                    subj.SUBJECTID.ToString(),
                    subj.PARENTCHILD == 1 ? "Parent" : "Child"
                    );
                item.COLUMN1 = Fenvalix.Common.StringBuilderHelpers.BuildVitalDatesString(
                        subj.EVENT1DATE,
                        subj.EVENT2DATE,
                        subj.EVENT3DATE,
                        (ESubjectType)subj.SUBJECTTYPE
                        );
                // Persons use EVENT3LOCATION as the second location and every other subject type
                // uses EVENT2LOCATION; the date column above passes all three event dates.
                item.COLUMN2 = Fenvalix.Common.StringBuilderHelpers.BuildVitalLocsString(
                        subj.EVENT1LOCATION,
                        subj.SUBJECTTYPE == (int)ESubjectType.Person ? subj.EVENT3LOCATION : subj.EVENT2LOCATION,
                        (ESubjectType)subj.SUBJECTTYPE
                        );
                item.COLUMN3 = Fenvalix.Common.StringBuilderHelpers.BuildOtherSubjectNames(
                        subj.Name2,
                        subj.OTHERSURNAMES,
                        subj.SUBJECTTYPE
                        );
                
                // VitalDatesSort is built from the stored sort dates rather than the display
                // dates, so COLUMN1 text and sort order can differ.
                item.VitalDatesSort = Fenvalix.Common.StringBuilderHelpers.BuildVitalsSortDate(
                    subj.EVENT1SORTDATE,
                    subj.EVENT2SORTDATE,
                    subj.EVENT3SORTDATE,
                    (ESubjectType)subj.SUBJECTTYPE
                    );                 
                return item;
            });
            // The sequence is returned unevaluated; callers that enumerate it more than once
            // repeat the mapping.
            return o;
        }
    }
}
