/*
 * Finds every record that uses a given list value under a given info type code, by running
 * parameterized Dapper queries on the partial class's shared SQLite connection `_ClzConnection`.
 * Each hit becomes a usage model through BuildDocUsageModel, BuildSrcUsageModel or
 * BuildSubjUsageModel, depending on whether the row holds a document, source or subject id. Five
 * queries run on every call, though two of those results are kept only for certain codes. The
 * remaining queries run only when the code matches specific constants. All hits are merged into
 * one list that is sorted by year before it is returned.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;

using Fenvalix.Common;
using Fenvalix.Models;

using Dapper;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Results are appended in query order with no de-duplication, so a document matched by two
        /// queries, or by two rows of one query, appears once per match.
        /// </summary>
        public List<ContentUsageModel> GetListValueContentUsage(long infoTypeCode, string listValueID)
        {
            List<ContentUsageModel> contentUsage = new List<ContentUsageModel>();
            string commonUsage = @"SELECT dc.DOCUMENTID AS DOCUMENTID FROM DOCUMENTCOMMONCONTENT dc WHERE INFOTYPECODE = @ITCode AND VALUE = @LV;";
            // Details content is keyed by subject-document link, so the join maps each matching
            // details row back to its document id through that link.
            string detailsUsage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM DOCUMENTDETAILSCONTENT dd INNER JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = dd.SUBJECTDOCUMENTID WHERE dd.INFOTYPECODE = @ITCode AND dd.VALUE = @LV;";
            string sourceUsage = @"SELECT sc.SOURCEID AS SOURCEID FROM SOURCEFIELDCONTENT sc WHERE INFOTYPECODE = @ITCode AND FIELDVALUE = @LV;";
            // This query uses only @LV; the value is compared against the subject's entity type
            // id, and the info type code is not part of the condition.
            string enttyTypeUsage = @"SELECT s.SUBJECTID as SUBJECTID FROM SUBJECT s WHERE ENTITYTYPEID = @LV;";
            string eventUsage = @"SELECT doc.DOCUMENTID AS DOCUMENTID FROM DOCUMENT doc WHERE SUBEVENTID = @LV;";
            // Both venue columns are tested in one row, so a document whose two venue ids both
            // equal the value is still returned once.
            string subjectVenueUsage = @"SELECT doc.DOCUMENTID AS DOCUMENTID FROM DOCUMENT doc WHERE (VENUENAME1ID = @LV OR VENUENAME2ID = @LV);";
            // GROUP BY collapses repeats: a document with three links whose first name column
            // equals the value yields one row instead of three.
            string iPTC1Usage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME1 = @LV GROUP BY sdl.DOCUMENTID;";
            string iPTC2Usage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME2 = @LV GROUP BY sdl.DOCUMENTID;";
            string iPTC3Usage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME3 = @LV GROUP BY sdl.DOCUMENTID;";
            string iPTC4Usage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME4 = @LV GROUP BY sdl.DOCUMENTID;";

            // Rows come back as dynamic objects, so item.DOCUMENTID and item.SOURCEID resolve
            // through the AS aliases in the SQL; renaming an alias breaks the lookup at run time.
            var commonContentUsage = _ClzConnection.Query(commonUsage, new { ITCode = infoTypeCode, LV = listValueID }).ToList();
            if (commonContentUsage != null)
                foreach (var item in commonContentUsage)
                    contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));

            var contentDetailsSourceUsage = _ClzConnection.Query(detailsUsage, new { ITCode = infoTypeCode, LV = listValueID }).ToList();
            if (contentDetailsSourceUsage != null)
                foreach (var item in contentDetailsSourceUsage)
                    contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));

            var complexSourceUsage = _ClzConnection.Query(sourceUsage, new { ITCode = infoTypeCode, LV = listValueID }).ToList();
            if (complexSourceUsage != null)
                foreach (var item in complexSourceUsage)
                    contentUsage.Add(BuildSrcUsageModel(item.SOURCEID));

            // Both queries execute whatever the code is; their rows are added only if infoTypeCode
            // matches one of the two branches below, and are otherwise discarded.
            List<dynamic> eventContentUsage = _ClzConnection.Query(eventUsage, new { ITCode = infoTypeCode, LV = listValueID }).ToList();
            var subjectVenueContentUsage = _ClzConnection.Query(subjectVenueUsage, new { ITCode = infoTypeCode, LV = listValueID }).ToList();

            if ((infoTypeCode == Constants.SUBJ_DOC_NAMEBURIALPLACE_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_DOC_NAMECHURCH_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_DOC_NAMEFUNERALPLACE_INFOTYPECODE))
            {
                if (subjectVenueContentUsage != null)
                    foreach (var item in subjectVenueContentUsage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }
            if (infoTypeCode == Constants.DOC_SUBEVENTID_INFOTYPECODE)
            {
                if (eventContentUsage != null)
                    foreach (var item in eventContentUsage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            // These name codes are looked up in the first name column of the subject-document
            // link.
            if ((infoTypeCode == Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE))
            {
                var contentClass1Usage = _ClzConnection.Query(iPTC1Usage, new { LV = listValueID }).ToList();
                if (contentClass1Usage != null)
                    foreach (var item in contentClass1Usage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            // This combined code checks both the first and the fourth name column. A value found
            // in column 1 of one document and column 4 of another gives two entries, and a
            // document with the value in both columns gives two entries as well.
            if (infoTypeCode == Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE)
            {
                var contentClass1Usage = _ClzConnection.Query(iPTC1Usage, new { LV = listValueID }).ToList();
                if (contentClass1Usage != null)
                    foreach (var item in contentClass1Usage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));

                var contentClass4Usage = _ClzConnection.Query(iPTC4Usage, new { LV = listValueID }).ToList();
                if (contentClass4Usage != null)
                    foreach (var item in contentClass4Usage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            // Owner, registration and maker codes are looked up in the second name column.
            if ((infoTypeCode == Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE))
            {
                var contentClass2Usage = _ClzConnection.Query(iPTC2Usage, new { LV = listValueID }).ToList();
                if (contentClass2Usage != null)
                    foreach (var item in contentClass2Usage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            // Street and original-owner codes are looked up in the third name column.
            if ((infoTypeCode == Constants.SUBJ_DOC_STREET_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE))
            {
                var contentClass3Usage = _ClzConnection.Query(iPTC3Usage, new { LV = listValueID }).ToList();
                if (contentClass3Usage != null)
                    foreach (var item in contentClass3Usage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            // Current-owner and ship-owner codes share the fourth name column with the combined
            // code above.
            if ((infoTypeCode == Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE))
            {
                var clzPartOfContentClassUsage = _ClzConnection.Query(iPTC4Usage, new { LV = listValueID }).ToList();
                if (clzPartOfContentClassUsage != null)
                    foreach (var item in clzPartOfContentClassUsage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            // Type codes refer to subjects rather than documents, so matches are built as subject
            // usage models from SUBJECTID.
            if ((infoTypeCode == Constants.SUBJ_SHIPTYPE_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_ARTIFACTTYPE_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_BUILDINGTYPE_INFOTYPECODE)
                || (infoTypeCode == Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE))
            {
                var itcSubjectUsage = _ClzConnection.Query(enttyTypeUsage, new { ITCode = infoTypeCode, LV = listValueID }).ToList();
                if (itcSubjectUsage != null)
                    foreach (var item in itcSubjectUsage)
                        contentUsage.Add(BuildSubjUsageModel(item.SUBJECTID));
            }

            // OrderBy is a stable sort, so entries with equal Year keep their insertion order:
            // common, details and source hits first, then the branch results in the order above.
            return contentUsage.OrderBy(ContentUsageModel => ContentUsageModel.Year).ToList();
        }
    }
}
