/*
 * Loads the subjects linked to one document as child rows for a drill-down list. The key is taken
 * from the document, then one SQLite query through Dapper reads every subject–document link for
 * it. Left joins bring in names, roles, places, entity type and external sync data. Each row
 * becomes a BaseListItemModel whose Parent is the passed document and whose Level is one deeper.
 * Display columns are built by StringBuilderHelpers, and the result is turned into a list, so the
 * query runs once, at call time.
 */
using System;
using System.Data;
using Dapper;
using System.Collections.Generic;
using Fenvalix.Common;
using System.Linq;
using Microsoft.Win32;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

       

        /// <summary>
        /// The document must not be null, since its type is read first. extFileID picks which
        /// EXTERNALSYNC rows join; when it is null, the SQL comparison with NULL matches nothing,
        /// so the sync columns come back null.
        /// </summary>
        public IEnumerable<BaseListItemModel> GetDrillDownSubjectsByDocument(BaseListItemModel document, long? extFileID)
        {
            long docID;
            // This is an exact type check, not "is". A class derived from AnalysisPivotItemModel
            // would take the else branch and use ID rather than InfoRecID.
            if (document.GetType() == typeof(AnalysisPivotItemModel))
            {
                docID = ((AnalysisPivotItemModel)document).InfoRecID;
            }
            else
            {
                docID = document.ID;
            }

            // Only links with SUBJECTID above zero are returned, ordered by DETAILLINEID. When
            // SUBJECTTYPE is 1, ACTUALNAME1 and 2 are taken as stored on the link; for other types
            // they are treated as name IDs and looked up, giving '' when no lookup row matches.
            // ROLEDESC uses the ROLECODE descriptor and falls back to ROLECODE2's. SY.* supplies
            // the SYNCID columns read below.
            string sql = "SELECT SD.SUBJECTDOCUMENTID as SUBJECTDOCUMENTID, SD.DOCUMENTID as DOCUMENTID, SD.SUBJECTID as SUBJECTID, " + 
                "(CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME1 ELSE IFNULL(NP1.NAMETEXT,'') END) as ACTUALNAME1, " + 
                "(CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME2 ELSE IFNULL(NP2.NAMETEXT,'') END) as ACTUALNAME2, " + 
                "SD.ACTUALNAME3 as ACTUALNAME3, SD.ACTUALNAME4 as ACTUALNAME4, SD.ISPRINCIPALSUBJECT as ISPRINCIPALSUBJECT, " + 
                "SD.ROLECODE as ROLECODE, SD.ROLECODE2 as ROLECODE2, SD.DETAILLINEID as DETAILLINEID, SD.PAGE as PAGE, SD.LINE as LINE, " + 
                "SD.COLNUMBER as COLNUMBER, SD.CREATEDBYID as LINKCREATEDBYID, SD.CREATEDDATE as LINKCREATEDDATE, SD.UPDATEDBYID as LINKUPDATEDBYID, SD.UPDATEDDATE as LINKUPDATEDDATE, " + 
                "S.SUBJECTID as SSUBJECTID, S.SUBJECTTYPE as SUBJECTTYPE, S.ISCOMPOSITE as ISCOMPOSITE, S.NAMEID1 as NAMEID1, S.NAMEID2 as NAMEID2, S.NAMEID3 as NAMEID3, S.NAMEID4 as NAMEID4, " + 
                "S.ALTERNATEID as ALTERNATEID, S.ALTFIELD1 as ALTFIELD1, S.ALTFIELD2 as ALTFIELD2, doc.USERFILEID, doc.USERFIELD1, doc.USERFIELD2, " + 
                "S.EVENT1DATE as EVENT1DATE, S.EVENT1LOCATION as EVENT1LOCATION, S.EVENT1SORTDATE as EVENT1SORTDATE, S.SEX as SEX, S.ISLIVING as ISLIVING, " + 
                "S.EVENT2DATE as EVENT2DATE, S.EVENT2LOCATION as EVENT2LOCATION, S.EVENT2SORTDATE as EVENT2SORTDATE, S.NICKNAME as NICKNAME, S.EVENT3DATE as EVENT3DATE, " + 
                "S.EVENT3LOCATION as EVENT3LOCATION, S.EVENT3SORTDATE as EVENT3SORTDATE, SY.UPDATEDDATE as ExpDate, S.OTHERSURNAMES as OTHERSURNAMES, S.MARRIEDNAMES as MARRIEDNAMES, S.EXTRA1 as EXTRA1, S.ENTITYTYPEID as ENTITYTYPEID, LV.VALUE as ENTITYTYPE, d.TEMPLATECODE, S.CREATEDBYID as SCREATEDBYID, S.CREATEDDATE as SCREATEDDATE, S.UPDATEDBYID as SUPDATEDBYID, S.UPDATEDDATE as SUPDATEDDATE, " +
                "pp0.PLACENAME AS PName0, pp1.PLACENAME AS PName1, pp2.PLACENAME as PName2, pp3.PLACENAME AS PName3, pp4.PLACENAME AS PName4, pp5.PLACENAME as PName5, N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4, " +
                "IIF(rl.ROLEDESCRIPTOR IS NULL, rrl.ROLEDESCRIPTOR, rl.ROLEDESCRIPTOR) as ROLEDESC, SY.* " + 
                "FROM SUBJECTDOCUMENTLINK SD LEFT JOIN SUBJECT S on SD.SUBJECTID = S.SUBJECTID " + 
                " LEFT JOIN ROLELOOKUP rl ON SD.ROLECODE = rl.ROLECODE " + 
                " LEFT JOIN ROLELOOKUP rrl ON SD.ROLECODE2 = rrl.ROLECODE" + 
                " LEFT JOIN NAME1LOOKUP N1 ON (S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID) " + 
                " LEFT JOIN NAME2LOOKUP N2 ON (S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID) " + 
                " LEFT JOIN NAME3LOOKUP N3 ON (S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID) " + 
                " LEFT JOIN NAME4LOOKUP N4 ON (S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID) " + 
                " LEFT JOIN NAME1LOOKUP NP1 ON SD.ACTUALNAME1 = NP1.NAMEID " + 
                " LEFT JOIN NAME2LOOKUP NP2 ON SD.ACTUALNAME2 = NP2.NAMEID " + 
                " LEFT JOIN LISTVALUELOOKUP LV ON (S.ENTITYTYPEID = LV.LISTVALUEID) " + 
                " LEFT JOIN EXTERNALSYNC SY ON (S.SUBJECTID = SY.CLOOZID AND SY.CLOOZRECTYPE = 1 AND SY.SYNCFILEID = @PRIMEID) " + 
                " LEFT JOIN DOCUMENT doc ON SD.DOCUMENTID = doc.DOCUMENTID " + 
                "LEFT JOIN PLACEPART pp0 ON S.ADM0PLACEPARTID = pp0.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp1 ON S.ADM1PLACEPARTID = pp1.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp2 ON S.ADM2PLACEPARTID = pp2.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp3 ON S.ADM3PLACEPARTID = pp3.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp4 ON S.ADM4PLACEPARTID = pp4.PLACEPARTID " +
                "LEFT JOIN PLACEPART pp5 ON S.ADM5PLACEPARTID = pp5.PLACEPARTID " +
                "LEFT JOIN DOCUMENT d on sd.DOCUMENTID = d.DOCUMENTID "
                + "WHERE SD.DOCUMENTID = @DocId AND SD.SUBJECTID > 0 ORDER BY SD.DETAILLINEID; " 
                ;


            // Rows come back as dynamic objects whose members are the column aliases above. DocId
            // and PRIMEID bind the two SQL parameters.
            return _ClzConnection.Query(sql, new { DocId = docID, PRIMEID = extFileID}).Select(subj =>
            {
                BaseListItemModel subject = new BaseListItemModel();
                // ID and SUBJECTID both hold the subject key, and a null value becomes 0.
                subject.ID = subj.SUBJECTID ?? 0;
                subject.Parent = document;
                subject.Level = document.Level + 1;
                subject.SUBJECTID = subj.SUBJECTID ?? 0;
                subject.DocID = subj.DOCUMENTID ?? 0;
                subject.SOURCEID = -1;
                subject.SUBJECTTYPE = subj.SUBJECTTYPE ?? 0;
                subject.ModelType = (Int32)EListModelType.subject;
                subject.TEMPLATECODE = subj.TEMPLATECODE ?? 0;
                subject.ALTERNATEID = subj.ALTERNATEID ?? "";
                subject.ALTFIELD1 = subj.ALTFIELD1 ?? string.Empty;
                subject.ALTFIELD2 = subj.ALTFIELD2 ?? string.Empty;
                subject.USERFIELD1 = subj.USERFIELD1 ?? "";
                subject.USERFIELD2 = subj.USERFIELD2 ?? "";
                subject.USERFILEID = subj.USERFILEID ?? "";
                subject.USERRATING = 0;
                // These four values are null whenever no EXTERNALSYNC row matched extFileID, and
                // they then become empty strings.
                subject.RIN = subj.SYNCID1 ?? "";
                subject.USERID = subj.SYNCID2 ?? "";
                subject.AFN = subj.SYNCID3 ?? "";
                subject.FSFT = subj.SYNCID4 ?? "";
                subject.PAGE = subj.PAGE ?? "";
                subject.LINE = subj.LINE ?? "";
                subject.SUBJECTDOCUMENTID = subj.SUBJECTDOCUMENTID ?? 0;
                // Each subject starts as a leaf with an empty child collection and zero count.
                subject.CHILDCOUNT = 0;
                subject.CHILDNODES = new ObservableCollection<BaseListItemModel>();
                // The built name is followed by the subject key in brackets, formatted with "F0"
                // under the invariant culture. A subject key of 42 gives "[42]" with no decimals
                // or group separators.
                subject.COLUMN0 = string.Concat(StringBuilderHelpers.BuildNameStr(subj.Name1, subj.Name2, subj.Name3, subj.Name4, subj.SUBJECTTYPE ?? 0), " [", subj.SUBJECTID.ToString("F0", System.Globalization.CultureInfo.InvariantCulture), "]");
                // A null SUBJECTTYPE is cast as 0, the same default used for the other helpers.
                subject.COLUMN1 = StringBuilderHelpers.BuildVitalDatesString(subj.EVENT1DATE, subj.EVENT2DATE, subj.EVENT3DATE, (ESubjectType)(subj.SUBJECTTYPE ?? 0));
                // This shows the names as recorded on the link, together with the role
                // description.
                subject.COLUMN2 = StringBuilderHelpers.BuildActualNameStr(subj.ACTUALNAME1, subj.ACTUALNAME2, subj.ACTUALNAME3, subj.ACTUALNAME4, subj.ROLEDESC, "");
                subject.COLUMN3 = StringBuilderHelpers.BuildOtherSubjectNames(subj.Name2, subj.OTHERSURNAMES, subj.SUBJECTTYPE ?? 0);                
                // The sort key comes from the separate sort-date columns, not from the display
                // dates used in COLUMN1.
                subject.VitalDatesSort = StringBuilderHelpers.BuildVitalsSortDate(subj.EVENT1SORTDATE, subj.EVENT2SORTDATE, subj.EVENT3SORTDATE, (ESubjectType)(subj.SUBJECTTYPE ?? 0));

                return subject;
            }).ToList();
        }



    }
}
