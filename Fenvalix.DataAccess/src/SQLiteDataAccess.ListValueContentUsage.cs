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
        /// Collects every place one pick-list value is used within an information type: document
        /// content, source fields, subject entity types, events, venues and the four ACTUALNAME
        /// columns of subject-document links. Entries are not de-duplicated, so a document matched
        /// by two queries appears twice. An unmatched value returns an empty list, never null.
        /// </summary>
        public List<ContentUsageModel> GetListValueContentUsage(long infoTypeCode, string listValueID)
        {
            List<ContentUsageModel> contentUsage = new List<ContentUsageModel>();
            string commonUsage = @"SELECT dc.DOCUMENTID AS DOCUMENTID FROM DOCUMENTCOMMONCONTENT dc WHERE INFOTYPECODE = @ITCode AND VALUE = @LV;";
            // Details content hangs off a subject-document link, so the join maps it back to the
            // owning DOCUMENTID.
            string detailsUsage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM DOCUMENTDETAILSCONTENT dd INNER JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = dd.SUBJECTDOCUMENTID WHERE dd.INFOTYPECODE = @ITCode AND dd.VALUE = @LV;";
            string sourceUsage = @"SELECT sc.SOURCEID AS SOURCEID FROM SOURCEFIELDCONTENT sc WHERE INFOTYPECODE = @ITCode AND FIELDVALUE = @LV;";
            string enttyTypeUsage = @"SELECT s.SUBJECTID as SUBJECTID FROM SUBJECT s WHERE ENTITYTYPEID = @LV;";
            string eventUsage = @"SELECT doc.DOCUMENTID AS DOCUMENTID FROM DOCUMENT doc WHERE SUBEVENTID = @LV;";
            string subjectVenueUsage = @"SELECT doc.DOCUMENTID AS DOCUMENTID FROM DOCUMENT doc WHERE (VENUENAME1ID = @LV OR VENUENAME2ID = @LV);";
            // GROUP BY returns each document once even when several subjects in it carry the same
            // ACTUALNAME value.
            string iPTC1Usage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME1 = @LV GROUP BY sdl.DOCUMENTID;";
            string iPTC2Usage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME2 = @LV GROUP BY sdl.DOCUMENTID;";
            string iPTC3Usage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME3 = @LV GROUP BY sdl.DOCUMENTID;";
            string iPTC4Usage = @"SELECT sdl.DOCUMENTID AS DOCUMENTID FROM SUBJECTDOCUMENTLINK sdl WHERE sdl.ACTUALNAME4 = @LV GROUP BY sdl.DOCUMENTID;";

            // Common content, details content and source fields filter on both the information
            // type and the value, so they apply to every information type.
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

            // The event and venue queries run for every information type, but their rows are added
            // only for the matching codes below. The unused ITCode parameter has no effect on the
            // result.
            List<dynamic> eventContentUsage = _ClzConnection.Query(eventUsage, new { ITCode = infoTypeCode, LV = listValueID }).ToList();
            var subjectVenueContentUsage = _ClzConnection.Query(subjectVenueUsage, new { ITCode = infoTypeCode, LV = listValueID }).ToList();

            // Venue usage counts a document if the value sits in either venue column. A document
            // whose two venue columns both hold the value is still returned once.
            if ((infoTypeCode == 50922524714527011)
                || (infoTypeCode == 50922524721152629)
                || (infoTypeCode == 80956340184419648))
            {
                if (subjectVenueContentUsage != null)
                    foreach (var item in subjectVenueContentUsage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }
            if (infoTypeCode == 110946717861716070)
            {
                if (eventContentUsage != null)
                    foreach (var item in eventContentUsage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            if ((infoTypeCode == 50922524721169605)
                || (infoTypeCode == 50922524721245718)
                || (infoTypeCode == 200583198874438432)
                || (infoTypeCode == 256397323669853457))
            {
                var contentClass1Usage = _ClzConnection.Query(iPTC1Usage, new { LV = listValueID }).ToList();
                if (contentClass1Usage != null)
                    foreach (var item in contentClass1Usage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            // This information type can appear in the first and fourth ACTUALNAME columns, so both
            // are searched. A document matching both yields two entries.
            if (infoTypeCode == 79695149254341597)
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

            if ((infoTypeCode == 50922524721797043)
                || (infoTypeCode == 200732512290985530)
                || (infoTypeCode == 200732604127353960))
            {
                var contentClass2Usage = _ClzConnection.Query(iPTC2Usage, new { LV = listValueID }).ToList();
                if (contentClass2Usage != null)
                    foreach (var item in contentClass2Usage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            if ((infoTypeCode == 50922524714161339)
                || (infoTypeCode == 200732625134553461))
            {
                var contentClass3Usage = _ClzConnection.Query(iPTC3Usage, new { LV = listValueID }).ToList();
                if (contentClass3Usage != null)
                    foreach (var item in contentClass3Usage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            // These information types share the fourth ACTUALNAME column with the one above.
            if ((infoTypeCode == 200732657043759779)
                || (infoTypeCode == 204042399644568900))
            {
                var clzPartOfContentClassUsage = _ClzConnection.Query(iPTC4Usage, new { LV = listValueID }).ToList();
                if (clzPartOfContentClassUsage != null)
                    foreach (var item in clzPartOfContentClassUsage)
                        contentUsage.Add(BuildDocUsageModel(item.DOCUMENTID));
            }

            // Entity-type usage is matched on SUBJECT.ENTITYTYPEID alone. The result is one
            // subject entry per subject, not per document.
            if ((infoTypeCode == 200729387923433806)
                || (infoTypeCode == 200729414757766841)
                || (infoTypeCode == 200729335670194580)
                || (infoTypeCode == 200729218838089937))
            {
                var itcSubjectUsage = _ClzConnection.Query(enttyTypeUsage, new { ITCode = infoTypeCode, LV = listValueID }).ToList();
                if (itcSubjectUsage != null)
                    foreach (var item in itcSubjectUsage)
                        contentUsage.Add(BuildSubjUsageModel(item.SUBJECTID));
            }

            // OrderBy is stable, so entries with the same Year keep their insertion order: common
            // content, details content, sources, then the type-specific groups.
            return contentUsage.OrderBy(ContentUsageModel => ContentUsageModel.Year).ToList();
        }
    }
}
