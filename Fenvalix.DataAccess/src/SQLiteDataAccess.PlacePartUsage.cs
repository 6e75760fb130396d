/*
 * Finds every document, subject and source that refers to a given place part and turns each one
 * into a ContentUsageModel row, sorted by year. It also lists the distinct indexed values stored
 * in document content. GetPlacePartUsage runs a single UNION query that tags each hit with a table
 * code and splits the IDs into three sets. It then calls one builder per kind, and each builder
 * loads its record with GetRecord plus any template or name lookups. All queries go through the
 * shared _ClzConnection.
 */
using Fenvalix.DataAccess;
using Fenvalix.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using Fenvalix.Common;
using static Fenvalix.Common.StringBuilderHelpers;
using Devart.Data.SQLite;
using Dapper;

namespace Fenvalix.DataAccess
{
    public partial class SQLiteDataAccess
    {
        /// <summary>
        /// Rows come out as documents, then subjects, then sources, each in ascending ID order. The
        /// final OrderBy on Year is a stable sort, so rows with equal years keep that order, and an
        /// empty Year sorts ahead of any real year.
        /// </summary>
        public List<ContentUsageModel> GetPlacePartUsage(long placePartID, long infoTypeCode)
        {
            List<ContentUsageModel> usageLIst = new List<ContentUsageModel>();
            // A SortedSet keeps each ID once and in ascending order, no matter how many query
            // branches return it.
            SortedSet<long> docIDSet = new SortedSet<long>();
            SortedSet<long> subjectIDSet = new SortedSet<long>();
            SortedSet<long> sourceIDSet = new SortedSet<long>();

            // First, gather all document (0) and subject (1) IDs in 'nonsense' queries...
            string qString =
                "SELECT d.DOCUMENTID AS VALUEID, 0 AS SOURCE " +
                "FROM DOCUMENT d " +
                "WHERE d.ADM0PLACEPARTID = @ppart " +
                "OR d.ADM1PLACEPARTID = @ppart " +
                "OR d.ADM2PLACEPARTID = @ppart " +
                "OR d.ADM3PLACEPARTID = @ppart " +
                "OR d.ADM4PLACEPARTID = @ppart " +
                "OR d.ADM5PLACEPARTID = @ppart " +
                "UNION SELECT s.SUBJECTID AS VALUEID, 1 AS SOURCE " +
                "FROM SUBJECT s " +
                "WHERE s.ADM0PLACEPARTID = @ppart " +
                "OR s.ADM1PLACEPARTID = @ppart " +
                "OR s.ADM2PLACEPARTID = @ppart " +
                "OR s.ADM3PLACEPARTID = @ppart " +
                "OR s.ADM4PLACEPARTID = @ppart " +
                "OR s.ADM5PLACEPARTID = @ppart " +
                "UNION SELECT dc.DOCUMENTID AS VALUEID, 0 AS SOURCE " +
                "FROM DOCUMENTCOMMONCONTENT dc " +
                "WHERE  dc.INFOTYPECODE = @IType " +
                "AND dc.VALUE = @ppart " +
                "UNION SELECT sdl.DOCUMENTID AS VALUEID, 0 AS SOURCE " +
                "FROM DOCUMENTDETAILSCONTENT dc " +
                "INNER JOIN SUBJECTDOCUMENTLINK sdl ON sdl.SUBJECTDOCUMENTID = dc.SUBJECTDOCUMENTID " +
                "WHERE dc.INFOTYPECODE = @IType " +
                "AND dc.VALUE = @ppart " +
                "UNION SELECT sc.SOURCEID AS VALUEID, 2 AS SOURCE " +
                "FROM SOURCEFIELDCONTENT sc " +
                "WHERE sc.INFOTYPECODE = @IType " +
                "AND sc.FIELDVALUE = @ppart;";

            // The place part ID is matched against the six ADM columns of DOCUMENT and SUBJECT and
            // against the stored content values for the given info type. UNION drops rows whose ID
            // and table code are both identical.
            List<dynamic> qResults = _ClzConnection.Query<dynamic>(qString, new { IType = infoTypeCode, ppart = placePartID }).ToList();
            if (qResults != null)
            {
                foreach (var q in qResults)
                {
                    // SOURCE is the literal tag written by the query: 0 for document IDs,
                    // including those reached through SUBJECTDOCUMENTLINK, 1 for subjects and 2
                    // for sources. A row with any other tag is ignored.
                    long tableSrc = (long)q.SOURCE;
                    long idVal = (long)q.VALUEID;
                    if (tableSrc == 0 && !docIDSet.Contains(idVal))
                        docIDSet.Add(idVal);
                    else if (tableSrc == 1 && !subjectIDSet.Contains(idVal))
                        subjectIDSet.Add(idVal);
                    else if (tableSrc == 2 && !sourceIDSet.Contains(idVal))
                        sourceIDSet.Add(idVal);
                }
            }
            // Each builder call runs its own record and lookup queries, so the cost grows with the
            // number of distinct IDs.
            foreach (long docID in docIDSet)
            {
                usageLIst.Add(BuildDocUsageModel(docID));
            }
            foreach (long subjectID in subjectIDSet)
            {
                usageLIst.Add(BuildSubjUsageModel(subjectID));
            }
            foreach (long sourceID in sourceIDSet)
            {
                usageLIst.Add(BuildSrcUsageModel(sourceID));
            }
            return usageLIst.OrderBy(ContentUsageModel => ContentUsageModel.Year).ToList();
        }

        /// <summary>
        /// Builds a document row whose Type comes from the template SHORTLABEL. When the label
        /// holds "&lt;event&gt;", that token is replaced by the document's event type name. For
        /// example, "&lt;event&gt; entry" with the event name "Burial" becomes "Burial entry". If
        /// no event type is found, the token is removed and the result trimmed to "entry".
        /// </summary>
        private ContentUsageModel BuildDocUsageModel(long docID)
        {
            DOCUMENT docRec = GetRecord<DOCUMENT>(docID);
            // A missing TEMPLATECODE is passed as 0, and the lookup result is checked for null
            // below.
            TEMPLATE docTemplateRec = GetTemplateByCode(docRec.TEMPLATECODE.GetValueOrDefault());
            string eventName;
            if (docTemplateRec != null)
            {
                if (docTemplateRec.SHORTLABEL.Contains("<event>"))
                {
                    EVENTTYPELOOKUP eventTypeRec = GetEventTypeByCode(docRec.EVENTTYPECODE.GetValueOrDefault());
                    if (eventTypeRec != null)
                        eventName = (docTemplateRec.SHORTLABEL.Replace("<event>", eventTypeRec.EVENTTYPENAME)).Trim();
                    else
                        eventName = docTemplateRec.SHORTLABEL.Replace("<event>", "").Trim();
                }
                else
                    eventName = docTemplateRec.SHORTLABEL.Trim();
                var docDesc = docRec.DESCRIPTION;
                // When a place summary exists it is appended in parentheses. For example,
                // "Register page" with summary "North Parish" gives "Register page; (North
                // Parish)".
                if (!string.IsNullOrEmpty(docRec.PLACESUMMARY))
                    docDesc = docRec.DESCRIPTION + "; (" + docRec.PLACESUMMARY + ")";

                return new ContentUsageModel() { RecType = EUsageTableType.INFO_REC, ID = docRec.DOCUMENTID.GetValueOrDefault(), UserLabel = docRec.USERFILEID,
                                                        Type = eventName, Year = docRec.YEAR, Desc = docDesc };
            }
            else // Something's gone wrong!!
            {
                // Without a template, Type is empty. The parenthesised place summary is always
                // added here, even when PLACESUMMARY is empty. If DESCRIPTION is blank, the result
                // is just "(summary)".
                eventName = "";
                return new ContentUsageModel()
                { RecType = EUsageTableType.INFO_REC, ID = docRec.DOCUMENTID.GetValueOrDefault(), UserLabel = docRec.USERFILEID,
                        Type = eventName, Year = docRec.YEAR, Desc = ((docRec.DESCRIPTION == null || docRec.DESCRIPTION == "") ? "(" + docRec.PLACESUMMARY + ")" : docRec.DESCRIPTION + "; (" + docRec.PLACESUMMARY + ")")
                }; 
            }
        }
        /// <summary>
        /// Year is chosen in priority order: the publication-year content item, then the
        /// citation-date publication year, then the first four characters of ACCESSDATE's string
        /// form. If several items share a code, the last one read wins.
        /// </summary>
        private ContentUsageModel BuildSrcUsageModel(long sourceID)
        {
            SOURCE srcRec = GetRecord<SOURCE>(sourceID);
            string yearValue = string.Empty;
            string yearFromCitationDateValue = string.Empty;

            SOURCETEMPLATE srcTemplateRec = GetSourceTemplateByCode(srcRec.SOURCETEMPLATECODE.GetValueOrDefault());
            if (srcTemplateRec != null)
            {
                IEnumerable<DataContentModel> dataContentRecList = GetSourceContentItems(srcRec.SOURCEID.GetValueOrDefault());
                string catalogYear;
                if (srcRec.ACCESSDATE.HasValue)
                    catalogYear = srcRec.ACCESSDATE.ToString().Substring(0, 4);
                else
                    catalogYear = string.Empty;
                foreach (var itm in dataContentRecList)
                {
                    // Both codes are checked independently, so one pass over the content items
                    // fills both candidate years.
                    if (itm.INFOTYPECODE.GetValueOrDefault() == Constants.SOURCE_PUBLYEAR_INFOTYPECODE)
                        yearValue = itm.VALUE;
                    if (itm.INFOTYPECODE.GetValueOrDefault() == Constants.SOURCE_CDPUBLYEAR_INFOTYPECODE)
                        yearFromCitationDateValue = itm.VALUE;
                }
                if (string.IsNullOrEmpty(yearValue))
                    yearValue = yearFromCitationDateValue;
                if (string.IsNullOrEmpty(yearValue))
                    yearValue = catalogYear;

                return new ContentUsageModel()
                { RecType = EUsageTableType.SOURCE, ID = srcRec.SOURCEID.GetValueOrDefault(), UserLabel = "", Type = srcTemplateRec.SOURCETEMPLATENAME, Year = yearValue,
                        Desc = string.IsNullOrEmpty(srcRec.SOURCELABEL) ? srcRec.SOURCETITLE : srcRec.SOURCELABEL
                };
            }
            else /// Something's gone wrong...
                return new ContentUsageModel()
                { RecType = EUsageTableType.SOURCE, ID = srcRec.SOURCEID.GetValueOrDefault(), UserLabel = "", Type = "", Year = yearValue,
                        Desc = string.IsNullOrEmpty(srcRec.SOURCELABEL) ? srcRec.SOURCETITLE : srcRec.SOURCELABEL
                };
        }

        ////////////////////////////////////////////////////////////////////////////////
        //////////////////// DOCUMENTS and SUBJECTS CODE BELOW...
        ////////////////////////////////////////////////////////////////////////////////
        private ContentUsageModel BuildSubjUsageModel(long subjectID)
        {
            // Builds a subject row from the subject record, its four name lookups and its event
            // dates. Type is the label of the subject's ESubjectType.
            SUBJECT subjRec = GetRecord<SUBJECT>(subjectID);
            string yearVal = BuildSubjectYear(subjRec.EVENT1SORTDATE);
            // A name is looked up only when its ID is greater than zero; otherwise that name part
            // is an empty string.
            string name1 = subjRec.NAMEID1 > 0 ? GetRecord<NAME1LOOKUP>((long)subjRec.NAMEID1).NAMETEXT : "";
            string name2 = subjRec.NAMEID2 > 0 ? GetRecord<NAME2LOOKUP>((long)subjRec.NAMEID2).NAMETEXT : "";
            string name3 = subjRec.NAMEID3 > 0 ? GetRecord<NAME3LOOKUP>((long)subjRec.NAMEID3).NAMETEXT : "";
            string name4 = subjRec.NAMEID4 > 0 ? GetRecord<NAME4LOOKUP>((long)subjRec.NAMEID4).NAMETEXT : "";
            string subjType = ((ESubjectType)subjRec.SUBJECTTYPE).GetLabel();
            return new ContentUsageModel()
            {
                RecType = EUsageTableType.SUBJECT,
                ID = subjRec.SUBJECTID.GetValueOrDefault(),
                UserLabel = subjRec.ALTERNATEID.ToString(),
                Type = subjType,
                Year = yearVal,
                Desc = BuildSubjectDesc(name1, name2, name3, name4, subjRec.EVENT1DATE, subjRec.EVENT2DATE, subjRec.EVENT3DATE,
                                        (ESubjectType)subjRec.SUBJECTTYPE, subjRec.OTHERSURNAMES)
            };
        }
        /// <summary>
        /// Takes the first four characters of the sort date as the year. For example, "1875..."
        /// gives "1875", while "0000..." and an empty or null date give "". A non-empty sort date
        /// shorter than four characters would make Substring throw.
        /// </summary>
        private string BuildSubjectYear(string sortDate)
        {
            string yearVal = string.IsNullOrEmpty(sortDate) ? ""
                        : sortDate.Substring(0, 4);
            if (yearVal == "0000")
                yearVal = "";
            return yearVal;
        }
        private string BuildSubjectDesc(string name1, string name2, string name3, string name4, string event1date, string event2date, string event3date,
                            ESubjectType subjectType, string othrSurnames)
        {
            // The name, the date range and the other surnames are built separately and then joined
            // in that order.
            string nameStr = BuildNameStr(name1, name2, name3, name4, (long)subjectType);
            // For Building subjects the second event date is cleared before the dates string is
            // built, so only the first and third dates can appear.
            if (subjectType == ESubjectType.Building) // Events not applicable for Group type
                event2date = "";
            string datesStr = BuildVitalDatesString(event1date, event2date, event3date, (ESubjectType)subjectType).Trim();
            string otherSurNameStr = BuildOtherSubjectNames(name2, othrSurnames, (long)subjectType);
            // A non-empty dates string "X" becomes "  (X) ", with two leading spaces separating it
            // from the name.
            if (!string.IsNullOrEmpty(datesStr))
                datesStr = "  (" + datesStr + ") ";
            // Other surnames are shown only for Person subjects; for every other type they are
            // dropped even when present.
            if (!string.IsNullOrEmpty(otherSurNameStr) && subjectType == ESubjectType.Person)
                otherSurNameStr = "   Other Surnames: " + otherSurNameStr;
            else
                otherSurNameStr = string.Empty;
            return nameStr + datesStr + otherSurNameStr;
        }

        ////////////////////////////////////////////////////////////////////////////////
        //////////////////// INDEXED CONTENT CODE BELOW...
        ////////////////////////////////////////////////////////////////////////////////
        public IEnumerable<IndexedNameListItem> GetIndexedDocDetailContent(long infotypecode)
        {
            // GROUP BY VALUE returns one row per distinct value in alphabetical order. Under
            // SQLite's bare-column rule, CONTENTID comes from one of the grouped rows, with no
            // particular one guaranteed.
            string qString = "SELECT cn.CONTENTID, cn.VALUE FROM DOCUMENTDETAILSCONTENT cn WHERE cn.INFOTYPECODE = @ITC GROUP BY cn.VALUE ORDER BY cn.VALUE";

            return _ClzConnection.Query<dynamic>(qString, new { ITC = infotypecode }).Select(t => new IndexedNameListItem()
            {
                ID = t.CONTENTID,
                Name = t.VALUE
            }).ToList();
        }

        /// <summary>
        /// Works the same way as GetIndexedDocDetailContent, but reads the common content table.
        /// </summary>
        public IEnumerable<IndexedNameListItem> GetIndexedDocCommonContent(long infotypecode)
        {
            string qString = "SELECT cn.CONTENTID, cn.VALUE FROM DOCUMENTCOMMONCONTENT cn WHERE cn.INFOTYPECODE = @ITC GROUP BY cn.VALUE ORDER BY cn.VALUE";

            return _ClzConnection.Query<dynamic>(qString, new { ITC = infotypecode }).Select(t => new IndexedNameListItem()
            {
                ID = t.CONTENTID,
                Name = t.VALUE
            }).ToList();
        }
    }
}
