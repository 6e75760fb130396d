/*
 * Counts or lists the database rows that point at a lookup value or role code, using Dapper
 * queries on the shared _ClzConnection. The first two methods compare infoTypeCode with four
 * Source constants and query only the foreign-key column whose constant matches. A code that
 * matches none of them gives zero or an empty list. GetListIDContentUsage turns each matching
 * SOURCEID into a model through BuildSrcUsageModel. GetRolesUsageCount runs five queries and adds
 * up their row counts.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using Devart.Data.SQLite;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Gets the sum of usage of a given lookup value in the Source table.
        /// </summary>
        public long GetListIDUsageCount(long infoTypeCode, long lookupID)
        {
            // The four queries differ only in which Source column is compared with @LV. Each
            // returns one row per referencing Source row, so the result is a plain row count.
            string sqlSource = @"SELECT s.SOURCEID AS SOURCEID FROM SOURCE s WHERE s.PUBLISHERID = @LV;";
            string sqlSourceAuthor = @"SELECT s.SOURCEID AS SOURCEID FROM SOURCE s WHERE s.SOURCEAUTHORID = @LV;";
            string sqlSourceWebsite = @"SELECT s.SOURCEID AS SOURCEID FROM SOURCE s WHERE s.WEBSITEOWNERID = @LV;";
            string sqlSourceMediaType = @"SELECT s.SOURCEID AS SOURCEID FROM SOURCE s WHERE s.MEDIATYPEID = @LV;";

            
            // Stays 0 when infoTypeCode matches none of the four constants, because no query runs.
            long SourceCount = 0;

            if (infoTypeCode == Constants.SOURCE_PUBLISHERID_INFOTYPECODE) // Publisher table code
            {
                // Dapper's untyped Query returns dynamic rows, and Count() counts them. For
                // example, if three Source rows have PUBLISHERID 7, passing lookupID 7 adds 3.
                var ids = _ClzConnection.Query(sqlSource, new { LV = lookupID });
                if (ids != null)
                {
                    SourceCount += ids.Count();
                }
            }
            // These are separate if statements, not else-if, so every branch whose constant equals
            // infoTypeCode adds to SourceCount.
            if (infoTypeCode == Constants.SOURCE_AUTHORID_INFOTYPECODE) // SourceAuthor table code
            {
                var ids = _ClzConnection.Query(sqlSourceAuthor, new { LV = lookupID });
                if (ids != null)
                {
                    SourceCount += ids.Count();
                }
            }
            if (infoTypeCode == Constants.SOURCE_WEBSITEOWNERID_INFOTYPECODE) // WebsiteOwner table code
            {
                var ids = _ClzConnection.Query(sqlSourceWebsite, new { LV = lookupID });
                if (ids != null)
                {
                    SourceCount += ids.Count();
                }
            }
            if (infoTypeCode == Constants.SOURCE_MEDIATYPEID_INFOTYPECODE) // MediaType table code
            {
                var ids = _ClzConnection.Query(sqlSourceMediaType, new { LV = lookupID });
                if (ids != null)
                {
                    SourceCount += ids.Count();
                }
            }
           
            return SourceCount;
        }

        /// <summary>
        /// Creates a list of ContentUsageModel for a given lookup value in the Source table.
        /// </summary>
        public List<ContentUsageModel> GetListIDContentUsage(long infoTypeCode, long lookupID)
        {
            // Returned empty if infoTypeCode matches no branch or no Source row references
            // lookupID.
            var contentUsageModelList = new List<ContentUsageModel>();

            string sqlSource = @"SELECT s.SOURCEID AS SOURCEID FROM SOURCE s WHERE s.PUBLISHERID = @LV;";
            string sqlSourceAuthor = @"SELECT s.SOURCEID AS SOURCEID FROM SOURCE s WHERE s.SOURCEAUTHORID = @LV;";
            string sqlSourceWebsite = @"SELECT s.SOURCEID AS SOURCEID FROM SOURCE s WHERE s.WEBSITEOWNERID = @LV;";
            string sqlSourceMediaType = @"SELECT s.SOURCEID AS SOURCEID FROM SOURCE s WHERE s.MEDIATYPEID = @LV;";
           

            if (infoTypeCode == Constants.SOURCE_PUBLISHERID_INFOTYPECODE) // Publisher table code
            {
                var ids = _ClzConnection.Query(sqlSource, new { LV = lookupID });
                if (ids != null)
                {
                    // id is a dynamic Dapper row. Its SOURCEID member comes from the alias in
                    // sqlSource, so the alias and this member name must stay in step.
                    foreach (var id in ids) { contentUsageModelList.Add(BuildSrcUsageModel(id.SOURCEID)); }
                }
            }
            if (infoTypeCode == Constants.SOURCE_AUTHORID_INFOTYPECODE) // SourceAuthor table code
            {
                var ids = _ClzConnection.Query(sqlSourceAuthor, new { LV = lookupID });
                if (ids != null)
                {
                    foreach (var id in ids) { contentUsageModelList.Add(BuildSrcUsageModel(id.SOURCEID)); }
                }
            }
            if (infoTypeCode == Constants.SOURCE_WEBSITEOWNERID_INFOTYPECODE) // WebsiteOwner table code
            {
                var ids = _ClzConnection.Query(sqlSourceWebsite, new { LV = lookupID });
                if (ids != null)
                {
                    foreach (var id in ids) { contentUsageModelList.Add(BuildSrcUsageModel(id.SOURCEID)); }
                }
            }
            if (infoTypeCode == Constants.SOURCE_MEDIATYPEID_INFOTYPECODE) // MediaType table code
            {
                var ids = _ClzConnection.Query(sqlSourceMediaType, new { LV = lookupID });
                if (ids != null)
                {
                    foreach (var id in ids) { contentUsageModelList.Add(BuildSrcUsageModel(id.SOURCEID)); }
                }
            }
            // Sorting by ID after all branches means the output order does not depend on the order
            // the rows came back from the queries.
            return contentUsageModelList.OrderBy(ContentUsageModel => ContentUsageModel.ID).ToList(); ;

        }

        /// <summary>
        /// Gets the sum of usage of a given role code in document links, assertions and detail values.
        /// </summary>
        public long GetRolesUsageCount(long roleCode)
        {
            var recentContentUsageModelList = new List<ContentUsageModel>();

            // The ROLECODE query counts every matching link row. The ROLECODE2 and value queries
            // use GROUP BY DOCID, so each document counts once within them. A document matched by
            // several queries counts once per query. For example, a document with two links whose
            // ROLECODE equals rc and one link whose ROLECODE2 equals rc adds 2 + 1 = 3.
            string sqlRoleCode = "SELECT sdl.DOCUMENTID AS DOCID FROM SUBJECTDOCUMENTLINK sdl WHERE  sdl.ROLECODE = @rc; ";
            string sqlRoleCode2 = "SELECT sdl.DOCUMENTID AS DOCID FROM SUBJECTDOCUMENTLINK sdl WHERE  sdl.ROLECODE2 = @rc GROUP BY DOCID; ";
            string sqlRoleEventCode = "SELECT ea.DOCUMENTID AS DOCID FROM EVENTASSERTION ea WHERE  ea.ROLECODE = @rc;";
            string sqlRoleGroupCode = "SELECT sga.DOCUMENTID AS DOCID FROM SUBJECTGROUPASSERTION sga WHERE  sga.ROLECODE = @rc;";
            // Matches detail content rows whose VALUE equals the role code and reaches their
            // document through SUBJECTDOCUMENTID.
            string sqlValue = @"SELECT sdl.DOCUMENTID AS DOCID FROM DOCUMENTDETAILSCONTENT dd INNER JOIN SUBJECTDOCUMENTLINK sdl ON dd.SUBJECTDOCUMENTID = sdl.SUBJECTDOCUMENTID WHERE VALUE = @rc GROUP BY DOCID;";

            // All five queries run on every call, whatever the earlier ones return.
            var roleCodes = _ClzConnection.Query(sqlRoleCode, new { rc = roleCode });
            var roleCode2s = _ClzConnection.Query(sqlRoleCode2, new { rc = roleCode });
            var roleEventCodes = _ClzConnection.Query(sqlRoleEventCode, new { rc = roleCode });
            var roleGroupCodes = _ClzConnection.Query(sqlRoleGroupCode, new { rc = roleCode });
            var Values = _ClzConnection.Query(sqlValue, new { rc = roleCode });

            long count = 0;

            if (roleCodes != null)
            {
                count += roleCodes.Count();
            }
            if (roleCode2s != null)
            {
                count += roleCode2s.Count();
            }
            if (roleEventCodes != null)
            {
                count += roleEventCodes.Count();
            }
            if (roleGroupCodes != null)
            {
                count += roleGroupCodes.Count();
            }
            if (Values != null)
            {
                count += Values.Count();
            }


            // The total is the sum of the five row counts, with no removal of duplicates across
            // tables.
            return count;
        }
    }
}
