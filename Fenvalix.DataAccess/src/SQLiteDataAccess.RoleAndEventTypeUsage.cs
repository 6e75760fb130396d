/*
 * Finds where a role code, an event type code or a place part id is used across the SQLite tables,
 * for admin support. Each method runs parameterized Dapper queries on the shared _ClzConnection
 * and either counts the rows returned or collects document ids. The list methods collect ids into
 * sorted sets, build one ContentUsageModel per id through BuildDocUsageModel, and sort the result
 * by Year. No state is kept between calls; each call reads the tables as they are at that moment.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using Dapper;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data;
using System.Linq;
using static Dapper.SimpleCRUD;
using System.Runtime.CompilerServices;
using Devart.Data.SQLite;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {

        #region ADMIN SUPPORT
        #region Roles
        /// <summary>
        /// Gathers every document that refers to roleCode in five ways and returns one usage model
        /// per document id per set, ordered by Year. It returns an empty list when nothing matches.
        /// </summary>
        public List<ContentUsageModel> GetRolesUsage(long roleCode)
        {
            var contentUsageModels = new List<ContentUsageModel>();

            // SortedSet keeps each id once and in ascending order, so models are built in id order
            // within each set.
            var documentIds = new SortedSet<long>();
            var eventDocumentIds = new SortedSet<long>();
            var eventAssertionDocumentIds = new SortedSet<long>();
            var groupAssertionDocumentIds = new SortedSet<long>();

            // GROUP BY DOCID makes each query return each document id once, even when a document
            // links the role through several rows.
            string sql = "SELECT sdl.DOCUMENTID AS DOCID " +
                            "FROM SUBJECTDOCUMENTLINK sdl " +
                            "WHERE  sdl.ROLECODE = @rc " +
                            "GROUP BY DOCID; ";

            string sql2 = "SELECT sdl.DOCUMENTID AS DOCID " +
                              "FROM SUBJECTDOCUMENTLINK sdl " +
                              "WHERE  sdl.ROLECODE2 = @rc " +
                              "GROUP BY DOCID; ";

            string sql3 = "SELECT ea.DOCUMENTID AS DOCID " +
                              "FROM EVENTASSERTION ea " +
                              "WHERE  ea.ROLECODE = @rc " +
                              "GROUP BY DOCID; ";

            string sql4 = "SELECT sga.DOCUMENTID AS DOCID " +
                              "FROM SUBJECTGROUPASSERTION sga " +
                              "WHERE  sga.ROLECODE = @rc " +
                              "GROUP BY DOCID; ";

            // Matches the details-content VALUE column against the role code with no info-type
            // filter, and joins through SUBJECTDOCUMENTLINK to reach the document id.
            string sql5 = "SELECT sdl.DOCUMENTID AS DOCID " +
                           "FROM DOCUMENTDETAILSCONTENT dd " +
                           "INNER JOIN SUBJECTDOCUMENTLINK sdl ON dd.SUBJECTDOCUMENTID = sdl.SUBJECTDOCUMENTID " +
                           "WHERE VALUE = @rc " +
                           "GROUP BY DOCID;";

            // The five queries run one after another on the same connection, and ToList reads each
            // result fully before the next step.
            var documentRcResult = _ClzConnection.Query(sql, new { rc = roleCode }).ToList();
            var documentRc2Result = _ClzConnection.Query(sql2, new { rc = roleCode }).ToList();
            var eventAssertResult = _ClzConnection.Query(sql3, new { rc = roleCode }).ToList();
            var groupAssertResult = _ClzConnection.Query(sql4, new { rc = roleCode }).ToList();
            var specialistRcResult = _ClzConnection.Query(sql5, new { rc = roleCode }).ToList();

            // Hits from ROLECODE and ROLECODE2 share documentIds, so a document found by both
            // queries yields a single entry.
            if (documentRcResult != null)
            {
                foreach (dynamic result in documentRcResult)
                {
                    var resultId = (long)result.DOCID;

                    if (!documentIds.Contains(resultId))
                    {
                        documentIds.Add(resultId);
                    }
                }
            }

            if (documentRc2Result != null)
            {
                foreach (dynamic result in documentRc2Result)
                {
                    var resultId = (long)result.DOCID;

                    if (!documentIds.Contains(resultId))
                    {
                        documentIds.Add(resultId);
                    }
                }
            }

            // Event assertion hits (sql3) are kept in eventDocumentIds.
            if (eventAssertResult != null)
            {
                foreach (dynamic result in eventAssertResult)
                {
                    var resultId = (long)result.DOCID;

                    if (!eventDocumentIds.Contains(resultId))
                    {
                        eventDocumentIds.Add(resultId);
                    }
                }
            }

            if (groupAssertResult != null)
            {
                foreach (dynamic result in groupAssertResult)
                {
                    var resultId = (long)result.DOCID;

                    if (!groupAssertionDocumentIds.Contains(resultId))
                    {
                        groupAssertionDocumentIds.Add(resultId);
                    }
                }
            }

            // Details-content hits (sql5) are kept in eventAssertionDocumentIds.
            if (specialistRcResult != null)
            {
                foreach (dynamic result in specialistRcResult)
                {
                    var resultId = (long)result.DOCID;

                    if (!eventAssertionDocumentIds.Contains(resultId))
                    {
                        eventAssertionDocumentIds.Add(resultId);
                    }
                }
            }

            // The sets are not merged, so a document id found in two sets gets two models. For
            // example, document 12 matched by sql and sql3 appears twice.
            foreach (var documentId in documentIds)
            {
                contentUsageModels.Add(
                    BuildDocUsageModel(documentId)
                );
            }

            foreach (var NewDocumentDetaillId in eventDocumentIds)
            {
                contentUsageModels.Add(
                    BuildDocUsageModel(NewDocumentDetaillId)
                );
            }

            foreach (var subjectGrouphId in groupAssertionDocumentIds)
            {
                contentUsageModels.Add(
                    BuildDocUsageModel(subjectGrouphId)
                );
            }

            foreach (var EventId in eventAssertionDocumentIds)
            {
                contentUsageModels.Add(
                    BuildDocUsageModel(EventId)
                );
            }

            // LINQ OrderBy is stable, so models with the same Year keep their build order: direct
            // links first, then event assertions, group assertions and details content, each in
            // ascending id order.
            return contentUsageModels.OrderBy(ContentUsageModel => ContentUsageModel.Year).ToList();

        }
        #endregion Roles

        #region Event Types

        /// <summary>
        /// Counts how often an event type is used: distinct documents whose own EVENTTYPECODE
        /// matches, plus distinct documents with a matching EVENT row.
        /// </summary>
        public long GetEventTypesUsageCount(long eventTypeCode)
        {
            string sql_1 = "SELECT d.DOCUMENTID AS DOCID " +
                              "FROM DOCUMENT d " +
                              "WHERE d.EVENTTYPECODE = @etc " +
                              "GROUP BY DOCID; ";

            string sql_2 = "SELECT e.DOCUMENTID AS DOCID " +
                          "FROM EVENT e " +
                          "WHERE e.EVENTTYPECODE = @etc " +
                          "GROUP BY DOCID; ";

            var doc_result =
                _ClzConnection.Query(sql_1, new { etc = eventTypeCode });

            var event_result =
                _ClzConnection.Query(sql_2, new { etc = eventTypeCode });
            long usage_count = 0;

            if (doc_result != null)
            {
                // Count() enumerates the rows returned by the query, and each row is one distinct
                // DOCID.
                usage_count += doc_result.Count();
            }

            if (event_result != null)
            {
                // The two counts are added without removing overlap. A document with EVENTTYPECODE
                // set and also an EVENT row of that type adds 2.
                usage_count += event_result.Count();
            }

            return usage_count;
        }

        /// <summary>
        /// Returns one usage model for each distinct document in each of the two sources, ordered
        /// by Year. It uses the same queries as GetEventTypesUsageCount, so for the same data the
        /// list length equals that count.
        /// </summary>
        public List<ContentUsageModel> GetEventTypesUsage(long eventTypeCode)
        {
            var contentUsageModels = new List<ContentUsageModel>();

            var documentIds = new SortedSet<long>();
            var eventDocumentIds = new SortedSet<long>();

            string sql_1 = "SELECT d.DOCUMENTID AS DOCID " +
                               "FROM DOCUMENT d " +
                               "WHERE d.EVENTTYPECODE = @etc " +
                               "GROUP BY DOCID; ";

            string sql_2 = "SELECT ea.DOCUMENTID AS DOCID " +
                           "FROM EVENT ea " +
                           "WHERE ea.EVENTTYPECODE = @etc " +
                           "GROUP BY DOCID; ";

            var documentResult =
                _ClzConnection.Query(sql_1, new { etc = eventTypeCode });

            var eventResult =
                _ClzConnection.Query(sql_2, new { etc = eventTypeCode });

            // The ids go into separate sets, so a document found in both DOCUMENT and EVENT is
            // built twice, which matches the count method.
            if (documentResult != null)
            {
                foreach (dynamic result in documentResult)
                {
                    var resultId = (long)result.DOCID;

                    if (!documentIds.Contains(resultId))
                    {
                        documentIds.Add(resultId);
                    }
                }
            }

            if (eventResult != null)
            {
                foreach (dynamic result in eventResult)
                {
                    var resultId = (long)result.DOCID;

                    if (!eventDocumentIds.Contains(resultId))
                    {
                        eventDocumentIds.Add(resultId);
                    }
                }
            }

            foreach (var documentId in documentIds)
            {
                contentUsageModels.Add(
                    BuildDocUsageModel(documentId)
                );
            }

            foreach (var NewDocumentDetaillId in eventDocumentIds)
            {
                contentUsageModels.Add(
                    BuildDocUsageModel(NewDocumentDetaillId)
                );
            }

            // Ties on Year keep the DOCUMENT entries before the EVENT entries, because OrderBy is
            // stable.
            return contentUsageModels.OrderBy(ContentUsageModel => ContentUsageModel.Year).ToList();

        }
        #endregion

        #region Place Parts

        /// <summary>
        /// Counts distinct uses of a place part across documents, subjects, common content, details
        /// content and source fields. infoTypeCode limits only the three content tables.
        /// </summary>
        public long GetPlacePartUsageCount(long placePartID, long infoTypeCode)
        {
            // UNION removes duplicate (VALUEID, SOURCE) pairs. The SOURCE tag keeps ids from
            // different tables apart, so subject 7 and document 7 count as 2. DOCUMENT and
            // DOCUMENTCOMMONCONTENT both use SOURCE 0, so document 7 matched by an ADM column and
            // by common content counts once.
            string sql =
                "SELECT d.DOCUMENTID AS VALUEID, 0 AS SOURCE FROM DOCUMENT d WHERE d.ADM0PLACEPARTID = @ppart OR d.ADM1PLACEPARTID = @ppart OR d.ADM2PLACEPARTID = @ppart OR d.ADM3PLACEPARTID = @ppart OR d.ADM4PLACEPARTID = @ppart OR d.ADM5PLACEPARTID = @ppart " +

                "UNION SELECT s.SUBJECTID AS VALUEID, 1 AS SOURCE FROM SUBJECT s WHERE s.ADM0PLACEPARTID = @ppart OR s.ADM1PLACEPARTID = @ppart OR s.ADM2PLACEPARTID = @ppart OR s.ADM3PLACEPARTID = @ppart OR s.ADM4PLACEPARTID = @ppart OR s.ADM5PLACEPARTID = @ppart " +

                "UNION SELECT dc.DOCUMENTID AS VALUEID, 0 AS SOURCE FROM DOCUMENTCOMMONCONTENT dc WHERE  dc.INFOTYPECODE = @IType AND dc.VALUE = @ppart " +

                "UNION SELECT sdl.DOCUMENTID AS VALUEID, 3 AS SOURCE FROM DOCUMENTDETAILSCONTENT dd INNER JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = dd.SUBJECTDOCUMENTID WHERE dd.INFOTYPECODE = @IType AND dd.VALUE = @ppart " +

                "UNION SELECT sc.SOURCEID AS VALUEID, 2 AS SOURCE FROM SOURCEFIELDCONTENT sc WHERE sc.INFOTYPECODE = @IType AND sc.FIELDVALUE = @ppart;";

            // Both parameters are bound by name. @ppart is reused in every branch, and @IType is
            // used only in the content-table branches.
            var result = _ClzConnection.Query(sql, new { IType = infoTypeCode, ppart = placePartID }).ToList();

            if (result != null)
            {
                // The count is the number of distinct tagged rows from the UNION.
                return result.Count();
            }

            return 0;
        }
        #endregion Place Parts
        #endregion Admin Support


    }
}
